' Builds MySQL-dialect SQL text that counts welded unions, required end tests and completed end
' tests for one subject (`id_asunto`), grouped by end, by circuit or by isometric, or as a single
' totals row, plus the batch listing and its drop-down queries. Each builder writes the subject id
' as an invariant-culture literal and appends the caller's `filtro` right after its own WHERE
' conditions, so that fragment must begin with " AND" and use the aliases of that query.
' `SqlAggAmbitoPorEnd`, `SqlAggAmbitoCircuito` and `SqlTotalesEnsayoMarcaje` first call
' `MarcajeIncluyeReglasPct100`. When it is false they return the batch-only query; otherwise they
' merge batch rows with rows from rules at 100% or more and regroup them. Shared FROM, JOIN and
' COUNT fragments come from the module's other `Sql*` helpers.
Partial Public Module PorcentajeEndLiberacionConsultas

#Region "SQL – agregados (batch no-ep / EP regla 100)"

    ''' <summary>
    ''' Two-level aggregation over the percentage rules `r` for which `fn_pe_usa_batch` returns 1.
    ''' The inner query produces one row per rule key (end, specification, union type, location,
    ''' diameter, percentage), and the outer query sums those rows per `id_end`. Each NULL rule
    ''' column acts as a wildcard in the `g` join. A union matched by two rules of the same end is
    ''' counted in both inner groups, so the outer SUM gives 2 for it. Example: a union that matches
    ''' rule A (spec X) and rule B (no spec) adds 2 to `total_uniones`.
    ''' </summary>
    Private Function SqlAggAmbitoPorEndReglasBatch(idAsunto As Integer, filtro As String) As String
        ' Writes the id with the invariant format whatever the thread culture, because it is
        ' spliced straight into the SQL as a literal.
        Dim sAsunto = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        Return "
  SELECT sub.id_end,
         SUM(sub.cnt) AS total_uniones,
         SUM(sub.end_req) AS end_requeridos,
         SUM(sub.end_real) AS end_realizados
  FROM (
    SELECT r.id_end,
           COUNT(DISTINCT CASE WHEN " & SqlExprCuentaSoldadasUnion() & " THEN u.id_union END) AS cnt,
           " & SqlExprEndRequeridosReglaBatch() & " AS end_req,
           " & SqlExprEndRealizadosReglaBatch() & " AS end_real
    FROM dodom_especificacion_porcentaje_end r
    INNER JOIN gstpr_wm_uniones u
      ON u.f_eliminar IS NULL AND u.f_anular IS NULL
    INNER JOIN gstpr_wm_isometricos i
      ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & sAsunto & "
    INNER JOIN gstpr_wm_datos_produccion_union p
      ON p.id_union = u.id_union AND p.f_eliminar IS NULL
     AND p.fecha_soldado IS NOT NULL AND YEAR(p.fecha_soldado) > 1
    INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g
      ON g.id_union = u.id_union AND g.f_eliminar IS NULL
     AND (r.id_especificacion IS NULL OR r.id_especificacion = g.cod_especificacion)" & SqlCondReglaTipoUnionCoincide("r", "g") & "
     AND (r.id_ubicacion IS NULL OR r.id_ubicacion = g.zona_trabajo)
     AND (r.id_diametro IS NULL OR r.id_diametro = g.diametro)
    LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union
" & SqlJoinTecnicoCalidad(idAsunto) & "
    LEFT JOIN gstpr_wm_end_requeridos rq
      ON rq.id_union = u.id_union AND rq.id_end = r.id_end AND rq.f_eliminar IS NULL
" & SqlJoinBatchReglaLeft(idAsunto) & "
" & SqlJoinBatchesLiberados(idAsunto, "bl", "bh") & "
    WHERE r.f_eliminar IS NULL AND r.id_asunto = " & sAsunto & "
      AND `fn_pe_usa_batch`(r.porcentaje) = 1" & filtro & "
    GROUP BY r.id_end, r.id_especificacion, r.id_tipo_union,
             r.id_ubicacion, r.id_diametro, r.porcentaje
  ) sub
  GROUP BY sub.id_end"
    End Function

    ''' <summary>
    ''' Per-end aggregation over the batch tables. The row set comes from
    ''' `SqlFromBatchUnionesSoldadas`, and the released batches are joined under the aliases `bl`
    ''' and `bh`, which the counting helpers receive. Its columns (id_end, total, required, done)
    ''' must stay in this order, because `SqlAggAmbitoPorEnd` combines it with
    ''' `SqlAggAmbitoPorEndPct100` through UNION ALL, which matches columns by position.
    ''' </summary>
    Private Function SqlAggBatchPorEnd(idAsunto As Integer, filtro As String) As String
        Dim sAsunto = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        Return "
  SELECT bh.id_end,
         " & SqlExprUnionesSoldar() & " AS total_uniones,
         " & SqlCountDistinctBatchNoEp("bh") & " AS end_requeridos,
         " & SqlCountDistinctBatchNoEpLiberado("bh", "bl") & " AS end_realizados
" & SqlFromBatchUnionesSoldadas(idAsunto) & "
" & SqlJoinBatchesLiberados(idAsunto, "bl", "bh") & "
WHERE bh.id_asunto = " & sAsunto & " AND bh.f_eliminar IS NULL" & filtro & "
  GROUP BY bh.id_end"
    End Function

    ''' <summary>
    ''' Same query as `SqlAggBatchPorEnd`, grouped by circuit and end. Its column order
    ''' (id_circuito, id_end, total, required, done) must match `SqlAggAmbitoCircuitoPct100` for the
    ''' UNION ALL in `SqlAggAmbitoCircuito`.
    ''' </summary>
    Private Function SqlAggBatchPorCircuito(idAsunto As Integer, filtro As String) As String
        Dim sAsunto = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        Return "
  SELECT u.id_circuito, bh.id_end,
         " & SqlExprUnionesSoldar() & " AS total_uniones,
         " & SqlCountDistinctBatchNoEp("bh") & " AS end_requeridos,
         " & SqlCountDistinctBatchNoEpLiberado("bh", "bl") & " AS end_realizados
" & SqlFromBatchUnionesSoldadas(idAsunto) & "
" & SqlJoinBatchesLiberados(idAsunto, "bl", "bh") & "
WHERE bh.id_asunto = " & sAsunto & " AND bh.f_eliminar IS NULL" & filtro & "
  GROUP BY u.id_circuito, bh.id_end"
    End Function

    ''' <summary>
    ''' Same query as `SqlAggBatchPorEnd`, grouped by isometric and end instead.
    ''' </summary>
    Private Function SqlAggBatchPorIsometrico(idAsunto As Integer, filtro As String) As String
        Dim sAsunto = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        Return "
  SELECT u.id_isometrico, bh.id_end,
         " & SqlExprUnionesSoldar() & " AS total_uniones,
         " & SqlCountDistinctBatchNoEp("bh") & " AS end_requeridos,
         " & SqlCountDistinctBatchNoEpLiberado("bh", "bl") & " AS end_realizados
" & SqlFromBatchUnionesSoldadas(idAsunto) & "
" & SqlJoinBatchesLiberados(idAsunto, "bl", "bh") & "
WHERE bh.id_asunto = " & sAsunto & " AND bh.f_eliminar IS NULL" & filtro & "
  GROUP BY u.id_isometrico, bh.id_end"
    End Function

    ''' <summary>
    ''' Shared FROM clause that fixes the aliases `bh`, `bu`, `u`, `i`, `p`, `g`, `tu` and `en`,
    ''' which the callers' columns and filters rely on. Only live, non-cancelled unions of the
    ''' subject's isometrics are kept, and only if they have a weld date whose year is above 1,
    ''' which excludes zero placeholder dates. `g` and `tu` are LEFT joins, so unions without
    ''' characteristics still count. `en` is an INNER join, so a batch whose end is not in the end
    ''' table drops out.
    ''' </summary>
    Private Function SqlFromBatchUnionesSoldadas(idAsunto As Integer) As String
        Dim sAsunto = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        Return "
FROM DodoM_porcentaje_end_batch bh
INNER JOIN DodoM_porcentaje_end_batch_union bu ON bu.id_batch = bh.id_batch
INNER JOIN gstpr_wm_uniones u
  ON u.id_union = bu.id_union AND u.f_eliminar IS NULL AND u.f_anular IS NULL
INNER JOIN gstpr_wm_isometricos i
  ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & sAsunto & "
INNER JOIN gstpr_wm_datos_produccion_union p
  ON p.id_union = u.id_union AND p.f_eliminar IS NULL
 AND p.fecha_soldado IS NOT NULL AND YEAR(p.fecha_soldado) > 1
LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g
  ON g.id_union = u.id_union AND g.f_eliminar IS NULL
LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union
INNER JOIN gstpr_wm_end en ON en.id_end = bh.id_end"
    End Function

    ''' <summary>
    ''' Per-end scope for batches is exactly the batch per-end aggregation.
    ''' </summary>
    Private Function SqlAggAmbitoPorEndBatch(idAsunto As Integer, filtro As String) As String
        Return SqlAggBatchPorEnd(idAsunto, filtro)
    End Function

    ''' <summary>
    ''' Rows for rules with `porcentaje` of 100 or more; a NULL percentage counts as 0 and is
    ''' therefore excluded. Every counted welded union is treated as required, so `end_requeridos`
    ''' uses the same union condition as the inner rules query. The FROM from
    ''' `SqlFromUnionesReglaEnd` must provide the aliases `r` and `u`. The column order matches
    ''' `SqlAggBatchPorEnd` for the UNION ALL.
    ''' </summary>
    Private Function SqlAggAmbitoPorEndPct100(idAsunto As Integer, filtro As String) As String
        Return "
  SELECT r.id_end,
         " & SqlExprUnionesSoldar() & " AS total_uniones,
         COUNT(DISTINCT CASE WHEN " & SqlExprCuentaSoldadasUnion() & " THEN u.id_union END) AS end_requeridos,
         " & SqlCountDistinctUnionesEndOk() & " AS end_realizados
" & SqlFromUnionesReglaEnd(idAsunto) & "
  WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL
    AND IFNULL(r.porcentaje, 0) >= 100" & filtro & "
  GROUP BY r.id_end"
    End Function

    ''' <summary>
    ''' Reads precomputed rows at ISOMETRICO scope and sums them per end, treating a NULL
    ''' `end_realizados` as 0. EXISTS keeps only ends that have at least one live rule at 100% or
    ''' more for the subject. Unlike a join, it does this without repeating an `ae` row once per
    ''' matching rule, which would inflate the sums.
    ''' </summary>
    Private Function SqlAggAmbitoPorEndDesdeAmbitoEstado(idAsunto As Integer, filtro As String) As String
        Dim sAsunto = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        Return "
  SELECT ae.id_end,
         SUM(ae.total_uniones) AS total_uniones,
         SUM(ae.end_requeridos) AS end_requeridos,
         SUM(IFNULL(ae.end_realizados, 0)) AS end_realizados
  FROM DodoM_porcentaje_end_ambito_estado ae
  WHERE ae.id_asunto = " & sAsunto & " AND ae.ambito = 'ISOMETRICO'
    AND EXISTS (
      SELECT 1 FROM dodom_especificacion_porcentaje_end r
      WHERE r.f_eliminar IS NULL AND r.id_asunto = " & sAsunto & "
        AND r.id_end = ae.id_end AND IFNULL(r.porcentaje, 0) >= 100
    )" & filtro & "
  GROUP BY ae.id_end"
    End Function

    ''' <summary>
    ''' Without rules at 100% the result is the batch-only query. Otherwise both sources are merged
    ''' with UNION ALL, which keeps identical rows that UNION would collapse, and are summed per
    ''' end. Example: batch row (7,10,2,1) and rule row (7,4,4,3) give (7,14,6,4). HAVING drops ends
    ''' whose required and total sums are both 0.
    ''' </summary>
    Private Function SqlAggAmbitoPorEnd(idAsunto As Integer, filtro As String, batchNo As String) As String
        If Not MarcajeIncluyeReglasPct100(batchNo, idAsunto) Then
            Return SqlAggBatchPorEnd(idAsunto, filtro)
        End If

        Return "
  SELECT id_end,
         SUM(total_uniones) AS total_uniones,
         SUM(end_requeridos) AS end_requeridos,
         SUM(IFNULL(end_realizados, 0)) AS end_realizados
  FROM (
" & SqlAggBatchPorEnd(idAsunto, filtro) & "
    UNION ALL
" & SqlAggAmbitoPorEndPct100(idAsunto, filtro) & "
  ) combined
  GROUP BY id_end
  HAVING SUM(end_requeridos) > 0 OR SUM(total_uniones) > 0"
    End Function

    ''' <summary>
    ''' Circuit version of `SqlAggAmbitoPorEndReglasBatch`. It adds `u.id_circuito` to both GROUP BY
    ''' levels and an INNER join to the end table, which drops rules whose end is missing there. The
    ''' aliases `en` and `ub` are in scope for the filter fragment. Uniones join rules only through
    ''' the `g` join conditions, so that join must stay INNER, or every union would pair with every
    ''' rule.
    ''' </summary>
    Private Function SqlAggAmbitoCircuitoReglasBatch(idAsunto As Integer, filtro As String) As String
        Dim sAsunto = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        Return "
  SELECT sub.id_circuito, sub.id_end,
         SUM(sub.cnt) AS total_uniones,
         SUM(sub.end_req) AS end_requeridos,
         SUM(sub.end_real) AS end_realizados
  FROM (
    SELECT u.id_circuito, r.id_end,
           COUNT(DISTINCT CASE WHEN " & SqlExprCuentaSoldadasUnion() & " THEN u.id_union END) AS cnt,
           " & SqlExprEndRequeridosReglaBatch() & " AS end_req,
           " & SqlExprEndRealizadosReglaBatch() & " AS end_real
    FROM dodom_especificacion_porcentaje_end r
    INNER JOIN gstpr_wm_uniones u
      ON u.f_eliminar IS NULL AND u.f_anular IS NULL
    INNER JOIN gstpr_wm_isometricos i
      ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & sAsunto & "
    INNER JOIN gstpr_wm_datos_produccion_union p
      ON p.id_union = u.id_union AND p.f_eliminar IS NULL
     AND p.fecha_soldado IS NOT NULL AND YEAR(p.fecha_soldado) > 1
    INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g
      ON g.id_union = u.id_union AND g.f_eliminar IS NULL
     AND (r.id_especificacion IS NULL OR r.id_especificacion = g.cod_especificacion)" & SqlCondReglaTipoUnionCoincide("r", "g") & "
     AND (r.id_ubicacion IS NULL OR r.id_ubicacion = g.zona_trabajo)
     AND (r.id_diametro IS NULL OR r.id_diametro = g.diametro)
    INNER JOIN gstpr_wm_end en ON en.id_end = r.id_end
    LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union
    LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo
" & SqlJoinTecnicoCalidad(idAsunto) & "
    LEFT JOIN gstpr_wm_end_requeridos rq
      ON rq.id_union = u.id_union AND rq.id_end = r.id_end AND rq.f_eliminar IS NULL
" & SqlJoinBatchReglaLeft(idAsunto) & "
" & SqlJoinBatchesLiberados(idAsunto, "bl", "bh") & "
    WHERE r.f_eliminar IS NULL AND r.id_asunto = " & sAsunto & "
      AND `fn_pe_usa_batch`(r.porcentaje) = 1" & filtro & "
    GROUP BY u.id_circuito, r.id_end, r.id_especificacion, r.id_tipo_union,
             r.id_ubicacion, r.id_diametro, r.porcentaje
  ) sub
  GROUP BY sub.id_circuito, sub.id_end"
    End Function

    ''' <summary>
    ''' Circuit scope for batches is exactly the batch per-circuit aggregation.
    ''' </summary>
    Private Function SqlAggAmbitoCircuitoBatch(idAsunto As Integer, filtro As String) As String
        Return SqlAggBatchPorCircuito(idAsunto, filtro)
    End Function

    ''' <summary>
    ''' Circuit version of `SqlAggAmbitoPorEndPct100`. Its column order matches
    ''' `SqlAggBatchPorCircuito` so that the UNION ALL in `SqlAggAmbitoCircuito` lines up.
    ''' </summary>
    Private Function SqlAggAmbitoCircuitoPct100(idAsunto As Integer, filtro As String) As String
        Return "
  SELECT u.id_circuito, r.id_end,
         " & SqlExprUnionesSoldar() & " AS total_uniones,
         COUNT(DISTINCT CASE WHEN " & SqlExprCuentaSoldadasUnion() & " THEN u.id_union END) AS end_requeridos,
         " & SqlCountDistinctUnionesEndOk() & " AS end_realizados
" & SqlFromUnionesReglaEnd(idAsunto) & "
  WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL
    AND IFNULL(r.porcentaje, 0) >= 100" & filtro & "
  GROUP BY u.id_circuito, r.id_end"
    End Function

    ''' <summary>
    ''' Same decision and merge as `SqlAggAmbitoPorEnd`, keyed by circuit and end.
    ''' </summary>
    Private Function SqlAggAmbitoCircuito(idAsunto As Integer, filtro As String, batchNo As String) As String
        If Not MarcajeIncluyeReglasPct100(batchNo, idAsunto) Then
            Return SqlAggBatchPorCircuito(idAsunto, filtro)
        End If

        Return "
  SELECT id_circuito, id_end,
         SUM(total_uniones) AS total_uniones,
         SUM(end_requeridos) AS end_requeridos,
         SUM(IFNULL(end_realizados, 0)) AS end_realizados
  FROM (
" & SqlAggBatchPorCircuito(idAsunto, filtro) & "
    UNION ALL
" & SqlAggAmbitoCircuitoPct100(idAsunto, filtro) & "
  ) combined
  GROUP BY id_circuito, id_end
  HAVING SUM(end_requeridos) > 0 OR SUM(total_uniones) > 0"
    End Function

    ''' <summary>
    ''' Returns a single totals row, since there is no GROUP BY. The required and released counts
    ''' come from the end-level batch helpers, so `end_requeridos`, `n_batch_no_ep` and
    ''' `batches_solicitados` are the same number. GREATEST keeps the pending values at 0 or above.
    ''' Example: 3 requested and 5 released give 0 rather than -2. There is no `g` or `tu` join
    ''' here, so the filter cannot refer to those aliases.
    ''' </summary>
    Private Function SqlTotalesEnsayoMarcajeBatch(idAsunto As Integer, filtro As String) As String
        Dim sAsunto = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        Return "
SELECT
  COUNT(DISTINCT i.id_isometrico) AS n_isometricos,
  COUNT(DISTINCT bh.id_end) AS n_ends,
  COUNT(DISTINCT u.id_union) AS total_uniones,
  " & SqlCountDistinctBatchNoEpEnd("bh") & " AS end_requeridos,
  " & SqlCountDistinctBatchNoEpEndLiberado("bh", "bl") & " AS end_realizados,
  GREATEST(" & SqlCountDistinctBatchNoEpEnd("bh") & " - " & SqlCountDistinctBatchNoEpEndLiberado("bh", "bl") & ", 0) AS end_pendientes,
  " & SqlCountDistinctBatchNoEpEnd("bh") & " AS n_batch_no_ep,
  " & SqlCountDistinctBatchNoEpEnd("bh") & " AS batches_solicitados,
  " & SqlCountDistinctBatchNoEpEndLiberado("bh", "bl") & " AS batches_liberados,
  GREATEST(" & SqlCountDistinctBatchNoEpEnd("bh") & " - " & SqlCountDistinctBatchNoEpEndLiberado("bh", "bl") & ", 0) AS batches_pendientes
FROM DodoM_porcentaje_end_batch bh
INNER JOIN gstpr_wm_end en ON en.id_end = bh.id_end
INNER JOIN DodoM_porcentaje_end_batch_union bu ON bu.id_batch = bh.id_batch
INNER JOIN gstpr_wm_uniones u ON u.id_union = bu.id_union AND u.f_eliminar IS NULL AND u.f_anular IS NULL
INNER JOIN gstpr_wm_isometricos i
  ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & sAsunto & "
INNER JOIN gstpr_wm_datos_produccion_union p
  ON p.id_union = u.id_union AND p.f_eliminar IS NULL
 AND p.fecha_soldado IS NOT NULL AND YEAR(p.fecha_soldado) > 1
" & SqlJoinBatchesLiberados(idAsunto, "bl", "bh") & "
WHERE bh.id_asunto = " & sAsunto & " AND bh.f_eliminar IS NULL" & filtro
    End Function

    ''' <summary>
    ''' Combines three one-row parts. `scope` counts isometrics, ends and unions under rules that
    ''' use batches or are at 100% or more. `req` sums the isometric-scope aggregation. `batch_t`
    ''' counts batches only for unions that match a batch rule of the same end. The `req` and
    ''' `batch_t` aggregates have no GROUP BY, so each yields exactly one row, and `ON 1 = 1` keeps
    ''' scope's single row. IFNULL turns the NULL that SUM returns over no rows into 0. The filter
    ''' is appended in all three parts, so it must be valid against each one's aliases.
    ''' </summary>
    Private Function SqlTotalesEnsayoMarcaje(idAsunto As Integer, filtro As String, batchNo As String) As String
        If Not MarcajeIncluyeReglasPct100(batchNo, idAsunto) Then
            Return SqlTotalesEnsayoMarcajeBatch(idAsunto, filtro)
        End If

        Return "
SELECT
  scope.n_isometricos,
  scope.n_ends,
  scope.total_uniones,
  IFNULL(req.end_requeridos, 0) AS end_requeridos,
  IFNULL(req.end_realizados, 0) AS end_realizados,
  GREATEST(IFNULL(req.end_requeridos, 0) - IFNULL(req.end_realizados, 0), 0) AS end_pendientes,
  IFNULL(batch_t.n_batch_no_ep, 0) AS n_batch_no_ep,
  IFNULL(batch_t.batches_solicitados, 0) AS batches_solicitados,
  IFNULL(batch_t.batches_liberados, 0) AS batches_liberados,
  GREATEST(IFNULL(batch_t.batches_solicitados, 0) - IFNULL(batch_t.batches_liberados, 0), 0) AS batches_pendientes
FROM (
  SELECT COUNT(DISTINCT i.id_isometrico) AS n_isometricos,
         COUNT(DISTINCT r.id_end) AS n_ends,
         COUNT(DISTINCT u.id_union) AS total_uniones
" & SqlFromUnionesReglaEnd(idAsunto) & "
  WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL
    AND (`fn_pe_usa_batch`(r.porcentaje) = 1 OR IFNULL(r.porcentaje, 0) >= 100)" & filtro & "
) scope
LEFT JOIN (
  SELECT SUM(end_requeridos) AS end_requeridos,
         SUM(IFNULL(end_realizados, 0)) AS end_realizados
  FROM (" & SqlAggAmbitoIsometrico(idAsunto, filtro, "") & ") a
) req ON 1 = 1
LEFT JOIN (
  SELECT " & SqlCountDistinctBatchNoEpEnd("bh") & " AS n_batch_no_ep,
         " & SqlCountDistinctBatchNoEpEnd("bh") & " AS batches_solicitados,
         " & SqlCountDistinctBatchNoEpEndLiberado("bh", "bl") & " AS batches_liberados
  FROM DodoM_porcentaje_end_batch bh
  INNER JOIN gstpr_wm_end en ON en.id_end = bh.id_end
  INNER JOIN DodoM_porcentaje_end_batch_union bu ON bu.id_batch = bh.id_batch
  INNER JOIN gstpr_wm_uniones u ON u.id_union = bu.id_union AND u.f_eliminar IS NULL AND u.f_anular IS NULL
  INNER JOIN gstpr_wm_isometricos i
    ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & idAsunto.ToString(Globalization.CultureInfo.InvariantCulture) & "
  INNER JOIN dodom_especificacion_porcentaje_end r
    ON r.f_eliminar IS NULL AND r.id_asunto = " & idAsunto.ToString(Globalization.CultureInfo.InvariantCulture) & "
   AND r.id_end = bh.id_end AND `fn_pe_usa_batch`(r.porcentaje) = 1
  INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g
    ON g.id_union = u.id_union AND g.f_eliminar IS NULL
   AND (r.id_especificacion IS NULL OR r.id_especificacion = g.cod_especificacion)" & SqlCondReglaTipoUnionCoincide("r", "g") & "
   AND (r.id_ubicacion IS NULL OR r.id_ubicacion = g.zona_trabajo)
   AND (r.id_diametro IS NULL OR r.id_diametro = g.diametro)
" & SqlJoinBatchesLiberados(idAsunto, "bl", "bh") & "
  WHERE bh.id_asunto = " & idAsunto.ToString(Globalization.CultureInfo.InvariantCulture) & " AND bh.f_eliminar IS NULL" & filtro & "
) batch_t ON 1 = 1"
    End Function

#End Region

#Region "SQL – filas Batches y desplegables"

    Private Function SqlListadoBatchesRapido(idAsunto As Integer, idContratoUnidad As Integer, codIsometrico As String,
                                              codEnd As String, batchNo As String, filtroEstado As String) As String
        Dim sAsunto = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        ' Blank or whitespace-only end and batch codes add no condition. Non-blank values are
        ' trimmed and written through `SqlLit` before being compared.
        Dim extraEnd As String = ""
        If Not String.IsNullOrWhiteSpace(codEnd) Then
            extraEnd = extraEnd & " AND en.cod_end = " & SqlLit(codEnd.Trim())
        End If

        If Not String.IsNullOrWhiteSpace(batchNo) Then
            extraEnd = extraEnd & " AND bh.batch_no_ep = " & SqlLit(batchNo.Trim())
        End If

        Dim extraAmbito As String = ""
        ' The scope filter runs only when a contract unit above 0 or an isometric code is given.
        ' EXISTS keeps a batch if at least one of its live unions falls in that scope, and the
        ' batch row is never multiplied. `FiltroAmbitoSql` receives `i_f` and `en_f` so that its
        ' conditions bind inside the subquery.
        If idContratoUnidad > 0 OrElse Not String.IsNullOrWhiteSpace(codIsometrico) Then
            Dim ambito As String = FiltroAmbitoSql("i_f", "en_f", idContratoUnidad, codIsometrico, "")
            extraAmbito = " AND EXISTS (
  SELECT 1
  FROM DodoM_porcentaje_end_batch_union bu_f
  INNER JOIN gstpr_wm_uniones u_f
    ON u_f.id_union = bu_f.id_union AND u_f.f_eliminar IS NULL AND u_f.f_anular IS NULL
  INNER JOIN gstpr_wm_isometricos i_f
    ON i_f.id_isometrico = u_f.id_isometrico AND i_f.f_eliminar IS NULL AND i_f.id_asunto = " & sAsunto & "
  INNER JOIN gstpr_wm_end en_f ON en_f.id_end = bh.id_end
  WHERE bu_f.id_batch = bh.id_batch" & ambito & "
)"
        End If

        ' One row per live batch. `uniones_asignadas` and `uniones_en_batch` both show the
        ' live-union count. The INNER join to `ep_s` hides any batch that has no state row. State
        ' codes other than ensayado, remesa and marcado display as 'Pendiente', and
        ' `batch_liberado` is 1 only for ensayado. When unions sit in several remittances, MAX
        ' picks one code. The warning appears when the same batch number and end have several
        ' batch ids. Example: 3 ids give 'Varios bloques (3)'.
        Return "
SELECT
  bh.id_batch,
  bh.batch_no_ep,
  en.cod_end,
  bh.id_soldador,
  TRIM(CONCAT(IFNULL(e.apellidos,''), ', ', IFNULL(e.nombre,''))) AS soldador,
  IFNULL(w.procedimiento, '') AS wps,
  bh.porcentaje,
  bh.tamano_bloque,
  IFNULL(uagg.uniones_ep, 0) AS uniones_asignadas,
  IFNULL(uagg.uniones_ep, 0) AS uniones_en_batch,
  IFNULL(uagg.n_isometricos, 0) AS n_isometricos,
  CASE ep_s.estado_batch_cod
    WHEN 'ensayado' THEN 'Ensayado'
    WHEN 'remesa' THEN 'En remesa'
    WHEN 'marcado' THEN 'Marcado'
    ELSE 'Pendiente'
  END AS estado_batch,
  ep_s.estado_batch_cod,
  IF(ep_s.estado_batch_cod = 'ensayado', 1, 0) AS batch_liberado,
  IFNULL(rem_agg.remesa, '') AS remesa,
  IFNULL(amb.aviso_batch, '') AS aviso_batch
FROM DodoM_porcentaje_end_batch bh
INNER JOIN gstpr_wm_end en ON en.id_end = bh.id_end
LEFT JOIN empleados e ON e.cod_empleado = bh.id_soldador
LEFT JOIN gstpr_calidad_wps w ON w.id_wps = bh.id_wps AND w.f_eliminar IS NULL
LEFT JOIN (
  SELECT bu_u.id_batch,
         COUNT(DISTINCT bu_u.id_union) AS uniones_ep,
         COUNT(DISTINCT i_u.id_isometrico) AS n_isometricos
  FROM DodoM_porcentaje_end_batch_union bu_u
  INNER JOIN DodoM_porcentaje_end_batch bh_u
    ON bh_u.id_batch = bu_u.id_batch AND bh_u.f_eliminar IS NULL AND bh_u.id_asunto = " & sAsunto & "
  INNER JOIN gstpr_wm_uniones u_u
    ON u_u.id_union = bu_u.id_union AND u_u.f_eliminar IS NULL AND u_u.f_anular IS NULL
  INNER JOIN gstpr_wm_isometricos i_u
    ON i_u.id_isometrico = u_u.id_isometrico AND i_u.f_eliminar IS NULL AND i_u.id_asunto = " & sAsunto & "
  GROUP BY bu_u.id_batch
) uagg ON uagg.id_batch = bh.id_batch
INNER JOIN (
  SELECT id_batch, estado_batch_cod
  FROM (" & SqlSubqueryEstadosBatchGlobal(idAsunto) & ") ep_i
) ep_s ON ep_s.id_batch = bh.id_batch
LEFT JOIN (
  SELECT bh_r.id_batch, MAX(rem.cod_end_remesa) AS remesa
  FROM DodoM_porcentaje_end_batch_union bu_r
  INNER JOIN DodoM_porcentaje_end_batch bh_r
    ON bh_r.id_batch = bu_r.id_batch AND bh_r.f_eliminar IS NULL AND bh_r.id_asunto = " & sAsunto & "
  INNER JOIN gstpr_wm_end_requeridos rq_r
    ON rq_r.id_union = bu_r.id_union AND rq_r.id_end = bh_r.id_end AND rq_r.f_eliminar IS NULL
  LEFT JOIN gstpr_wm_end_requeridos_r_i ri_r
    ON ri_r.id_end_requerido = rq_r.id_end_requerido AND ri_r.f_eliminar IS NULL
  LEFT JOIN gstpr_wm_end_remesas rem
    ON rem.id_end_remesa = ri_r.id_end_remesa AND rem.f_eliminar IS NULL
  GROUP BY bh_r.id_batch
) rem_agg ON rem_agg.id_batch = bh.id_batch
LEFT JOIN (
  SELECT bh_a.batch_no_ep, bh_a.id_end,
         CONCAT('Varios bloques (', COUNT(DISTINCT bh_a.id_batch), ')') AS aviso_batch
  FROM DodoM_porcentaje_end_batch bh_a
  WHERE bh_a.id_asunto = " & sAsunto & " AND bh_a.f_eliminar IS NULL
  GROUP BY bh_a.batch_no_ep, bh_a.id_end
  HAVING COUNT(DISTINCT bh_a.id_batch) > 1
) amb ON amb.batch_no_ep = bh.batch_no_ep AND amb.id_end = bh.id_end
WHERE bh.id_asunto = " & sAsunto & " AND bh.f_eliminar IS NULL" & extraAmbito & extraEnd & filtroEstado & "
ORDER BY bh.batch_no_ep, en.cod_end, bh.id_soldador"
    End Function

    ''' <summary>
    ''' Delegates to the non-EP global listing; `codEnd` defaults to empty.
    ''' </summary>
    Private Function SqlListadoBatchesGlobal(idAsunto As Integer, filtroEstado As String, Optional codEnd As String = "") As String
        Return SqlListadoBatchesNoEpGlobal(idAsunto, filtroEstado, codEnd)
    End Function

    ''' <summary>
    ''' Routes the core listing to `SqlListadoBatchesRapido` with the same arguments.
    ''' </summary>
    Private Function SqlListadoBatchesCore(idAsunto As Integer, idContratoUnidad As Integer, codIsometrico As String,
                                             codEnd As String, batchNo As String, filtroEstado As String) As String
        Return SqlListadoBatchesRapido(idAsunto, idContratoUnidad, codIsometrico, codEnd, batchNo, filtroEstado)
    End Function

    ''' <summary>
    ''' One row per distinct end code and order among the subject's live batches; the ORDER BY comes
    ''' from `SqlOrderByGstprWmEndCodOnly` on alias `en`.
    ''' </summary>
    Private Function SqlCodEndsBatchAsunto(idAsunto As Integer) As String
        Dim sAsunto = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        Return "
SELECT DISTINCT en.cod_end, en.orden
FROM DodoM_porcentaje_end_batch bh
INNER JOIN gstpr_wm_end en ON en.id_end = bh.id_end
WHERE bh.id_asunto = " & sAsunto & " AND bh.f_eliminar IS NULL
" & SqlOrderByGstprWmEndCodOnly("en")
    End Function

    ''' <summary>
    ''' Counts batches per state and end code from the non-EP state subquery, which must expose
    ''' `estado_batch_cod`, `cod_end` and `orden`. `orden` is grouped so that it can be sorted. The
    ''' cast makes the order numeric: "2" comes before "10", whereas a text sort would put "10"
    ''' first.
    ''' </summary>
    Private Function SqlConteosBatchPorEstadoYEnd(idAsunto As Integer) As String
        Return "
SELECT t.estado_batch_cod, t.cod_end, COUNT(*) AS n_batches
FROM (" & SqlSubqueryEstadosBatchNoEpGlobal(idAsunto) & ") t
GROUP BY t.estado_batch_cod, t.cod_end, t.orden
ORDER BY t.estado_batch_cod, CAST(t.orden AS UNSIGNED), t.cod_end"
    End Function

#End Region

End Module
