' Builds the per-day report hierarchy ("cascada") of test requirements by grouping dimension and
' END code, along with the KPIs and waterfall series taken from it. Rows come from one of three
' sources: a precomputed analysis board (cuadro), the persisted state-scope table queried at
' isometric level, or a direct SQL count over the base requirement tables, with a later source
' used when an earlier one yields nothing or does not apply. Each path feeds rows through
' AgregarFilaCascada into the schema from CrearEsquemaCascada, where pending and surplus are
' balanced by one shared rule, and hands the result to UnificarFilasUtRxPorCodEnd. The filter's
' IncluirVisual and IncluirRxAtt flags, read by TieneExclusionEndsOpcionales and
' EndOpcionalExcluido, decide whether the codes in CodEndVisual and CodEndRxAtt are dropped.
Partial Public Module InformesPorDiaConsultas

    ' ================================================================
    '  FILTRADO ESPECIALIZADO DEL WDUMP POR CODICE ENDS
    ' ================================================================

    Private Function FiltrarTablaWdumpPorEnds(dt As DataTable, f As FiltroInformesConsulta) As DataTable
        ' Drops rows whose cod_end is an optional END excluded by the filter. A null table comes
        ' back as a new empty table, and a table with no rows or no cod_end column is returned as
        ' given without going through UnificarFilasUtRxPorCodEnd.
        If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse Not dt.Columns.Contains("cod_end") Then
            Return If(dt, New DataTable())
        End If

        ' DBNull is not Nothing, so If(row("cod_end"), "") passes DBNull through, and its ToString
        ' yields an empty string, which EndOpcionalExcluido never excludes; rows with blank codes
        ' therefore survive.
        Dim filas = dt.AsEnumerable().
            Where(Function(row) Not EndOpcionalExcluido(If(row("cod_end"), "").ToString().Trim(), f)).
            ToList()

        If filas.Count = 0 Then
            ' When every row is excluded, Clone keeps the column schema with no rows, so callers
            ' can still read the columns.
            Return dt.Clone()
        End If

        ' If nothing was removed, the original instance is reused instead of copied;
        ' CopyToDataTable is only reached with at least one row, since it throws on an empty
        ' sequence.
        Dim resultado = If(filas.Count = dt.Rows.Count, dt, filas.CopyToDataTable())
        Return UnificarFilasUtRxPorCodEnd(resultado)
    End Function

    ' ================================================================
    '  CUADRO DE MANDO — LECTURAS DESDE CUADRO YA CALCULADO
    ' ================================================================

    Private Function ExtraerKpisDesdeCuadro(cuadro As PorcentajeEndLiberacionAnalisis.CuadroAnalisisEnd) As KpisCascadaEnd
        ' Turns the board's global summary into KPIs: Ensayadas is informe_liberadas plus
        ' ok_sin_informe, and Pendientes is what remains of the required count after tests and
        ' shipped-untested joints, floored at zero. Example: req 10, informe_liberadas 4,
        ' ok_sin_informe 3 and remesa 2 give Ensayadas 7, Pendientes 1 and EndDeMas 0; with
        ' ok_sin_informe 6 instead, Pendientes is 0 and EndDeMas is 2.
        Dim k As New KpisCascadaEnd With {
            .OrigenDatos = If(cuadro.OrigenDatos, "")
        }
        Dim rg = cuadro.ResumenGlobal
        Dim totalUniones = LeerMetricaResumen(rg, "total_uniones")
        k.Requeridas = LeerMetricaResumen(rg, "req")
        Dim informeLib = LeerMetricaResumen(rg, "informe_liberadas")
        Dim okSinInforme = LeerMetricaResumen(rg, "ok_sin_informe")
        Dim remesa = LeerMetricaResumen(rg, "remesa")
        k.Liberadas = informeLib
        k.Ensayadas = informeLib + okSinInforme
        ' A negative remesa is clamped to zero before it enters the balance.
        k.RemesaSinEnsayo = Math.Max(remesa, 0)
        k.Pendientes = Math.Max(k.Requeridas - k.Ensayadas - k.RemesaSinEnsayo, 0)
        k.EndDeMas = CalcularEndDeMas(k.Requeridas, k.Ensayadas, k.RemesaSinEnsayo, k.Pendientes)
        ' Coverage compares total_uniones with the required count; Producidas and all inch KPIs
        ' keep their defaults here.
        k.CoberturaMedia = Cobertura(totalUniones, k.Requeridas)
        Return k
    End Function

    ''' <summary>
    ''' Picks the hierarchy source for the requested level. Zona, Circuito and the default area
    ''' level first try the board's per-dimension table and fall back to the scope/SQL path when the
    ''' mapping yields no rows; Isometrico and Tramo go straight to that path.
    ''' </summary>
    Private Function CargarDetalleJerarquiaDesdeCuadro(cuadro As PorcentajeEndLiberacionAnalisis.CuadroAnalisisEnd,
                                                       f As FiltroInformesConsulta) As DataTable
        ' In this case the board tables are bypassed entirely, and the hierarchy is rebuilt by
        ' querying with the filter, so the exclusion is applied by the queries rather than by the
        ' board.
        If TieneExclusionEndsOpcionales(f) AndAlso String.IsNullOrWhiteSpace(f.CodEnd) Then
            ' Cuando el cuadro persistido se ha calculado sin end ni familia específica,
            ' la jerarquía visual debe obedecer el checkbox y no pintar Visual/ATT.
            Select Case f.Nivel
                Case NivelJerarquia.Zona
                    Return CargarJerarquiaDesdeAmbitoIso(f, agruparTramo:=False, agruparArea:=False, agruparCircuito:=False, agruparZona:=True)
                Case NivelJerarquia.Circuito
                    Return CargarJerarquiaDesdeAmbitoIso(f, agruparTramo:=False, agruparArea:=False, agruparCircuito:=True, agruparZona:=False)
                Case NivelJerarquia.Isometrico
                    Return CargarJerarquiaDesdeAmbitoIso(f, agruparTramo:=False, agruparArea:=False, agruparCircuito:=False, agruparZona:=False)
                Case NivelJerarquia.Tramo
                    Return CargarJerarquiaDesdeAmbitoIso(f, agruparTramo:=True, agruparArea:=False, agruparCircuito:=False, agruparZona:=False)
                Case Else
                    Return CargarJerarquiaDesdeAmbitoIso(f, agruparTramo:=False, agruparArea:=True, agruparCircuito:=False, agruparZona:=False)
            End Select
        End If

        ' Same level-to-flags mapping as above; the Else branch covers the area level and any
        ' other level value.
        Select Case f.Nivel
            Case NivelJerarquia.Zona
                Dim tzone = MapearDimensionACascada(cuadro.PorZona, "dimension")
                ' Only a non-empty mapping counts as a hit; an empty one falls through to the
                ' query path.
                If tzone.Rows.Count > 0 Then Return FiltrarCascadaSiEnd(tzone, f)
                ' Respaldo por datos: si el cuadro no tiene ámbito ISO/end 'Zona',
                ' los códigos de zona se pintan igualmente (ámbito ISO + JOIN ub).
                Return CargarJerarquiaDesdeAmbitoIso(f, agruparTramo:=False, agruparArea:=False, agruparCircuito:=False, agruparZona:=True)
            Case NivelJerarquia.Circuito
                Dim tcirc = MapearDimensionACascada(cuadro.PorCircuito, "dimension")
                If tcirc.Rows.Count > 0 Then Return FiltrarCascadaSiEnd(tcirc, f)
                Return CargarJerarquiaDesdeAmbitoIso(f, agruparTramo:=False, agruparArea:=False, agruparCircuito:=True, agruparZona:=False)
            Case NivelJerarquia.Isometrico
                Return CargarJerarquiaDesdeAmbitoIso(f, agruparTramo:=False, agruparArea:=False, agruparCircuito:=False, agruparZona:=False)
            Case NivelJerarquia.Tramo
                Return CargarJerarquiaDesdeAmbitoIso(f, agruparTramo:=True, agruparArea:=False, agruparCircuito:=False, agruparZona:=False)
            Case Else
                Dim tu = MapearDimensionACascada(cuadro.PorUnidad, "dimension")
                If tu.Rows.Count > 0 Then Return FiltrarCascadaSiEnd(tu, f)
                Return CargarJerarquiaDesdeAmbitoIso(f, agruparTramo:=False, agruparArea:=True, agruparCircuito:=False, agruparZona:=False)
        End Select
    End Function

    ''' <summary>
    ''' Returns the given table unchanged whether or not an END code is set.
    ''' </summary>
    Private Function FiltrarCascadaSiEnd(dt As DataTable, f As FiltroInformesConsulta) As DataTable
        If f Is Nothing OrElse String.IsNullOrWhiteSpace(f.CodEnd) Then Return dt
        Return dt
    End Function

    ''' <summary>
    ''' Construye la jerarquía del informe por día desde el <i>ámbito del estado físico</i>
    ''' (<c>DodoM_porcentaje_end_ambito_estado</c>). Si se agrupa por tramo o por zona, o si
    ''' el ámbito no tiene datos, se usa la consulta sobre las tablas base.
    ''' </summary>
    Private Function CargarJerarquiaDesdeAmbitoIso(f As FiltroInformesConsulta,
                                                   agruparTramo As Boolean,
                                                   Optional agruparArea As Boolean = False,
                                                   Optional agruparCircuito As Boolean = False,
                                                   Optional agruparZona As Boolean = False) As DataTable
        ' Tramo and zone groupings never read the state-scope table, because the scope query can
        ' only group by area, circuit or isometric, so they go straight to the base-table SQL.
        If agruparTramo OrElse agruparZona Then
            Return CargarJerarquiaSqlFallback(f, agruparTramo, agruparArea, agruparCircuito, agruparZona)
        End If

        Dim dtAmbito As DataTable = Nothing
        Try
            ' The scope table is used only when the matter's configured scope equals ISOMETRICO,
            ' compared without regard to case, and that scope reports data.
            If String.Equals(PorcentajeEndLiberacionConsultas.AmbitoEstadoConfigurado(f.IdAsunto), "ISOMETRICO", StringComparison.OrdinalIgnoreCase) AndAlso
               PorcentajeEndLiberacionConsultas.AmbitoEstadoTieneDatos(f.IdAsunto) Then
                dtAmbito = CargarAmbitoEstadoPorJerarquia(f, agruparArea, agruparCircuito)
            End If
        Catch
            ' Any exception while checking or reading the scope is swallowed and treated as no
            ' data, which sends the request to the base-table SQL instead of raising an error.
            dtAmbito = Nothing
        End Try

        ' Pipeline de fallback SQL (tablas base) si el ambito estado no puede pintarse.
        If dtAmbito Is Nothing OrElse dtAmbito.Rows.Count = 0 Then
            Return CargarJerarquiaSqlFallback(f, agruparTramo, agruparArea, agruparCircuito, agruparZona)
        End If

        Dim res = CrearEsquemaCascada()
        For Each fila As DataRow In dtAmbito.Rows
            Dim uTotal = LeerInt(fila, "uniones_total")
            Dim reqs = LeerInt(fila, "ensayos_requeridos")
            Dim ends = LeerInt(fila, "ensayos_realizados")
            Dim pends = LeerInt(fila, "ensayos_pendientes")
            Dim remesa = LeerInt(fila, "uniones_en_remesa")
            Dim uEns = LeerInt(fila, "uniones_ensayadas")
            ' A uniones_ensayadas of zero or less falls back to ensayos_realizados.
            If uEns <= 0 Then uEns = ends
            Dim remesaSinEns = Math.Max(remesa, 0)
            ' The stored ensayos_pendientes is replaced by the shared balancing rule so the row
            ' adds up. The scope query returns 0 for uniones_en_remesa, so this reduces to
            ' required minus tested: 12 required and 9 tested give 3.
            pends = Math.Max(reqs - uEns - remesaSinEns, 0)
            ' ensayos_realizados is passed as the liberadas count.
            AgregarFilaCascada(res, TextoCelda(fila, "dimension"), TextoCelda(fila, "cod_end"),
                               uTotal, reqs, uEns, remesaSinEns, pends, ends)
        Next

        Return UnificarFilasUtRxPorCodEnd(res)
    End Function

    ''' <summary>
    ''' Builds and runs the aggregate over DodoM_porcentaje_end_ambito_estado for the matter's
    ''' ISOMETRICO scope, returning one row per dimension value and END code, ordered by joint total
    ''' descending.
    ''' </summary>
    Private Function CargarAmbitoEstadoPorJerarquia(f As FiltroInformesConsulta,
                                                    agruparArea As Boolean,
                                                    agruparCircuito As Boolean) As DataTable
        ' The matter id is formatted with the invariant culture because it is concatenated
        ' directly into the SQL text.
        Dim aStr = f.IdAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim wherExtra As String = ""
        ' The END restriction has three exclusive cases checked in order: the UT/Rx family filter
        ' takes precedence over a single CodEnd, and the optional-END exclusion is added only when
        ' neither applies.
        If EsFiltroFamiliaUtRx(f) Then
            wherExtra = " AND CONVERT(en.cod_end USING latin1) IN ('UT','Rx')"
        ElseIf Not String.IsNullOrWhiteSpace(f.CodEnd) Then
            wherExtra = " AND en.cod_end = " & importacion_datos_cliente.SqlLiteralLatin1(f.CodEnd.Trim())
        Else
            wherExtra = SqlCondExcluirEndsOpcionalesEnAlias(f, "en")
        End If

        Dim dimExpr As String
        Dim groupDimExpr As String
        If agruparArea Then
            ' Each grouping pairs a display expression, which substitutes a placeholder label for
            ' missing codes, with a separate GROUP BY expression over the raw column.
            dimExpr = "COALESCE(CONVERT(ru.cod_unidad USING latin1), '(sin área)')"
            groupDimExpr = "ru.cod_unidad"
        ElseIf agruparCircuito Then
            dimExpr = "COALESCE(CONVERT(ct.cod_circuito USING latin1), '(sin circuito)')"
            groupDimExpr = "ct.cod_circuito"
        Else
            dimExpr = "COALESCE(CONVERT(i.cod_isometrico USING latin1), '(sin ISO)')"
            ' Isometrics are grouped by id as well as code, so two isometrics sharing a code stay
            ' as separate rows with the same label.
            groupDimExpr = "i.id_isometrico, i.cod_isometrico"
        End If

        Dim codEndExpr = "CONVERT(en.cod_end USING latin1)"

        ' The derived table uc gives each isometric one circuit, the highest id_circuito among its
        ' live, non-annulled joints, so circuit grouping assigns the whole isometric to that
        ' circuit. Remesa is fixed at 0, and uniones_ensayadas repeats the realizados sum.
        Dim sql As String = "
SELECT
  " & dimExpr & " AS dimension,
  " & codEndExpr & " AS cod_end,

  SUM(ae.total_uniones) AS uniones_total,
  SUM(ae.end_requeridos) AS ensayos_requeridos,
  SUM(ae.end_realizados) AS ensayos_realizados,
  SUM(ae.end_pendientes) AS ensayos_pendientes,
  0 AS uniones_en_remesa,
  SUM(ae.end_realizados) AS uniones_ensayadas
FROM DodoM_porcentaje_end_ambito_estado ae
INNER JOIN gstpr_wm_end en ON en.id_end = ae.id_end
INNER JOIN gstpr_wm_isometricos i
  ON i.id_isometrico = ae.ambito_id AND i.f_eliminar IS NULL AND i.id_asunto = " & aStr & "
LEFT JOIN DodoM_norravex_contrato_unidad cu ON cu.id_contrato_unidad = i.id_contrato_unidad
LEFT JOIN DodoM_norravex_unidad ru ON ru.id_unidad = cu.id_unidad AND ru.f_eliminar IS NULL
LEFT JOIN (
  SELECT ux.id_isometrico, MAX(ux.id_circuito) AS id_circuito
  FROM gstpr_wm_uniones ux
  WHERE ux.f_eliminar IS NULL AND IFNULL(ux.f_anular, 0) = 0
  GROUP BY ux.id_isometrico
) uc ON uc.id_isometrico = i.id_isometrico
LEFT JOIN gstpr_wm_circuitos ct ON ct.id_circuito = uc.id_circuito AND ct.f_eliminar IS NULL
WHERE ae.id_asunto = " & aStr & " AND ae.ambito = 'ISOMETRICO'" & wherExtra & "
GROUP BY " & groupDimExpr & ", " & codEndExpr & "
ORDER BY uniones_total DESC, dimension, cod_end"

        Return Ejecutar(sql, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Counts requirements directly from gstpr_wm_end_requeridos joined to joints, isometrics and
    ''' the location tables, for any of the five groupings, then converts the result to the cascade
    ''' schema.
    ''' </summary>
    Private Function CargarJerarquiaSqlFallback(f As FiltroInformesConsulta,
                                                agruparTramo As Boolean,
                                                agruparArea As Boolean,
                                                agruparCircuito As Boolean,
                                                agruparZona As Boolean) As DataTable
        Dim aStr = f.IdAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        ' wDef and SqlCondCampoTaller supply WHERE fragments appended right after the
        ' deleted-requirement check, so each must be empty or start with its own connective.
        Dim wDef = SqlCondFiltroEnd(f, "rq")

        ' ── Expresión de agrupación ─────────────────────────────
        Dim dimExpr As String
        Dim dimAlias As String
        ' The flags are checked in a fixed order, so when several are true the first wins: area,
        ' then circuit, zone and tramo; with none set, rows are grouped per isometric. Area falls
        ' back to the joint's work-zone code when the isometric has no unit.
        If agruparArea Then
            dimExpr = "COALESCE(CONVERT(ru.cod_unidad USING latin1), CONVERT(ub.cod_ubicacion USING latin1), '(sin área)')"
            dimAlias = "dimension"
        ElseIf agruparCircuito Then
            dimExpr = "COALESCE(CONVERT(ct.cod_circuito USING latin1), '(sin circuito)')"
            dimAlias = "dimension"
        ElseIf agruparZona Then
            ' Agrupa por Zona de trabajo.
            dimExpr = "COALESCE(CONVERT(ub.cod_ubicacion USING latin1), '(sin zona)')"
            dimAlias = "dimension"
        ElseIf agruparTramo Then
            dimExpr = "COALESCE(CONVERT(tr.cod_tramo USING latin1), '(sin tramo)')"
            dimAlias = "dimension"
        Else
            dimExpr = "COALESCE(CONVERT(i.cod_isometrico USING latin1), '(sin ISO)')"
            dimAlias = "dimension"
        End If

        ' The helper conditions are inlined into CASE WHEN clauses over COUNT(DISTINCT
        ' rq.id_end_requerido), so join fan-out cannot inflate any count.
        Dim condInf = SqlExprConInformeOLiberadoRq()
        Dim condRemesaSinEns = SqlExprRemesaSinEnsayoRq()
        Dim condLib = SqlExprConInformeLiberadaRq()
        Dim codEndExpr = "CONVERT(en.cod_end USING latin1)"

        ' GROUP BY uses the output alias dimension, which MySQL accepts. Circuits here come from
        ' each joint's own id_circuito, unlike the per-isometric choice in the scope query, and
        ' the INNER JOIN drops annulled and deleted joints.
        Dim sql As String = "SELECT " & dimExpr & " AS " & dimAlias & ", " & codEndExpr & " AS cod_end, " &
            "COUNT(DISTINCT u.id_union) AS total_uniones, " &
            "COUNT(DISTINCT rq.id_end_requerido) AS requeridas, " &
            "COUNT(DISTINCT CASE WHEN (" & condInf & ") THEN rq.id_end_requerido END) AS ensayadas, " &
            "COUNT(DISTINCT CASE WHEN (" & condRemesaSinEns & ") THEN rq.id_end_requerido END) AS remesa_sin_ensayo, " &
            "COUNT(DISTINCT CASE WHEN NOT (" & condInf & ") THEN rq.id_end_requerido END) AS pendientes, " &
            "COUNT(DISTINCT CASE WHEN (" & condLib & ") THEN rq.id_end_requerido END) AS liberadas " &
            "FROM gstpr_wm_end_requeridos rq " &
            "INNER JOIN gstpr_wm_end en ON en.id_end = rq.id_end " &
            "INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL AND u.f_anular IS NULL " &
            "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & aStr & " " &
            "LEFT JOIN gstpr_wm_tramos tr ON tr.id_tramo = u.id_tramo AND tr.f_eliminar IS NULL " &
            "LEFT JOIN gstpr_wm_circuitos ct ON ct.id_circuito = u.id_circuito AND ct.f_eliminar IS NULL " &
            "LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales gu ON gu.id_union = u.id_union AND gu.f_eliminar IS NULL " &
            "LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = gu.zona_trabajo " &
            "LEFT JOIN DodoM_norravex_contrato_unidad cu ON cu.id_contrato_unidad = i.id_contrato_unidad " &
            "LEFT JOIN DodoM_norravex_unidad ru ON ru.id_unidad = cu.id_unidad AND ru.f_eliminar IS NULL " &
            "WHERE rq.f_eliminar IS NULL" & wDef & SqlCondCampoTaller(f) & " " &
            "GROUP BY " & dimAlias & ", " & codEndExpr & " " &
            "ORDER BY total_uniones DESC, " & dimAlias & ", cod_end"

        Dim dtRaw = Ejecutar(sql, Nothing, Nothing)
        Dim cascada = CrearEsquemaCascada()

        ' A null result yields the empty schema, and UnificarFilasUtRxPorCodEnd is not applied in
        ' that case.
        If dtRaw Is Nothing Then Return cascada

        For Each fila As DataRow In dtRaw.Rows
            Dim uTotal = LeerInt(fila, "total_uniones")
            Dim req = LeerInt(fila, "requeridas")
            Dim ens = LeerInt(fila, "ensayadas")
            Dim remesaSin = LeerInt(fila, "remesa_sin_ensayo")
            Dim [lib] = LeerInt(fila, "liberadas")
            ' The SQL pendientes column is not read; pending is recomputed as required minus
            ' tested minus shipped-untested, floored at zero. For example, 10, 6 and 3 give 1,
            ' while 10, 8 and 4 give 0, with end_de_mas 2.
            Dim pend = Math.Max(req - ens - remesaSin, 0)
            AgregarFilaCascada(cascada, TextoCelda(fila, "dimension"), TextoCelda(fila, "cod_end"), uTotal, req, ens, remesaSin, pend, [lib])
        Next

        Return UnificarFilasUtRxPorCodEnd(cascada)
    End Function

    ''' <summary>
    ''' Converts a board dimension table (uniones, req, informe_liberadas, ok_sin_informe, remesa)
    ''' into cascade rows with the same arithmetic as ExtraerKpisDesdeCuadro. Missing or empty input
    ''' yields the empty schema.
    ''' </summary>
    Private Function MapearDimensionACascada(dtDim As DataTable, colDimension As String) As DataTable
        Dim cascada = CrearEsquemaCascada()
        If dtDim Is Nothing OrElse dtDim.Rows.Count = 0 Then Return cascada

        ' Uses the requested column, otherwise a column named dimension; if neither exists, no
        ' rows are produced.
        Dim colReal = If(dtDim.Columns.Contains(colDimension), colDimension,
                         If(dtDim.Columns.Contains("dimension"), "dimension", Nothing))
        If colReal Is Nothing Then Return cascada

        ' Si la propia dimensión ya son ends, la pintamos directamente como dato real.
        Dim dimEsCodEnd = String.Equals(colDimension, "cod_end", StringComparison.OrdinalIgnoreCase)
        For Each fila As DataRow In dtDim.Rows
            Dim [dim] = TextoCelda(fila, colReal)
            Dim uniones = LeerInt(fila, "uniones")
            Dim req = LeerInt(fila, "req")
            Dim informeLib = LeerInt(fila, "informe_liberadas")
            Dim okSin = LeerInt(fila, "ok_sin_informe")
            Dim remesaSinIns = LeerInt(fila, "remesa")
            ' Example: informe_liberadas 5, ok_sin_informe 2, req 10 and remesa 1 give ensayadas
            ' 7, pendientes 2 and liberadas 5.
            Dim ens = informeLib + okSin
            Dim remesaSinEns = Math.Max(remesaSinIns, 0)
            Dim pend = Math.Max(req - ens - remesaSinEns, 0)
            Dim [lib] = informeLib
            Dim codEnd As String = ""
            If dtDim.Columns.Contains("cod_end") Then
                codEnd = TextoCelda(fila, "cod_end")
            End If
            ' A blank cod_end is filled from the dimension only when cod_end was requested or is
            ' the resolved column; for location dimensions it stays blank.
            If String.IsNullOrWhiteSpace(codEnd) AndAlso (dimEsCodEnd OrElse String.Equals(colReal, "cod_end", StringComparison.OrdinalIgnoreCase)) Then
                codEnd = [dim]
            End If
            AgregarFilaCascada(cascada, [dim], codEnd, uniones, req, ens, remesaSin:=remesaSinEns, pendientes:=pend, liberadas:=[lib])
        Next

        Return UnificarFilasUtRxPorCodEnd(cascada)
    End Function

    ''' <summary>
    ''' Keeps rows whose trimmed cod_end matches the code without regard to case. A blank code or
    ''' null table returns the input as is, and no matches return an empty clone. Unlike the other
    ''' filters, a full match still returns a copy.
    ''' </summary>
    Private Function FiltrarCascadaPorCodEnd(dt As DataTable, codEnd As String) As DataTable
        If dt Is Nothing OrElse String.IsNullOrWhiteSpace(codEnd) Then Return dt
        Dim filas = dt.AsEnumerable().
            Where(Function(r) String.Equals(TextoCelda(r, "cod_end").Trim(), codEnd.Trim(), StringComparison.OrdinalIgnoreCase)).
            ToList()
        If filas.Count = 0 Then Return dt.Clone()
        Return filas.CopyToDataTable()
    End Function

    Private Function FiltrarCascadaEndsOpcionales(dt As DataTable, f As FiltroInformesConsulta) As DataTable
        ' A null filter leaves the table untouched here, even though TieneExclusionEndsOpcionales
        ' treats a null filter as excluding; filtering runs only when at least one optional END is
        ' switched off.
        If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse f Is Nothing Then Return dt
        If Not TieneExclusionEndsOpcionales(f) Then Return dt

        Dim tieneCodEnd = dt.Columns.Contains("cod_end")
        Dim tieneDimension = dt.Columns.Contains("dimension")
        If Not tieneCodEnd AndAlso Not tieneDimension Then Return dt

        ' Niveles por tramo, circuito o área: la dimensión es una ubicación.
        ' Si es 'Visual' o 'RxATT' no es un end, sino el nombre administrativo
        ' de una unidad/circuito/tramo, y jamás debe filtrarse.
        Dim filas = dt.AsEnumerable().
            Where(Function(row)
                      Return Not EndOpcionalExcluido(If(row("cod_end"), "").ToString().Trim(), f)
                  End Function).
            ToList()

        If filas.Count = 0 Then Return dt.Clone()
        ' Returns the same instance when nothing was excluded, avoiding a copy.
        If filas.Count = dt.Rows.Count Then Return dt
        Return filas.CopyToDataTable()
    End Function

    Private Function ExtraerKpisDesdeCascadaPorEnd(dt As DataTable, baseKpi As KpisCascadaEnd) As KpisCascadaEnd
        ' Producidas, ProducidasPulg and OrigenDatos are carried over from baseKpi because cascade
        ' rows hold no produced count; a null table returns just those values.
        Dim k As New KpisCascadaEnd With {
            .OrigenDatos = If(baseKpi Is Nothing, "", baseKpi.OrigenDatos),
            .Producidas = If(baseKpi Is Nothing, 0, baseKpi.Producidas),
            .ProducidasPulg = If(baseKpi Is Nothing, 0D, baseKpi.ProducidasPulg)
        }
        If dt Is Nothing Then Return k

        ' Adds any missing end_de_mas and inch columns to the caller's table so the reads below
        ' find them, which changes dt's schema.
        AsegurarColumnasPulgadasCascada(dt)
        Dim totalUniones = 0
        For Each fila As DataRow In dt.Rows
            totalUniones += LeerInt(fila, "total_uniones")
            k.Requeridas += LeerInt(fila, "requeridas")
            k.Ensayadas += LeerInt(fila, "ensayadas")
            k.RemesaSinEnsayo += LeerInt(fila, "remesa_sin_ensayo")
            k.Liberadas += LeerInt(fila, "liberadas")
            k.RequeridasPulg += LeerDec(fila, "requeridas_pulg")
            k.EnsayadasPulg += LeerDec(fila, "ensayadas_pulg")
            k.RemesaSinEnsayoPulg += LeerDec(fila, "remesa_sin_ensayo_pulg")
            k.LiberadasPulg += LeerDec(fila, "liberadas_pulg")
            k.Pendientes += LeerInt(fila, "pendientes")
            ' end_de_mas is summed row by row rather than recomputed from the totals.
            k.EndDeMas += LeerInt(fila, "end_de_mas")
            k.PendientesPulg += LeerDec(fila, "pendientes_pulg")
            k.EndDeMasPulg += LeerDec(fila, "end_de_mas_pulg")
        Next
        ' Coverage is recomputed from the summed totals rather than averaged across rows, so
        ' dimensions with more joints weigh more.
        k.CoberturaMedia = Cobertura(totalUniones, k.Requeridas)
        Return k
    End Function

    Private Function TieneExclusionEndsOpcionales(f As FiltroInformesConsulta) As Boolean
        ' A null filter counts as excluding; otherwise exclusion is active when either Visual or
        ' RxATT is not included.
        If f Is Nothing Then Return True
        Return Not f.IncluirVisual OrElse Not f.IncluirRxAtt
    End Function

    Private Function EndOpcionalExcluido(codEnd As String, f As FiltroInformesConsulta) As Boolean
        ' Only a non-blank code that matches CodEndVisual or CodEndRxAtt (trimmed, ignoring case)
        ' with that include flag off is excluded; blank codes and a null filter never are.
        If String.IsNullOrWhiteSpace(codEnd) OrElse f Is Nothing Then Return False
        If Not f.IncluirVisual AndAlso String.Equals(codEnd.Trim(), CodEndVisual, StringComparison.OrdinalIgnoreCase) Then Return True
        If Not f.IncluirRxAtt AndAlso String.Equals(codEnd.Trim(), CodEndRxAtt, StringComparison.OrdinalIgnoreCase) Then Return True
        Return False
    End Function

    Private Function ConstruirSerieCascada(k As KpisCascadaEnd,
                                           Optional modo As ModoMetricaBacklog = ModoMetricaBacklog.Uniones) As DataTable
        ' Builds the six-step waterfall in a fixed order, each step tagged with its estado_marcaje
        ' key. Pulgadas mode takes the inch KPIs; otherwise counts are converted to Decimal. A
        ' null KPI object yields the empty series.
        Dim serie = CrearEsquemaSerieCascada()
        If k Is Nothing Then Return serie
        Dim usarPulg = modo = ModoMetricaBacklog.Pulgadas
        AgregarPasoCascada(serie, "1. Producidas", If(usarPulg, k.ProducidasPulg, CDec(k.Producidas)), "total")
        AgregarPasoCascada(serie, "2. Requeridas", If(usarPulg, k.RequeridasPulg, CDec(k.Requeridas)), "req")
        AgregarPasoCascada(serie, "3. Ensayadas", If(usarPulg, k.EnsayadasPulg, CDec(k.Ensayadas)), "ensayadas")
        AgregarPasoCascada(serie, "4. Remesa s/inf.", If(usarPulg, k.RemesaSinEnsayoPulg, CDec(k.RemesaSinEnsayo)), "remesa")
        AgregarPasoCascada(serie, "5. Pendientes", If(usarPulg, k.PendientesPulg, CDec(k.Pendientes)), "pendientes")
        AgregarPasoCascada(serie, "6. Liberadas", If(usarPulg, k.LiberadasPulg, CDec(k.Liberadas)), "liberado")
        Return serie
    End Function

    Private Sub AgregarPasoCascada(dt As DataTable, paso As String, valor As Decimal, estado As String)
        ' The target table must already have paso, valor and estado_marcaje columns.
        Dim nr = dt.NewRow()
        nr("paso") = paso
        nr("valor") = valor
        nr("estado_marcaje") = estado
        dt.Rows.Add(nr)
    End Sub

    Private Sub AgregarFilaCascada(dt As DataTable, dimension As String, codEnd As String,
                                    uniones As Integer, req As Integer,
                                    ensayadas As Integer, remesaSin As Integer, pendientes As Integer,
                                    liberadas As Integer)
        ' Appends one cascade row, deriving end_de_mas and cobertura from the passed counts and
        ' setting dim_id to 0; dim_id and the inch columns are added first if the table lacks
        ' them. Example: req 10, ensayadas 7, remesa 2 and pendientes 1 give end_de_mas 0.
        AsegurarColumnasPulgadasCascada(dt)
        If Not dt.Columns.Contains("dim_id") Then
            dt.Columns.Add("dim_id", GetType(Integer))
        End If
        Dim nr = dt.NewRow()
        nr("dimension") = If(dimension, "")
        nr("dim_id") = 0
        nr("cod_end") = If(codEnd, "")
        nr("total_uniones") = uniones
        nr("requeridas") = req
        nr("ensayadas") = ensayadas
        nr("remesa_sin_ensayo") = remesaSin
        nr("pendientes") = pendientes
        nr("liberadas") = liberadas
        nr("end_de_mas") = CalcularEndDeMas(req, ensayadas, remesaSin, pendientes)
        nr("cobertura") = Cobertura(uniones, req)
        ' Las fuentes SQL cuentan uniones, no multiplican DN x total_uniones:
        ' las columnas en pulgadas quedan en cero.
        nr("total_uniones_pulg") = 0D
        nr("requeridas_pulg") = 0D
        nr("ensayadas_pulg") = 0D
        nr("remesa_sin_ensayo_pulg") = 0D
        nr("pendientes_pulg") = 0D
        nr("liberadas_pulg") = 0D
        nr("end_de_mas_pulg") = 0D
        dt.Rows.Add(nr)
    End Sub

    Private Function CrearEsquemaCascada() As DataTable
        ' Defines the 18 columns a cascade table carries; the readers and filters above look
        ' columns up by these exact names, so renaming one requires matching changes there.
        Dim dt As New DataTable()
        dt.Columns.Add("dimension", GetType(String))
        dt.Columns.Add("dim_id", GetType(Integer))
        dt.Columns.Add("cod_end", GetType(String))
        dt.Columns.Add("total_uniones", GetType(Integer))
        dt.Columns.Add("requeridas", GetType(Integer))
        dt.Columns.Add("ensayadas", GetType(Integer))
        dt.Columns.Add("remesa_sin_ensayo", GetType(Integer))
        dt.Columns.Add("pendientes", GetType(Integer))
        dt.Columns.Add("liberadas", GetType(Integer))
        dt.Columns.Add("end_de_mas", GetType(Integer))
        dt.Columns.Add("cobertura", GetType(Decimal))
        dt.Columns.Add("total_uniones_pulg", GetType(Decimal))
        dt.Columns.Add("requeridas_pulg", GetType(Decimal))
        dt.Columns.Add("ensayadas_pulg", GetType(Decimal))
        dt.Columns.Add("remesa_sin_ensayo_pulg", GetType(Decimal))
        dt.Columns.Add("pendientes_pulg", GetType(Decimal))
        dt.Columns.Add("liberadas_pulg", GetType(Decimal))
        dt.Columns.Add("end_de_mas_pulg", GetType(Decimal))
        Return dt
    End Function

    Private Sub AsegurarColumnasPulgadasCascada(dt As DataTable)
        ' Adds end_de_mas and the seven inch columns when absent, leaving existing columns and
        ' values untouched; it does not add dim_id or cobertura. A null table is ignored.
        If dt Is Nothing Then Exit Sub
        ' End_de_mas es ensayadas + remesa + pendientes - requeridas y debe cuadrar siempre.
        If Not dt.Columns.Contains("end_de_mas") Then dt.Columns.Add("end_de_mas", GetType(Integer))
        If Not dt.Columns.Contains("total_uniones_pulg") Then dt.Columns.Add("total_uniones_pulg", GetType(Decimal))
        If Not dt.Columns.Contains("requeridas_pulg") Then dt.Columns.Add("requeridas_pulg", GetType(Decimal))
        If Not dt.Columns.Contains("ensayadas_pulg") Then dt.Columns.Add("ensayadas_pulg", GetType(Decimal))
        If Not dt.Columns.Contains("remesa_sin_ensayo_pulg") Then dt.Columns.Add("remesa_sin_ensayo_pulg", GetType(Decimal))
        If Not dt.Columns.Contains("pendientes_pulg") Then dt.Columns.Add("pendientes_pulg", GetType(Decimal))
        If Not dt.Columns.Contains("liberadas_pulg") Then dt.Columns.Add("liberadas_pulg", GetType(Decimal))
        If Not dt.Columns.Contains("end_de_mas_pulg") Then dt.Columns.Add("end_de_mas_pulg", GetType(Decimal))
    End Sub

    ''' <summary>
    ''' Surplus tests over the requirement, never negative. Because the shown callers compute
    ''' pendientes as max(req - ens - remesa, 0), the result equals max(ens + remesa - req, 0): req
    ''' 10, ens 9 and remesa 3 give pendientes 0 and a surplus of 2.
    ''' </summary>
    Private Function CalcularEndDeMas(req As Integer, ens As Integer, remesa As Integer, pend As Integer) As Integer
        ' Regla de cuadre: ensayadas + remesa incluida + pendientes - requeridas.
        Return Math.Max((ens + remesa + pend) - req, 0)
    End Function

    Private Function CalcularEndDeMasDec(req As Decimal, ens As Decimal, remesa As Decimal, pend As Decimal) As Decimal
        ' Decimal form of the same rule for inch quantities, clamped at 0D.
        Return Math.Max((ens + remesa + pend) - req, 0D)
    End Function
End Module
