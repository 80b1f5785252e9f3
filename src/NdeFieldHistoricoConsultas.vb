' Builds the day-by-day NDE history for one matter (idAsunto) and scope: per day, laboratory and
' test type, how many distinct unions were sent in remittances and how many distinct reports were
' issued, plus the pending REPORT unions of a single day and the latest diary day up to a date.
' Each public query assembles its SQL from the shared subquery builders in the SENTENCIAS COMUNES
' region and runs it through Ejecutar, which opens a connection, binds the parameters, fills a
' DataTable and closes the connection. CargarDias runs two separate aggregations and merges them
' in memory through Acumular by a day|lab|type key. Results are sorted by day, laboratory and the
' fixed type order in OrdenTipos. The module holds no state beyond constants and the two lookup
' tables.
Imports MySqlConnector

Public Module NdeFieldHistoricoConsultas

    ''' <summary>
    ''' Command timeout in seconds that Ejecutar applies to every query; 600 is ten minutes, to
    ''' leave room for the nested per-row subqueries.
    ''' </summary>
    Private Const TimeoutSeg As Integer = 600

    '-- Características de la remesa/informe NDE usadas como fecha y laboratorio --
    Friend Const CarLaboratorio As Integer = 86
    ''' <summary>
    ''' Read by SqlRemesasPorDia through SqlFechaCaracteristica to date each remittance.
    ''' </summary>
    Friend Const CarFechaRemesa As Integer = 87
    ''' <summary>
    ''' Read by SqlInformesPorDia through SqlFechaCaracteristica to date each report.
    ''' </summary>
    Friend Const CarFechaInforme As Integer = 91

    ''' <summary>
    ''' TextoLab returns this when the laboratory abbreviation is blank, so rows without a
    ''' laboratory group under one visible key instead of an empty string.
    ''' </summary>
    Public Const LabDesconocido As String = "(sin laboratorio)"

    ''' <summary>
    ''' One grid cell. CargarDias fills Done and Informes independently, so either may stay 0.
    ''' CargarReportPendiente sets only Done, with the REPORT union count.
    ''' </summary>
    Public Class CeldaDia
        Public Property Dia As Date
        Public Property Lab As String
        Public Property Tipo As String
        Public Property Done As Integer
        Public Property Informes As Integer
    End Class

    ''' <summary>
    ''' Case-insensitive rename of raw END abbreviations to display names; only UT is renamed (to
    ''' PAUT), and any other value passes through NombreTipo trimmed.
    ''' </summary>
    Private ReadOnly EtiquetaTipo As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"UT", "PAUT"}
    }
    ''' <summary>
    ''' Position here is the type sort key used by OrdenDeTipo; it lists display names, so PAUT is
    ''' present rather than UT.
    ''' </summary>
    Private ReadOnly OrdenTipos() As String = {"PAUT", "VT", "MT", "PT", "PMI", "FN", "HT", "RT", "PWHT", "UTT", "LT"}

    ''' <summary>
    ''' Treats Nothing as empty and trims before lookup: " ut " gives "PAUT", "VT" gives "VT", and
    ''' Nothing gives "", which Acumular then discards.
    ''' </summary>
    Public Function NombreTipo(ByVal abreviatura As String) As String
        Dim x As String = If(abreviatura, "").Trim()
        Dim r As String = Nothing
        If EtiquetaTipo.TryGetValue(x, r) Then Return r
        Return x
    End Function

    ''' <summary>
    ''' Returns the type's position in OrdenTipos. An unknown type gets OrdenTipos.Length (11), so
    ''' it sorts after every known one; for example, MT gives 2 and XYZ gives 11.
    ''' </summary>
    Public Function OrdenDeTipo(ByVal tipo As String) As Integer
        Dim i As Integer = Array.FindIndex(OrdenTipos, Function(t) String.Equals(t, tipo, StringComparison.OrdinalIgnoreCase))
        Return If(i < 0, OrdenTipos.Length, i)
    End Function

    '=============================================================================
    ' RANGO CON DATOS: primera y última fecha de remesa del ámbito.
    '   Devuelve False si no hay ningún dato en el ámbito.
    '=============================================================================
    Public Function RangoConDatos(ByVal idAsunto As Integer, ByVal ambito As String,
            ByRef primera As Date, ByRef ultima As Date) As Boolean
        ' The out values are reset first so a caller that ignores the False result still sees
        ' Date.MinValue rather than stale dates.
        primera = Date.MinValue
        ultima = Date.MinValue

        ' The remittance subquery only references @a, so no date parameters are bound here.
        Dim dtR As DataTable = Ejecutar(
            "SELECT MIN(x.dia) AS d1, MAX(x.dia) AS d2 FROM (" & SqlRemesasPorDia(idAsunto, ambito) & ") x",
            Sub(cmd As MySqlCommand)
                cmd.Parameters.AddWithValue("@a", idAsunto)
            End Sub)

        ' MIN over zero rows still returns one row, with NULL, so the NULL check on d1 is what
        ' detects an empty scope.
        If dtR Is Nothing OrElse dtR.Rows.Count = 0 OrElse IsDBNull(dtR.Rows(0)("d1")) Then Return False
        ' When d1 is non-NULL at least one non-NULL day exists, so d2 is non-NULL too.
        primera = Convert.ToDateTime(dtR.Rows(0)("d1"), Globalization.CultureInfo.InvariantCulture).Date
        ultima = Convert.ToDateTime(dtR.Rows(0)("d2"), Globalization.CultureInfo.InvariantCulture).Date
        Return True
    End Function

    '=============================================================================
    ' CARGAR DÍAS: celdas dia+lab+tipo para un rango de fechas.
    '   Done: uniones DISTINTAS con remesa ese día (fecha de la remesa, Carac.).
    '   Informes: informes DISTINTOS ese día (fecha del informe, Carac.).
    '   Solo tipos de END con abreviatura no vacía y restringido al ámbito.
    '   Cada mitad se agrega por separado y se une en VB.NET por dia|lab|tipo.
    '=============================================================================
    Public Function CargarDias(ByVal idAsunto As Integer, ByVal ambito As String,
            ByVal desde As Date, ByVal hasta As Date) As List(Of CeldaDia)
        ' Key is yyyyMMdd|lab|type, compared ignoring case, so labs differing only in case merge
        ' under the casing seen first.
        Dim mapa As New Dictionary(Of String, CeldaDia)(StringComparer.OrdinalIgnoreCase)

        ' First half: distinct unions per day, lab and type taken from remittances; BETWEEN
        ' filters on the computed day, inclusive at both ends.
        Dim dtR As DataTable = Ejecutar(
            "SELECT x.dia, x.lab, x.tipo, COUNT(DISTINCT x.id_union) AS n " &
            "FROM (" & SqlRemesasPorDia(idAsunto, ambito) & ") x " &
            "WHERE x.dia BETWEEN @d1 AND @d2 GROUP BY x.dia, x.lab, x.tipo",
            Sub(cmd As MySqlCommand) BindRango(cmd, idAsunto, desde, hasta))

        For Each fila As DataRow In dtR.Rows
            ' Creates the cells and sets Done; Informes stays 0 until the second pass.
            Acumular(mapa, fila, Sub(c, n) c.Done = n)
        Next

        ' Second half: distinct reports, dated by the report's own date characteristic rather than
        ' the remittance's.
        Dim dtI As DataTable = Ejecutar(
            "SELECT x.dia, x.lab, x.tipo, COUNT(DISTINCT x.id_end_informe) AS n " &
            "FROM (" & SqlInformesPorDia(idAsunto, ambito) & ") x " &
            "WHERE x.dia BETWEEN @d1 AND @d2 GROUP BY x.dia, x.lab, x.tipo",
            Sub(cmd As MySqlCommand) BindRango(cmd, idAsunto, desde, hasta))

        For Each fila As DataRow In dtI.Rows
            ' Reuses the cell when the key already exists. Otherwise it creates one with Done 0,
            ' so a day with reports but no remittances still appears.
            Acumular(mapa, fila, Sub(c, n) c.Informes = n)
        Next

        ' Sort order is day, then lab ignoring case, then type position from OrdenTipos.
        Return mapa.Values _
            .OrderBy(Function(c) c.Dia) _
            .ThenBy(Function(c) c.Lab, StringComparer.OrdinalIgnoreCase) _
            .ThenBy(Function(c) OrdenDeTipo(c.Tipo)) _
            .ToList()
    End Function

    '=============================================================================
    ' REPORT PENDIENTE: uniones DISTINTAS del detalle diario con categoría 'REPORT'
    ' en la fecha y ámbito dados, agrupadas por el laboratorio de la última remesa
    ' de laboratorio del requerido y por tipo (abreviatura del END, como remesas e informes).
    '=============================================================================
    Public Function CargarReportPendiente(ByVal idAsunto As Integer, ByVal ambito As String,
            ByVal fecha As Date) As List(Of CeldaDia)
        ' Counts distinct REPORT unions in the daily detail for the given day and scope. The
        ' laboratory comes from the requirement link with the highest id whose remittance is
        ' non-deleted and accepted by SqlEsRemesaLaboratorio. With no such link, the LEFT JOINs
        ' give a NULL lab, which becomes '' and then LabDesconocido.
        Dim dt As DataTable = Ejecutar(
            vbCrLf & "SELECT IFNULL(CONVERT(lab.abreviatura USING latin1), '') AS lab," & vbCrLf &
            "       CONVERT(en.abreviatura USING latin1) AS tipo," & vbCrLf &
            "       COUNT(DISTINCT d.id_union) AS n" & vbCrLf &
            "FROM DodoM_nde_field_dia_detalle d" & vbCrLf &
            "INNER JOIN gstpr_wm_end en ON en.id_end = d.id_end" & vbCrLf &
            "LEFT JOIN gstpr_wm_end_requeridos_r_i ri" & vbCrLf &
            "       ON ri.id_end_requerido_r_i = (" & vbCrLf &
            "            SELECT MAX(ri2.id_end_requerido_r_i)" & vbCrLf &
            "            FROM gstpr_wm_end_requeridos_r_i ri2" & vbCrLf &
            "            INNER JOIN gstpr_wm_end_remesas rem2" & vbCrLf &
            "                    ON rem2.id_end_remesa = ri2.id_end_remesa AND rem2.f_eliminar IS NULL" & vbCrLf &
            "                   AND " & PorcentajeEndMarcajeAcciones.SqlEsRemesaLaboratorio("rem2") & vbCrLf &
            "            WHERE ri2.id_end_requerido = d.id_end_requerido AND ri2.f_eliminar IS NULL)" & vbCrLf &
            "LEFT JOIN gstpr_calidad_laboratorios lab ON lab.id_laboratorio = (" & SqlLabDeRemesa("ri.id_end_remesa") & ")" & vbCrLf &
            "WHERE d.id_asunto = @a AND d.fecha = @d AND d.ambito = @amb" & vbCrLf &
            "  AND CONVERT(d.categoria USING latin1) = 'REPORT'" & vbCrLf &
            "GROUP BY lab, tipo",
            Sub(cmd As MySqlCommand)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                cmd.Parameters.AddWithValue("@d", fecha.Date)
                ' The scope goes through NdeFieldConsultas.Normalizado, the same as in
                ' ReferenciaDeSemana, so both queries compare d.ambito with the same form of the
                ' value.
                cmd.Parameters.AddWithValue("@amb", NdeFieldConsultas.Normalizado(ambito))
            End Sub)

        ' Every row becomes one cell dated with the requested day; Informes is left at 0, and
        ' blank types are not dropped here as they are in Acumular.
        Dim res As New List(Of CeldaDia)
        For Each fila As DataRow In dt.Rows
            res.Add(New CeldaDia() With {
                .Dia = fecha.Date,
                .Lab = TextoLab(fila("lab")),
                .Tipo = NombreTipo(Convert.ToString(fila("tipo"), Globalization.CultureInfo.InvariantCulture)),
                .Done = Convert.ToInt32(fila("n"), Globalization.CultureInfo.InvariantCulture)})
        Next
        ' All cells share one day, so only lab and type order matter.
        Return res _
            .OrderBy(Function(c) c.Lab, StringComparer.OrdinalIgnoreCase) _
            .ThenBy(Function(c) OrdenDeTipo(c.Tipo)) _
            .ToList()
    End Function

#Region "SQL"
    '=============================================================================
    ' QUERYS DE RESULTADO
    Private Sub BindRango(ByVal cmd As MySqlCommand, ByVal idAsunto As Integer,
            ByVal desde As Date, ByVal hasta As Date)
        ' Both day subqueries reference @a twice (iso.id_asunto and the remittance or report
        ' matter), so it must always be bound.
        cmd.Parameters.AddWithValue("@a", idAsunto)
        ' .Date strips the time so BETWEEN compares whole days, with both bounds included.
        cmd.Parameters.AddWithValue("@d1", desde.Date)
        cmd.Parameters.AddWithValue("@d2", hasta.Date)
    End Sub

    Private Sub Acumular(ByVal mapa As Dictionary(Of String, CeldaDia),
            ByVal fila As DataRow, ByVal asignar As Action(Of CeldaDia, Integer))
        ' Both halves of CargarDias normalise rows identically, so a remittance row and a report
        ' row for the same day, lab and type land on the same key.
        Dim dia As Date = Convert.ToDateTime(fila("dia"), Globalization.CultureInfo.InvariantCulture).Date
        Dim lab As String = TextoLab(fila("lab"))
        Dim tipo As String = NombreTipo(Convert.ToString(fila("tipo"), Globalization.CultureInfo.InvariantCulture))
        ' Rows whose type is blank after trimming are skipped and create no cell.
        If tipo = "" Then Return
        ' For example, lab ABC and raw type UT give the key "<yyyyMMdd>|ABC|PAUT".
        Dim clave As String = dia.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture) & "|" & lab & "|" & tipo
        Dim c As CeldaDia = Nothing
        If Not mapa.TryGetValue(clave, c) Then
            c = New CeldaDia() With {.Dia = dia, .Lab = lab, .Tipo = tipo}
            mapa(clave) = c
        End If
        ' The count is assigned, not added. If two SQL groups collapse to one key, such as raw
        ' types UT and PAUT, the later row's count replaces the earlier one.
        asignar(c, Convert.ToInt32(fila("n"), Globalization.CultureInfo.InvariantCulture))
    End Sub

    Private Function TextoLab(ByVal valor As Object) As String
        ' Nothing and DBNull both convert to "", which maps to LabDesconocido, the same as a blank
        ' abbreviation does.
        Dim t As String = If(Convert.ToString(valor, Globalization.CultureInfo.InvariantCulture), "").Trim()
        Return If(t = "", LabDesconocido, t)
    End Function

    '=============================================================================
    ' REFERENCIAS: último día registrado en el diario del ámbito hasta una fecha.

    Public Class DiaReferencia
        ''' <summary>Día de referencia.</summary>
        Public Property Fecha As Date
        ''' <summary>Id del fichero NDE de ese día; 0 si no hay ninguno.</summary>
        Public Property IdFichero As Integer
        ''' <summary>
        ''' False for a default instance, which is what ReferenciaDeSemana returns when no diary day
        ''' exists; Fecha is then Date.MinValue.
        ''' </summary>
        Public ReadOnly Property Hay As Boolean
            Get
                Return IdFichero > 0
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Último día del diario del asunto y ámbito con fecha no posterior a la dada,
    ''' con el mayor id de fichero de ese día.
    ''' </summary>
    Public Function ReferenciaDeSemana(ByVal idAsunto As Integer, ByVal ambito As String,
            ByVal hasta As Date) As DiaReferencia
        ' Groups the diary by date and keeps the most recent date not after hasta, with the
        ' largest file id recorded for that date.
        Dim dt As DataTable = Ejecutar(
            "SELECT d.fecha, MAX(d.id_fichero_nde) AS id_fichero " &
            "FROM DodoM_nde_field_dia d " &
            "WHERE d.id_asunto = @a AND d.ambito = @amb AND d.fecha <= @d " &
            "GROUP BY d.fecha ORDER BY d.fecha DESC LIMIT 1",
            Sub(cmd As MySqlCommand)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                cmd.Parameters.AddWithValue("@amb", NdeFieldConsultas.Normalizado(ambito))
                cmd.Parameters.AddWithValue("@d", hasta.Date)
            End Sub)
        ' An empty result yields an instance with Hay False rather than Nothing.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return New DiaReferencia()
        Return New DiaReferencia() With {
            .Fecha = Convert.ToDateTime(dt.Rows(0)("fecha"), Globalization.CultureInfo.InvariantCulture).Date,
            .IdFichero = Convert.ToInt32(dt.Rows(0)("id_fichero"), Globalization.CultureInfo.InvariantCulture)}
    End Function
#End Region

#Region "SENTENCIAS COMUNES"
    '=============================================================================
    ' Subconsultas compartidas: laboratorio y fecha de la remesa/informe, y filas
    ' por día de remesas e informes restringidas al ámbito.
    '=============================================================================
    Friend Function SqlLabDeRemesa(ByVal campoRemesa As String) As String
        ' Scalar subquery returning the newest non-deleted laboratory value of one remittance;
        ' campoRemesa is inserted verbatim as a column reference such as rem.id_end_remesa.
        Return "SELECT dc.id_valor FROM gstpr_wm_datos_caracteristicas_end_remesa dc WHERE dc.id_end_remesa = " & campoRemesa &
            " AND dc.id_caracteristica = " & CarLaboratorio.ToString(Globalization.CultureInfo.InvariantCulture) &
            " AND dc.f_eliminar IS NULL ORDER BY dc.id_datos_caracteristicas_end_remesa DESC LIMIT 1"
    End Function

    Friend Function SqlFechaCaracteristica(ByVal tabla As String, ByVal campoClave As String, ByVal campoId As String,
            ByVal campoOrden As String, ByVal caracteristica As Integer) As String
        ' Scalar subquery reading the newest characteristic value as a yyyy-mm-dd date;
        ' STR_TO_DATE yields NULL for other formats, which the callers' COALESCE replaces with the
        ' creation date.
        Return "SELECT STR_TO_DATE(TRIM(CONVERT(dd.valor USING latin1)), '%Y-%m-%d') FROM " & tabla &
            " dd WHERE dd." & campoClave & " = " & campoId &
            " AND dd.id_caracteristica = " & caracteristica.ToString(Globalization.CultureInfo.InvariantCulture) &
            " AND dd.f_eliminar IS NULL ORDER BY dd." & campoOrden & " DESC LIMIT 1"
    End Function

    Private Function SqlRemesasPorDia(ByVal idAsunto As Integer, ByVal ambito As String) As String
        Return vbCrLf & "SELECT COALESCE((" & SqlFechaCaracteristica("gstpr_wm_datos_caracteristicas_end_remesa", "id_end_remesa", "rem.id_end_remesa", "id_datos_caracteristicas_end_remesa", CarFechaRemesa) & ")," & vbCrLf &
            "                DATE(rem.f_crear)) AS dia," & vbCrLf &
            "       IFNULL(CONVERT(lab.abreviatura USING latin1), '') AS lab," & vbCrLf &
            "       CONVERT(en.abreviatura USING latin1) AS tipo," & vbCrLf &
            "       rq.id_union" & vbCrLf &
            "FROM gstpr_wm_end_remesas rem" & vbCrLf &
            "INNER JOIN gstpr_wm_end_requeridos_r_i ri" & vbCrLf &
            "        ON ri.id_end_remesa = rem.id_end_remesa AND ri.f_eliminar IS NULL" & vbCrLf &
            "INNER JOIN gstpr_wm_end_requeridos rq" & vbCrLf &
            "        ON rq.id_end_requerido = ri.id_end_requerido AND rq.f_eliminar IS NULL" & vbCrLf &
            "INNER JOIN gstpr_wm_end en ON en.id_end = rq.id_end AND en.f_eliminar IS NULL" & vbCrLf &
            "       AND TRIM(IFNULL(CONVERT(en.abreviatura USING latin1), '')) <> ''" & vbCrLf &
            "INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL" & vbCrLf &
            "INNER JOIN gstpr_wm_isometricos iso ON iso.id_isometrico = u.id_isometrico" & vbCrLf &
            "       AND iso.f_eliminar IS NULL AND iso.id_asunto = @a" & vbCrLf &
            "LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g" & vbCrLf &
            "       ON g.id_union = u.id_union AND g.f_eliminar IS NULL" & vbCrLf &
            "LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo" & vbCrLf &
            "LEFT JOIN gstpr_calidad_laboratorios lab ON lab.id_laboratorio = (" & SqlLabDeRemesa("rem.id_end_remesa") & ")" & vbCrLf &
            "WHERE rem.f_eliminar IS NULL AND rem.id_asunto = @a" & vbCrLf &
            "  AND " & PorcentajeEndMarcajeAcciones.SqlEsRemesaLaboratorio("rem") & NdeFieldConsultas.SqlFiltroAmbito(idAsunto, ambito, "ub")
    End Function

    ''' <summary>
    ''' Same shape as SqlRemesasPorDia but driven by reports. The laboratory comes from the
    ''' remittance on the same link row, and the INNER JOIN on rem drops reports whose link has no
    ''' non-deleted laboratory remittance.
    ''' </summary>
    Private Function SqlInformesPorDia(ByVal idAsunto As Integer, ByVal ambito As String) As String
        Return vbCrLf & "SELECT COALESCE((" & SqlFechaCaracteristica("gstpr_wm_datos_caracteristicas_end_informe", "id_end_informe", "inf.id_end_informe", "id_datos_caracteristicas_end_informe", CarFechaInforme) & ")," & vbCrLf &
            "                DATE(inf.f_crear)) AS dia," & vbCrLf &
            "       IFNULL(CONVERT(lab.abreviatura USING latin1), '') AS lab," & vbCrLf &
            "       CONVERT(en.abreviatura USING latin1) AS tipo," & vbCrLf &
            "       inf.id_end_informe" & vbCrLf &
            "FROM gstpr_wm_end_informes inf" & vbCrLf &
            "INNER JOIN gstpr_wm_end_requeridos_r_i ri" & vbCrLf &
            "        ON ri.id_end_informe = inf.id_end_informe AND ri.f_eliminar IS NULL" & vbCrLf &
            "INNER JOIN gstpr_wm_end_requeridos rq" & vbCrLf &
            "        ON rq.id_end_requerido = ri.id_end_requerido AND rq.f_eliminar IS NULL" & vbCrLf &
            "INNER JOIN gstpr_wm_end en ON en.id_end = rq.id_end AND en.f_eliminar IS NULL" & vbCrLf &
            "       AND TRIM(IFNULL(CONVERT(en.abreviatura USING latin1), '')) <> ''" & vbCrLf &
            "INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL" & vbCrLf &
            "INNER JOIN gstpr_wm_isometricos iso ON iso.id_isometrico = u.id_isometrico" & vbCrLf &
            "       AND iso.f_eliminar IS NULL AND iso.id_asunto = @a" & vbCrLf &
            "LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g" & vbCrLf &
            "       ON g.id_union = u.id_union AND g.f_eliminar IS NULL" & vbCrLf &
            "LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo" & vbCrLf &
            "INNER JOIN gstpr_wm_end_remesas rem" & vbCrLf &
            "        ON rem.id_end_remesa = ri.id_end_remesa AND rem.f_eliminar IS NULL" & vbCrLf &
            "       AND " & PorcentajeEndMarcajeAcciones.SqlEsRemesaLaboratorio("rem") & vbCrLf &
            "LEFT JOIN gstpr_calidad_laboratorios lab ON lab.id_laboratorio = (" & SqlLabDeRemesa("rem.id_end_remesa") & ")" & vbCrLf &
            "WHERE inf.f_eliminar IS NULL AND inf.id_asunto = @a" & NdeFieldConsultas.SqlFiltroAmbito(idAsunto, ambito, "ub")
    End Function
#End Region

    Private Function Ejecutar(ByVal sql As String,
            Optional ByVal bind As Action(Of MySqlCommand) = Nothing) As DataTable
        Dim dt As New DataTable()
        ' Each call opens its own connection and closes it in Finally, even when the query fails;
        ' exceptions reach the caller.
        Dim c As New Conexion(Nothing)
        Try
            If Not c.IsOpen() Then c.AbrirConexion(True)
            Using cmd As New MySqlCommand(sql, c.conexion)
                cmd.CommandTimeout = TimeoutSeg
                ' Parameters are bound after the command exists and before Fill runs it.
                If bind IsNot Nothing Then bind(cmd)
                Using ad As New MySqlDataAdapter(cmd)
                    ad.Fill(dt)
                End Using
            End Using
        Finally
            c.CerrarConexion()
        End Try
        Return dt
    End Function

End Module
