' Builds the MySQL text for the END coverage report and runs it through EjecutarConsulta, with
' parameters supplied by AsignarParamsInformeEnd. The public Cargar functions check the filter and
' pick a builder. The area report goes through SqlInformeEndPorAreas to the drilldown query. The
' combination report lists one row per unit/circuit/line/isometric/characteristic/END group. The
' rule report works in two steps. CargarCatalogoReglasInformeEnd returns every rule with zeroed
' counters. CompletarMetricasReglasInformeEnd then runs one metrics query per END id and copies
' the counters back into catalog rows with the same rule id.
Imports System.Globalization
Imports MySqlConnector

Partial Public Module PorcentajeEndLiberacionConsultas


    ''' <summary>
    ''' Groups by ids as well as codes, so two units or isometrics that share a code stay in
    ''' separate rows. porcentaje is fixed at 0, and every required union counts as required.
    ''' Pending is clamped at zero: with 10 required and 12 OK, GREATEST(10 - 12, 0) gives 0.
    ''' </summary>
    Private Function SqlInformeEndPorCombinacion(f As FiltroInformeEndAreas) As String
        Dim whereF As String = SqlFiltroInformeEnd(f, True)
        Dim taller As String = SqlExprCampoTaller(f.IdAsunto, "ub")
        ' The comparison ignores case. With "UNIFICADO" the workshop column becomes the literal
        ' 'Total' and the workshop grouping is dropped, so all workshops fold into one row per
        ' combination.
        Dim esUnificado As Boolean = String.Equals(f.AmbitoCampoTaller, "UNIFICADO", StringComparison.OrdinalIgnoreCase)
        Dim campoTallerSel As String = If(esUnificado, importacion_datos_cliente.SqlLiteralLatin1("Total"), taller)
        Dim joinDim As String = SqlJoinInformeDimensiones(f.IdAsunto)
        Dim joinLin As String = SqlJoinInformeLinea()
        Dim joinTec As String = SqlJoinTecnicoCalidad(f.IdAsunto)
        ' One expression feeds realizados, pendientes and ensayadas, so these three columns always
        ' agree with each other.
        Dim ensayosOk As String = SqlCountUnionesEndOkBasico()
        Dim grpTaller As String = SqlGrpCampoTaller(esUnificado, taller)
        ' grpTaller is concatenated straight after en.cod_end with no separator, so it has to
        ' bring its own leading comma or be empty.
        Dim grpCombinacion As String = "i.id_contrato_unidad, ru.cod_unidad, u.id_circuito, ct.cod_circuito, i.id_isometrico, i.cod_isometrico, " &
            "l.linea, esp.cod_especificacion, tu.tipo_union, ub.cod_ubicacion, dia.diametro_pulgadas, en.id_end, en.cod_end" &
            grpTaller
        ' whereF is appended directly after the fixed deletion and cancellation conditions, so it
        ' must start with its own AND or be empty. ORDER BY uses the output aliases, not the raw
        ' columns.
        Return "
SELECT
  i.id_contrato_unidad,
  " & SqlExprCodAreaLatin1() & " AS cod_area,
  " & SqlIfNullLatin1("ct.cod_circuito", "-") & " AS cod_circuito,
  " & SqlIfNullLatin1("i.cod_isometrico", "-") & " AS cod_isometrico,
  " & SqlIfNullLatin1("l.linea", "-") & " AS cod_linea,
  " & SqlIfNullLatin1("MAX(zt.nombre_tecnico)", "-") & " AS tecnico_calidad,
  " & campoTallerSel & " AS campo_taller,
  " & SqlIfNullLatin1("esp.cod_especificacion", "-") & " AS especificacion,
  " & SqlIfNullLatin1("tu.tipo_union", "-") & " AS tipo_union,
  " & SqlIfNullLatin1("ub.cod_ubicacion", "-") & " AS zona,
  " & SqlIfNullLatin1("dia.diametro_pulgadas", "-") & " AS diametro,
  en.cod_end,
  0 AS porcentaje,
  " & SqlCountDistinctUnionesEndReq() & " AS uniones_total,
  " & SqlCountDistinctUnionesEndReq() & " AS ensayos_requeridos,
  " & ensayosOk & " AS ensayos_realizados,
  GREATEST(" & SqlCountDistinctUnionesEndReq() & " - " & ensayosOk & ", 0) AS ensayos_pendientes,
  " & SqlExprUnionesMarcadas() & " AS uniones_marcadas,
  " & SqlExprUnionesEnRemesa() & " AS uniones_en_remesa,
  " & ensayosOk & " AS uniones_ensayadas
" & SqlFromInformeBasicoEnd(f.IdAsunto) & "
" & joinDim & "
" & joinLin & "
" & joinTec & "
WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL" & whereF & "
GROUP BY " & grpCombinacion & "
ORDER BY cod_area, cod_circuito, cod_linea, cod_isometrico, especificacion, tipo_union, zona, diametro, campo_taller, cod_end"
    End Function

    ''' <summary>Alias histórico: delega en <see cref="SqlInformeEndDrilldown"/>.</summary>
    Private Function SqlInformeEndPorAreasBasico(f As FiltroInformeEndAreas) As String
        Return SqlInformeEndDrilldown(f)
    End Function

    ''' <summary>
    ''' Two result sets are joined with UNION ALL. The first covers rules for which
    ''' fn_pe_usa_batch(r.porcentaje) returns 1, using batch-based required and realised counts and
    ''' the released-batch joins. The second covers rules at 100% or more, where every required
    ''' union must be tested. A rule below 100 for which the function does not return 1 falls in
    ''' neither branch.
    ''' </summary>
    Private Function SqlInformeEndPorAreasCompleto(f As FiltroInformeEndAreas) As String
        Dim idAss As String = f.IdAsunto.ToString(CultureInfo.InvariantCulture)
        Dim whereF As String = SqlFiltroInformeEnd(f, True)
        Dim taller As String = SqlExprCampoTaller(f.IdAsunto, "ub")
        Dim esUnificado As Boolean = String.Equals(f.AmbitoCampoTaller, "UNIFICADO", StringComparison.OrdinalIgnoreCase)
        Dim campoTallerSel As String = If(esUnificado, importacion_datos_cliente.SqlLiteralLatin1("Total"), taller)
        ' When unified this is empty, and otherwise it is the workshop expression followed by ",
        ' ". It sits in the middle of the GROUP BY list, so the trailing comma is what separates
        ' it from r.id_especificacion.
        Dim grpTallerReb As String = If(esUnificado, "", taller & ", ")
        ' UNION ALL matches columns by position, so both SELECTs must keep the same column list in
        ' the same order. The final ORDER BY sorts the combined result using the aliases of the
        ' first SELECT.
        Return "
SELECT
  i.id_contrato_unidad,
  " & SqlExprCodAreaLatin1() & " AS cod_area,
  " & SqlIfNullLatin1("ct.cod_circuito", "-") & " AS cod_circuito,
  " & SqlIfNullLatin1("MAX(zt.nombre_tecnico)", "-") & " AS tecnico_calidad,
  " & campoTallerSel & " AS campo_taller,
  " & SqlIfNullLatin1("esp.cod_especificacion", "-") & " AS especificacion,
  " & SqlIfNullLatin1("tu.tipo_union", "-") & " AS tipo_union,
  " & SqlIfNullLatin1("ub.cod_ubicacion", "-") & " AS zona,
  " & SqlIfNullLatin1("dia.diametro_pulgadas", "-") & " AS diametro,
  en.cod_end,
  r.porcentaje,
  " & SqlCountDistinctUnionesEndReq() & " AS uniones_total,
  " & SqlExprEndRequeridosReglaBatch() & " AS ensayos_requeridos,
  " & SqlExprEndRealizadosReglaBatch() & " AS ensayos_realizados,
  GREATEST(" & SqlExprEndRequeridosReglaBatch() & " - " & SqlExprEndRealizadosReglaBatch() & ", 0) AS ensayos_pendientes,
  " & SqlExprUnionesMarcadas() & " AS uniones_marcadas,
  " & SqlExprUnionesEnRemesa() & " AS uniones_en_remesa,
  " & SqlExprUnionesEnsayadas() & " AS uniones_ensayadas
" & SqlFromUnionesReglaEnd(f.IdAsunto) & "
" & SqlJoinInformeDimensiones(f.IdAsunto) & "
" & SqlJoinBatchReglaLeft(f.IdAsunto) & "
" & SqlJoinBatchesLiberados(f.IdAsunto, "bl", "bh") & "
WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL
  AND `fn_pe_usa_batch`(r.porcentaje) = 1" & whereF & "
GROUP BY i.id_contrato_unidad, ru.cod_unidad, u.id_circuito, ct.cod_circuito,
         " & grpTallerReb & "
         r.id_especificacion, esp.cod_especificacion, r.id_tipo_union, tu.tipo_union,
         r.id_ubicacion, ub.cod_ubicacion, r.id_diametro, dia.diametro_pulgadas,
         r.id_end, en.cod_end, r.porcentaje
UNION ALL
SELECT
  i.id_contrato_unidad,
  " & SqlExprCodAreaLatin1() & " AS cod_area,
  " & SqlIfNullLatin1("ct.cod_circuito", "-") & " AS cod_circuito,
  " & SqlIfNullLatin1("MAX(zt.nombre_tecnico)", "-") & " AS tecnico_calidad,
  " & campoTallerSel & " AS campo_taller,
  " & SqlIfNullLatin1("esp.cod_especificacion", "-") & " AS especificacion,
  " & SqlIfNullLatin1("tu.tipo_union", "-") & " AS tipo_union,
  " & SqlIfNullLatin1("ub.cod_ubicacion", "-") & " AS zona,
  " & SqlIfNullLatin1("dia.diametro_pulgadas", "-") & " AS diametro,
  en.cod_end,
  r.porcentaje,
  " & SqlCountDistinctUnionesEndReq() & " AS uniones_total,
  " & SqlCountDistinctUnionesEndReq() & " AS ensayos_requeridos,
  " & SqlCountDistinctUnionesEndOk() & " AS ensayos_realizados,
  GREATEST(" & SqlCountDistinctUnionesEndReq() & " - " & SqlCountDistinctUnionesEndOk() & ", 0) AS ensayos_pendientes,
  " & SqlExprUnionesMarcadas() & " AS uniones_marcadas,
  " & SqlExprUnionesEnRemesa() & " AS uniones_en_remesa,
  " & SqlCountDistinctUnionesEndOk() & " AS uniones_ensayadas
" & SqlFromUnionesReglaEnd(f.IdAsunto) & "
" & SqlJoinInformeDimensiones(f.IdAsunto) & "
WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL
  AND IFNULL(r.porcentaje, 0) >= 100" & whereF & "
GROUP BY i.id_contrato_unidad, ru.cod_unidad, u.id_circuito, ct.cod_circuito,
         " & grpTallerReb & "
         r.id_especificacion, esp.cod_especificacion, r.id_tipo_union, tu.tipo_union,
         r.id_ubicacion, ub.cod_ubicacion, r.id_diametro, dia.diametro_pulgadas,
         r.id_end, en.cod_end, r.porcentaje
ORDER BY cod_area, cod_circuito, campo_taller, especificacion, tipo_union, zona, diametro, cod_end, porcentaje"
    End Function

    ''' <summary>
    ''' Goes through SqlInformeEndPorAreasBasico, which in turn calls SqlInformeEndDrilldown, so the
    ''' area report runs the drilldown SQL.
    ''' </summary>
    Private Function SqlInformeEndPorAreas(f As FiltroInformeEndAreas) As String
        Return SqlInformeEndPorAreasBasico(f)
    End Function

    ''' <summary>
    ''' A missing filter or an IdAsunto of zero or less returns an empty DataTable with no columns,
    ''' without touching the database. Callers must cope with a table that has no schema.
    ''' </summary>
    Public Function CargarInformeEndPorAreas(f As FiltroInformeEndAreas) As DataTable
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return New DataTable
        Return EjecutarConsulta(SqlInformeEndPorAreas(f), Sub(cmd) AsignarParamsInformeEnd(cmd, f), 0)
    End Function

    ''' <summary>
    ''' Same guard as the area report: without a valid asunto the result is an empty table with no
    ''' columns.
    ''' </summary>
    Public Function CargarInformeEndPorCombinacion(f As FiltroInformeEndAreas) As DataTable
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return New DataTable
        Return EjecutarConsulta(SqlInformeEndPorCombinacion(f), Sub(cmd) AsignarParamsInformeEnd(cmd, f), 0)
    End Function

    ''' <summary>
    ''' A NULL criterion in a rule means the rule applies to any value. The LEFT JOIN yields NULL
    ''' for it and the report shows '*', for example for a rule whose id_diametro is NULL.
    ''' </summary>
    Private Function SqlExprReglaCriterio(ByVal codExpr As String) As String
        Return "IFNULL(" & codExpr & ", " & importacion_datos_cliente.SqlLiteralLatin1("*") & ")"
    End Function

    ''' <summary>
    ''' True when any union-characteristic text filter is set. Only then are the esp, ub and dia
    ''' joins added to the per-rule FROM. tu is left out because that FROM already inner-joins it.
    ''' </summary>
    Private Function InformeFiltroNecesitaCaracteristicasUnion(ByVal f As FiltroInformeEndAreas) As Boolean
        If f Is Nothing Then Return False
        Return Not String.IsNullOrWhiteSpace(f.CodEspecificacion) _
            OrElse Not String.IsNullOrWhiteSpace(f.CodTipoUnion) _
            OrElse Not String.IsNullOrWhiteSpace(f.CodZona) _
            OrElse Not String.IsNullOrWhiteSpace(f.CodDiametro)
    End Function

    ''' <summary>
    ''' The dimensions join is added to the per-rule FROM only when filtering by contract unit,
    ''' circuit id or code, or technician name.
    ''' </summary>
    Private Function InformeFiltroNecesitaDimensiones(ByVal f As FiltroInformeEndAreas) As Boolean
        If f Is Nothing Then Return False
        Return f.IdContratoUnidad > 0 _
            OrElse f.IdCircuito > 0 _
            OrElse Not String.IsNullOrWhiteSpace(f.CodCircuito) _
            OrElse Not String.IsNullOrWhiteSpace(f.NombreTecnico)
    End Function

    ''' <summary>
    ''' The line join is needed only for a CodLinea filter. A Nothing filter gives False.
    ''' </summary>
    Private Function InformeFiltroNecesitaLinea(ByVal f As FiltroInformeEndAreas) As Boolean
        Return f IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(f.CodLinea)
    End Function

    ''' <summary>
    ''' Uses aliases esp, ub and dia, matching the ones SqlFiltroInformeEnd's conditions refer to
    ''' when these filters are active.
    ''' </summary>
    Private Function SqlJoinUnionCaracteristicasFiltroInforme(ByVal f As FiltroInformeEndAreas) As String
        If Not InformeFiltroNecesitaCaracteristicasUnion(f) Then Return ""
        Return "
LEFT JOIN gstpr_wm_uniones_especificacion esp ON esp.id_especificacion = g.cod_especificacion
LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo
LEFT JOIN gstpr_iso_diametros dia ON dia.id_diametro = g.diametro"
    End Function

    ''' <summary>
    ''' Empty or whitespace means no END filter. Otherwise the trimmed code goes into the SQL as a
    ''' literal built by SqlLiteralLatin1, not as a parameter.
    ''' </summary>
    Private Function SqlFiltroCodEndReglasInforme(ByVal f As FiltroInformeEndAreas) As String
        If f Is Nothing OrElse String.IsNullOrWhiteSpace(f.CodEnd) Then Return ""
        Return " AND en.cod_end = " & importacion_datos_cliente.SqlLiteralLatin1(f.CodEnd.Trim())
    End Function

    Private Function SqlCatalogoReglasInformeEnd(ByVal f As FiltroInformeEndAreas) As String
        Return "
SELECT
  r.id_especificacion_porc_end,
  r.id_end,
  en.cod_end,
  r.porcentaje,
  " & SqlExprReglaCriterio("esp_r.cod_especificacion") & " AS especificacion,
  " & SqlExprReglaCriterio("tu_r.tipo_union") & " AS tipo_union,
  " & SqlExprReglaCriterio("ub_r.cod_ubicacion") & " AS zona,
  " & SqlExprReglaCriterio("dia_r.diametro_pulgadas") & " AS diametro,
  " & SqlExprReglaCriterio("mat_r.material") & " AS material,
  CAST(0 AS UNSIGNED) AS uniones_total,
  CAST(0 AS UNSIGNED) AS uniones_producidas,
  CAST(0 AS UNSIGNED) AS ensayos_requeridos,
  CAST(0 AS UNSIGNED) AS ensayos_realizados,
  CAST(0 AS UNSIGNED) AS ensayos_pendientes,
  CAST(0 AS UNSIGNED) AS uniones_marcadas,
  CAST(0 AS UNSIGNED) AS uniones_en_remesa,
  CAST(0 AS UNSIGNED) AS uniones_ensayadas
FROM dodom_especificacion_porcentaje_end r
INNER JOIN gstpr_wm_end en ON en.id_end = r.id_end
LEFT JOIN gstpr_wm_uniones_especificacion esp_r ON esp_r.id_especificacion = r.id_especificacion
LEFT JOIN gstpr_iso_tipo_union tu_r ON tu_r.id_tipo_union = r.id_tipo_union
LEFT JOIN gstpr_wm_ubicacion ub_r ON ub_r.id_ubicacion = r.id_ubicacion
LEFT JOIN gstpr_iso_diametros dia_r ON dia_r.id_diametro = r.id_diametro
LEFT JOIN gstpr_iso_material mat_r ON mat_r.id_material = r.id_material
WHERE r.f_eliminar IS NULL AND r.id_asunto = @a" & SqlFiltroCodEndReglasInforme(f) & "
ORDER BY en.orden, en.cod_end, r.porcentaje, especificacion, tipo_union, zona, diametro, material"
    End Function

    Private Function SqlFromUnionesInformeReglaPorEnd(f As FiltroInformeEndAreas, ByVal catalogoObra As Boolean,
                                                      Optional ByVal idEndExpr As String = "@idEnd") As String
        ' The asunto id is written into the SQL as invariant-culture digits, so the text does not
        ' change with the thread culture.
        Dim idAss As String = f.IdAsunto.ToString(CultureInfo.InvariantCulture)
        ' Optional joins are added only when the filter needs them. When none is set, the query
        ' touches fewer tables.
        Dim joinDim As String = If(InformeFiltroNecesitaDimensiones(f), SqlJoinInformeDimensiones(f.IdAsunto), "")
        Dim joinLin As String = If(InformeFiltroNecesitaLinea(f), SqlJoinInformeLinea(), "")
        Dim joinCar As String = SqlJoinUnionCaracteristicasFiltroInforme(f)
        Return "
FROM gstpr_wm_uniones u
INNER JOIN gstpr_wm_isometricos i
  ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & idAss & "
INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g
  ON g.id_union = u.id_union AND g.f_eliminar IS NULL
INNER JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union
 AND (IFNULL(tu.cuenta_soldadas, 0) = 1 OR IFNULL(tu.cuenta_soportes, 0) = 1)
INNER JOIN dodom_especificacion_porcentaje_end r
  ON r.f_eliminar IS NULL AND r.id_asunto = " & idAss & " AND r.id_end = " & idEndExpr & "
 AND (r.id_especificacion IS NULL OR r.id_especificacion = g.cod_especificacion)" & SqlCondReglaTipoUnionCoincide("r", "g") & "
 AND (r.id_ubicacion IS NULL OR r.id_ubicacion = g.zona_trabajo)
 AND (r.id_diametro IS NULL OR r.id_diametro = g.diametro)" & SqlCondReglaMaterialCoincide("r", "g") & "
" & SqlJoinProduccionAnalisisAgregado(catalogoObra) & joinCar & joinDim & joinLin & "
LEFT JOIN gstpr_wm_end_requeridos rq
  ON rq.id_union = u.id_union AND rq.id_end = r.id_end AND rq.f_eliminar IS NULL
" & SqlJoinRiEndUltimoPorAsunto(f.IdAsunto)
    End Function

    ''' <summary>
    ''' candidatas ranks all rules that match each union using ROW_NUMBER, ordered by priority and
    ''' specificity. winners keeps rn = 1, so each union counts against exactly one rule of the END.
    ''' The winners are then aggregated per rule.
    ''' </summary>
    Private Function SqlMetricasReglasPorEndInformeEnd(f As FiltroInformeEndAreas, ByVal catalogoObra As Boolean) As String
        Dim whereF As String = SqlFiltroInformeEnd(f, True)
        Dim condProd As String = SqlCondicionUnionConProduccion("p")
        ' These columns are unqualified and resolve to winners' columns. A union counts as done if
        ' its requirement is released or accepted by a report through its requirement id.
        Dim condOk As String = "(IFNULL(liberado, 0) = 1 OR " & SqlExprEndInformeAceptadoPorRequerido("winners.id_end_requerido") & ")"
        Dim prod As String = "COUNT(DISTINCT CASE WHEN tiene_produccion = 1 THEN id_union END)"
        ' At 100% or more, required equals produced. Below that, fn_pe_end_requeridos derives it
        ' from produced and porcentaje. For example, a 100% rule with 40 matched unions, 30 of
        ' them produced, gives 30 required. With 12 done, that leaves GREATEST(30 - 12, 0) = 18
        ' pending.
        Dim req As String = "CASE WHEN porcentaje >= 100 THEN " & prod & " ELSE `fn_pe_end_requeridos`(" & prod & ", porcentaje) END"
        Return "
WITH candidatas AS (
SELECT
  u.id_union,
  r.id_especificacion_porc_end,
  r.porcentaje,
  CASE WHEN " & condProd & " THEN 1 ELSE 0 END AS tiene_produccion,
  rq.id_end_requerido,
  IFNULL(rq.liberado, 0) AS liberado,
  ri_u.id_end_remesa,
  ri_u.id_end_informe,
  ROW_NUMBER() OVER (
    PARTITION BY u.id_union
    ORDER BY " & SqlOrderByReglaPrioridadEspecificidad("r", "g") & "
  ) AS rn
" & SqlFromUnionesInformeReglaPorEnd(f, catalogoObra) & "
WHERE u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0" & whereF & "
),
winners AS (
  SELECT * FROM candidatas WHERE rn = 1
)
SELECT
  id_especificacion_porc_end,
  porcentaje,
  COUNT(DISTINCT id_union) AS uniones_total,
  " & prod & " AS uniones_producidas,
  " & req & " AS ensayos_requeridos,
  COUNT(DISTINCT CASE WHEN tiene_produccion = 1 AND " & condOk & " THEN id_union END) AS ensayos_realizados,
  GREATEST(" & req & " -
    COUNT(DISTINCT CASE WHEN tiene_produccion = 1 AND " & condOk & " THEN id_union END), 0) AS ensayos_pendientes,
  COUNT(DISTINCT CASE WHEN tiene_produccion = 1 AND id_end_requerido IS NOT NULL THEN id_union END) AS uniones_marcadas,
  COUNT(DISTINCT CASE WHEN tiene_produccion = 1 AND id_end_remesa IS NOT NULL AND IFNULL(liberado, 0) = 0 THEN id_union END) AS uniones_en_remesa,
  COUNT(DISTINCT CASE WHEN tiene_produccion = 1 AND " & condOk & " THEN id_union END) AS uniones_ensayadas
FROM winners
GROUP BY id_especificacion_porc_end, porcentaje"
    End Function

    ''' <summary>
    ''' regla_obj loads the requested rule, and its id_end drives the FROM, so candidates are ranked
    ''' against all rules of the same END. Joining regla_obj on the winning rule keeps only unions
    ''' whose rn = 1 winner is this rule. That way the list matches the metrics query's counts. An
    ''' unknown or deleted rule leaves regla_obj empty, the id_end subquery NULL, and the result
    ''' empty.
    ''' </summary>
    Private Function SqlUnionesReglaInformeEnd(f As FiltroInformeEndAreas, ByVal limite As Integer, ByVal catalogoObra As Boolean) As String
        Dim whereF As String = SqlFiltroInformeEnd(f, True)
        Dim condProd As String = SqlCondicionUnionConProduccion("p")
        ' Alias c refers to candidatas. The released-or-accepted test mirrors the one in the
        ' metrics query.
        Dim condOk As String = "(IFNULL(c.liberado, 0) = 1 OR " & SqlExprEndInformeAceptadoPorRequerido("c.id_end_requerido") & ")"
        Return "
WITH regla_obj AS (
  SELECT r.id_especificacion_porc_end, r.id_end, en.cod_end, r.porcentaje
  FROM dodom_especificacion_porcentaje_end r
  INNER JOIN gstpr_wm_end en ON en.id_end = r.id_end
  WHERE r.id_especificacion_porc_end = @idRegla AND r.id_asunto = @a AND r.f_eliminar IS NULL
),
candidatas AS (
SELECT
  u.id_union,
  r.id_especificacion_porc_end,
  CASE WHEN " & condProd & " THEN 1 ELSE 0 END AS tiene_produccion,
  rq.id_end_requerido,
  IFNULL(rq.liberado, 0) AS liberado,
  ri_u.id_end_remesa,
  ri_u.id_end_informe,
  ROW_NUMBER() OVER (
    PARTITION BY u.id_union
    ORDER BY " & SqlOrderByReglaPrioridadEspecificidad("r", "g") & "
  ) AS rn
" & SqlFromUnionesInformeReglaPorEnd(f, catalogoObra, "(SELECT id_end FROM regla_obj LIMIT 1)") & "
WHERE u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0" & whereF & "
)
SELECT
  ro.cod_end,
  ro.porcentaje,
  i.cod_isometrico,
  u.cod_union,
  " & SqlIfNullLatin1("esp.cod_especificacion", "-") & " AS especificacion,
  " & SqlIfNullLatin1("tu.tipo_union", "-") & " AS tipo_union,
  " & SqlIfNullLatin1("ub.cod_ubicacion", "-") & " AS zona,
  " & SqlIfNullLatin1("dia.diametro_pulgadas", "-") & " AS diametro,
  c.tiene_produccion,
  CASE WHEN c.id_end_requerido IS NOT NULL THEN 1 ELSE 0 END AS marcada,
  CASE WHEN " & condOk & " THEN 1 ELSE 0 END AS liberada,
  CASE WHEN c.id_end_remesa IS NOT NULL AND IFNULL(c.liberado, 0) = 0 THEN 1 ELSE 0 END AS en_remesa
FROM candidatas c
INNER JOIN regla_obj ro ON ro.id_especificacion_porc_end = c.id_especificacion_porc_end
INNER JOIN gstpr_wm_uniones u ON u.id_union = c.id_union
INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL
INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g ON g.id_union = u.id_union AND g.f_eliminar IS NULL
INNER JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union
LEFT JOIN gstpr_wm_uniones_especificacion esp ON esp.id_especificacion = g.cod_especificacion
LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo
LEFT JOIN gstpr_iso_diametros dia ON dia.id_diametro = g.diametro
WHERE c.rn = 1
ORDER BY i.cod_isometrico, u.cod_union
LIMIT " & Math.Max(1, limite).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Copies only the counters that exist in both tables and are not NULL in the source. Any other
    ''' counter keeps its value in the destination row, which is zero for catalog rows.
    ''' </summary>
    Private Sub CopiarMetricasReglaInformeEnd(ByVal filaDest As DataRow, ByVal filaOrigen As DataRow)
        If filaDest Is Nothing OrElse filaOrigen Is Nothing Then Return
        Dim campos As String() = {
            "uniones_total", "uniones_producidas", "ensayos_requeridos", "ensayos_realizados",
            "ensayos_pendientes", "uniones_marcadas", "uniones_en_remesa", "uniones_ensayadas"}
        For Each c As String In campos
            If filaDest.Table.Columns.Contains(c) AndAlso filaOrigen.Table.Columns.Contains(c) _
                AndAlso Not filaOrigen.IsNull(c) Then
                filaDest(c) = filaOrigen(c)
            End If
        Next
    End Sub

    Public Function CargarCatalogoReglasInformeEnd(f As FiltroInformeEndAreas) As DataTable
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return New DataTable
        Return EjecutarConsulta(SqlCatalogoReglasInformeEnd(f),
                                Sub(cmd) AsignarParamsInformeEnd(cmd, f), 0)
    End Function

    Public Function CargarMetricasReglasPorEndInformeEnd(ByVal f As FiltroInformeEndAreas, ByVal idEnd As Integer) As DataTable
        If f Is Nothing OrElse f.IdAsunto <= 0 OrElse idEnd <= 0 Then Return New DataTable
        Return EjecutarConsulta(SqlMetricasReglasPorEndInformeEnd(f, True),
                                Sub(cmd)
                                    AsignarParamsInformeEnd(cmd, f)
                                    cmd.Parameters.AddWithValue("@idEnd", idEnd)
                                End Sub,
                                TimeoutConsultaPeSeg)
    End Function

    ''' <summary>
    ''' The dictionary is keyed by rule id even though it is named by END. It maps each rule to
    ''' every catalog row carrying that id, while idsEnd collects the distinct END ids. Each END
    ''' gets one metrics query, up to three running at once.
    ''' </summary>
    Public Sub CompletarMetricasReglasInformeEnd(ByVal f As FiltroInformeEndAreas, ByVal dt As DataTable,
                                                 Optional ByVal reportar As Action(Of Integer, Integer) = Nothing,
                                                 Optional ByVal cancelar As Threading.CancellationToken = Nothing)
        If f Is Nothing OrElse dt Is Nothing OrElse dt.Rows.Count = 0 Then Return
        Dim colRegla As String = "id_especificacion_porc_end"
        If Not dt.Columns.Contains(colRegla) OrElse Not dt.Columns.Contains("id_end") Then Return
        Dim reglasPorEnd As New Dictionary(Of Integer, List(Of DataRow))
        Dim idsEnd As New HashSet(Of Integer)
        For Each fila As DataRow In dt.Rows
            ' Rows without a rule id or END id are skipped and keep their zero counters.
            If fila.IsNull(colRegla) OrElse fila.IsNull("id_end") Then Continue For
            Dim idRegla As Integer = Convert.ToInt32(fila(colRegla), CultureInfo.InvariantCulture)
            Dim idEnd As Integer = Convert.ToInt32(fila("id_end"), CultureInfo.InvariantCulture)
            idsEnd.Add(idEnd)
            Dim listaReglas As List(Of DataRow) = Nothing
            ' If the same rule id appears in several rows, all of them receive the same metrics.
            If Not reglasPorEnd.TryGetValue(idRegla, listaReglas) Then
                listaReglas = New List(Of DataRow)
                reglasPorEnd(idRegla) = listaReglas
            End If
            listaReglas.Add(fila)
        Next
        ' Worker threads write only to this concurrent dictionary, never to dt.
        Dim cache As New Collections.Concurrent.ConcurrentDictionary(Of Integer, DataRow)()
        Dim hechos As Integer = 0
        Dim objetivos As Integer = idsEnd.Count
        Dim opts As New Threading.Tasks.ParallelOptions() With {.MaxDegreeOfParallelism = 3}
        ' Comparing with Nothing checks for the default token. When a real token is cancelled,
        ' Parallel.ForEach throws OperationCanceledException and the copy-back step below never
        ' runs.
        If cancelar <> Nothing Then opts.CancellationToken = cancelar
        Threading.Tasks.Parallel.ForEach(idsEnd, opts,
            Sub(idEnd)
                ' Runs on worker threads, and each call runs its own query. Any exception surfaces
                ' from Parallel.ForEach as an AggregateException.
                Dim tabla As DataTable = CargarMetricasReglasPorEndInformeEnd(f, idEnd)
                If tabla IsNot Nothing AndAlso tabla.Columns.Contains(colRegla) Then
                    For Each filaMetrica As DataRow In tabla.Rows
                        If filaMetrica.IsNull(colRegla) Then Continue For
                        ' The metrics query groups by rule and percentage, so one row per rule is
                        ' expected. TryAdd keeps the first row and ignores any later one with the
                        ' same rule id.
                        cache.TryAdd(Convert.ToInt32(filaMetrica(colRegla), CultureInfo.InvariantCulture), filaMetrica)
                    Next
                End If
                ' Interlocked keeps the count exact across threads. reportar is called on worker
                ' threads, and its calls can arrive out of order.
                Dim n As Integer = System.Threading.Interlocked.Increment(hechos)
                If reportar IsNot Nothing Then reportar(n, objetivos)
            End Sub)
        ' Runs on the calling thread after every END has finished, so all DataRow writes happen on
        ' a single thread.
        For Each par As KeyValuePair(Of Integer, DataRow) In cache
            Dim lista As List(Of DataRow) = Nothing
            If reglasPorEnd.TryGetValue(par.Key, lista) Then
                For Each filaDest As DataRow In lista
                    CopiarMetricasReglaInformeEnd(filaDest, par.Value)
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' A limite of zero or less falls back to LimiteFilasGridMarcaje. The SQL builder still clamps
    ''' the limit to at least 1.
    ''' </summary>
    Public Function CargarUnionesReglaInformeEnd(f As FiltroInformeEndAreas, idRegla As Integer,
        Optional limite As Integer = 0) As DataTable
        If f Is Nothing OrElse f.IdAsunto <= 0 OrElse idRegla <= 0 Then Return New DataTable
        Dim lim As Integer = If(limite > 0, limite, LimiteFilasGridMarcaje)
        Return EjecutarConsulta(SqlUnionesReglaInformeEnd(f, lim, True),
                                Sub(cmd)
                                    AsignarParamsInformeEnd(cmd, f)
                                    cmd.Parameters.AddWithValue("@idRegla", idRegla)
                                End Sub,
                                TimeoutConsultaPeSeg)
    End Function

    ''' <summary>Delega en <see cref="CargarCatalogoReglasInformeEnd"/>.</summary>
    Public Function CargarInformeResumenReglasEnd(f As FiltroInformeEndAreas) As DataTable
        Return CargarCatalogoReglasInformeEnd(f)
    End Function

End Module
