' Builds the dataset of welds to send to the client, writes datasets into a copy of an embedded
' Excel template, and keeps the client-control buttons and summary panel in step.
' EjecutarComparacionEnvioCliente opens a long-query connection, resolves the import control table
' names and runs a stored procedure, copying every result set into a list. If the procedure fails
' with a duplicate primary-key error, it calls EjecutarComparacionEnvioClienteDeduplicada on the
' same open connection. That fallback rebuilds the reference set of welds in a session temporary
' table and runs two queries itself. ActualizarDescripcionFicheroRefCliente resolves the typed
' reference id and then redraws the summary through ActualizarResumenCliente.
Imports MySqlConnector
Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Class LorneRel_ResumenImportacionForm
    Inherits Form

    ''' <summary>
    ''' Declared WithEvents so Handles clauses elsewhere can bind their clicks; all four are
    ''' switched together with the other controls in DeshabilitarBotonesControlCliente.
    ''' </summary>
    Private WithEvents btnClienteGenerarSolicitudSpools As Button
    Private WithEvents btnClienteRellenarErectionProgress As Button
    Private WithEvents btnClienteGenerarSolicitudBridadas As Button
    Private WithEvents btnClienteRellenarFlangeJoint As Button

    ''' <summary>
    ''' Copies the embedded template to a uniquely named temporary file, fills the first worksheet
    ''' from row 9 down, saves it under nombreFichero and returns the full destination path. Rows 1
    ''' to 8 of the template are left as they are. Example: dataset row 0, column 0 lands in A9; row
    ''' 2, column 3 lands in D11. A null dataset or a blank name throws before any file is touched.
    ''' </summary>
    Private Function GuardarDatasetClienteEnExcel(ByVal dataset As DataTable, ByVal nombreFichero As String) As String

        If dataset Is Nothing Then
            Throw New ArgumentNullException(NameOf(dataset))
        End If

        If String.IsNullOrWhiteSpace(nombreFichero) Then
            Throw New ArgumentException("Nombre de fichero no indicado.", NameOf(nombreFichero))
        End If

        ' The template must exist as a non-empty byte array; otherwise the method throws before
        ' anything is written to disk.
        Dim resourceBytes As Byte() = TryCast(My.Resources.ResourceManager.GetObject("Import_Weld_Progress_LorneRel"), Byte())
        If resourceBytes Is Nothing OrElse resourceBytes.Length = 0 Then
            Throw New InvalidOperationException("No se encontró el recurso interno 'Import_Weld_Progress_LorneRel'.")
        End If

        Dim carpeta As String = "C:\Solvirel_dodom\importacion_cliente\Import_Weld Progress"
        ' CreateDirectory does nothing if the folder already exists, so repeated calls are
        ' harmless.
        System.IO.Directory.CreateDirectory(carpeta)

        Dim rutaDestino As String = System.IO.Path.Combine(carpeta, nombreFichero)
        ' The "N" GUID format gives 32 hex digits without dashes, so each call gets its own temp
        ' file and the template is never edited in place.
        Dim rutaTemp As String = System.IO.Path.Combine(carpeta, "__tmp_" & Guid.NewGuid().ToString("N") & ".xlsx")
        System.IO.File.WriteAllBytes(rutaTemp, resourceBytes)

        Dim excelApp As Excel.Application = Nothing
        Dim wb As Excel.Workbook = Nothing
        Dim ws As Excel.Worksheet = Nothing

        Try
            excelApp = New Excel.Application()
            ' With alerts off, Excel shows no prompts, so SaveAs overwrites an existing file of
            ' the same name instead of asking.
            excelApp.DisplayAlerts = False
            wb = excelApp.Workbooks.Open(rutaTemp)
            ws = CType(wb.Worksheets(1), Excel.Worksheet)

            For i As Integer = 0 To dataset.Rows.Count - 1
                For j As Integer = 0 To dataset.Columns.Count - 1
                    Dim value As Object = dataset.Rows(i)(j)
                    ' DBNull is written as an empty cell; other values are converted with the
                    ' invariant culture, so 3.5 is written as "3.5" whatever the machine locale
                    ' is. Each cell is a separate COM call, so time grows with rows × columns.
                    ws.Cells(9 + i, j + 1) = If(value Is DBNull.Value, "", Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
                Next
            Next

            ' xlWorkbookNormal picks the format, not the extension of nombreFichero.
            wb.SaveAs(rutaDestino, Excel.XlFileFormat.xlWorkbookNormal)

        Finally
            ' Closing without saving discards changes to the temp copy; this happens before Quit
            ' so the application can shut down without pending workbooks.
            If wb IsNot Nothing Then
                wb.Close(False)
            End If
            If excelApp IsNot Nothing Then
                excelApp.Quit()
            End If
            ' COM references are released after Quit, worksheet first and application last, so the
            ' Excel process is not held open by this code's references.
            LiberarComObject(ws)
            LiberarComObject(wb)
            LiberarComObject(excelApp)

            ' A failed delete of the temp file is swallowed so it cannot replace an exception
            ' already thrown or block the return of the path.
            Try
                If System.IO.File.Exists(rutaTemp) Then
                    System.IO.File.Delete(rutaTemp)
                End If
            Catch
            End Try
        End Try

        Return rutaDestino

    End Function

    ''' <summary>
    ''' Ignores Nothing and non-COM objects and swallows release errors, so one failed release in a
    ''' Finally block does not stop the others.
    ''' </summary>
    Private Shared Sub LiberarComObject(ByVal obj As Object)
        Try
            If obj IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(obj) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(obj)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing without an import context; otherwise opens the dialog modally for the current
    ''' asunto and user and disposes it on close.
    ''' </summary>
    Private Sub btnClienteNoHomologadas_Click(sender As Object, e As EventArgs) Handles btnClienteNoHomologadas.Click
        If _imp Is Nothing Then
            Return
        End If

        Using frmNoHom As New LorneRel_NoHomologadasForm(_imp._asunto, _imp._auth_id)
            frmNoHom.ShowDialog(Me)
        End Using
    End Sub

    Private Sub btnClienteColadasVigencia_Click(sender As Object, e As EventArgs) Handles btnClienteColadasVigencia.Click
        If _imp Is Nothing Then Return
        Using frm As New MaterialAporteColadaVigenciaForm(_imp._asunto, _imp._auth_id)
            frm.ShowDialog(Me)
        End Using
    End Sub


    ''' <summary>
    ''' Despite its name, True enables and False disables each control; every control is
    ''' null-checked so this can run before all of them exist. The capture-date picker is enabled
    ''' only when habilitar is True and the backdated-production box exists and is checked.
    ''' </summary>
    Private Sub DeshabilitarBotonesControlCliente(ByVal habilitar As Boolean)
        If txtIdFicheroRefCliente IsNot Nothing Then txtIdFicheroRefCliente.Enabled = habilitar
        If dtpFechaProduccionCliente IsNot Nothing Then dtpFechaProduccionCliente.Enabled = habilitar
        If chkProduccionAtrasada IsNot Nothing Then chkProduccionAtrasada.Enabled = habilitar
        If dtpFechaCapturaProduccion IsNot Nothing Then
            dtpFechaCapturaProduccion.Enabled = habilitar AndAlso chkProduccionAtrasada IsNot Nothing AndAlso chkProduccionAtrasada.Checked
        End If
        If chkIncluirSinWdump IsNot Nothing Then chkIncluirSinWdump.Enabled = habilitar
        If btnSeleccionarFicheroRefCliente IsNot Nothing Then btnSeleccionarFicheroRefCliente.Enabled = habilitar
        If btnClienteBaseline IsNot Nothing Then btnClienteBaseline.Enabled = habilitar
        If btnClienteAplicarRechazadas IsNot Nothing Then btnClienteAplicarRechazadas.Enabled = habilitar
        If btnClienteCompararEnvio IsNot Nothing Then btnClienteCompararEnvio.Enabled = habilitar
        If btnClienteGenerarProduccionFecha IsNot Nothing Then btnClienteGenerarProduccionFecha.Enabled = habilitar
        If btnClienteGenerarSolicitudBridadas IsNot Nothing Then btnClienteGenerarSolicitudBridadas.Enabled = habilitar
        If btnClienteRellenarFlangeJoint IsNot Nothing Then btnClienteRellenarFlangeJoint.Enabled = habilitar
        If btnClienteGenerarSolicitudSpools IsNot Nothing Then btnClienteGenerarSolicitudSpools.Enabled = habilitar
        If btnClienteRellenarErectionProgress IsNot Nothing Then btnClienteRellenarErectionProgress.Enabled = habilitar
        If btnClienteGenerarReenvioHomologadas IsNot Nothing Then btnClienteGenerarReenvioHomologadas.Enabled = habilitar
        If btnClienteNoHomologadas IsNot Nothing Then btnClienteNoHomologadas.Enabled = habilitar
        If btnClienteColadasVigencia IsNot Nothing Then btnClienteColadasVigencia.Enabled = habilitar
        If btnClienteChecklistSemaforo IsNot Nothing Then btnClienteChecklistSemaforo.Enabled = habilitar
        If btnClienteEstadoColaSubida IsNot Nothing Then btnClienteEstadoColaSubida.Enabled = habilitar
    End Sub

    Private Function ObtenerRutaScriptDb(ByVal nombreScript As String) As String
        Return System.IO.Path.Combine(ResolverDirectorioProyectoParaSalidaSql(), "db", nombreScript)
    End Function

    ''' <summary>
    ''' Returns a positive id, or 0 for a missing control, blank text, non-numeric text, zero or a
    ''' negative value. Example: "  42 " gives 42, "-5" gives 0, "abc" gives 0.
    ''' </summary>
    Private Function ObtenerIdFicheroRefCliente() As Long
        If txtIdFicheroRefCliente Is Nothing Then
            Return 0
        End If

        Dim texto As String = If(txtIdFicheroRefCliente.Text, "").Trim()
        If texto.Length = 0 Then
            Return 0
        End If

        Dim idFichero As Long = 0
        If Long.TryParse(texto, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, idFichero) AndAlso idFichero > 0 Then
            Return idFichero
        End If

        Return 0
    End Function


    ''' <summary>
    ''' Shows the file name and date of the chosen reference file by looking up the first row
    ''' returned by CargarFicherosReferenciaRecientes for that id.
    ''' </summary>
    Private Sub ActualizarDescripcionFicheroRefCliente()
        If lblFicheroRefSeleccionado Is Nothing Then Return

        Dim idFichero As Long = ObtenerIdFicheroRefCliente()
        If idFichero <= 0 Then
            lblFicheroRefSeleccionado.Text = "Fichero seleccionado: (id no válido)"
            ' This early return, like the one for a missing label, skips the summary refresh at
            ' the end.
            Return
        End If

        Try
            Dim dt As DataTable = CargarFicherosReferenciaRecientes(idFichero)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Dim fila As DataRow = dt.Rows(0)
                Dim nombreFichero As String = If(fila.IsNull("fichero"), "", Convert.ToString(fila("fichero"), Globalization.CultureInfo.InvariantCulture))
                Dim fecha As String = ""

                Dim fechaValor As DateTime
                ' The date is parsed from its invariant string form; if parsing fails, the label
                ' shows only the file name without the " · date" part.
                If Not fila.IsNull("fecha") AndAlso DateTime.TryParse(Convert.ToString(fila("fecha"), Globalization.CultureInfo.InvariantCulture), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, fechaValor) Then
                    fecha = fechaValor.ToString("yyyy-MM-dd HH:mm", Globalization.CultureInfo.InvariantCulture)
                End If

                lblFicheroRefSeleccionado.Text = "Fichero seleccionado: " & nombreFichero & If(String.IsNullOrWhiteSpace(fecha), "", " · " & fecha)
            Else
                lblFicheroRefSeleccionado.Text = "Fichero seleccionado: (id " & idFichero.ToString(Globalization.CultureInfo.InvariantCulture) & " no encontrado)"
            End If
        Catch
            lblFicheroRefSeleccionado.Text = "Fichero seleccionado: (no se pudo resolver detalle)"
        End Try
        ActualizarResumenCliente()
    End Sub

    ''' <summary>
    ''' Rebuilds the whole summary text on each call; the "Última acción" block is added only when
    ''' ultimaAccion is not blank.
    ''' </summary>
    Private Sub ActualizarResumenCliente(Optional ByVal ultimaAccion As String = "")
        If txtResumenCliente Is Nothing Then Return

        Dim sb As New Text.StringBuilder()
        sb.AppendLine("Proceso envío cliente (PRE)")
        sb.AppendLine("Asunto: " & If(_imp Is Nothing, "", _imp._asunto.ToString(Globalization.CultureInfo.InvariantCulture)))

        Dim idRef As Long = ObtenerIdFicheroRefCliente()
        sb.AppendLine("id_fichero_ref: " & If(idRef > 0, idRef.ToString(Globalization.CultureInfo.InvariantCulture), "(no seleccionado)"))
        If Not String.IsNullOrWhiteSpace(lblFicheroRefSeleccionado?.Text) Then
            sb.AppendLine(lblFicheroRefSeleccionado.Text)
        End If

        sb.AppendLine()
        sb.AppendLine("Acciones disponibles:")
        sb.AppendLine("1) Auditar diferencias BD ↔ fichero referencia.")
        sb.AppendLine("2) Resolver conflictos temporales por campo (gana fichero/BD).")
        sb.AppendLine("3) Comparar dataset a enviar al cliente.")
        sb.AppendLine("4) Ejecutar baseline/rechazadas/checklist.")
        sb.AppendLine("5) Gestionar no homologadas y marcar resueltas.")
        sb.AppendLine("6) Generar fichero de producción por fecha (ddMMyyyy-Import_Weld Progress.xls).")
        sb.AppendLine("7) Spools Erection Progress: fichero 1 solicitud + fichero 2 relleno + reconciliación.")
        sb.AppendLine("8) Generar reenvío homologadas (PENDIENTE_REENVIO → Excel).")

        If Not String.IsNullOrWhiteSpace(ultimaAccion) Then
            sb.AppendLine()
            sb.AppendLine("Última acción: " & ultimaAccion)
        End If

        txtResumenCliente.Text = sb.ToString()
    End Sub

    ''' <summary>
    ''' Returns the DataTables produced by the stored procedure, or the two tables of the fallback
    ''' when a duplicate primary key aborts it. The connection is always closed at the end, even
    ''' after the fallback.
    ''' </summary>
    Private Function EjecutarComparacionEnvioCliente(ByVal idFicheroRef As Long) As List(Of DataTable)
        Dim resultado As New List(Of DataTable)

        Dim cnx As New Conexion(Nothing)
        Try
            AbrirConexionConsultaLarga(cnx)

            Dim tablaCsv As String = ""
            Dim tablaIds As String = ""
            ' Both table names must resolve and be non-blank; they are passed to the procedure or
            ' the fallback as table names.
            If Not _imp.ObtenerNombresTablasControlImportacion(tablaCsv, tablaIds, Nothing) OrElse String.IsNullOrWhiteSpace(tablaCsv) OrElse String.IsNullOrWhiteSpace(tablaIds) Then
                Throw New InvalidOperationException("No se pudo resolver las tablas de control de importación.")
            End If

            ' The import date uses yyyyMMdd for the client source path, while the output file name
            ' starts with ddMMyyyy, so the two paths show today in different digit orders.
            Dim fechaImportacion As String = Date.Today.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
            Dim nombreFichero As String = Date.Today.ToString("ddMMyyyy", Globalization.CultureInfo.InvariantCulture) & "-nuevas uniones_Import_Weld Progress.xls"
            Dim rutaDestinoDataset As String = "C:\Solvirel_dodom\importacion_cliente\Import_Weld Progress\" & nombreFichero
            Dim rutaFicheroImportacionCliente As String = "C:\Solvirel_dodom\importacion_cliente\ImportFile\ImportFile - " & fechaImportacion & ".xls"
            ' When there is no authenticated id, the record is created as "sistema".
            Dim idEmpleadoCrea As String = If(_imp._auth_id, "sistema")

            ' Fecha corte: desde hoy hasta el último segundo del día.
            Dim fCorteDesde As Date = Date.Today
            ' The upper cut-off is 23:59:59 today, so the window covers the whole current day to
            ' the second.
            Dim fCorteHasta As Date = Date.Today.AddDays(1).AddSeconds(-1)

            Try
                Using cmd As New MySqlCommand("sp_cliente_uniones_generar_dataset_envio", cnx.conexion)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = 240
                    cmd.Parameters.AddWithValue("p_id_asunto", _imp._asunto)
                    cmd.Parameters.AddWithValue("p_modo_comparacion", "ULTIMO_DESCARGADO")
                    cmd.Parameters.AddWithValue("p_id_fichero_ref", idFicheroRef)
                    cmd.Parameters.AddWithValue("p_tabla_ids", tablaIds)
                    cmd.Parameters.AddWithValue("p_tabla_csv", tablaCsv)
                    cmd.Parameters.AddWithValue("p_f_corte_desde", fCorteDesde)
                    cmd.Parameters.AddWithValue("p_f_corte_hasta", fCorteHasta)
                    ' Fixed at 1, so work recorded on other days is passed as included on every
                    ' call.
                    cmd.Parameters.AddWithValue("p_incluye_trabajos_otros_dias", 1)
                    cmd.Parameters.AddWithValue("p_nombre_fichero", nombreFichero)
                    cmd.Parameters.AddWithValue("p_ruta_fichero", rutaDestinoDataset)
                    cmd.Parameters.AddWithValue("p_fichero_fuente_cliente", rutaFicheroImportacionCliente)
                    cmd.Parameters.AddWithValue("p_e_crear", idEmpleadoCrea)

                    Dim dsResultado As New DataSet()
                    Using da As New MySqlDataAdapter(cmd)
                        ' Fill creates one DataTable per result set the procedure returns; each is
                        ' copied into the result list.
                        da.Fill(dsResultado)
                    End Using

                    For Each tabla As DataTable In dsResultado.Tables
                        resultado.Add(tabla.Copy())
                    Next
                End Using
            Catch ex As MySqlException When EsErrorDuplicadoPrimary(ex)
                ' Reejecutamos comparación con dedupe previo en SQL para evitar ER_DUP_ENTRY.
                resultado = EjecutarComparacionEnvioClienteDeduplicada(cnx, _imp._asunto, idFicheroRef, tablaIds, tablaCsv)
            End Try
        Finally
            ' The fallback runs before this point because it needs the same session: its temporary
            ' table only exists on this connection.
            CerrarConexionConsultaLarga(cnx)
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' True only for MySQL error 1062 (duplicate entry) whose message mentions PRIMARY; duplicates
    ''' on other unique keys are not caught and propagate.
    ''' </summary>
    Private Shared Function EsErrorDuplicadoPrimary(ByVal ex As MySqlException) As Boolean
        If ex Is Nothing Then Return False
        Return ex.Number = 1062 AndAlso ex.Message.IndexOf("PRIMARY", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Rebuilds the set of welds already in the reference file, then returns a count of welded
    ''' unions not in that set (index 0) and the client report for them (index 1).
    ''' </summary>
    Private Shared Function EjecutarComparacionEnvioClienteDeduplicada(ByVal cnx As Conexion, ByVal idAsunto As Integer, ByVal idFicheroRef As Long, ByVal tablaIds As String, ByVal tablaCsv As String) As List(Of DataTable)
        Dim resultado As New List(Of DataTable)

        ' Dropping first lets the method run more than once on the same session and start with an
        ' empty table.
        Using cmdDrop As New MySqlCommand("DROP TEMPORARY TABLE IF EXISTS tmp_uniones_fichero_ref;", cnx.conexion)
            cmdDrop.ExecuteNonQuery()
        End Using

        ' id_union is the primary key; the insert below uses DISTINCT so the same union found
        ' through several CSV rows is added only once.
        Using cmdCreate As New MySqlCommand("CREATE TEMPORARY TABLE tmp_uniones_fichero_ref (id_union INT UNSIGNED NOT NULL, PRIMARY KEY (id_union)) ENGINE=InnoDB;", cnx.conexion)
            cmdCreate.ExecuteNonQuery()
        End Using

        Dim idsOk As Integer = 0
        Dim csvOk As Integer = 0
        ' Checks that both control tables exist in the current schema; each count is 1 when found
        ' and 0 when missing.
        Using cmdExists As New MySqlCommand("SELECT  (SELECT COUNT(*) FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @ids) AS ids_ok,  (SELECT COUNT(*) FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @csv) AS csv_ok;", cnx.conexion)
            cmdExists.Parameters.AddWithValue("@ids", tablaIds)
            cmdExists.Parameters.AddWithValue("@csv", tablaCsv)
            Using rd As MySqlDataReader = cmdExists.ExecuteReader()
                If rd.Read() Then
                    idsOk = Convert.ToInt32(rd("ids_ok"), Globalization.CultureInfo.InvariantCulture)
                    csvOk = Convert.ToInt32(rd("csv_ok"), Globalization.CultureInfo.InvariantCulture)
                End If
            End Using
        End Using

        ' If either table is missing, the temp table stays empty, so the anti-joins below exclude
        ' nothing and every welded union of the asunto is counted and reported.
        If idsOk = 1 AndAlso csvOk = 1 Then
            ' Table names cannot be bound as parameters, so they are inlined between backticks
            ' with any backtick doubled; the file id is still a parameter.
            Dim sqlInsertRef As String =
                "INSERT INTO tmp_uniones_fichero_ref (id_union) " &
                "SELECT DISTINCT d.id_union " &
                "FROM `" & tablaIds.Replace("`", "``") & "` d " &
                "INNER JOIN `" & tablaCsv.Replace("`", "``") & "` c ON c.id_desglose_csv = d.id_desglose_csv " &
                "WHERE c.id_fichero = @id_fichero_ref AND d.id_union IS NOT NULL;"
            Using cmdInsertRef As New MySqlCommand(sqlInsertRef, cnx.conexion)
                cmdInsertRef.Parameters.AddWithValue("@id_fichero_ref", idFicheroRef)
                cmdInsertRef.ExecuteNonQuery()
            End Using
        End If

        ' Counts non-deleted, non-cancelled unions of the asunto with no row in the reference set
        ' and at least one non-deleted production row with a weld date. The constant column marks
        ' that the fallback path produced the result.
        Dim sqlEnviadas As String =
            "SELECT  'FALLBACK_DEDUPLICADO' AS modo_ejecucion,  COUNT(*) AS total_enviadas " &
            "FROM gstpr_wm_uniones u " &
            "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL " &
            "LEFT JOIN tmp_uniones_fichero_ref fr ON fr.id_union = u.id_union " &
            "LEFT JOIN (   SELECT p.id_union, MAX(p.fecha_soldado) AS fecha_soldado    FROM gstpr_wm_datos_produccion_union p    WHERE p.f_eliminar IS NULL    GROUP BY p.id_union) pmax ON pmax.id_union = u.id_union " &
            "WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL   AND i.id_asunto = @id_asunto   AND fr.id_union IS NULL   AND pmax.fecha_soldado IS NOT NULL;"

        ' One row per union with the same filters as the count. Production and characteristics are
        ' grouped with MAX per union so the joins cannot multiply rows. Dates use dd-Mon-yyyy or
        ' 'NA', thickness uses a comma decimal, and the spool falls back to the tramo even if it
        ' is deleted. WELDING PROCESS comes from the WPS text: containing both GTAW and SMAW gives
        ' "GTAW-SMAW", one of them gives that name, neither gives blank.
        Dim sqlReporte As String =
            "SELECT  i.cod_isometrico AS `ISO Number`,  IFNULL(COALESCE(t.cod_tramo, t_ref.cod_tramo), '') AS `Spool No.`,  u.cod_union AS `Weld No.`,  '' AS `Rev No.`,  '' AS `Weld Cat`,  IFNULL(tu.tipo_union, '') AS `Weld Type`,  IFNULL(CAST(dia.diametro_pulgadas AS CHAR), IFNULL(CAST(gu.diametro AS CHAR), '')) AS `Dia inch`,  IFNULL(REPLACE(CAST(s.grosor_mm AS CHAR), '.', ','), '') AS `Thickness`,  IFNULL(mat.material, '') AS `Material Type`,  IFNULL(DATE_FORMAT(p.fecha_armado, '%d-%b-%Y'), 'NA') AS `Cutting Date`,  IFNULL(DATE_FORMAT(p.fecha_armado, '%d-%b-%Y'), 'NA') AS `Beveling Date`,  IFNULL(DATE_FORMAT(p.fecha_punteado, '%d-%b-%Y'), 'NA') AS `Fitup Date`,  'NA' AS `Preheat Date`,  IFNULL(DATE_FORMAT(p.fecha_soldado, '%d-%b-%Y'), 'NA') AS `Weld Date`,  '' AS `DWIR No.`,  'SELRIRA' AS `Sub-Contractor`,  '' AS `Rework Code`,  '1' AS `Weldpoint No.`,  IFNULL(w.procedimiento, '') AS `WPS No.`,  IFNULL(CAST(emp.cod_soldador_Portugal AS CHAR), IFNULL(CAST(p.soldador1 AS CHAR), '')) AS `Welder`,  '0-360' AS `Weld Direction`,  '100' AS `Root`,  '0' AS `Heat`,  '0' AS `Fill`,  '100' AS `Cap`,  '' AS `FILLER MTL TRACE1`,  '' AS `FILLER MTL TRACE2`,  CASE    WHEN UPPER(IFNULL(w.procedimiento, '')) LIKE '%GTAW%' AND UPPER(IFNULL(w.procedimiento, '')) LIKE '%SMAW%' THEN 'GTAW-SMAW'    WHEN UPPER(IFNULL(w.procedimiento, '')) LIKE '%GTAW%' THEN 'GTAW'    WHEN UPPER(IFNULL(w.procedimiento, '')) LIKE '%SMAW%' THEN 'SMAW'    ELSE ''  END AS `WELDING PROCESS`,  '' AS `FILLER MTL TRACE3`,  '' AS `Error` " &
            "FROM gstpr_wm_uniones u " &
            "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL " &
            "LEFT JOIN gstpr_wm_tramos t ON t.id_tramo = u.id_tramo AND t.f_eliminar IS NULL " &
            "LEFT JOIN gstpr_wm_tramos t_ref ON t_ref.id_tramo = u.id_tramo " &
            "LEFT JOIN (   SELECT g.id_union, MAX(g.tipo_union) AS tipo_union, MAX(g.diametro) AS diametro, MAX(g.material) AS material, MAX(g.`schedule`) AS `schedule`    FROM gstpr_wm_datos_caracteristicas_union_generales g    WHERE g.f_eliminar IS NULL    GROUP BY g.id_union) gu ON gu.id_union = u.id_union " &
            "LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = gu.tipo_union " &
            "LEFT JOIN gstpr_iso_diametros dia ON dia.id_diametro = gu.diametro " &
            "LEFT JOIN gstpr_iso_material mat ON mat.id_material = gu.material " &
            "LEFT JOIN gstpr_iso_schedule s ON s.id_schedule = gu.`schedule` AND s.f_eliminar IS NULL " &
            "LEFT JOIN (   SELECT px.id_union, MAX(px.fecha_armado) AS fecha_armado,           MAX(px.fecha_punteado) AS fecha_punteado, MAX(px.fecha_soldado) AS fecha_soldado,           MAX(px.soldador1) AS soldador1, MAX(px.wps) AS wps    FROM gstpr_wm_datos_produccion_union px    WHERE px.f_eliminar IS NULL    GROUP BY px.id_union) p ON p.id_union = u.id_union " &
            "LEFT JOIN gstpr_calidad_wps w ON w.id_wps = p.wps AND w.f_eliminar IS NULL " &
            "LEFT JOIN empleados emp ON emp.cod_empleado = p.soldador1 " &
            "LEFT JOIN tmp_uniones_fichero_ref fr ON fr.id_union = u.id_union " &
            "WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL   AND i.id_asunto = @id_asunto   AND fr.id_union IS NULL   AND p.fecha_soldado IS NOT NULL " &
            "ORDER BY i.cod_isometrico, u.cod_union;"

        ' The count table is added first and the report second, so callers get them in that order.
        Using cmdEnviadas As New MySqlCommand(sqlEnviadas, cnx.conexion)
            cmdEnviadas.Parameters.AddWithValue("@id_asunto", idAsunto)
            Dim dtEnviadas As New DataTable()
            Using daEnviadas As New MySqlDataAdapter(cmdEnviadas)
                daEnviadas.Fill(dtEnviadas)
            End Using
            resultado.Add(dtEnviadas)
        End Using

        Using cmdReporte As New MySqlCommand(sqlReporte, cnx.conexion)
            cmdReporte.Parameters.AddWithValue("@id_asunto", idAsunto)
            Dim dtReporte As New DataTable()
            Using da As New MySqlDataAdapter(cmdReporte)
                da.Fill(dtReporte)
            End Using
            resultado.Add(dtReporte)
        End Using

        Return resultado
    End Function


End Class
