' Builds and runs the SQL behind the cascading filter lists of the EN report and the per-project
' union/END analysis. Every list loader shares one union FROM block and one WHERE-suffix builder,
' so each list is narrowed by the choices already made above it in the cascade. Every query binds
' the project id as @a. The analysis path first lists the candidate union ids, then runs either
' one query or several batched queries on a single connection held open. The batched results are
' merged into one DataTable. CargarMapaDimensionesUnionInforme separately maps each union to the
' area, circuit, technician and workshop text shown in the report.
Option Strict On
Option Explicit On

Imports System.Data
Imports MySqlConnector

Partial Public Module PorcentajeEndLiberacionConsultas

#Region "Filtros por entidades cascada (informe EN)"

    ''' <summary>
    ''' Returns a dictionary keyed by union id holding the dimension texts used by the report. The
    ''' dictionary is empty when there is no filter or the project id is not positive. The query
    ''' joins the unions FROM block to the dimension and line joins, and appends the report filter
    ''' that SqlFiltroInformeEnd builds with its second argument set to False.
    ''' </summary>
    Public Function CargarMapaDimensionesUnionInforme(f As FiltroInformeEndAreas) As Dictionary(Of Integer, InfoDimensionUnion)
        Dim res As New Dictionary(Of Integer, InfoDimensionUnion)
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return res
        ' The workshop column expression depends on the project and refers to the alias ub, which
        ' must be introduced by the dimension joins added below.
        Dim sqlTaller As String = SqlExprCampoTaller(f.IdAsunto, "ub")
        Dim sqlFiltroUnion As String = SqlFiltroInformeEnd(f, False)
        Dim dt As DataTable = EjecutarConsulta(
            vbCrLf & "SELECT" & vbCrLf &
            "  u.id_union," & vbCrLf &
            "  " & SqlExprCodAreaLatin1() & " AS cod_area," & vbCrLf &
            "  " & SqlIfNullLatin1("ct.cod_circuito", "-") & " AS cod_circuito," & vbCrLf &
            "  " & SqlIfNullLatin1(SqlExprNombreTecnicoCalidad(f.IdAsunto), "-") & " AS nombre_tecnico," & vbCrLf &
            "  " & sqlTaller & " AS campo_taller" & vbCrLf &
            SqlFromUnionesSinReglaEnd(f.IdAsunto) & vbCrLf &
            SqlJoinInformeDimensiones(f.IdAsunto) & vbCrLf &
            SqlJoinInformeLinea() & vbCrLf &
            "WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL" & sqlFiltroUnion,
            Sub(cmd)
                ' The SQL text uses @a where the project id appears, so the parameter must be
                ' bound before execution. The trailing 0 is passed through as EjecutarConsulta's
                ' timeout argument.
                cmd.Parameters.AddWithValue("@a", f.IdAsunto)
            End Sub, 0)
        ' A missing result table gives an empty map, the same result the guard returns for a bad
        ' filter.
        If dt Is Nothing Then Return res
        For Each r As DataRow In dt.Rows
            ' Rows without a union id cannot be keyed and are skipped. If the joins yield several
            ' rows for one union, the indexer assignment lets the last row overwrite the earlier
            ' ones.
            If r.IsNull("id_union") Then Continue For
            Dim idU As Integer = Convert.ToInt32(r("id_union"), Globalization.CultureInfo.InvariantCulture)
            ' Database nulls become "" before trimming. Circuit and technician are already
            ' replaced by "-" in SQL through SqlIfNullLatin1, so a union without a circuit shows
            ' "-" rather than an empty string.
            res(idU) = New InfoDimensionUnion() With {
                .CodArea = Convert.ToString(If(r.IsNull("cod_area"), "", r("cod_area")), Globalization.CultureInfo.InvariantCulture).Trim(),
                .CodCircuito = Convert.ToString(If(r.IsNull("cod_circuito"), "", r("cod_circuito")), Globalization.CultureInfo.InvariantCulture).Trim(),
                .NombreTecnico = Convert.ToString(If(r.IsNull("nombre_tecnico"), "", r("nombre_tecnico")), Globalization.CultureInfo.InvariantCulture).Trim(),
                .CampoTaller = Convert.ToString(If(r.IsNull("campo_taller"), "", r("campo_taller")), Globalization.CultureInfo.InvariantCulture).Trim()
            }
        Next
        Return res
    End Function

    ''' <summary>Base de uniones además de reglas (FROM … solo cascada de entidades para listados).</summary>
    Private Function SqlFromUnionesAlcanceCombo() As String
        ' This FROM block is shared by the cascade lists. The inner join on isometric limits
        ' unions to project @a. Circuit, general isometric data and line are LEFT joins, so unions
        ' lacking them still appear unless a WHERE predicate on ct or l is added, because such a
        ' predicate drops their null rows. The trailing space lets callers append extra joins or
        ' WHERE directly.
        Return "FROM gstpr_wm_uniones u " &
               "INNER JOIN gstpr_wm_isometricos i " &
               "ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = @a " &
               "LEFT JOIN gstpr_wm_circuitos ct " &
               "ON ct.id_circuito = u.id_circuito AND ct.f_eliminar IS NULL " &
               "LEFT JOIN gstpr_wm_datos_caracteristicas_isometrico_generales gi " &
               "ON gi.id_isometrico = i.id_isometrico AND gi.f_eliminar IS NULL " &
               "LEFT JOIN gstpr_iso_linea l ON l.id_linea = gi.linea AND l.f_eliminar IS NULL "
    End Function

    ''' <summary>
    ''' Predicados sobre uniones (u) e isométrico (i) para acotar filtros en cascada:
    ''' unidad contrato, circuito, isométrico y línea; no incluye especificación, tipo de unión, zona trabajo ni EN.
    ''' </summary>
    Private Function SqlFiltroAlcanceComboInforme(idContratoUnidad As Integer, idCircuito As Integer, codCircuito As String, codLinea As String, codIsometrico As String) As String
        ' Each active criterion adds a fragment that starts with " AND". With all criteria zero or
        ' blank the method returns an empty string, so callers can append it to their WHERE
        ' unchanged. Example: (5, 0, " C1 ", "", "") gives " AND i.id_contrato_unidad = 5 AND
        ' ct.cod_circuito = " followed by the Latin1 literal of C1.
        Dim parts As New List(Of String)()
        If idContratoUnidad > 0 Then
            ' Integer ids are formatted with the invariant culture and inlined; text values are
            ' trimmed and embedded through SqlLiteralLatin1.
            parts.Add(" AND i.id_contrato_unidad = " & idContratoUnidad.ToString(Globalization.CultureInfo.InvariantCulture))
        End If
        ' The circuit id wins over the circuit code; the code is used only when the id is zero or
        ' negative.
        If idCircuito > 0 Then
            parts.Add(" AND u.id_circuito = " & idCircuito.ToString(Globalization.CultureInfo.InvariantCulture))
        ElseIf Not String.IsNullOrWhiteSpace(codCircuito) Then
            parts.Add(" AND ct.cod_circuito = " & importacion_datos_cliente.SqlLiteralLatin1(codCircuito.Trim()))
        End If
        If Not String.IsNullOrWhiteSpace(codLinea) Then
            parts.Add(" AND l.linea = " & importacion_datos_cliente.SqlLiteralLatin1(codLinea.Trim()))
        End If
        If Not String.IsNullOrWhiteSpace(codIsometrico) Then
            parts.Add(" AND i.cod_isometrico = " & importacion_datos_cliente.SqlLiteralLatin1(codIsometrico.Trim()))
        End If
        Return String.Concat(parts)
    End Function

    ''' <summary>
    ''' Circuit list, the first level below the contract unit, so only the unit filter is passed on.
    ''' Unions with no circuit are excluded so that no null entry appears in the list.
    ''' </summary>
    Public Function CargarCircuitosInformeEnd(idAsunto As Integer, Optional idContratoUnidad As Integer = 0) As DataTable
        Dim wExtra As String = SqlFiltroAlcanceComboInforme(idContratoUnidad, 0, "", "", "")
        Return EjecutarConsulta(
            "SELECT DISTINCT ct.id_circuito, ct.cod_circuito " &
            SqlFromUnionesAlcanceCombo() &
            "WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL AND u.id_circuito IS NOT NULL" & wExtra &
            " ORDER BY ct.cod_circuito",
            Sub(cmd)
                cmd.Parameters.AddWithValue("@a", idAsunto)
            End Sub, 0)
    End Function

    ''' <summary>
    ''' Technicians come from the zone-technician assignment table, not from the unions, so only the
    ''' contract unit narrows them. A row qualifies only if it is active, the current server date
    ''' falls inside its optional start and end dates, and it has either an employee code or a
    ''' non-blank name.
    ''' </summary>
    Public Function CargarTecnicosCalidadInformeEnd(idAsunto As Integer, Optional idContratoUnidad As Integer = 0) As DataTable
        Dim wExtra As String = If(idContratoUnidad > 0, " AND zt.id_contrato_unidad = " & idContratoUnidad.ToString(Globalization.CultureInfo.InvariantCulture), "")
        Return EjecutarConsulta(
            "SELECT DISTINCT " & SqlExprNombreTecnicoZona("zt") & " AS nombre_tecnico " &
            "FROM DodoM_asunto_pe_zona_tecnico zt " &
            "LEFT JOIN empleados e ON e.cod_empleado = zt.cod_empleado " &
            "WHERE zt.id_asunto = @a " &
            "AND zt.activo = 1 " &
            "AND (zt.f_fin IS NULL OR zt.f_fin >= CURDATE()) " &
            "AND (zt.f_inicio IS NULL OR zt.f_inicio <= CURDATE()) " &
            "AND (zt.cod_empleado IS NOT NULL OR TRIM(IFNULL(" & importacion_datos_cliente.SqlExprTextoLatin1("zt.nombre_tecnico") & ", " & importacion_datos_cliente.SqlLiteralLatin1("") & ")) <> " & importacion_datos_cliente.SqlLiteralLatin1("") & ")" & wExtra &
            " ORDER BY nombre_tecnico",
            Sub(cmd)
                cmd.Parameters.AddWithValue("@a", idAsunto)
            End Sub, 0)
    End Function

    ''' <summary>
    ''' The inner query collects the distinct combinations of specification, joint type, zone and
    ''' diameter of welded unions in scope. A union counts as welded only if its weld date is set
    ''' with a year above 1. Project rules are then matched to those combinations, and the ENDs of
    ''' the matching rules are returned. A null rule column acts as a wildcard; for example, a rule
    ''' with only id_diametro set matches every combination with that diameter. Joint-type matching
    ''' is delegated to SqlCondReglaTipoUnionCoincide.
    ''' </summary>
    Public Function CargarEndsInformeEnd(idAsunto As Integer, Optional idContratoUnidad As Integer = 0, Optional idCircuito As Integer = 0, Optional codCircuito As String = "", Optional codLinea As String = "", Optional codIsometrico As String = "") As DataTable
        Dim wExtra As String = SqlFiltroAlcanceComboInforme(idContratoUnidad, idCircuito, codCircuito, codLinea, codIsometrico)
        Return EjecutarConsulta(
            "SELECT DISTINCT en.id_end, en.cod_end " &
            "FROM (" &
            "SELECT DISTINCT g.cod_especificacion, g.tipo_union, g.zona_trabajo, g.diametro " &
            SqlFromUnionesAlcanceCombo() &
            "INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g " &
            "ON g.id_union = u.id_union AND g.f_eliminar IS NULL " &
            "INNER JOIN gstpr_wm_datos_produccion_union p " &
            "ON p.id_union = u.id_union AND p.f_eliminar IS NULL " &
            " AND p.fecha_soldado IS NOT NULL AND YEAR(p.fecha_soldado) > 1 " &
            "WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL" & wExtra &
            ") combos " &
            "INNER JOIN dodom_especificacion_porcentaje_end r " &
            "ON r.id_asunto = @a AND r.f_eliminar IS NULL " &
            " AND (r.id_especificacion IS NULL OR r.id_especificacion = combos.cod_especificacion)" &
            SqlCondReglaTipoUnionCoincide("r", "combos") &
            " AND (r.id_ubicacion IS NULL OR r.id_ubicacion = combos.zona_trabajo) " &
            " AND (r.id_diametro IS NULL OR r.id_diametro = combos.diametro) " &
            "INNER JOIN gstpr_wm_end en ON en.id_end = r.id_end " &
            SqlOrderByGstprWmEndCodOnly("en"),
            Sub(cmd)
                cmd.Parameters.AddWithValue("@a", idAsunto)
            End Sub, 0)
    End Function

    ''' <summary>
    ''' Line list filtered by unit and circuit. Null or blank line codes are dropped, so unions
    ''' without a line add no empty entry.
    ''' </summary>
    Public Function CargarLineasInformeEnd(idAsunto As Integer, Optional idContratoUnidad As Integer = 0, Optional idCircuito As Integer = 0, Optional codCircuito As String = "") As DataTable
        Dim wExtra As String = SqlFiltroAlcanceComboInforme(idContratoUnidad, idCircuito, codCircuito, "", "")
        Return EjecutarConsulta(
            "SELECT DISTINCT l.linea AS cod_linea " &
            SqlFromUnionesAlcanceCombo() &
            "WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL AND l.linea IS NOT NULL AND TRIM(l.linea) <> ''" & wExtra &
            " ORDER BY cod_linea",
            Sub(cmd)
                cmd.Parameters.AddWithValue("@a", idAsunto)
            End Sub, 0)
    End Function

    ''' <summary>
    ''' Isometric list filtered by every level above it, that is unit, circuit and line.
    ''' </summary>
    Public Function CargarIsometricosInformeEnd(idAsunto As Integer, Optional idContratoUnidad As Integer = 0, Optional idCircuito As Integer = 0, Optional codCircuito As String = "", Optional codLinea As String = "") As DataTable
        Dim wExtra As String = SqlFiltroAlcanceComboInforme(idContratoUnidad, idCircuito, codCircuito, codLinea, "")
        Return EjecutarConsulta(
            "SELECT DISTINCT i.id_isometrico, i.cod_isometrico " &
            SqlFromUnionesAlcanceCombo() &
            "WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL" & wExtra &
            " ORDER BY i.cod_isometrico",
            Sub(cmd)
                cmd.Parameters.AddWithValue("@a", idAsunto)
            End Sub, 0)
    End Function

    ''' <summary>
    ''' The specification, joint-type, zone and diameter lists all take the full cascade scope. Each
    ''' uses inner joins to the general union data and to its catalogue, so unions lacking either
    ''' one are left out. These lists return id/cod pairs sorted by code.
    ''' </summary>
    Public Function CargarEspecificacionesInformeEnd(idAsunto As Integer, Optional idContratoUnidad As Integer = 0, Optional idCircuito As Integer = 0, Optional codCircuito As String = "", Optional codLinea As String = "", Optional codIsometrico As String = "") As DataTable
        Dim wExtra As String = SqlFiltroAlcanceComboInforme(idContratoUnidad, idCircuito, codCircuito, codLinea, codIsometrico)
        Return EjecutarConsulta(
            "SELECT DISTINCT g.cod_especificacion AS id, esp.cod_especificacion AS cod " &
            SqlFromUnionesAlcanceCombo() &
            "INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g " &
            "ON g.id_union = u.id_union AND g.f_eliminar IS NULL " &
            "INNER JOIN gstpr_wm_uniones_especificacion esp " &
            "ON esp.id_especificacion = g.cod_especificacion " &
            "WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL AND g.cod_especificacion IS NOT NULL" & wExtra &
            " ORDER BY cod",
            Sub(cmd)
                cmd.Parameters.AddWithValue("@a", idAsunto)
            End Sub, 0)
    End Function

    Public Function CargarTiposUnionInformeEnd(idAsunto As Integer, Optional idContratoUnidad As Integer = 0, Optional idCircuito As Integer = 0, Optional codCircuito As String = "", Optional codLinea As String = "", Optional codIsometrico As String = "") As DataTable
        Dim wExtra As String = SqlFiltroAlcanceComboInforme(idContratoUnidad, idCircuito, codCircuito, codLinea, codIsometrico)
        Return EjecutarConsulta(
            "SELECT DISTINCT g.tipo_union AS id, tu.tipo_union AS cod " &
            SqlFromUnionesAlcanceCombo() &
            "INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g " &
            "ON g.id_union = u.id_union AND g.f_eliminar IS NULL " &
            "INNER JOIN gstpr_iso_tipo_union tu " &
            "ON tu.id_tipo_union = g.tipo_union " &
            "WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL AND g.tipo_union IS NOT NULL" & wExtra &
            " ORDER BY cod",
            Sub(cmd)
                cmd.Parameters.AddWithValue("@a", idAsunto)
            End Sub, 0)
    End Function

    Public Function CargarZonasInformeEnd(idAsunto As Integer, Optional idContratoUnidad As Integer = 0, Optional idCircuito As Integer = 0, Optional codCircuito As String = "", Optional codLinea As String = "", Optional codIsometrico As String = "") As DataTable
        Dim wExtra As String = SqlFiltroAlcanceComboInforme(idContratoUnidad, idCircuito, codCircuito, codLinea, codIsometrico)
        Return EjecutarConsulta(
            "SELECT DISTINCT g.zona_trabajo AS id, ub.cod_ubicacion AS cod " &
            SqlFromUnionesAlcanceCombo() &
            "INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g " &
            "ON g.id_union = u.id_union AND g.f_eliminar IS NULL " &
            "INNER JOIN gstpr_wm_ubicacion ub " &
            "ON ub.id_ubicacion = g.zona_trabajo " &
            "WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL AND g.zona_trabajo IS NOT NULL" & wExtra &
            " ORDER BY cod",
            Sub(cmd)
                cmd.Parameters.AddWithValue("@a", idAsunto)
            End Sub, 0)
    End Function

    ''' <summary>
    ''' The diameter list returns the inch value only, so distinct diameter ids that share an inch
    ''' value appear as a single entry.
    ''' </summary>
    Public Function CargarDiametrosInformeEnd(idAsunto As Integer, Optional idContratoUnidad As Integer = 0, Optional idCircuito As Integer = 0, Optional codCircuito As String = "", Optional codLinea As String = "", Optional codIsometrico As String = "") As DataTable
        Dim wExtra As String = SqlFiltroAlcanceComboInforme(idContratoUnidad, idCircuito, codCircuito, codLinea, codIsometrico)
        Return EjecutarConsulta(
            "SELECT DISTINCT dia.diametro_pulgadas AS cod_diametro " &
            SqlFromUnionesAlcanceCombo() &
            "INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g " &
            "ON g.id_union = u.id_union AND g.f_eliminar IS NULL " &
            "INNER JOIN gstpr_iso_diametros dia " &
            "ON dia.id_diametro = g.diametro " &
            "WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL AND dia.diametro_pulgadas IS NOT NULL" & wExtra &
            " ORDER BY cod_diametro",
            Sub(cmd)
                cmd.Parameters.AddWithValue("@a", idAsunto)
            End Sub, 0)
    End Function
#End Region

#Region "Análisis unión END — TABLA resumen (unificado por proyecto)"

    ''' <summary>
    ''' Fragmento JOIN producción para el análisis agregado (proyecto / catálogo).
    ''' </summary>
    Private Function SqlJoinProduccionAnalisisAgregado(catalogoObra As Boolean) As String
        ' For the works catalogue a LEFT join keeps unions without production, leaving the p
        ' columns null. Otherwise only unions with a weld date whose year is above 1 are kept, the
        ' same rule the END list applies.
        If catalogoObra Then
            Return vbCrLf & "LEFT JOIN gstpr_wm_datos_produccion_union p" & vbCrLf &
                   "  ON p.id_union = u.id_union AND p.f_eliminar IS NULL"
        End If
        Return vbCrLf & "INNER JOIN gstpr_wm_datos_produccion_union p" & vbCrLf &
               "  ON p.id_union = u.id_union AND p.f_eliminar IS NULL" & vbCrLf &
               " AND p.fecha_soldado IS NOT NULL AND YEAR(p.fecha_soldado) > 1"
    End Function

    ''' <summary>Último batch (END) por unión y END de la regla, con rn_bh_pick=1 (una fila por u × r.id_end).</summary>
    Private Function SqlJoinBatchAnalisisUnionEnd(idAsunto As Integer) As String
        ' Keeps one batch per union and END: the latest row by modification date, falling back to
        ' creation date, with the highest batch id breaking ties. Because ROW_NUMBER picks a
        ' single row, the outer LEFT JOIN cannot multiply union rows. The project id is inlined
        ' here, and the fragment relies on the outer aliases u and r.
        Dim aid As String = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        Return vbCrLf & "LEFT JOIN (" & vbCrLf &
               "  SELECT id_union, id_end, batch_no_ep" & vbCrLf &
               "  FROM (" & vbCrLf &
               "    SELECT bu.id_union, bh.id_end, bh.batch_no_ep," & vbCrLf &
               "           ROW_NUMBER() OVER (" & vbCrLf &
               "             PARTITION BY bu.id_union, bh.id_end" & vbCrLf &
               "             ORDER BY IFNULL(bh.f_modif, bh.f_crear) DESC, bh.id_batch DESC" & vbCrLf &
               "           ) AS rn_bh_pick" & vbCrLf &
               "    FROM DodoM_porcentaje_end_batch_union bu" & vbCrLf &
               "    INNER JOIN DodoM_porcentaje_end_batch bh" & vbCrLf &
               "      ON bh.id_batch = bu.id_batch AND bh.f_eliminar IS NULL AND bh.id_asunto = " & aid & vbCrLf &
               "  ) bh_pick WHERE rn_bh_pick = 1" & vbCrLf &
               ") bh ON bh.id_union = u.id_union AND bh.id_end = r.id_end"
    End Function

    Private Function SqlCteAnalisisUnionEndRanked(f As FiltroInformeEndAreas, catalogoObra As Boolean) As String
        ' The CTE yields one row per union and candidate rule, with the END data, requirement,
        ' remittance/report and batch columns attached. rn_regla_prio ranks the rules for the same
        ' union and END using SqlOrderByReglaPrioridadEspecificidad, and consumers keep rank 1 so
        ' each union gets exactly one rule per END. Only joint types that count as welds or
        ' supports take part. Specification matching changes with catalogoObra, and extra union
        ' filters come from SqlFiltroInformeEnd with True.
        Dim aid As String = f.IdAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim extraUnion As String = SqlFiltroInformeEnd(f, True)
        Return "detalle_regla_rank AS (" & vbCrLf &
               "SELECT" & vbCrLf &
               "  u.id_union," & vbCrLf &
               "  i.id_contrato_unidad," & vbCrLf &
               "  " & SqlExprCodAreaLatin1() & " AS cod_area," & vbCrLf &
               "  en.cod_end," & vbCrLf &
               "  en.id_end," & vbCrLf &
               "  r.porcentaje," & vbCrLf &
               "  CASE WHEN " & SqlCondicionUnionConProduccion("p") & " THEN 1 ELSE 0 END AS tiene_produccion," & vbCrLf &
               "  rq.id_end_requerido," & vbCrLf &
               "  IFNULL(rq.liberado, 0) AS liberado," & vbCrLf &
               "  rq.v_b_ok," & vbCrLf &
               "  rq.n_a," & vbCrLf &
               "  ri_u.id_end_remesa," & vbCrLf &
               "  ri_u.id_end_informe," & vbCrLf &
               "  IFNULL(bh.batch_no_ep, '') AS batch_no_ep," & vbCrLf &
               "  ROW_NUMBER() OVER (" & vbCrLf &
               "    PARTITION BY u.id_union, r.id_end" & vbCrLf &
               "    ORDER BY " & SqlOrderByReglaPrioridadEspecificidad("r", "g") & vbCrLf &
               "  ) AS rn_regla_prio" & vbCrLf &
               "FROM gstpr_wm_uniones u" & vbCrLf &
               "INNER JOIN gstpr_wm_isometricos i" & vbCrLf &
               "  ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & aid & vbCrLf &
               "INNER JOIN dodom_especificacion_porcentaje_end r" & vbCrLf &
               "  ON r.f_eliminar IS NULL AND r.id_asunto = " & aid & vbCrLf &
               "INNER JOIN gstpr_wm_end en ON en.id_end = r.id_end" & vbCrLf &
               "INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g" & vbCrLf &
               "  ON g.id_union = u.id_union AND g.f_eliminar IS NULL" & vbCrLf &
               SqlCondReglaEspecificacionMarcaje("r", "g", catalogoObra) &
               SqlCondReglaTipoUnionCoincide("r", "g") & vbCrLf &
               " AND (r.id_ubicacion IS NULL OR r.id_ubicacion = g.zona_trabajo)" & vbCrLf &
               " AND (r.id_diametro IS NULL OR r.id_diametro = g.diametro)" &
               SqlCondReglaMaterialCoincide("r", "g") & vbCrLf &
               "INNER JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union" & vbCrLf &
               " AND (IFNULL(tu.cuenta_soldadas, 0) = 1 OR IFNULL(tu.cuenta_soportes, 0) = 1)" & vbCrLf &
               SqlJoinProduccionAnalisisAgregado(catalogoObra) & vbCrLf &
               SqlJoinBatchAnalisisUnionEnd(f.IdAsunto) & vbCrLf &
               "LEFT JOIN gstpr_wm_uniones_especificacion esp ON esp.id_especificacion = g.cod_especificacion" & vbCrLf &
               "LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo" & vbCrLf &
               "LEFT JOIN gstpr_iso_diametros dia ON dia.id_diametro = g.diametro" & vbCrLf &
               "LEFT JOIN gstpr_wm_end_requeridos rq" & vbCrLf &
               "  ON rq.id_union = u.id_union AND rq.id_end = r.id_end AND rq.f_eliminar IS NULL" & vbCrLf &
               SqlJoinRiEndUltimoPorAsunto(f.IdAsunto) & vbCrLf &
               SqlJoinInformeDimensiones(f.IdAsunto) & vbCrLf &
               SqlJoinInformeLinea() & vbCrLf &
               "WHERE u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0" & extraUnion & vbCrLf &
               ")"
    End Function

    ''' <summary>
    ''' Produces two row levels joined by UNION ALL. 'UNIDAD_END' rows are grouped by unit, area,
    ''' END and percentage and carry all counters. 'AREA' rows carry only the union count, so six
    ''' literal zeros pad them to the same column count. Sorting by nivel places 'AREA' before
    ''' 'UNIDAD_END'. An area row counts a union once even when it needs several ENDs, while the
    ''' union is counted once in each of its END rows.
    ''' </summary>
    Private Function SqlAnalisisAgregadoUnificado(f As FiltroInformeEndAreas, catalogoObra As Boolean) As String
        Return vbCrLf & "WITH " & SqlCteAnalisisUnionEndRanked(f, catalogoObra) & "," & vbCrLf &
               "ranked AS (" & vbCrLf &
               "  SELECT * FROM detalle_regla_rank WHERE rn_regla_prio = 1" & vbCrLf &
               ")" & vbCrLf &
               "SELECT" & vbCrLf &
               "  'UNIDAD_END' AS nivel," & vbCrLf &
               "  id_contrato_unidad," & vbCrLf &
               "  cod_area," & vbCrLf &
               "  cod_end," & vbCrLf &
               "  porcentaje," & vbCrLf &
               "  COUNT(DISTINCT id_union) AS uniones," & vbCrLf &
               "  COUNT(DISTINCT CASE WHEN tiene_produccion = 1 THEN id_union END) AS uniones_producidas," & vbCrLf &
               "  COUNT(DISTINCT CASE WHEN tiene_produccion = 1 AND id_end_requerido IS NOT NULL THEN id_union END) AS marcadas," & vbCrLf &
               "  COUNT(DISTINCT CASE WHEN tiene_produccion = 1 AND id_end_remesa IS NOT NULL THEN id_union END) AS remesa," & vbCrLf &
               "  COUNT(DISTINCT CASE WHEN tiene_produccion = 1 AND v_b_ok IS NOT NULL AND YEAR(IFNULL(v_b_ok, '1900-01-01')) > 1" & vbCrLf &
               "    AND id_end_informe IS NULL AND id_end_remesa IS NULL AND IFNULL(liberado, 0) = 0 THEN id_union END) AS ok_sin_informe," & vbCrLf &
               "  COUNT(DISTINCT CASE WHEN tiene_produccion = 1 AND " & SqlExprUnionEndLiberadaAnalisisCol("ranked.id_end_requerido") & " THEN id_union END) AS informe_liberadas," & vbCrLf &
               "  COUNT(DISTINCT CASE WHEN porcentaje > 0 AND porcentaje < 100 AND TRIM(IFNULL(batch_no_ep, '')) <> '' THEN batch_no_ep END) AS batches_distintos" & vbCrLf &
               "FROM ranked" & vbCrLf &
               "GROUP BY id_contrato_unidad, cod_area, cod_end, porcentaje" & vbCrLf &
               "UNION ALL" & vbCrLf &
               "SELECT" & vbCrLf &
               "  'AREA' AS nivel," & vbCrLf &
               "  0 AS id_contrato_unidad," & vbCrLf &
               "  cod_area," & vbCrLf &
               "  NULL AS cod_end," & vbCrLf &
               "  NULL AS porcentaje," & vbCrLf &
               "  COUNT(DISTINCT id_union) AS uniones," & vbCrLf &
               "  0, 0, 0, 0, 0, 0" & vbCrLf &
               "FROM ranked" & vbCrLf &
               "GROUP BY cod_area" & vbCrLf &
               "ORDER BY nivel, cod_area, cod_end, porcentaje"
    End Function

    ''' <summary>
    ''' Returns the ranked detail rows, rank 1 only, not aggregated. The result is an empty table
    ''' when the project id is not positive or there are no candidate unions. The filter object
    ''' carries only the project id. progresoLotes receives the current batch number and the total,
    ''' both counted from 1.
    ''' </summary>
    Public Function CargarAnalisisUnionEndProyecto(idAsunto As Integer, catalogoObra As Boolean, Optional progresoLotes As Action(Of Integer, Integer) = Nothing) As DataTable
        If idAsunto <= 0 Then Return New DataTable()
        Dim filtro As New FiltroInformeEndAreas() With {.IdAsunto = idAsunto}
        Dim idsUnion As List(Of Integer) = ListarUnionesAnalisisProyecto(idAsunto, catalogoObra)
        If idsUnion.Count = 0 Then Return New DataTable()

        Dim configurar = Sub(cmd As MySqlCommand)
                             cmd.Parameters.AddWithValue("@a", idAsunto)
                         End Sub
        Dim timeoutSeg As Integer = TimeoutConsultaPeSinLimiteSeg
        ' Nothing produces the query without a union restriction. A list produces the same query
        ' with an IN clause of the comma-joined integer ids.
        Dim construirSql = Function(idsLote As IList(Of Integer)) As String
                               Dim sql As String = "WITH " & SqlCteAnalisisUnionEndRankedCache(filtro, catalogoObra) & vbCrLf & "SELECT * FROM detalle_regla_rank WHERE rn_regla_prio = 1"
                               If idsLote Is Nothing Then Return sql
                               ' The id list is added by text substitution: String.Replace appends
                               ' the IN clause after every occurrence of this exact condition. If
                               ' the generated SQL lacks the text verbatim, the SQL is left
                               ' unchanged and no restriction applies.
                               Dim condBase As String = "WHERE u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0"
                               Return sql.Replace(condBase, condBase & " AND u.id_union IN (" & String.Join(",", idsLote) & ")")
                           End Function

        ' When the union count fits in one batch, a single query runs with no id list and progress
        ' is reported once as (1, 1).
        If idsUnion.Count <= TamanoLoteUnionesAnalisisEnd Then
            If progresoLotes IsNot Nothing Then progresoLotes.Invoke(1, 1)
            Return EjecutarConsulta(construirSql(Nothing), configurar, timeoutSeg)
        End If

        ' VB's / operator divides as floating point, so Ceiling rounds up correctly. For example,
        ' 2,500 ids with a batch size of 1,000 give 3 batches.
        Dim totalLotes As Integer = CInt(Math.Ceiling(idsUnion.Count / TamanoLoteUnionesAnalisisEnd))
        ' A single connection serves every batch. Auto-close is suspended so batch queries do not
        ' close it between calls, and the Finally block restores auto-close and closes the
        ' connection even if a batch throws.
        Dim cn As New Conexion(Nothing)
        Try
            cn.SuspenderAutoCierreConexion()
            If Not cn.IsOpen() Then cn.AbrirConexion(False)
            If Not cn.IsOpen() Then
                Throw New InvalidOperationException("No se pudo abrir la conexión MySQL para análisis END.")
            End If
            Dim acumulado As DataTable = Nothing
            Dim numLote As Integer = 0
            ' Progress is reported before each batch runs. Each batch takes the next slice of the
            ' ordered id list.
            For inicio As Integer = 0 To idsUnion.Count - 1 Step TamanoLoteUnionesAnalisisEnd
                numLote += 1
                If progresoLotes IsNot Nothing Then progresoLotes.Invoke(numLote, totalLotes)
                ' The last slice can be shorter; with 2,500 ids and batches of 1,000 the third
                ' slice holds 500.
                Dim tamLote As Integer = Math.Min(TamanoLoteUnionesAnalisisEnd, idsUnion.Count - inicio)
                Dim lote As New List(Of Integer)(tamLote)
                For j As Integer = 0 To tamLote - 1
                    lote.Add(idsUnion(inicio + j))
                Next
                Dim parcial As DataTable = EjecutarConsultaEnConexion(cn, construirSql(lote), configurar, timeoutSeg)
                ' The schema is cloned from the first partial result. Every batch uses the same
                ' SQL shape, so later rows import into matching columns.
                If acumulado Is Nothing Then acumulado = parcial.Clone()
                For Each fila As DataRow In parcial.Rows
                    acumulado.ImportRow(fila)
                Next
            Next
            Return If(acumulado, New DataTable())
        Finally
            cn.ReanudarAutoCierreConexion()
            cn.CerrarConexion()
        End Try
    End Function

    ''' <summary>
    ''' Lists the candidate unions in ascending id order: unions of the project that have general
    ''' data and a joint type counting as weld or support, with the production join chosen by
    ''' catalogoObra. Rules are not joined here, so a batch may return no rows for some of these
    ''' ids.
    ''' </summary>
    Private Function ListarUnionesAnalisisProyecto(idAsunto As Integer, catalogoObra As Boolean) As List(Of Integer)
        Dim aid As String = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim sqlProduccion As String = SqlJoinProduccionAnalisisAgregado(catalogoObra)
        Dim dt As DataTable = EjecutarConsulta(
            "SELECT DISTINCT u.id_union " &
            "FROM gstpr_wm_uniones u " &
            "INNER JOIN gstpr_wm_isometricos i " &
            "  ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & aid & " " &
            "INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g " &
            "  ON g.id_union = u.id_union AND g.f_eliminar IS NULL " &
            "INNER JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union " &
            " AND (IFNULL(tu.cuenta_soldadas, 0) = 1 OR IFNULL(tu.cuenta_soportes, 0) = 1) " &
            sqlProduccion &
            " WHERE u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0 " &
            "ORDER BY u.id_union",
            Sub(cmd)
                cmd.Parameters.AddWithValue("@a", idAsunto)
            End Sub, TimeoutConsultaPeSinLimiteSeg)
        ' The list is presized to the row count. A null table gives an empty list, which the
        ' caller turns into an empty DataTable.
        Dim ids As New List(Of Integer)(If(dt IsNot Nothing, dt.Rows.Count, 0))
        If dt IsNot Nothing Then
            For Each r As DataRow In dt.Rows
                ids.Add(Convert.ToInt32(r("id_union"), Globalization.CultureInfo.InvariantCulture))
            Next
        End If
        Return ids
    End Function

#End Region
End Module
