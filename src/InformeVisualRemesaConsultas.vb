' Builds the list of Visual inspection remittances (remesas) for one asunto, works out the report
' state of each, and proposes the next VT report code. CargarListado drives the flow: it resolves
' the catalog id for Visual, builds the MySQL query in SqlListadoRemesasVisual, maps each row into
' FilaRemesaVisual, then derives Estado with ClasificarEstado and Nota with NotaEstado, in that
' order. The VT code helpers (PrefijoSerieVt, FormatoNombreVt, SiguienteOrdinalVt) share the
' prefix constants with EsNombreInformeVt, which ClasificarEstado uses to recognise a VT report.
' CargarDetalleUnionesRemesa and IdLaboratorioRemesa serve a selected remesa.
Imports System.Globalization
Imports System.Text

Public Module InformeVisualRemesaConsultas

    ' Serie oficial VT-Report:
    '   Taller : VT-Report-S-yy-nnn   (ej. VT-Report-S-26-001)
    '   Campo  : VT-Report-yy-nnn     (ej. VT-Report-26-001)
    ' Compatibilidad lectura: SELRIRA-VT-S-26-001 (legacy con prefijo propio).
    Public Const PrefijoNombreInformeVt As String = "VT-Report-"
    ''' <summary>
    ''' Only EsNombreInformeVt reads this prefix; the formatting and numbering functions never
    ''' produce or count it.
    ''' </summary>
    Public Const PrefijoNombreInformeVtLegacy As String = "SELRIRA-VT-S-"
    ''' <summary>
    ''' ClasificarEstado tests this prefix before the VT prefixes, so a code that starts with it is
    ''' classed as generic.
    ''' </summary>
    Public Const PrefijoInformeGenerico As String = "Generico_"

    ''' <summary>Devuelve el prefijo de serie VT segun el ano y si es taller.</summary>
    Public Function PrefijoSerieVt(esTaller As Boolean, Optional anio As Integer = 0) As String
        ' With anio <= 0 the current year's last two digits are used, and values of 100 or more
        ' are reduced mod 100. For example, anio = 1234 gives "34" and anio = 7 gives "07", so
        ' PrefijoSerieVt(True, 7) returns "VT-Report-S-07-".
        Dim y As Integer = anio
        If y <= 0 Then y = Date.Today.Year Mod 100
        If y >= 100 Then
            y = y Mod 100
        End If
        Dim yy As String = y.ToString("00", CultureInfo.InvariantCulture)
        If esTaller Then
            Return PrefijoNombreInformeVt & "S-" & yy & "-"
        End If
        Return PrefijoNombreInformeVt & yy & "-"
    End Function

    ''' <summary>Devuelve el codigo formateado (ej: VT-Report-S-26-007 o VT-Report-26-007).</summary>
    Public Function FormatoNombreVt(esTaller As Boolean, ordinal As Integer, Optional anio As Integer = 0) As String
        ' The ordinal is raised to at least 1 and zero-padded to three digits. "000" sets only a
        ' minimum width, so 1000 prints as "1000". FormatoNombreVt(False, 7, 12) gives
        ' "VT-Report-12-007", and an ordinal of 0 or less gives "...-001".
        Return PrefijoSerieVt(esTaller, anio) & Math.Max(1, ordinal).ToString("000", CultureInfo.InvariantCulture)
    End Function

    Public Function EsNombreInformeVt(codInforme As String) As Boolean
        ' Null or blank input gives False. Only the start of the trimmed text is compared,
        ' ignoring case, so "vt-report-abc" also counts.
        Dim c As String = (If(codInforme, "")).Trim()
        If c.Length = 0 Then Return False
        If c.StartsWith(PrefijoNombreInformeVt, StringComparison.OrdinalIgnoreCase) Then Return True
        If c.StartsWith(PrefijoNombreInformeVtLegacy, StringComparison.OrdinalIgnoreCase) Then Return True
        Return False
    End Function

    Public Function ResolverIdEndVisual(funciones As Funciones) As Integer
        If funciones Is Nothing Then Return 0
        Dim idVisual As Integer
        ' Takes the lowest id_end among rows that are not deleted and whose trimmed, upper-cased
        ' code is VISUAL. An empty or non-numeric result returns 0, which CargarListado treats as
        ' not found.
        If Integer.TryParse((funciones.Consulta_string("SELECT e.id_end FROM gstpr_wm_end e WHERE e.f_eliminar IS NULL AND UPPER(TRIM(e.cod_end)) = 'VISUAL' ORDER BY e.id_end LIMIT 1", "id_end") & "").Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, idVisual) Then
            Return idVisual
        End If
        Return 0
    End Function

    Public Function ClasificarEstado(codInforme As String, nUniones As Integer) As String
        ' The order of checks matters: zero joints wins over any code, and the generic prefix wins
        ' over the VT prefixes. With 3 joints, "Generico_12" gives "Generico produccion"; with 0
        ' joints it gives "Sin uniones".
        If nUniones <= 0 Then Return "Sin uniones"
        Dim cod As String = (If(codInforme, "")).Trim()
        If cod.Length = 0 Then Return "Pendiente generar"
        If cod.StartsWith(PrefijoInformeGenerico, StringComparison.OrdinalIgnoreCase) Then Return "Generico produccion"
        If EsNombreInformeVt(cod) Then Return "Generado JalnoVio"
        Return "Informe existente"
    End Function

    Public Function NotaEstado(estado As String) As String
        ' Matches the exact strings ClasificarEstado returns. Any other value, including Nothing,
        ' gives an empty note.
        Select Case If(estado, "")
            Case "Pendiente generar"
                Return "Sin informe Visual; Generar crea VT-Report + PDF."
            Case "Generico produccion"
                Return "Candidato a reemplazar por informe VT-Report real."
            Case "Generado JalnoVio"
                Return "Informe VT con regla VT-Report[-S]-yy-nnn."
            Case "Informe existente"
                Return "Tiene informe no generico ni VT-Report; revisar antes de regenerar."
            Case "Sin uniones"
                Return "Remesa vacia."
            Case Else
                Return ""
        End Select
    End Function

    Public Function SqlListadoRemesasVisual(idAsunto As Integer, idEndVisual As Integer,
        Optional fechaDesde As Date? = Nothing, Optional fechaHasta As Date? = Nothing,
        Optional idInspector As Integer = 0, Optional textoRemesa As String = Nothing) As String

        Dim sIdAsunto As String = idAsunto.ToString(CultureInfo.InvariantCulture)
        Dim sIdEndVisual As String = idEndVisual.ToString(CultureInfo.InvariantCulture)
        ' The characteristic ids come from constants on PorcentajeEndMarcajeAcciones and are
        ' written into the SQL as invariant-culture integers.
        Dim sIdCarFecha As String = PorcentajeEndMarcajeAcciones.CarRemesaFecha.ToString(CultureInfo.InvariantCulture)
        Dim sIdCarEnd As String = PorcentajeEndMarcajeAcciones.CarRemesaIdEnd.ToString(CultureInfo.InvariantCulture)
        Dim sIdCarFs As String = PorcentajeEndMarcajeAcciones.CarRemesaUbicacionFs.ToString(CultureInfo.InvariantCulture)

        Dim sb As New StringBuilder()
        sb.AppendLine("SELECT")
        sb.AppendLine("    r.id_end_remesa,")
        sb.AppendLine("    r.cod_end_remesa,")
        sb.AppendLine("    c_fec.car_val AS fecha_remesa_raw,")
        sb.AppendLine("    c_fs.car_val AS ubicacion_fs,")
        sb.AppendLine("    insp.id_inspector,")
        sb.AppendLine("    insp.nombre AS nombre_inspector,")
        sb.AppendLine("    COUNT(DISTINCT rq.id_end_requerido) AS n_uniones,")
        sb.AppendLine("    MAX(ri.id_end_informe) AS id_end_informe,")
        sb.AppendLine("    MAX(inf.cod_end_informe) AS cod_end_informe")
        sb.AppendLine("FROM gstpr_wm_end_remesas r")
        ' Each derived table keeps, per remesa, the non-deleted characteristic row with the
        ' highest id, meaning the latest value. This first one is an INNER JOIN filtered on
        ' id_valor, so a remesa appears only when its latest END value is Visual, even if an older
        ' row said Visual.
        sb.AppendLine("INNER JOIN (")
        sb.AppendLine("    SELECT d.id_end_remesa, d.id_valor AS car_val")
        sb.AppendLine("    FROM gstpr_wm_datos_caracteristicas_end_remesa d")
        sb.AppendLine("    INNER JOIN (")
        sb.AppendLine("        SELECT id_end_remesa, MAX(id_datos_caracteristicas_end_remesa) AS id_max")
        sb.AppendLine("        FROM gstpr_wm_datos_caracteristicas_end_remesa")
        sb.AppendLine("        WHERE f_eliminar IS NULL AND id_caracteristica = " & sIdCarEnd)
        sb.AppendLine("        GROUP BY id_end_remesa")
        sb.AppendLine("    ) mx ON mx.id_max = d.id_datos_caracteristicas_end_remesa")
        sb.AppendLine("    WHERE d.id_valor = " & sIdEndVisual)
        sb.AppendLine(") c_end ON c_end.id_end_remesa = r.id_end_remesa")
        ' Date and location read the text column through LEFT JOINs, so a remesa missing either
        ' still appears with NULL there.
        sb.AppendLine("LEFT JOIN (")
        sb.AppendLine("    SELECT d.id_end_remesa, d.valor AS car_val")
        sb.AppendLine("    FROM gstpr_wm_datos_caracteristicas_end_remesa d")
        sb.AppendLine("    INNER JOIN (")
        sb.AppendLine("        SELECT id_end_remesa, MAX(id_datos_caracteristicas_end_remesa) AS id_max")
        sb.AppendLine("        FROM gstpr_wm_datos_caracteristicas_end_remesa")
        sb.AppendLine("        WHERE f_eliminar IS NULL AND id_caracteristica = " & sIdCarFecha)
        sb.AppendLine("        GROUP BY id_end_remesa")
        sb.AppendLine("    ) mx ON mx.id_max = d.id_datos_caracteristicas_end_remesa")
        sb.AppendLine(") c_fec ON c_fec.id_end_remesa = r.id_end_remesa")
        sb.AppendLine("LEFT JOIN (")
        sb.AppendLine("    SELECT d.id_end_remesa, d.valor AS car_val")
        sb.AppendLine("    FROM gstpr_wm_datos_caracteristicas_end_remesa d")
        sb.AppendLine("    INNER JOIN (")
        sb.AppendLine("        SELECT id_end_remesa, MAX(id_datos_caracteristicas_end_remesa) AS id_max")
        sb.AppendLine("        FROM gstpr_wm_datos_caracteristicas_end_remesa")
        sb.AppendLine("        WHERE f_eliminar IS NULL AND id_caracteristica = " & sIdCarFs)
        sb.AppendLine("        GROUP BY id_end_remesa")
        sb.AppendLine("    ) mx ON mx.id_max = d.id_datos_caracteristicas_end_remesa")
        sb.AppendLine(") c_fs ON c_fs.id_end_remesa = r.id_end_remesa")
        ' Picks the non-deleted inspector link with the lowest id, so each remesa yields one
        ' inspector even when several are assigned.
        sb.AppendLine("LEFT JOIN (")
        sb.AppendLine("    SELECT ri2.id_end_remesa,")
        sb.AppendLine("           MIN(ri2.id_remesa_inspector) AS id_min")
        sb.AppendLine("    FROM DodoM_end_remesa_inspector ri2")
        sb.AppendLine("    WHERE ri2.f_eliminar IS NULL")
        sb.AppendLine("    GROUP BY ri2.id_end_remesa")
        sb.AppendLine(") insp_pick ON insp_pick.id_end_remesa = r.id_end_remesa")
        sb.AppendLine("LEFT JOIN DodoM_end_remesa_inspector dri")
        sb.AppendLine("       ON dri.id_remesa_inspector = insp_pick.id_min")
        sb.AppendLine("LEFT JOIN DodoM_laboratorio_inspector insp")
        sb.AppendLine("       ON insp.id_inspector = dri.id_inspector AND insp.f_eliminar IS NULL")
        ' COUNT(DISTINCT) counts only requirements whose joint is not deleted, because the nested
        ' join turns others into NULLs. The report id and code are each the MAX of their own
        ' column.
        sb.AppendLine("LEFT JOIN gstpr_wm_end_requeridos_r_i ri")
        sb.AppendLine("       ON ri.id_end_remesa = r.id_end_remesa AND ri.f_eliminar IS NULL")
        sb.AppendLine("LEFT JOIN (gstpr_wm_end_requeridos rq INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL)")
        sb.AppendLine("       ON rq.id_end_requerido = ri.id_end_requerido AND rq.f_eliminar IS NULL")
        sb.AppendLine("LEFT JOIN gstpr_wm_end_informes inf")
        sb.AppendLine("       ON inf.id_end_informe = ri.id_end_informe AND inf.f_eliminar IS NULL")
        sb.AppendLine("WHERE r.f_eliminar IS NULL")
        sb.AppendLine("  AND r.id_asunto = " & sIdAsunto)

        If idInspector > 0 Then
            ' This filters on the single inspector chosen through insp_pick, not on every
            ' inspector linked to the remesa.
            sb.AppendLine("  AND dri.id_inspector = " & idInspector.ToString(CultureInfo.InvariantCulture))
        End If

        ' Null becomes an empty string and is trimmed, so a blank filter adds no condition. Single
        ' quotes are doubled, and % and _ get a backslash so they match literally.
        Dim filtroTexto As String = (textoRemesa & "").Trim()
        If filtroTexto.Length > 0 Then
            Dim esc As String = filtroTexto.Replace("\", "\\\\").Replace("'", "''").Replace("%", "\%").Replace("_", "\_")
            sb.AppendLine("  AND r.cod_end_remesa LIKE '%" & esc & "%' ESCAPE '\\'")
        End If

        sb.AppendLine("GROUP BY r.id_end_remesa, r.cod_end_remesa, c_fec.car_val, c_fs.car_val, insp.id_inspector, insp.nombre")

        ' The date bounds go in HAVING because c_fec.car_val is a grouped column. Both bounds are
        ' inclusive and undated remesas pass them. With both set to the same day, only that day's
        ' remesas and undated ones remain.
        If fechaDesde.HasValue OrElse fechaHasta.HasValue Then
            sb.AppendLine("HAVING 1=1")
            If fechaDesde.HasValue Then
                sb.AppendLine("  AND (c_fec.car_val IS NULL OR DATE(c_fec.car_val) >= '" & fechaDesde.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "')")
            End If
            If fechaHasta.HasValue Then
                sb.AppendLine("  AND (c_fec.car_val IS NULL OR DATE(c_fec.car_val) <= '" & fechaHasta.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "')")
            End If
        End If
        ' The newest remesa id comes first.
        sb.AppendLine("ORDER BY r.id_end_remesa DESC;")
        Return sb.ToString()
    End Function

    Public Function CargarListado(funciones As Funciones, idAsunto As Integer,
        Optional fechaDesde As Date? = Nothing, Optional fechaHasta As Date? = Nothing,
        Optional idInspector As Integer = 0, Optional textoRemesa As String = Nothing,
        Optional ByRef errMsg As String = "") As List(Of FilaRemesaVisual)

        Dim lista As New List(Of FilaRemesaVisual)()
        ' errMsg is cleared on entry, and the function always returns a list, never Nothing. An
        ' empty list with an empty errMsg means no matches.
        errMsg = ""
        If funciones Is Nothing OrElse idAsunto <= 0 Then
            errMsg = "Asunto o conexion no validos."
            Return lista
        End If
        ' The Visual id must be known before the SQL is built, since it is embedded in the first
        ' join.
        Dim idEndVisual As Integer = ResolverIdEndVisual(funciones)
        If idEndVisual <= 0 Then
            errMsg = "No se encontro id_end de Visual en el catalogo."
            Return lista
        End If

        Try
            Dim sql As String = SqlListadoRemesasVisual(idAsunto, idEndVisual, fechaDesde, fechaHasta, idInspector, textoRemesa)
            Dim tb As DataTable = funciones.Consulta_datatable(sql, 120)
            If tb Is Nothing Then
                errMsg = "Sin datos o error al consultar remesas Visual."
                Return lista
            End If

            ' Numeric NULLs become 0 through ToInt. Convert.ToString turns DBNull into an empty
            ' string, so the Trim calls get a string.
            For Each row As DataRow In tb.Rows
                Dim item As New FilaRemesaVisual()
                item.IdRemesa = ToInt(row("id_end_remesa"))
                item.CodRemesa = Convert.ToString(row("cod_end_remesa"), CultureInfo.InvariantCulture)
                item.FechaRemesa = ParseFechaCar(row("fecha_remesa_raw"))
                item.IdInspector = ToInt(row("id_inspector"))
                item.NombreInspector = Convert.ToString(row("nombre_inspector"), CultureInfo.CurrentCulture).Trim()
                item.EsTaller = EsUbicacionFsTaller(Convert.ToString(row("ubicacion_fs"), CultureInfo.InvariantCulture))
                item.NUniones = ToInt(row("n_uniones"))
                item.IdInforme = ToInt(row("id_end_informe"))
                item.CodInforme = Convert.ToString(row("cod_end_informe"), CultureInfo.InvariantCulture).Trim()
                ' Estado must be set before Nota, which is derived from it.
                item.Estado = ClasificarEstado(item.CodInforme, item.NUniones)
                item.Nota = NotaEstado(item.Estado)
                lista.Add(item)
            Next
        Catch ex As Exception
            ' An exception keeps the rows already added, so the list can be partial while errMsg
            ' is set.
            errMsg = ex.Message
        End Try
        Return lista
    End Function

    Public Function SiguienteCorrelativoNombreVt(funciones As Funciones, idAsunto As Integer, Optional esTaller As Boolean = True, Optional anio As Integer = 0) As String
        ' The ordinal is shared by the taller and field series, so their codes in one asunto never
        ' reuse a number. The year is not part of the count, so numbering continues across years.
        Dim ordinal As Integer = SiguienteOrdinalVt(funciones, idAsunto)
        Return FormatoNombreVt(esTaller, ordinal, anio)
    End Function

    Public Function SiguienteOrdinalVt(funciones As Funciones, idAsunto As Integer) As Integer
        ' Missing connection or asunto starts the series at 1.
        If funciones Is Nothing OrElse idAsunto <= 0 Then Return 1
        ' Serie de taller VT-Report-S- y resto de la serie VT-Report- (mismo último segmento numérico).
        Dim p As String = PrefijoNombreInformeVt.Replace("'", "''")
        Dim pTaller As String = (PrefijoNombreInformeVt & "S-").Replace("'", "''")
        Dim sIdAsunto As String = idAsunto.ToString(CultureInfo.InvariantCulture)
        ' SUBSTRING_INDEX(..., '-', -1) keeps the text after the last hyphen. "VT-Report-S-26-007"
        ' yields 7, so the next ordinal is 8. Codes with the legacy prefix are not matched by
        ' either LIKE.
        Dim sql As String =
            "SELECT MAX(CAST(SUBSTRING_INDEX(cod_end_informe, '-', -1) AS UNSIGNED)) AS mx " &
            "FROM gstpr_wm_end_informes " &
            "WHERE f_eliminar IS NULL AND id_asunto = " & sIdAsunto & "   " &
            "AND (cod_end_informe LIKE '" & pTaller & "%'        " &
            "OR (cod_end_informe LIKE '" & p & "%'            AND cod_end_informe NOT LIKE '" & pTaller & "%'))"
        Dim mx As Integer = 0
        Try
            ' If the query finds no rows, mx stays 0 and the series starts at 1. A failed query is rethrown.
            Integer.TryParse((funciones.Consulta_string(sql, "mx") & "").Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, mx)
        Catch
            Throw
        End Try
        Return mx + 1
    End Function

    Private Function EsUbicacionFsTaller(valorFs As String) As Boolean
        Dim x As String = (If(valorFs, "")).Trim().ToUpperInvariant()
        ' The comparison ignores case and surrounding spaces. "s", "T" and " taller " are taller;
        ' anything else, including Nothing, is field.
        Return x = "S" OrElse x = "T" OrElse x = "TALLER"
    End Function

    Public Function CargarDetalleUnionesRemesa(funciones As Funciones, idAsunto As Integer, idRemesa As Integer, Optional ByRef errMsg As String = "") As DataTable
        errMsg = ""
        If funciones Is Nothing OrElse idAsunto <= 0 OrElse idRemesa <= 0 Then
            errMsg = "Asunto o remesa no validos."
            Return New DataTable()
        End If
        Try
            Dim sIdAsunto As String = idAsunto.ToString(CultureInfo.InvariantCulture)
            Dim sIdRemesa As String = idRemesa.ToString(CultureInfo.InvariantCulture)
            ' Only requirements whose joint sits on an isometric of this asunto are returned.
            ' Specification, material, welder and WPS come through LEFT JOINs with IFNULL to '',
            ' so missing data shows as empty text. GROUP BY id_end_requerido collapses the
            ' duplicates that several general or production rows would create, and the result is
            ' ordered by isometric and then joint code.
            Dim sql As String =
                "SELECT rq.id_end_requerido, rq.id_union, rq.id_end, " &
                "CONVERT(iso.cod_isometrico USING latin1) AS dwg, " &
                "CONVERT(IFNULL(ue.cod_especificacion, '') USING latin1) AS spec, " &
                "CONVERT(IFNULL(mat.material, '') USING latin1) AS material, " &
                "CONVERT(u.cod_union USING latin1) AS weld, " &
                "CONVERT(IFNULL(tu.tipo_union, '') USING latin1) AS tipo, " &
                "CONVERT(IFNULL(dia.diametro_pulgadas, '') USING latin1) AS diametro, " &
                "CONVERT(IFNULL(sch.`schedule`, '') USING latin1) AS thickness, " &
                "CONVERT(IFNULL(emp.cod_soldador, '') USING latin1) AS welder, " &
                "CONVERT(IFNULL(w.procedimiento, '') USING latin1) AS wps " &
                "FROM gstpr_wm_end_requeridos_r_i ri " &
                "INNER JOIN gstpr_wm_end_requeridos rq ON rq.id_end_requerido = ri.id_end_requerido  " &
                " AND rq.f_eliminar IS NULL " &
                "INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL " &
                "INNER JOIN gstpr_wm_isometricos iso ON iso.id_isometrico = u.id_isometrico  " &
                " AND iso.f_eliminar IS NULL AND iso.id_asunto = " & sIdAsunto & " " &
                "LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g  " &
                " ON g.id_union = u.id_union AND g.f_eliminar IS NULL " &
                "LEFT JOIN gstpr_wm_uniones_especificacion ue ON ue.id_especificacion = g.cod_especificacion " &
                "LEFT JOIN gstpr_iso_diametros dia ON dia.id_diametro = g.diametro " &
                "LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union " &
                "LEFT JOIN gstpr_iso_schedule sch ON sch.id_schedule = g.`schedule` " &
                "LEFT JOIN gstpr_iso_material mat ON mat.id_material = g.material " &
                "LEFT JOIN gstpr_wm_datos_produccion_union pr ON pr.id_union = u.id_union AND pr.f_eliminar IS NULL " &
                "LEFT JOIN empleados emp ON emp.cod_empleado = pr.soldador1 " &
                "LEFT JOIN gstpr_calidad_wps w ON w.id_wps = pr.wps AND w.f_eliminar IS NULL " &
                "WHERE ri.f_eliminar IS NULL " &
                "AND ri.id_end_remesa = " & sIdRemesa & " " &
                "GROUP BY rq.id_end_requerido " &
                "ORDER BY iso.cod_isometrico, u.cod_union"
            Dim tb As DataTable = funciones.Consulta_datatable(sql, 120)
            ' A Nothing result and an exception both return a new DataTable with no columns, so
            ' callers should check errMsg rather than the table's shape.
            If tb Is Nothing Then
                errMsg = "Sin detalle de uniones o error al consultar."
                Return New DataTable()
            End If
            Return tb
        Catch ex As Exception
            errMsg = ex.Message
            Return New DataTable()
        End Try
    End Function

    Public Function IdLaboratorioRemesa(funciones As Funciones, idRemesa As Integer) As Integer
        If funciones Is Nothing OrElse idRemesa <= 0 Then Return 0
        ' The laboratory comes from the remesa edit data loaded by PorcentajeEndMarcajeAcciones,
        ' and 0 is returned when that is Nothing.
        Dim datos As PorcentajeEndMarcajeAcciones.DatosRemesaEdicion = PorcentajeEndMarcajeAcciones.CargarDatosRemesaParaEdicion(funciones, idRemesa)
        If datos Is Nothing Then Return 0
        Return datos.IdLaboratorio
    End Function

    Private Function ToInt(v As Object) As Integer
        ' Nothing and DBNull give 0. Text that NumberStyles.Integer rejects, such as "3.5", also
        ' leaves n at 0.
        If v Is Nothing OrElse v Is DBNull.Value Then Return 0
        Dim n As Integer
        Integer.TryParse(Convert.ToString(v, CultureInfo.InvariantCulture), NumberStyles.Integer, CultureInfo.InvariantCulture, n)
        Return n
    End Function

    Private Function ParseFechaCar(v As Object) As Nullable(Of Date)
        If v Is Nothing OrElse v Is DBNull.Value Then Return Nothing
        ' A value already typed as Date has its time dropped. Text is tried in the current culture
        ' first and then the invariant culture, so text both can read takes the current-culture
        ' reading. Unparsable text returns Nothing.
        If TypeOf v Is Date Then Return CDate(v).Date
        Dim s As String = (Convert.ToString(v, CultureInfo.InvariantCulture) & "").Trim()
        If s.Length = 0 Then Return Nothing
        Dim d As Date
        If Date.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.None, d) Then Return d.Date
        If Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d.Date
        Return Nothing
    End Function

    ''' <summary>
    ''' Holds one mapped row of the listing. The string properties default to "" so unset fields are
    ''' never Nothing.
    ''' </summary>
    Public NotInheritable Class FilaRemesaVisual
        Public Property IdRemesa As Integer
        Public Property CodRemesa As String = ""
        Public Property FechaRemesa As Nullable(Of Date)
        Public Property IdInspector As Integer
        Public Property NombreInspector As String = ""
        Public Property EsTaller As Boolean
        Public Property NUniones As Integer
        Public Property IdInforme As Integer
        Public Property CodInforme As String = ""
        Public Property Estado As String = ""
        Public Property Nota As String = ""
    End Class

End Module
