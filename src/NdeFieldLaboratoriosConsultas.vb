' Reads the lab-batch NDE data that the lab pending-reports screen shows, at three levels: a lab ×
' technique pivot, the batches of one lab, and the tests of one batch. All three levels run the
' same SQL from SqlEnsayosEnRemesa, one row per live batch-to-required-test link, or an equivalent
' inline join. The first two levels filter that SQL by the cut-off date bound to @hasta.
' CargarDeudaPivote keeps only the pending rows and builds a DataTable in .NET with one double
' column per technique token. The other two levels aggregate or list in SQL. Every query goes
' through Ejecutar, which opens and closes its own connection per call.
Imports System.Globalization
Imports MySqlConnector

''' <summary>
''' «Informes pendientes de los laboratorios» (NdeFieldLaboratoriosForm): las uniones que están
''' en una remesa de laboratorio y cuyo ensayo aún no tiene informe, por laboratorio y técnica,
''' con sus remesas y sus uniones.
'''
''' Un ensayo está pendiente cuando su enlace remesa/informe (gstpr_wm_end_requeridos_r_i) no
''' tiene informe vivo o, con corte «Hasta», cuando el informe es posterior al corte. Con corte
''' solo cuentan las remesas de fecha no posterior a él. La fecha y el laboratorio de la remesa
''' y la fecha del informe son sus características (las mismas que NdeFieldHistoricoConsultas).
''' </summary>
Public NotInheritable Class NdeFieldLaboratoriosConsultas

    ''' <summary>
    ''' Command timeout in seconds, applied to every query run by Ejecutar.
    ''' </summary>
    Private Const TimeoutSeg As Integer = 600

    ''' <summary>
    ''' Private constructor; the class is only used through its Shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Una técnica (columna doble) de la pivote.</summary>
    Public NotInheritable Class EnsayoPivote
        ''' <summary>Código de la columna: el del END o PAUT / PAUT-ATT / PAUT-DTT.</summary>
        Public Property Cod As String = ""
        ''' <summary>
        ''' Taken from the first row that created this token.
        ''' </summary>
        Public Property IdEnd As Integer
        ''' <summary>Rx o PAUT para los END radiográficos; vacío para el resto.</summary>
        Public Property Tecnica As String = ""
        ''' <summary>
        ''' Names of the two DataTable columns for this technique: the SafeCodEndCol prefix plus the
        ''' lab-pending suffixes.
        ''' </summary>
        Public Property ColRemesas As String = ""
        Public Property ColUniones As String = ""
        ''' <summary>
        ''' Priority from OrdenPrioridadDeudaPivote; only used to break ties after the canonical
        ''' code order.
        ''' </summary>
        Friend Property Orden As Integer
    End Class

    ''' <summary>Pivote laboratorio × técnica; la última fila (id_laboratorio = -1) son los totales.</summary>
    Public NotInheritable Class DeudaPivote
        Public Property Datos As DataTable
        Public Property Ensayos As New List(Of EnsayoPivote)
    End Class

    ''' <summary>«Taller»/«T» → T, «Campo»/«C» → C, cualquier otro → todo.</summary>
    Private Shared Function AmbitoDe(ByVal ambito As String) As String
        ' Nothing becomes an empty string and the text is upper-cased, so "taller", " Taller " and
        ' the taller code all map to taller; an unrecognised value means both scopes.
        Select Case If(ambito, "").Trim().ToUpperInvariant()
            Case "TALLER", NdeFieldConsultas.AmbitoTaller : Return NdeFieldConsultas.AmbitoTaller
            Case "CAMPO", NdeFieldConsultas.AmbitoCampo : Return NdeFieldConsultas.AmbitoCampo
            Case Else : Return NdeFieldConsultas.AmbitoTodos
        End Select
    End Function

    ''' <summary>
    ''' Un ensayo por fila: cada enlace vivo remesa de laboratorio → requerido del asunto, con el
    ''' laboratorio, el END, la técnica, la fecha de la remesa, el informe (si lo hay) y la marca
    ''' «pendiente». Parámetros: @a (asunto) y @hasta (fecha de corte o NULL).
    ''' </summary>
    Private Shared Function SqlEnsayosEnRemesa(ByVal idAsunto As Integer, ByVal ambito As String) As String
        ' Batch date: the batch-date characteristic, or the day the batch was created when that
        ' characteristic is absent (see COALESCE below).
        Dim fRemesa As String = NdeFieldHistoricoConsultas.SqlFechaCaracteristica("gstpr_wm_datos_caracteristicas_end_remesa",
            "id_end_remesa", "rem.id_end_remesa", "id_datos_caracteristicas_end_remesa", NdeFieldHistoricoConsultas.CarFechaRemesa)
        Dim fInforme As String = NdeFieldHistoricoConsultas.SqlFechaCaracteristica("gstpr_wm_datos_caracteristicas_end_informe",
            "id_end_informe", "inf.id_end_informe", "id_datos_caracteristicas_end_informe", NdeFieldHistoricoConsultas.CarFechaInforme)
        ' Only live rows (f_eliminar NULL) are joined, and the isometric must belong to the case.
        ' The latest general union characteristics row (highest id) supplies the work zone that
        ' the scope filter checks through ub. The lab abbreviation falls back to the lab name and
        ' then to an empty string.
        Dim interior As String =
            "SELECT rem.id_end_remesa, IFNULL(CONVERT(rem.cod_end_remesa USING utf8mb4), '') AS cod_remesa," & vbCrLf &
            "       IFNULL(lab.id_laboratorio, 0) AS id_laboratorio," & vbCrLf &
            "       IFNULL(NULLIF(TRIM(lab.abreviatura), ''), IFNULL(TRIM(lab.laboratorio), '')) AS lab_abrev," & vbCrLf &
            "       IFNULL(TRIM(lab.laboratorio), '') AS lab_nombre," & vbCrLf &
            "       rq.id_end_requerido, rq.id_union, en.id_end, IFNULL(TRIM(en.cod_end), '') AS cod_end," & vbCrLf &
            "       COALESCE(NULLIF(TRIM(rem.tecnica_rx), ''), NULLIF(TRIM(rq.tecnica_rx), ''), '') AS tecnica," & vbCrLf &
            "       COALESCE((" & fRemesa & "), DATE(rem.f_crear)) AS f_remesa," & vbCrLf &
            "       inf.id_end_informe, IFNULL(inf.cod_end_informe, '') AS cod_informe," & vbCrLf &
            "       CASE WHEN inf.id_end_informe IS NULL THEN NULL ELSE COALESCE((" & fInforme & "), DATE(inf.f_crear)) END AS f_informe" & vbCrLf &
            "FROM gstpr_wm_end_remesas rem" & vbCrLf &
            "INNER JOIN gstpr_wm_end_requeridos_r_i ri" & vbCrLf &
            "        ON ri.id_end_remesa = rem.id_end_remesa AND ri.f_eliminar IS NULL" & vbCrLf &
            "INNER JOIN gstpr_wm_end_requeridos rq" & vbCrLf &
            "        ON rq.id_end_requerido = ri.id_end_requerido AND rq.f_eliminar IS NULL" & vbCrLf &
            "INNER JOIN gstpr_wm_end en ON en.id_end = rq.id_end" & vbCrLf &
            "INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL" & vbCrLf &
            "INNER JOIN gstpr_wm_isometricos iso ON iso.id_isometrico = u.id_isometrico" & vbCrLf &
            "       AND iso.f_eliminar IS NULL AND iso.id_asunto = @a" & vbCrLf &
            "LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g" & vbCrLf &
            "       ON g.id_datos_caracteristicas_union = (SELECT MAX(g2.id_datos_caracteristicas_union)" & vbCrLf &
            "            FROM gstpr_wm_datos_caracteristicas_union_generales g2 WHERE g2.id_union = u.id_union AND g2.f_eliminar IS NULL)" & vbCrLf &
            "LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo" & vbCrLf &
            "LEFT JOIN gstpr_wm_end_informes inf ON inf.id_end_informe = ri.id_end_informe AND inf.f_eliminar IS NULL" & vbCrLf &
            "LEFT JOIN gstpr_calidad_laboratorios lab ON lab.id_laboratorio = (" & NdeFieldHistoricoConsultas.SqlLabDeRemesa("rem.id_end_remesa") & ")" & vbCrLf &
            "WHERE rem.f_eliminar IS NULL AND rem.id_asunto = @a" & vbCrLf &
            "  AND " & PorcentajeEndMarcajeAcciones.SqlEsRemesaLaboratorio("rem") & NdeFieldConsultas.SqlFiltroAmbito(idAsunto, ambito, "ub")
        ' A test is pending when it has no live report, or when a cut-off is given and the report
        ' date is later than it. For example, with a cut-off on day 10, a report dated day 12
        ' still counts as pending, and a batch dated day 11 is dropped entirely. es_paut marks the
        ' PAUT and UT techniques.
        Return "SELECT x.*, CASE WHEN x.f_informe IS NULL OR (@hasta IS NOT NULL AND x.f_informe > @hasta) THEN 1 ELSE 0 END AS pendiente," & vbCrLf &
            "       CASE WHEN UPPER(x.tecnica) IN ('PAUT', 'UT') THEN 1 ELSE 0 END AS es_paut" & vbCrLf &
            "FROM (" & interior & ") x" & vbCrLf &
            "WHERE (@hasta IS NULL OR x.f_remesa <= @hasta)"
    End Function

    ''' <summary>
    ''' Pivote de lo pendiente por laboratorio: remesas y uniones pendientes, la remesa más
    ''' antigua y sus días, y por cada técnica sus remesas y uniones pendientes. Cierra con la
    ''' fila de totales (id_laboratorio = -1).
    ''' </summary>
    Public Shared Function CargarDeudaPivote(ByVal idAsunto As Integer, ByVal ambito As String, ByVal hasta As Date?) As DeudaPivote
        ' The scope is normalised once and passed to the SQL builder.
        Dim amb As String = AmbitoDe(ambito)
        ' Only pending tests are fetched; everything else in the pivot is computed in memory from
        ' these rows.
        Dim dt As DataTable = Ejecutar(
            "SELECT p.* FROM (" & SqlEnsayosEnRemesa(idAsunto, amb) & ") p WHERE p.pendiente = 1",
            Sub(cmd) BindBase(cmd, idAsunto, hasta))
        ' "Dias" is measured against the cut-off, or against today when there is none.
        Dim referencia As Date = If(hasta.HasValue, hasta.Value.Date, Date.Today)

        ' Técnicas presentes, cada una con su columna doble.
        Dim ensayos As New Dictionary(Of String, EnsayoPivote)(StringComparer.OrdinalIgnoreCase)
        Dim filas As New List(Of Tuple(Of DataRow, EnsayoPivote))
        For Each r As DataRow In dt.Rows
            Dim codEnd As String = Convert.ToString(r("cod_end"), CultureInfo.InvariantCulture)
            Dim tecnica As String = Convert.ToString(r("tecnica"), CultureInfo.InvariantCulture)
            ' The token decides the column; rows sharing a token, ignoring case, share one
            ' EnsayoPivote.
            Dim token As String = PorcentajeEndTecnicaRx.TokenRemesaTecnicaOEnd(codEnd, tecnica)
            Dim e As EnsayoPivote = Nothing
            If Not ensayos.TryGetValue(token, e) Then
                Dim pfx As String = PorcentajeEndLiberacionConsultas.SafeCodEndCol(token)
                ' Only the radiographic END codes keep a normalised technique; for all others
                ' Tecnica stays empty.
                Dim esRx As Boolean = Array.IndexOf(New String() {"RX", "RXATT", "RXDTT"}, codEnd.Trim().ToUpperInvariant()) >= 0
                e = New EnsayoPivote With {
                    .Cod = token,
                    .IdEnd = Convert.ToInt32(r("id_end"), CultureInfo.InvariantCulture),
                    .Tecnica = If(esRx, PorcentajeEndTecnicaRx.NormalizarTecnica(tecnica), ""),
                    .ColRemesas = pfx & PorcentajeEndGridEstilo.SufijoRemesasDeudaLab,
                    .ColUniones = pfx & PorcentajeEndGridEstilo.SufijoUnionesDeudaLab,
                    .Orden = PorcentajeEndTecnicaRx.OrdenPrioridadDeudaPivote(codEnd, tecnica)}
                ensayos.Add(token, e)
            End If
            filas.Add(Tuple.Create(r, e))
        Next
        Dim orden As List(Of String) = PorcentajeEndLiberacionConsultas.OrdenarCodEndsCanonicamente(ensayos.Keys)
        ' Tokens in the canonical order come first in that order, unknown tokens go last, and ties
        ' are broken by Orden and then by code.
        Dim lista As List(Of EnsayoPivote) = ensayos.Values _
            .OrderBy(Function(e) If(orden.IndexOf(e.Cod) < 0, Integer.MaxValue, orden.IndexOf(e.Cod))) _
            .ThenBy(Function(e) e.Orden).ThenBy(Function(e) e.Cod, StringComparer.OrdinalIgnoreCase).ToList()

        Dim res As New DataTable("deuda_laboratorios")
        res.Columns.Add("id_laboratorio", GetType(Integer))
        res.Columns.Add("Laboratorio", GetType(String))
        res.Columns.Add("Nombre_lab", GetType(String))
        res.Columns.Add("Remesas", GetType(Integer))
        res.Columns.Add("Uniones", GetType(Integer))
        res.Columns.Add("Mas_antigua", GetType(Date))
        res.Columns.Add("Dias", GetType(Integer))
        For Each e As EnsayoPivote In lista
            res.Columns.Add(e.ColRemesas, GetType(Integer))
            res.Columns.Add(e.ColUniones, GetType(Integer))
        Next

        ' Un grupo por laboratorio y el total al final.
        Dim grupos = filas.GroupBy(Function(f) Convert.ToInt32(f.Item1("id_laboratorio"), CultureInfo.InvariantCulture)) _
            .OrderBy(Function(g) Convert.ToString(g.First().Item1("lab_abrev"), CultureInfo.InvariantCulture), StringComparer.OrdinalIgnoreCase) _
            .ToList()
        For Each g In grupos
            Dim nombre As String = Convert.ToString(g.First().Item1("lab_abrev"), CultureInfo.InvariantCulture)
            ' An empty abbreviation is shown as LabDesconocido, while Nombre_lab keeps whatever
            ' the first row of the group has.
            AgregarFilaPivote(res, g.Key, If(nombre = "", NdeFieldHistoricoConsultas.LabDesconocido, nombre),
                Convert.ToString(g.First().Item1("lab_nombre"), CultureInfo.InvariantCulture), g.ToList(), lista, referencia)
        Next
        ' The TOTAL row is added only when something is pending, so with no data the table has
        ' columns but no rows.
        If filas.Count > 0 Then AgregarFilaPivote(res, -1, "TOTAL", "", filas, lista, referencia)

        Return New DeudaPivote With {.Datos = res, .Ensayos = lista}
    End Function

    Private Shared Sub AgregarFilaPivote(ByVal res As DataTable, ByVal idLab As Integer, ByVal lab As String, ByVal nombreLab As String,
            ByVal filas As List(Of Tuple(Of DataRow, EnsayoPivote)), ByVal ensayos As List(Of EnsayoPivote), ByVal referencia As Date)
        Dim fila As DataRow = res.NewRow()
        fila("id_laboratorio") = idLab
        fila("Laboratorio") = lab
        fila("Nombre_lab") = nombreLab
        ' Distinct counts, so a union pending in two batches counts once in Uniones. For the same
        ' reason the TOTAL row is not the sum of the lab rows.
        fila("Remesas") = filas.Select(Function(f) f.Item1("id_end_remesa")).Distinct().Count()
        fila("Uniones") = filas.Select(Function(f) f.Item1("id_union")).Distinct().Count()
        ' Only batches with a date take part; if none has one, Mas_antigua and Dias stay DBNull.
        ' Example: an oldest batch 15 days before the reference gives Dias = 15.
        Dim fechas = filas.Where(Function(f) Not IsDBNull(f.Item1("f_remesa"))) _
            .Select(Function(f) Convert.ToDateTime(f.Item1("f_remesa"), CultureInfo.InvariantCulture).Date).ToList()
        If fechas.Count > 0 Then
            Dim minima As Date = fechas.Min()
            fila("Mas_antigua") = minima
            fila("Dias") = CInt((referencia - minima).TotalDays)
        End If
        For Each e As EnsayoPivote In ensayos
            ' Rows are matched to a technique by object identity, which is the same instance
            ' assigned when the token was first seen.
            Dim propias = filas.Where(Function(f) Object.ReferenceEquals(f.Item2, e)).ToList()
            fila(e.ColRemesas) = propias.Select(Function(f) f.Item1("id_end_remesa")).Distinct().Count()
            fila(e.ColUniones) = propias.Select(Function(f) f.Item1("id_union")).Distinct().Count()
        Next
        res.Rows.Add(fila)
    End Sub

    ''' <summary>
    ''' Remesas del laboratorio con algún ensayo pendiente, ordenadas por técnica y antigüedad.
    ''' idEnd 0 = todas las técnicas; con idEnd, la técnica (Rx/PAUT) separa los END radiográficos.
    ''' Ámbito vacío = taller y campo. Columnas: id_end_remesa, Remesa, Tecnica, Fecha, Uniones,
    ''' Con_informe, Pendientes, Dias.
    ''' </summary>
    Public Shared Function CargarRemesasPendientes(ByVal idAsunto As Integer, ByVal idLab As Integer, ByVal idEnd As Integer,
            ByVal tecnica As String, ByVal ambito As String, ByVal hasta As Date?) As DataTable
        Dim tec As String = If(tecnica, "").Trim()
        ' One row per batch: Uniones counts distinct unions, Con_informe counts unions with a
        ' finished test, and Pendientes counts unions with a pending one. A union with one
        ' finished and one pending test appears in both counts. HAVING keeps batches with at least
        ' one pending union, and ORDER BY puts non-PAUT batches first.
        Dim sql As String =
            "SELECT p.id_end_remesa, p.cod_remesa AS Remesa," & vbCrLf &
            "       GROUP_CONCAT(DISTINCT CASE WHEN p.es_paut = 1 THEN 'PAUT' ELSE p.cod_end END ORDER BY p.cod_end SEPARATOR ', ') AS Tecnica," & vbCrLf &
            "       MIN(p.f_remesa) AS Fecha," & vbCrLf &
            "       COUNT(DISTINCT p.id_union) AS Uniones," & vbCrLf &
            "       COUNT(DISTINCT CASE WHEN p.pendiente = 0 THEN p.id_union END) AS Con_informe," & vbCrLf &
            "       COUNT(DISTINCT CASE WHEN p.pendiente = 1 THEN p.id_union END) AS Pendientes," & vbCrLf &
            "       DATEDIFF(IFNULL(@hasta, CURDATE()), MIN(p.f_remesa)) AS Dias" & vbCrLf &
            "FROM (" & SqlEnsayosEnRemesa(idAsunto, AmbitoDe(ambito)) & ") p" & vbCrLf &
            "WHERE p.id_laboratorio = @lab" & vbCrLf &
            "  AND (@e = 0 OR p.id_end = @e)" & vbCrLf &
            "  AND (@tec = '' OR p.es_paut = @paut)" & vbCrLf &
            "GROUP BY p.id_end_remesa, p.cod_remesa" & vbCrLf &
            "HAVING Pendientes > 0" & vbCrLf &
            "ORDER BY MIN(CASE WHEN p.es_paut = 1 THEN 1 ELSE 0 END), Tecnica, Fecha, p.cod_remesa"
        Return Ejecutar(sql,
            Sub(cmd)
                BindBase(cmd, idAsunto, hasta)
                cmd.Parameters.AddWithValue("@lab", idLab)
                ' Any value of 0 or below means all ENDs, which matches the "@e = 0" test.
                cmd.Parameters.AddWithValue("@e", Math.Max(0, idEnd))
                ' Sin END concreto no se separa por técnica.
                cmd.Parameters.AddWithValue("@tec", If(idEnd > 0, tec, ""))
                ' Only matters when @tec is not empty; selects PAUT rows (1) or the rest (0).
                cmd.Parameters.AddWithValue("@paut", If(PorcentajeEndTecnicaRx.EsTecnicaPaut(tec), 1, 0))
            End Sub)
    End Function

    ''' <summary>
    ''' Todos los ensayos de una remesa con su unión, su informe y la marca «pendiente» (1 sin
    ''' informe), primero los pendientes.
    ''' </summary>
    Public Shared Function CargarUnionesDeRemesa(ByVal idAsunto As Integer, ByVal idRemesa As Integer) As DataTable
        ' Here pendiente is 1 only when no live report is linked; no cut-off date is applied, and
        ' rows are checked against the case through both the batch and the isometric.
        Dim fInforme As String = NdeFieldHistoricoConsultas.SqlFechaCaracteristica("gstpr_wm_datos_caracteristicas_end_informe",
            "id_end_informe", "inf.id_end_informe", "id_datos_caracteristicas_end_informe", NdeFieldHistoricoConsultas.CarFechaInforme)
        Dim sql As String =
            "SELECT CASE WHEN inf.id_end_informe IS NULL THEN 1 ELSE 0 END AS pendiente," & vbCrLf &
            "       u.id_union, rq.id_end_requerido, rem.id_end_remesa, rem.cod_end_remesa AS Remesa," & vbCrLf &
            "       iso.cod_isometrico AS Isometrico, u.cod_union AS Union_," & vbCrLf &
            "       tu.tipo_union AS Tipo_union, dia.diametro_pulgadas AS Diametro, sch.schedule AS Schedule_," & vbCrLf &
            "       ue.cod_especificacion AS Especificacion, en.cod_end AS Ensayo," & vbCrLf &
            "       COALESCE(NULLIF(TRIM(rem.tecnica_rx), ''), NULLIF(TRIM(rq.tecnica_rx), ''), '') AS Tecnica," & vbCrLf &
            "       inf.cod_end_informe AS Informe," & vbCrLf &
            "       CASE WHEN inf.id_end_informe IS NULL THEN NULL ELSE COALESCE((" & fInforme & "), DATE(inf.f_crear)) END AS F_informe" & vbCrLf &
            "FROM gstpr_wm_end_remesas rem" & vbCrLf &
            "INNER JOIN gstpr_wm_end_requeridos_r_i ri ON ri.id_end_remesa = rem.id_end_remesa AND ri.f_eliminar IS NULL" & vbCrLf &
            "INNER JOIN gstpr_wm_end_requeridos rq ON rq.id_end_requerido = ri.id_end_requerido AND rq.f_eliminar IS NULL" & vbCrLf &
            "INNER JOIN gstpr_wm_end en ON en.id_end = rq.id_end" & vbCrLf &
            "INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL" & vbCrLf &
            "INNER JOIN gstpr_wm_isometricos iso ON iso.id_isometrico = u.id_isometrico AND iso.f_eliminar IS NULL AND iso.id_asunto = @a" & vbCrLf &
            "LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g" & vbCrLf &
            "       ON g.id_datos_caracteristicas_union = (SELECT MAX(g2.id_datos_caracteristicas_union)" & vbCrLf &
            "            FROM gstpr_wm_datos_caracteristicas_union_generales g2 WHERE g2.id_union = u.id_union AND g2.f_eliminar IS NULL)" & vbCrLf &
            "LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = IFNULL(g.tipo_union, u.tipo_union)" & vbCrLf &
            "LEFT JOIN gstpr_iso_diametros dia ON dia.id_diametro = g.diametro" & vbCrLf &
            "LEFT JOIN gstpr_iso_schedule sch ON sch.id_schedule = g.schedule" & vbCrLf &
            "LEFT JOIN gstpr_wm_uniones_especificacion ue ON ue.id_especificacion = g.cod_especificacion" & vbCrLf &
            "LEFT JOIN gstpr_wm_end_informes inf ON inf.id_end_informe = ri.id_end_informe AND inf.f_eliminar IS NULL" & vbCrLf &
            "WHERE rem.id_end_remesa = @r AND rem.id_asunto = @a AND rem.f_eliminar IS NULL" & vbCrLf &
            "ORDER BY pendiente DESC, iso.cod_isometrico, u.cod_union, en.cod_end"
        Return Ejecutar(sql,
            Sub(cmd)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                cmd.Parameters.AddWithValue("@r", idRemesa)
            End Sub)
    End Function

    ''' <summary>
    ''' Only the date part of the cut-off is bound, and DBNull when there is no cut-off, which the
    ''' SQL reads as "no cut-off".
    ''' </summary>
    Private Shared Sub BindBase(ByVal cmd As MySqlCommand, ByVal idAsunto As Integer, ByVal hasta As Date?)
        cmd.Parameters.AddWithValue("@a", idAsunto)
        cmd.Parameters.AddWithValue("@hasta", If(hasta.HasValue, CObj(hasta.Value.Date), DBNull.Value))
    End Sub

    ''' <summary>
    ''' Fills a fresh DataTable from the query. bind may be Nothing for queries without parameters.
    ''' If the connection cannot be opened it throws InvalidOperationException with the last
    ''' open-failure text.
    ''' </summary>
    Private Shared Function Ejecutar(ByVal sql As String, ByVal bind As Action(Of MySqlCommand)) As DataTable
        Dim dt As New DataTable()
        ' Each call opens its own connection (the pivots load in parallel); errors reach the caller.
        Dim c As New Conexion(Nothing)
        Try
            ' Without a dialog: this runs on worker threads.
            c.AbrirConexion(False)
            If Not c.IsOpen() Then Throw New InvalidOperationException("No se pudo abrir la base de datos. " & c.UltimoFalloAbrirConexion)
            Using cmd As New MySqlCommand(sql, c.conexion)
                cmd.CommandTimeout = TimeoutSeg
                If bind IsNot Nothing Then bind(cmd)
                Using ad As New MySqlDataAdapter(cmd)
                    ad.Fill(dt)
                End Using
            End Using
        Finally
            ' Runs even when the query throws, so each call releases its connection.
            c.CerrarConexion()
        End Try
        Return dt
    End Function

End Class
