' Exports an END batch to Excel, loads a saved report for editing, and lists the tests rejected in
' a report. It also clears or voids the follow-up rows of those tests, and summarises internal QA
' reports per union, with their PDFs kept in the document manager. Each method builds SQL text
' with invariant-culture numbers and runs it through a Funciones object, either passed in or
' created from the asunto, user and client ids. Queries skip deleted rows by requiring f_eliminar
' IS NULL, and AnularReensayosRequeridos removes rows by stamping that column. Guards on bad ids
' or missing tables return an empty result, 0 or a message string. The Excel and PDF methods catch
' exceptions and return their message text.
Imports System.Collections
Imports System.Globalization
Imports System.IO
Imports System.Drawing.Printing
Imports System.Windows.Forms
Partial Public Module PorcentajeEndMarcajeAcciones

    '----------------------------------------------------------------------------------------------------------------------------------
    'CARACTERISTICAS END (para excel remesa end)


    Public Function GenerarExcelRemesaEnd(asunto As Integer, authId As String, idCliente As Integer, idRemesa As Integer,
                                          textoRemesa As String) As String
        ' A non-positive batch id returns a message at once. Every outcome is reported as a
        ' string: "" means the workbook was produced, and anything else is a message to show,
        ' including the text of any exception caught below.
        If idRemesa <= 0 Then Return "Seleccione una remesa válida en el combo."
        Try
            Dim blPr As New End_Remesa()
            blPr._asunto = asunto
            blPr._auth_id = authId
            blPr._id_cliente = idCliente.ToString(CultureInfo.InvariantCulture)

            Dim fn As New Funciones(CStr(asunto), authId, CStr(idCliente))
            ' Two queries for the same batch: a detail table shaped by the template query, which
            ' also receives fn, and a summarised one. Only the detail table decides whether there
            ' is anything to export.
            Dim dataPlantilla As DataTable = fn.Consulta_datatable(blPr.ConsultaRemesa_para_excel_segun_plantilla(asunto, idRemesa, fn))
            Dim dataResumen As DataTable = fn.Consulta_datatable(blPr.ConsultaRemesa_para_excel_resumida(asunto, idRemesa))

            If dataPlantilla Is Nothing OrElse dataPlantilla.Rows.Count = 0 Then
                Return "La remesa no tiene uniones para exportar."
            End If

            ' The detail table is added first and the summary second, so the workbook writer
            ' receives them in that order.
            Dim dataSet As New DataSet()
            dataSet.Tables.Add(dataPlantilla)
            ' A missing summary is replaced by an empty copy of the detail columns. A clone keeps
            ' the source's TableName, and DataSet.Tables.Add throws on a second table with the
            ' same name, so the name is cleared and the collection assigns a default one.
            If dataResumen Is Nothing Then
                dataResumen = dataPlantilla.Clone()
                dataResumen.TableName = ""
            End If
            dataSet.Tables.Add(dataResumen)


            ' The output name comes from the batch text and id, and AsegurarDirectorioRemesas runs
            ' before excel_remesa_end writes the file.
            Dim nombreExcel As String = EndRemesaPlantillaConsultas.NombreArchivoSalidaRemesa(textoRemesa, idRemesa)


            EndRemesaPlantillaConsultas.AsegurarDirectorioRemesas()

            Dim xls As New Formatos_Excel(asunto.ToString(CultureInfo.InvariantCulture), authId, idCliente.ToString(CultureInfo.InvariantCulture))
            xls.excel_remesa_end(nombreExcel, dataSet)

            Return ""

        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Builds SQL that returns one row per requested characteristic of a report. The inner query
    ''' finds the highest non-deleted id_datos_caracteristicas_end_informe for each
    ''' id_caracteristica, and the join fetches that row. For example, if characteristic 4 has rows
    ''' 10 and 14, only row 14 comes back. idsCaracteristica is inserted as-is into IN (...), so it
    ''' must be a non-empty comma list of numbers.
    ''' </summary>
    Private Function SqlUltimasCaracteristicasInforme(idInforme As Integer, idsCaracteristica As String) As String
        Return "SELECT d.id_caracteristica, d.id_datos_caracteristicas_end_informe, d.id_valor, d.valor " &
               "FROM gstpr_wm_datos_caracteristicas_end_informe d " &
               "INNER JOIN (SELECT id_caracteristica, MAX(id_datos_caracteristicas_end_informe) AS id_max " &
               "FROM gstpr_wm_datos_caracteristicas_end_informe " &
               "WHERE f_eliminar IS NULL AND id_end_informe = " & idInforme.ToString(CultureInfo.InvariantCulture) &
               " AND id_caracteristica IN (" & idsCaracteristica & ") GROUP BY id_caracteristica) mx " &
               "ON mx.id_max = d.id_datos_caracteristicas_end_informe"
    End Function

    ''' <summary>
    ''' Returns True when another non-deleted report of the same asunto, taken from
    ''' funciones._asunto, already uses the trimmed code; single quotes are doubled to keep the
    ''' literal intact. A null funciones, a blank code or idExcluir &lt;= 0 returns False, so no
    ''' check is made for a report that has no id yet.
    ''' </summary>
    Private Function ExisteOtroInformeConCod(funciones As Funciones, cod As String, idExcluir As Integer) As Boolean
        If funciones Is Nothing OrElse String.IsNullOrWhiteSpace(cod) OrElse idExcluir <= 0 Then Return False
        Dim codSql As String = cod.Trim().Replace("'", "''")
        Dim encontrado As String = funciones.Consulta_string(
            "SELECT id_end_informe FROM gstpr_wm_end_informes WHERE f_eliminar IS NULL AND id_asunto = " &
            funciones._asunto.ToString(CultureInfo.InvariantCulture) & " AND cod_end_informe = '" & codSql &
            "' AND id_end_informe <> " & idExcluir.ToString(CultureInfo.InvariantCulture), "id_end_informe")
        Return Not String.IsNullOrWhiteSpace(encontrado)
    End Function

    '----------------------------------------------------------------------------------------------------------------------------------
    'CARGA DE DATOS REALES DE UN INFORME EXISTENTE PARA SU EDICION
    Public Function CargarDatosInformeParaEdicion(funciones As Funciones, idInforme As Integer) As DatosInformeEdicion
        ' The result always carries idInforme, even when the guard or a missing table ends loading
        ' early; fields that are not found keep their defaults.
        Dim datos As New DatosInformeEdicion() With {.IdInforme = idInforme}
        If funciones Is Nothing OrElse idInforme <= 0 Then Return datos
        datos.CodInforme = CodInformePorId(funciones, idInforme)
        ' Only the laboratory and date characteristics are requested, joined with commas into the
        ' IN list.
        Dim idsCarac As String = String.Join(",", {CarInformeLaboratorio, CarInformeFecha}.Select(Function(x) x.ToString(CultureInfo.InvariantCulture)))
        Dim dt As DataTable = funciones.Consulta_datatable(SqlUltimasCaracteristicasInforme(idInforme, idsCarac))
        If dt Is Nothing Then Return datos
        For Each r As DataRow In dt.Rows
            ' Rows are dispatched by characteristic: the laboratory keeps both id_valor and its
            ' text, while the date is read from the text value only.
            Dim idCarac As Integer = Convert.ToInt32(r("id_caracteristica"), CultureInfo.InvariantCulture)
            Dim idValor As Integer = Convert.ToInt32(r("id_valor"), CultureInfo.InvariantCulture)
            Dim valor As String = If(IsDBNull(r("valor")), "", Convert.ToString(r("valor"), CultureInfo.InvariantCulture))
            Select Case idCarac
                Case CarInformeLaboratorio
                    datos.IdLaboratorio = idValor
                    datos.TxtLaboratorio = valor
                Case CarInformeFecha
                    Dim f As DateTime
                    ' The date is tried first in the strict yyyy-MM-dd form and then with a
                    ' general invariant-culture parse. If both fail, Fecha is left unchanged and
                    ' no error is raised.
                    If DateTime.TryParseExact(valor, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, f) Then
                        datos.Fecha = f
                    ElseIf DateTime.TryParse(valor, CultureInfo.InvariantCulture, DateTimeStyles.None, f) Then
                        datos.Fecha = f
                    End If
            End Select
        Next
        Return datos
    End Function

    '----------------------------------------------------------------------------------------------------------------------------------
    'ENSAYOS RECHAZADOS DE UN INFORME (para la lista de edicion)
    Public Function CargarEnsayosRechazadosInforme(funciones As Funciones, idInforme As Integer,
                                                   Optional idEnd As Integer = 0) As List(Of EnsayoRechazadoInforme)
        ' Returns an empty list on bad input or when the query returns no table, so callers can
        ' iterate the result without null checks.
        Dim lst As New List(Of EnsayoRechazadoInforme)
        If funciones Is Nothing OrElse idInforme <= 0 Then Return lst
        Dim filtroEnd As String = ""
        ' The default idEnd = 0 lists every END of the report; a positive value narrows the list
        ' to that one.
        If idEnd > 0 Then
            filtroEnd = " AND rq.id_end = " & idEnd.ToString(CultureInfo.InvariantCulture)
        End If
        ' One row per required test linked to this report, with MAX taking the highest linking row
        ' id as id_ri. Subqueries add the sector results joined with commas in sector order, the
        ' distinct reason descriptions joined with " / ", and the batch codes of linking rows that
        ' have a batch but no report yet. Only unreleased tests (liberado null or 0) with at least
        ' one linked sector whose resultado is 2 are kept. Results are sorted by isometric and
        ' union code, and text columns are converted to latin1.
        Dim sql As String =
            "SELECT rq.id_end_requerido, MAX(ri.id_end_requerido_r_i) AS id_ri, rq.id_union, rq.id_end, " &
               "CONVERT(en.cod_end USING latin1) AS cod_end, CONVERT(i.cod_isometrico USING latin1) AS cod_isometrico, " &
               "CONVERT(u.cod_union USING latin1) AS cod_union, " &
               "(SELECT GROUP_CONCAT(s.resultado ORDER BY s.id_end_sector) FROM gstpr_wm_end_sectores s " &
               " WHERE s.id_end_requerido = rq.id_end_requerido AND s.f_eliminar IS NULL) AS sectores, " &
               "(SELECT CONVERT(GROUP_CONCAT(DISTINCT m.descripcion SEPARATOR ' / ') USING latin1) " &
               " FROM gstpr_wm_end_requeridos_r_i x " &
               " INNER JOIN DodoM_motivos_rechazo m ON m.id_motivo_rechazo = x.id_motivo_rechazo " &
               " WHERE x.id_end_requerido = rq.id_end_requerido AND x.f_eliminar IS NULL) AS motivo, " &
               "(SELECT CONVERT(GROUP_CONCAT(DISTINCT rem.cod_end_remesa SEPARATOR ' / ') USING latin1) " &
               " FROM gstpr_wm_end_requeridos_r_i x " &
               " INNER JOIN gstpr_wm_end_remesas rem ON rem.id_end_remesa = x.id_end_remesa AND rem.f_eliminar IS NULL " &
               " WHERE x.id_end_requerido = rq.id_end_requerido AND x.f_eliminar IS NULL " &
               "   AND x.id_end_informe IS NULL AND x.id_end_remesa IS NOT NULL) AS remesa_reensayo " &
             "FROM gstpr_wm_end_requeridos_r_i ri " &
             "INNER JOIN gstpr_wm_end_requeridos rq ON rq.id_end_requerido = ri.id_end_requerido AND rq.f_eliminar IS NULL " &
             "INNER JOIN gstpr_wm_end en ON en.id_end = rq.id_end AND en.f_eliminar IS NULL " &
             "INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL " &
             "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL " &
             "WHERE ri.f_eliminar IS NULL AND ri.id_end_informe = " & idInforme.ToString(CultureInfo.InvariantCulture) &
               " AND IFNULL(rq.liberado, 0) = 0" & filtroEnd &
               " AND EXISTS (SELECT 1 FROM gstpr_wm_end_sectores s " &
               "   WHERE s.id_end_requerido = rq.id_end_requerido AND s.f_eliminar IS NULL " &
               "     AND s.id_end_requerido_r_i IS NOT NULL AND s.resultado = " & (2).ToString(CultureInfo.InvariantCulture) & ") " &
             "GROUP BY rq.id_end_requerido, rq.id_union, rq.id_end, en.cod_end, i.cod_isometrico, u.cod_union " &
             "ORDER BY i.cod_isometrico, u.cod_union"
        Dim dt As DataTable = funciones.Consulta_datatable(sql)
        If dt Is Nothing Then Return lst
        For Each r As DataRow In dt.Rows
            ' EnteroColumna and TextoColumna turn nulls or missing columns into 0 and "", so a
            ' sparse row still yields an entry.
            lst.Add(New EnsayoRechazadoInforme() With {
                .IdEndRequerido = EnteroColumna(r, "id_end_requerido"),
                .IdEndRequeridoRi = EnteroColumna(r, "id_ri"),
                .IdUnion = EnteroColumna(r, "id_union"),
                .IdEnd = EnteroColumna(r, "id_end"),
                .CodEnd = TextoColumna(r, "cod_end"),
                .CodIsometrico = TextoColumna(r, "cod_isometrico"),
                .CodUnion = TextoColumna(r, "cod_union"),
                .Sectores = TextoColumna(r, "sectores"),
                .Motivo = TextoColumna(r, "motivo"),
                .RemesaReensayo = TextoColumna(r, "remesa_reensayo")
            })
        Next
        Return lst
    End Function

    ''' <summary>
    ''' Applies the same filters as CargarEnsayosRechazadosInforme, grouped per END into id, code
    ''' and n. COUNT(*) counts linking rows, so a test linked to the report twice adds 2 to n. An
    ''' empty DataTable is returned both for bad input and for a Nothing result.
    ''' </summary>
    Public Function CargarEndsConRechazoInforme(funciones As Funciones, idInforme As Integer) As DataTable
        If funciones Is Nothing OrElse idInforme <= 0 Then Return New DataTable()
        Return If(funciones.Consulta_datatable(
            "SELECT rq.id_end AS id, CONVERT(en.cod_end USING latin1) AS cod, COUNT(*) AS n " &
            "FROM gstpr_wm_end_requeridos_r_i ri " &
            "INNER JOIN gstpr_wm_end_requeridos rq ON rq.id_end_requerido = ri.id_end_requerido AND rq.f_eliminar IS NULL " &
            "INNER JOIN gstpr_wm_end en ON en.id_end = rq.id_end AND en.f_eliminar IS NULL " &
            "WHERE ri.f_eliminar IS NULL AND ri.id_end_informe = " & idInforme.ToString(CultureInfo.InvariantCulture) &
            " AND IFNULL(rq.liberado, 0) = 0 " &
            "AND EXISTS (SELECT 1 FROM gstpr_wm_end_sectores s  " &
            " WHERE s.id_end_requerido = rq.id_end_requerido AND s.f_eliminar IS NULL    " &
            " AND s.id_end_requerido_r_i IS NOT NULL AND s.resultado = " & (2).ToString(CultureInfo.InvariantCulture) & ") " &
            "GROUP BY rq.id_end, en.cod_end ORDER BY en.cod_end"), New DataTable())
    End Function

    ''' <summary>
    ''' listaRequeridos is a comma-separated id list inserted into IN (...); a blank value returns
    ''' without querying. Each non-deleted linking row with a positive id_motivo_rechazo gets a
    ''' one-row table with the text "Null" for the reason, plus the current user and time in e_crear
    ''' and f_crear. That table goes to update_insert_select_tabla, keyed by the row's id. Any
    ''' exception ends the loop silently, leaving already processed rows as written.
    ''' </summary>
    Private Sub LimpiarMotivosRechazoRequeridos(funciones As Funciones, listaRequeridos As String)
        If String.IsNullOrWhiteSpace(listaRequeridos) Then Return
        Try
            Dim dt As DataTable = funciones.Consulta_datatable(
                "SELECT id_end_requerido_r_i FROM gstpr_wm_end_requeridos_r_i " &
                "WHERE f_eliminar IS NULL AND IFNULL(id_motivo_rechazo, 0) > 0 " &
                "AND id_end_requerido IN (" & listaRequeridos & ")")
            If dt Is Nothing Then Return
            For Each r As DataRow In dt.Rows
                Dim dts As New DataTable()
                dts.Columns.Add("id_motivo_rechazo")
                dts.Columns.Add("e_crear")
                dts.Columns.Add("f_crear")
                dts.Rows.Add("Null", funciones._auth_id, Now)
                funciones.update_insert_select_tabla(dts, "gstpr_wm_end_requeridos_r_i", "id_end_requerido_r_i",
                    Convert.ToInt32(r("id_end_requerido_r_i"), CultureInfo.InvariantCulture))
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Marks as deleted the linking rows that have a batch but no report for the given tests,
    ''' stamping f_eliminar with NOW() and e_eliminar with authId (quotes doubled). The count is
    ''' taken first with the same condition string, so no UPDATE runs when nothing matches or the
    ''' count cannot be parsed. The value returned is that earlier count.
    ''' </summary>
    Private Function AnularReensayosRequeridos(funciones As Funciones, authId As String, listaRequeridos As String) As Integer
        If String.IsNullOrWhiteSpace(listaRequeridos) Then Return 0
        Dim cond As String = "f_eliminar IS NULL AND id_end_informe IS NULL " &
                             "AND id_end_remesa IS NOT NULL AND id_end_requerido IN (" & listaRequeridos & ")"
        Dim n As Integer = 0
        Integer.TryParse(funciones.Consulta_string(
            "SELECT COUNT(*) AS n FROM gstpr_wm_end_requeridos_r_i WHERE " & cond, "n"),
            NumberStyles.Integer, CultureInfo.InvariantCulture, n)
        If n <= 0 Then Return 0
        funciones.ejecutar_update("UPDATE gstpr_wm_end_requeridos_r_i SET f_eliminar = NOW(), e_eliminar = '" &
            Replace(authId, "'", "''") & "' WHERE " & cond)
        Return n
    End Function

    ''' <summary>
    ''' Reads an integer column tolerantly: a null, a missing column or text that is not a plain
    ''' integer all give 0. For example, a stored 3.5 becomes "3.5", which NumberStyles.Integer
    ''' rejects, so the result is 0.
    ''' </summary>
    Private Function EnteroColumna(row As DataRow, columna As String) As Integer
        If row Is Nothing OrElse Not row.Table.Columns.Contains(columna) OrElse row.IsNull(columna) Then Return 0
        Dim v As Integer = 0
        Integer.TryParse(Convert.ToString(row(columna), CultureInfo.InvariantCulture),
            NumberStyles.Integer, CultureInfo.InvariantCulture, v)
        Return v
    End Function

    ''' <summary>
    ''' Reads text with the same tolerance: a null or missing column gives "", and other values are
    ''' trimmed.
    ''' </summary>
    Private Function TextoColumna(row As DataRow, columna As String) As String
        If row Is Nothing OrElse Not row.Table.Columns.Contains(columna) OrElse row.IsNull(columna) Then Return ""
        Return Convert.ToString(row(columna), CultureInfo.InvariantCulture).Trim()
    End Function

    Public Function CargarMotivosRechazoQa(idAsunto As Integer) As DataTable
        Return CargarMotivosRechazo(idAsunto, True, False)
    End Function

    '----------------------------------------------------------------------------------------------------------------------------------
    'INFORMES QA INTERNO Y PAR.
    Public Function ContarInformesInternosUnion(funciones As Funciones, idAsunto As Integer, idUnion As Integer, idEnd As Integer) As Integer
        ' Counts non-deleted internal QA reports for one union and END in the asunto. Any
        ' non-positive id, or a count that does not parse, gives 0.
        If funciones Is Nothing OrElse idAsunto <= 0 OrElse idUnion <= 0 OrElse idEnd <= 0 Then Return 0
        Dim n As Integer
        If Integer.TryParse(funciones.Consulta_string(
            "SELECT COUNT(*) AS n FROM DodoM_end_informe_interno WHERE f_eliminar IS NULL " &
            "AND id_asunto = " & idAsunto.ToString(CultureInfo.InvariantCulture) &
            " AND id_union = " & idUnion.ToString(CultureInfo.InvariantCulture) &
            " AND id_end = " & idEnd.ToString(CultureInfo.InvariantCulture), "n"),
            NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then Return n
        Return 0
    End Function

    Public Function CargarResumenQaInternoPorUniones(funciones As Funciones, idAsunto As Integer, idsUnion As IList(Of Integer)) As DataTable
        If funciones Is Nothing OrElse idAsunto <= 0 OrElse idsUnion Is Nothing OrElse idsUnion.Count = 0 Then
            Return New DataTable()
        End If
        ' Non-positive and repeated ids are dropped before building the IN list; for example {5,
        ' 0, 5, 7} becomes "5,7". A list with no valid ids returns an empty table without
        ' querying.
        Dim lista As List(Of Integer) = idsUnion.Where(Function(x) x > 0).Distinct().ToList()
        If lista.Count = 0 Then Return New DataTable()
        Dim idsUnionIn As String = String.Join(",", lista.Select(Function(x) x.ToString(CultureInfo.InvariantCulture)))
        ' One row per (union, END) pair: n_qa counts reports, and ultimo_cod is the greatest
        ' cod_informe_lab in string order. aviso_pendiente is 1 when some report has
        ' aviso_produccion = 1 and no non-deleted linking row for that union and END has a report
        ' yet. END is not filtered, so every END of each listed union appears.
        Return funciones.Consulta_datatable(
            "SELECT id_union, id_end, COUNT(*) AS n_qa, " &
            "MAX(cod_informe_lab) AS ultimo_cod, " &
            "MAX(CASE WHEN aviso_produccion = 1 AND NOT EXISTS (" &
            "  SELECT 1 FROM gstpr_wm_end_requeridos rq " &
            "  INNER JOIN gstpr_wm_end_requeridos_r_i ri ON ri.id_end_requerido = rq.id_end_requerido AND ri.f_eliminar IS NULL " &
            "  WHERE rq.f_eliminar IS NULL AND rq.id_union = eii.id_union AND rq.id_end = eii.id_end " &
            "  AND ri.id_end_informe IS NOT NULL) THEN 1 ELSE 0 END) AS aviso_pendiente " &
            "FROM DodoM_end_informe_interno eii " &
            "WHERE eii.f_eliminar IS NULL AND eii.id_asunto = " & idAsunto.ToString(CultureInfo.InvariantCulture) &
            " AND eii.id_union IN (" & idsUnionIn & ") GROUP BY id_union, id_end")
    End Function

    'Localiza el batch de produccion de la union. Si hay varios, devuelve el mas reciente.
    Private Function IdBatchUnionEnd(funciones As Funciones, idAsunto As Integer, idUnion As Integer, idEnd As Integer) As Integer
        ' With idEnd <= 0 the END condition is dropped, so the newest batch of the union across
        ' any END is returned, newest meaning the highest id_batch. An empty or non-numeric result
        ' gives 0.
        If funciones Is Nothing OrElse idAsunto <= 0 OrElse idUnion <= 0 Then Return 0
        Dim idAsuntoSql As String = idAsunto.ToString(CultureInfo.InvariantCulture)
        Dim idUnionSql As String = idUnion.ToString(CultureInfo.InvariantCulture)
        Dim idEndSql As String = idEnd.ToString(CultureInfo.InvariantCulture)
        Dim n As Integer
        If Integer.TryParse(funciones.Consulta_string(
            "SELECT bh.id_batch FROM DodoM_porcentaje_end_batch_union bu " &
            "INNER JOIN DodoM_porcentaje_end_batch bh ON bh.id_batch = bu.id_batch AND bh.f_eliminar IS NULL " &
            "WHERE bh.id_asunto = " & idAsuntoSql & " AND bu.id_union = " & idUnionSql &
            If(idEnd > 0, " AND bh.id_end = " & idEndSql, "") &
            " ORDER BY bh.id_batch DESC LIMIT 1", "id_batch"),
            NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then Return n
        Return 0
    End Function

    'Devuelve la remesa abierta del ensayo (rechazado o reensayo que aun no pasó por informe) o 0.
    Private Function IdRemesaAbiertaUnionEnd(funciones As Funciones, idUnion As Integer, idEnd As Integer) As Integer
        ' Takes the highest-id linking row of the union/END test that has a batch but no report
        ' and returns its batch id. Both ids must be positive.
        If funciones Is Nothing OrElse idUnion <= 0 OrElse idEnd <= 0 Then Return 0
        Dim idUnionSql As String = idUnion.ToString(CultureInfo.InvariantCulture)
        Dim idEndSql As String = idEnd.ToString(CultureInfo.InvariantCulture)
        Dim m As Integer
        If Integer.TryParse(funciones.Consulta_string(
            "SELECT ri.id_end_remesa FROM gstpr_wm_end_requeridos rq " &
            "INNER JOIN gstpr_wm_end_requeridos_r_i ri ON ri.id_end_requerido = rq.id_end_requerido AND ri.f_eliminar IS NULL " &
            "WHERE rq.f_eliminar IS NULL AND rq.id_union = " & idUnionSql & " AND rq.id_end = " & idEndSql &
            " AND ri.id_end_remesa IS NOT NULL AND ri.id_end_informe IS NULL " &
            "ORDER BY ri.id_end_requerido_r_i DESC LIMIT 1", "id_end_remesa"),
            NumberStyles.Integer, CultureInfo.InvariantCulture, m) Then Return m
        Return 0
    End Function

    Public Function SubirPdfInformeInterno(asunto As Integer, authId As String, idCliente As Integer, rutaPdf As String) As (idUpload As Integer, errMsg As String)
        ' The file is checked locally before the document manager is created, so a bad path
        ' returns a message without any upload. The result is a tuple: a positive upload id with
        ' "" on success, otherwise 0 with a message. A non-positive id from the upload counts as
        ' failure.
        If String.IsNullOrWhiteSpace(rutaPdf) OrElse Not IO.File.Exists(rutaPdf) Then
            Return (0, "Fichero PDF no válido.")
        End If
        Try
            Dim gd As New GestorDocumental(asunto.ToString(CultureInfo.InvariantCulture), authId,
                idCliente.ToString(CultureInfo.InvariantCulture), IdTipoFicheroInformeEnd.ToString(CultureInfo.InvariantCulture))
            Dim idUpload As Integer = gd.subir_documento_solo_uploads(rutaPdf)
            If idUpload <= 0 Then Return (0, "No se pudo subir el PDF al gestor documental.")
            Return (idUpload, "")
        Catch ex As Exception
            Return (0, ex.Message)
        End Try
    End Function

    Public Function AbrirPdfInformeInterno(asunto As Integer, authId As String, idCliente As Integer,
                                           funciones As Funciones, idUpload As Integer) As String
        ' Opening mirrors uploading: the storage route for the same file type is looked up and its
        ' path read from rutas. The file is downloaded by upload id into a fixed local folder and
        ' handed to the shell, which opens it with the associated program. Returns "" on success
        ' or a message.
        If idUpload <= 0 Then Return "Este registro QA no tiene PDF adjunto."
        Try
            Dim gd As New GestorDocumental(asunto.ToString(CultureInfo.InvariantCulture), authId,
                idCliente.ToString(CultureInfo.InvariantCulture), IdTipoFicheroInformeEnd.ToString(CultureInfo.InvariantCulture))
            ' If(..., 0) turns a Nothing lookup into 0, which the next check then reports as a
            ' missing route.
            Dim idRuta As Integer = Convert.ToInt32(If(funciones.consulta_id_gestordocumental(IdTipoFicheroInformeEnd)("id_ruta"), 0), CultureInfo.InvariantCulture)
            If idRuta <= 0 Then Return "No se pudo obtener la ruta del gestor documental."
            Dim ruta As String = funciones.Consulta_string("SELECT ruta FROM rutas WHERE id_ruta = " & idRuta.ToString(CultureInfo.InvariantCulture), "ruta")
            Dim rutaLocal As String = gd.DescargarArchivoDesdeSFTP(ruta, idUpload.ToString(CultureInfo.InvariantCulture), "C:\Gestor_Documental\Descargas\")
            ' A blank return or a path with no file means the download produced nothing to open.
            If String.IsNullOrWhiteSpace(rutaLocal) OrElse Not IO.File.Exists(rutaLocal) Then
                Return "El PDF no está disponible en el servidor."
            End If
            Process.Start(New ProcessStartInfo() With {.FileName = rutaLocal, .UseShellExecute = True})
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Builds a key for a union/END pair: union 12 and END 3 give "12|3". The separator keeps pairs
    ''' such as 1/23 and 12/3 from both becoming "123".
    ''' </summary>
    Private Function ClaveParUnionEndInformeInterno(idUnion As Integer, idEnd As Integer) As String
        Return idUnion.ToString(CultureInfo.InvariantCulture) & "|" & idEnd.ToString(CultureInfo.InvariantCulture)
    End Function

End Module
