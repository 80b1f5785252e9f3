' Builds the SQL text behind the END marking screens and runs two of the simpler lookups directly.
' The detail builders start from SqlFromUnionesReglaEnd and add joins, a rule filter and the
' FiltroMarcajeEnd conditions from FiltrosMarcajeSql. SqlDetalleMarcajeEnd picks its batch join
' through SqlJoinBatchDetalle and its rule filter through SqlFiltroReglasDetalleMarcaje. The
' suggestion query combines three sources of suggested unions and narrows its virtual numbering
' with the scope subquery. The summary builders produce per-END or per-circuit counts;
' PivotAmbitoPorCircuito turns rows shaped like the circuit summary into one wide row per circuit.
' The asunto id is written into the SQL as invariant-culture digits throughout.
Imports System.Globalization

Partial Public Module PorcentajeEndLiberacionConsultas

    ''' <summary>
    ''' Detail rows for rules at 100% or more, where no batching applies. The batch columns
    ''' (id_batch, batch_no_ep, uniones_asignadas and others) are fixed NULL, 0 or empty values. The
    ''' marking filter is built from f when given, otherwise from idAsunto, codEnd and
    ''' codIsometrico.
    ''' </summary>
    Private Function SqlDetalleMarcajePct100(idAsunto As Integer, codEnd As String, codIsometrico As String, f As FiltroMarcajeEnd,
                                               soloBatchPend As Boolean, limiteFilas As Integer) As String
        ' When a filter object is passed, its values win and the separate code arguments are not
        ' used for filtering.
        If f Is Nothing Then
            f = New FiltroMarcajeEnd() With {.IdAsunto = idAsunto, .CodEnd = codEnd, .CodIsometrico = codIsometrico}
        End If
        ' IFNULL(r.porcentaje, 0) makes a rule with no percentage count as 0, so it never reaches
        ' this query. The '—' defaults only affect the displayed text; they don't change which
        ' rows come back.
        Return "
SELECT
  u.id_union,
  en.id_end,
  i.cod_isometrico,
  u.cod_union,
  en.cod_end,
  r.porcentaje,
  l.linea AS cod_linea,
  IFNULL(esp.cod_especificacion, '—') AS especificacion,
  IFNULL(tu.tipo_union, '—') AS tipo_union,
  IFNULL(ub.cod_ubicacion, '—') AS zona,
  IFNULL(dia.diametro_pulgadas, '—') AS diametro,
  IFNULL(sch.`schedule`, '—') AS schedule,
  " & SqlExprIdSoldador("p") & " AS id_soldador,
  " & SqlExprIdWps("p") & " AS id_wps,
  NULL AS uniones_asignadas,
  NULL AS tamano_bloque,
  0 AS ensayo_realizado,
  NULL AS id_batch,
  " & SqlExprCodSoldadorDetalle("p", "") & " AS cod_soldado,
  '' AS wps_batch,
  IFNULL(w_prod.procedimiento, '') AS wps_produccion,
  IFNULL(NULLIF(p.wps, 0), 0) AS id_wps_prod,
  " & SqlExprIdSoldador("p") & " AS n_soldador_prod,
  '' AS aviso_produccion,
  " & SqlExprFMarcadoEnd("u.id_union", "r.id_end") & " AS f_marcado,
  NULL AS batch_no_ep,
  NULL AS posicion_en_batch,
  rem.cod_end_remesa AS remesa,
  inf.cod_end_informe AS informe,
  " & SqlExprEstadoEndUnion("u.id_union", "r.id_end") & " AS estado_end,
  0 AS sugerida,
  '' AS sugerencia
" & SqlFromUnionesReglaEnd(idAsunto) & "
LEFT JOIN gstpr_wm_datos_caracteristicas_isometrico_generales gi
  ON gi.id_isometrico = i.id_isometrico AND gi.f_eliminar IS NULL
LEFT JOIN gstpr_iso_linea l ON l.id_linea = gi.linea AND l.f_eliminar IS NULL
LEFT JOIN gstpr_calidad_wps w_prod
  ON w_prod.id_wps = p.wps AND w_prod.f_eliminar IS NULL
LEFT JOIN gstpr_wm_end_remesas rem
  ON rem.id_end_remesa = ri.id_end_remesa AND rem.f_eliminar IS NULL
LEFT JOIN gstpr_wm_end_informes inf
  ON inf.id_end_informe = ri.id_end_informe AND inf.f_eliminar IS NULL
WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL
  AND IFNULL(r.porcentaje, 0) >= 100" & FiltrosMarcajeSql(f) & "
ORDER BY i.cod_isometrico, en.cod_end, u.cod_union" & SqlLimitFilas(limiteFilas)
    End Function

    ''' <summary>
    ''' Main detail query. It covers batch-based rules and, unless a batch number or soloBatchPend
    ''' narrows it, also rules at 100% or more. Sort order is isometric, END, batch number, position
    ''' in the batch, then union, so the unions of one batch come out in sequence.
    ''' </summary>
    Public Function SqlDetalleMarcajeEnd(idAsunto As Integer, Optional codEnd As String = "", Optional codIsometrico As String = "",
                                         Optional batchNo As String = "", Optional f As FiltroMarcajeEnd = Nothing,
                                         Optional soloBatchPend As Boolean = False, Optional limiteFilas As Integer = 0) As String
        ' A filter built here also carries batchNo, unlike the 100% variant, so the marking filter
        ' can match on the batch as well.
        If f Is Nothing Then
            f = New FiltroMarcajeEnd() With {.IdAsunto = idAsunto, .CodEnd = codEnd, .CodIsometrico = codIsometrico, .BatchNo = batchNo}
        End If
        ' Converted once with the invariant culture so the inlined number never picks up
        ' culture-specific formatting.
        Dim idAsuntoTxt As String = idAsunto.ToString(CultureInfo.InvariantCulture)
        ' The batch columns come from bh and bu, whose join type depends on batchNo. With no batch
        ' they can be NULL, and ensayo_realizado then falls back to 0.
        Return "
SELECT
  u.id_union,
  en.id_end,
  i.cod_isometrico,
  l.linea AS cod_linea,
  u.cod_union,
  en.cod_end,
  r.porcentaje,
  IFNULL(esp.cod_especificacion, '—') AS especificacion,
  IFNULL(tu.tipo_union, '—') AS tipo_union,
  IFNULL(ub.cod_ubicacion, '—') AS zona,
  i.id_contrato_unidad,
  IFNULL(dia.diametro_pulgadas, '—') AS diametro,
  IFNULL(sch.`schedule`, '—') AS schedule,
  " & SqlExprIdSoldador("p") & " AS id_soldador,
  " & SqlExprIdWps("p") & " AS id_wps,
  " & SqlExprCodSoldadorDetalle("p", "IFNULL(bh.id_soldador, 0)") & " AS cod_soldado,
  " & SqlExprIdSoldador("p") & " AS n_soldador_prod,
  " & SqlExprFMarcadoEnd("u.id_union", "r.id_end") & " AS f_marcado,
  bh.batch_no_ep,
  bh.uniones_asignadas,
  bh.tamano_bloque,
  bu.posicion_en_batch,
  IFNULL(bh.ensayo_realizado, 0) AS ensayo_realizado,
  rem.cod_end_remesa AS remesa,
  inf.cod_end_informe AS informe,
  " & SqlExprEstadoEndUnion("u.id_union", "r.id_end") & " AS estado_end
" & SqlFromUnionesReglaEnd(idAsunto) & "
LEFT JOIN gstpr_wm_datos_caracteristicas_isometrico_generales gi
  ON gi.id_isometrico = i.id_isometrico AND gi.f_eliminar IS NULL
LEFT JOIN gstpr_iso_linea l ON l.id_linea = gi.linea AND l.f_eliminar IS NULL
" & SqlJoinBatchDetalle(idAsunto, batchNo, codEnd) & "
LEFT JOIN gstpr_wm_end_remesas rem
  ON rem.id_end_remesa = ri.id_end_remesa AND rem.f_eliminar IS NULL
LEFT JOIN gstpr_wm_end_informes inf
  ON inf.id_end_informe = ri.id_end_informe AND inf.f_eliminar IS NULL
WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL
" & SqlFiltroReglasDetalleMarcaje(batchNo, idAsuntoTxt, soloBatchPend) & FiltrosMarcajeSql(f) & "
ORDER BY i.cod_isometrico, en.cod_end, bh.batch_no_ep, bu.posicion_en_batch, u.cod_union" &
            SqlLimitFilas(limiteFilas)
    End Function

    ''' <summary>
    ''' Chooses the rule condition for the detail query. Examples: batchNo "B-3" keeps only rows
    ''' where fn_pe_usa_batch returns 1. No batch with soloBatchPend True adds the pending-batch
    ''' EXISTS. Neither one gives batch rules OR percentage at least 100.
    ''' </summary>
    Private Function SqlFiltroReglasDetalleMarcaje(batchNo As String, idAsunto As String, soloBatchPend As Boolean) As String
        ' A batch number takes precedence over soloBatchPend, so in that case the pending-batch
        ' condition is not added.
        If Not String.IsNullOrWhiteSpace(batchNo) Then
            Return " AND `fn_pe_usa_batch`(r.porcentaje) = 1"
        End If
        If soloBatchPend Then
            Return " AND `fn_pe_usa_batch`(r.porcentaje) = 1" & FiltrosDetalleMarcajeSql(idAsunto, True)
        End If
        ' A NULL percentage counts as 0 here, so such a rule passes only if fn_pe_usa_batch
        ' returns 1 for it.
        Return " AND (`fn_pe_usa_batch`(r.porcentaje) = 1 OR IFNULL(r.porcentaje, 0) >= 100)"
    End Function

    ''' <summary>
    ''' Lists each END with an active rule of 100% or more for the asunto. DISTINCT collapses
    ''' several rules on the same END into one row. Ordering is by the numeric value of en.orden, so
    ''' "10" sorts after "9".
    ''' </summary>
    Public Function CargarEndsMarcajePct100(idAsunto As Integer) As DataTable
        Return EjecutarConsulta(
            "SELECT DISTINCT en.id_end, en.cod_end " &
            "FROM dodom_especificacion_porcentaje_end r " &
            "INNER JOIN gstpr_wm_end en ON en.id_end = r.id_end " &
            "WHERE r.id_asunto = @a AND r.f_eliminar IS NULL " &
            "AND IFNULL(r.porcentaje, 0) >= 100 " &
            "ORDER BY CAST(en.orden AS UNSIGNED), en.cod_end",
            Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto), 0)
    End Function

    ''' <summary>
    ''' Unions for one END at 100% or more that have no matching rq row in the shared FROM clause,
    ''' i.e. still unmarked. The optional unit and isometric narrow the list through the legacy
    ''' filter builder.
    ''' </summary>
    Public Function CargarUnionesPendientesMarcajePct100(idAsunto As Integer, idEnd As Integer,
                                                         Optional idContratoUnidad As Integer = 0,
                                                         Optional codIsometrico As String = "") As DataTable
        ' An id of zero or below returns an empty table with no columns, without touching the
        ' database.
        If idEnd <= 0 Then Return New DataTable()
        ' The two empty arguments leave those filter slots blank. idAsunto is also passed to the
        ' filter builder.
        Dim filtro As String = FiltrosMarcajeSqlLegacy(idContratoUnidad, codIsometrico, "", "", idAsunto)
        Return EjecutarConsulta(
            "SELECT u.id_union, en.id_end, i.cod_isometrico, u.cod_union, en.cod_end " &
            SqlFromUnionesReglaEnd(idAsunto) & "
WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL
  AND r.id_end = " & idEnd.ToString(CultureInfo.InvariantCulture) & "
  AND IFNULL(r.porcentaje, 0) >= 100
  AND rq.id_end_requerido IS NULL" & filtro & "
ORDER BY i.cod_isometrico, u.cod_union",
            Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto), 0)
    End Function

    ''' <summary>
    ''' Returns the batch joins for the detail query. With no batch number, LEFT JOINs keep unions
    ''' that are not batched, leaving bh and bu columns NULL. With a batch number, INNER JOINs keep
    ''' only unions in a live batch of that number for the same END and asunto.
    ''' </summary>
    Private Function SqlJoinBatchDetalle(idAsunto As Integer, batchNo As String, codEnd As String) As String
        Dim idAsuntoTxt As String = idAsunto.ToString(CultureInfo.InvariantCulture)
        ' bh.id_end = r.id_end ties the batch to the END of the current rule row, so a batch from
        ' another END does not fill these columns.
        If String.IsNullOrWhiteSpace(batchNo) Then
            Return "
LEFT JOIN DodoM_porcentaje_end_batch_union bu ON bu.id_union = u.id_union
LEFT JOIN DodoM_porcentaje_end_batch bh
  ON bh.id_batch = bu.id_batch AND bh.f_eliminar IS NULL AND bh.id_asunto = " & idAsuntoTxt & "
 AND bh.id_end = r.id_end"
        End If
        ' en_bh is joined only in the batch branch, so that codEnd can be checked against the
        ' batch's own END code.
        Dim filtroEnd As String = ""
        If Not String.IsNullOrWhiteSpace(codEnd) Then
            filtroEnd = " AND en_bh.cod_end = " & SqlLit(codEnd.Trim())
        End If
        Return "
INNER JOIN DodoM_porcentaje_end_batch_union bu
  ON bu.id_union = u.id_union
INNER JOIN DodoM_porcentaje_end_batch bh
  ON bh.id_batch = bu.id_batch AND bh.f_eliminar IS NULL AND bh.id_asunto = " & idAsuntoTxt & "
 AND bh.batch_no_ep = " & SqlLit(batchNo.Trim()) & "
 AND bh.id_end = r.id_end
INNER JOIN gstpr_wm_end en_bh ON en_bh.id_end = bh.id_end" & filtroEnd
    End Function

    ''' <summary>
    ''' Suggested unions to test, as distinct (id_union, id_end) pairs. There are three sources: the
    ''' recommended union stored on pending batches; the first union by position per batch and
    ''' isometric; and, for unbatched unions under batch rules, every block-size-th union in each
    ''' partition. UNION and the final GROUP BY both remove duplicates across sources.
    ''' </summary>
    Private Function SqlSugerenciasMarcaje(idAsunto As Integer, codEnd As String, codIsometrico As String,
                                           batchNo As String, f As FiltroMarcajeEnd) As String
        Dim idAsuntoTxt As String = idAsunto.ToString(CultureInfo.InvariantCulture)
        ' The same marking filter goes into the first two sources and into the scope subquery.
        ' Only there does it reach the virtual source, not its own WHERE.
        Dim filtro As String = FiltrosMarcajeSql(f)
        Dim filtroBatch As String = ""
        ' A batch number restricts only the two sources that read stored batches; the virtual
        ' source has no batch to compare.
        If Not String.IsNullOrWhiteSpace(batchNo) Then filtroBatch = " AND bh.batch_no_ep = " & SqlLit(batchNo.Trim())
        ' ensayo_realizado = 0 keeps suggestions to batches whose test is not yet recorded. The
        ' second source ranks within each batch and isometric, so a batch spanning two isometrics
        ' yields two suggestions.
        Return "
SELECT s.id_union, s.id_end
FROM (
  SELECT bh.id_union_ensayo_recomendada AS id_union, bh.id_end
  FROM DodoM_porcentaje_end_batch bh
  INNER JOIN gstpr_wm_uniones u ON u.id_union = bh.id_union_ensayo_recomendada AND u.f_eliminar IS NULL
  INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & idAsuntoTxt & "
  INNER JOIN gstpr_wm_end en ON en.id_end = bh.id_end
  WHERE bh.id_asunto = " & idAsuntoTxt & " AND bh.f_eliminar IS NULL AND bh.ensayo_realizado = 0
    AND bh.id_union_ensayo_recomendada IS NOT NULL" & filtroBatch & filtro & "
  UNION
  SELECT sug_i.id_union, sug_i.id_end
  FROM (
    SELECT bu.id_union, bh.id_end,
      ROW_NUMBER() OVER (
        PARTITION BY bh.id_batch, i.id_isometrico
        ORDER BY bu.posicion_en_batch, u.id_union
      ) AS rn
    FROM DodoM_porcentaje_end_batch_union bu
    INNER JOIN DodoM_porcentaje_end_batch bh ON bh.id_batch = bu.id_batch AND bh.f_eliminar IS NULL
    INNER JOIN gstpr_wm_uniones u ON u.id_union = bu.id_union AND u.f_eliminar IS NULL
    INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & idAsuntoTxt & "
    INNER JOIN gstpr_wm_end en ON en.id_end = bh.id_end
    WHERE bh.id_asunto = " & idAsuntoTxt & " AND bh.ensayo_realizado = 0" & filtroBatch & filtro & "
  ) sug_i
  WHERE sug_i.rn = 1
  UNION
  SELECT virt.id_union, virt.id_end
  FROM (
    SELECT u.id_union, r.id_end, r.porcentaje,
      ROW_NUMBER() OVER (
        " & SqlExprParticionSugerencia() & "
        ORDER BY u.id_union
      ) AS rn
    FROM gstpr_wm_uniones u
    INNER JOIN gstpr_wm_isometricos i
      ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & idAsuntoTxt & "
    INNER JOIN gstpr_wm_datos_produccion_union p
      ON p.id_union = u.id_union AND p.f_eliminar IS NULL
     AND p.fecha_soldado IS NOT NULL AND YEAR(p.fecha_soldado) > 1
    INNER JOIN dodom_especificacion_porcentaje_end r
      ON r.f_eliminar IS NULL AND r.id_asunto = " & idAsuntoTxt & "
    INNER JOIN gstpr_wm_end en ON en.id_end = r.id_end
    INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g
      ON g.id_union = u.id_union AND g.f_eliminar IS NULL
     AND (r.id_especificacion IS NULL OR r.id_especificacion = g.cod_especificacion)" &
        SqlCondReglaTipoUnionCoincide("r", "g") & "
     AND (r.id_ubicacion IS NULL OR r.id_ubicacion = g.zona_trabajo)
     AND (r.id_diametro IS NULL OR r.id_diametro = g.diametro)
    LEFT JOIN gstpr_wm_end_requeridos rq
      ON rq.id_union = u.id_union AND rq.id_end = r.id_end AND rq.f_eliminar IS NULL
    INNER JOIN (" & SqlSubqueryParticionesSugerenciaScope(idAsunto, filtro) & ") scope
      ON scope.id_end = r.id_end
     AND scope.part_key = CASE WHEN " & SqlExprIdSoldador("p") & " > 0 THEN " & SqlExprIdSoldador("p") & " ELSE -i.id_isometrico END
     AND scope.wps_key = " & SqlExprIdWps("p") & "
    WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL
      AND `fn_pe_usa_batch`(r.porcentaje) = 1
      AND rq.id_end_requerido IS NULL
      AND NOT EXISTS (
        SELECT 1 FROM DodoM_porcentaje_end_batch_union bu0
        INNER JOIN DodoM_porcentaje_end_batch bh0
          ON bh0.id_batch = bu0.id_batch AND bh0.f_eliminar IS NULL
        WHERE bu0.id_union = u.id_union AND bh0.id_end = r.id_end AND bh0.id_asunto = " & idAsuntoTxt & "
      )
  ) virt
  WHERE `fn_pe_tamano_bloque`(virt.porcentaje) > 0
    AND MOD(virt.rn - 1, `fn_pe_tamano_bloque`(virt.porcentaje)) = 0
) s
GROUP BY s.id_union, s.id_end"
    End Function

    ''' <summary>Mismas particiones que <see cref="SqlSugerenciasMarcaje"/> para limitar scope del ROW_NUMBER del virtual.</summary>
    Private Function SqlSubqueryParticionesSugerenciaScope(idAsunto As Integer, filtroMarcaje As String) As String
        ' The id is inlined as digits because the subquery is spliced into a larger statement
        ' rather than run alone.
        Dim idAsuntoTxt As String = idAsunto.ToString(CultureInfo.InvariantCulture)
        ' A partition key is the welder id when above 0, otherwise the negated isometric id.
        ' Welder 17 gives 17, and no welder on isometric 42 gives -42. Unwelded unions are
        ' therefore grouped per isometric without colliding with positive welder ids. Because the
        ' filter applies only here, the virtual ROW_NUMBER still counts every union in a chosen
        ' partition. The selected positions then stay the same whatever filter is active.
        Return "
    SELECT DISTINCT r.id_end,
      CASE WHEN " & SqlExprIdSoldador("p2") & " > 0 THEN " & SqlExprIdSoldador("p2") & " ELSE -i.id_isometrico END AS part_key,
      " & SqlExprIdWps("p2") & " AS wps_key
    FROM gstpr_wm_uniones u
    INNER JOIN gstpr_wm_isometricos i
      ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & idAsuntoTxt & "
    INNER JOIN gstpr_wm_datos_produccion_union p2
      ON p2.id_union = u.id_union AND p2.f_eliminar IS NULL
     AND p2.fecha_soldado IS NOT NULL AND YEAR(p2.fecha_soldado) > 1
    INNER JOIN dodom_especificacion_porcentaje_end r
      ON r.f_eliminar IS NULL AND r.id_asunto = " & idAsuntoTxt & "
    INNER JOIN gstpr_wm_end en ON en.id_end = r.id_end
    INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g
      ON g.id_union = u.id_union AND g.f_eliminar IS NULL
     AND (r.id_especificacion IS NULL OR r.id_especificacion = g.cod_especificacion)" &
        SqlCondReglaTipoUnionCoincide("r", "g") & "
     AND (r.id_ubicacion IS NULL OR r.id_ubicacion = g.zona_trabajo)
     AND (r.id_diametro IS NULL OR r.id_diametro = g.diametro)
    WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL
      AND `fn_pe_usa_batch`(r.porcentaje) = 1" & filtroMarcaje
    End Function

    ''' <summary>
    ''' With soloBatchPend, keeps unions that belong to a live batch of the same END and asunto for
    ''' which the subquery from SqlSubqueryBatchLiberado returns no row.
    ''' </summary>
    Private Function FiltrosDetalleMarcajeSql(idAsunto As String, soloBatchPend As Boolean) As String
        Dim sb As New List(Of String)()
        If soloBatchPend Then
            ' idAsunto arrives already as text and is spliced in unchanged, so callers must pass
            ' the invariant-culture digits.
            sb.Add(" AND EXISTS (SELECT 1 FROM DodoM_porcentaje_end_batch_union bu_p INNER JOIN DodoM_porcentaje_end_batch bh_p ON bh_p.id_batch = bu_p.id_batch AND bh_p.f_eliminar IS NULL WHERE bu_p.id_union = u.id_union AND bh_p.id_end = r.id_end AND bh_p.id_asunto = " & idAsunto & " AND NOT EXISTS (" & SqlSubqueryBatchLiberado("bh_p.id_batch", "bh_p.id_end") & "))")
        End If
        ' With soloBatchPend False the list stays empty and String.Concat returns an empty string,
        ' so nothing is appended.
        Return String.Concat(sb)
    End Function

    ''' <summary>
    ''' One summary row per END from SqlAggAmbitoPorEnd. Pending is floored at zero: 3 required and
    ''' 5 done gives 0, not -2. The INNER JOIN drops aggregate rows whose END is not in
    ''' gstpr_wm_end.
    ''' </summary>
    Private Function SqlResumenAmbitoPorEnd(idAsunto As Integer, f As FiltroMarcajeEnd, Optional limiteFilas As Integer = 0) As String
        ' When the filter carries a batch number, it is echoed back as a constant batch_no_ep
        ' column so the caller can tell which batch the totals describe.
        Dim batchExtra As String = If(f IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(f.BatchNo),
                                      ", " & SqlLit(f.BatchNo.Trim()) & " AS batch_no_ep", "")
        Return "
SELECT
  'END' AS ambito,
  agg.id_end AS ambito_id,
  en.id_end,
  en.cod_end,
  agg.total_uniones,
  agg.end_requeridos,
  IFNULL(agg.end_realizados, 0) AS end_realizados,
  GREATEST(agg.end_requeridos - IFNULL(agg.end_realizados, 0), 0) AS end_pendientes,
  NOW() AS f_calculo" & batchExtra & "
FROM (" & SqlAggAmbitoPorEnd(idAsunto, FiltrosMarcajeSql(f), If(f?.BatchNo, "")) & ") agg
INNER JOIN gstpr_wm_end en ON en.id_end = agg.id_end
" & SqlOrderByGstprWmEndCodOnly("en") & SqlLimitFilas(limiteFilas)
    End Function

    ''' <summary>
    ''' Per-END summary from stored isometric-level rows in DodoM_porcentaje_end_ambito_estado
    ''' instead of computing from unions. The catalog lists each END with an active rule for the
    ''' asunto. The LEFT JOIN shows ENDs with no stored rows as all zeros.
    ''' </summary>
    Private Function SqlResumenAmbitoPorEndDesdeAmbitoEstado(idAsunto As Integer, f As FiltroMarcajeEnd,
                                                            Optional limiteFilas As Integer = 0) As String
        Dim idAsuntoTxt As String = idAsunto.ToString(CultureInfo.InvariantCulture)
        ' The filter comes from SqlFiltroMarcajeAmbitoEstado rather than FiltrosMarcajeSql,
        ' because it must work against ae, i and en2 instead of the union-level aliases.
        Dim filtroIso As String = SqlFiltroMarcajeAmbitoEstado(f, idAsunto)
        ' Joining isometrics on ae.ambito_id leaves out stored rows whose isometric is deleted or
        ' belongs to another asunto.
        Return "
SELECT
  'END' AS ambito,
  cat.id_end AS ambito_id,
  cat.id_end,
  cat.cod_end,
  IFNULL(agg.total_uniones, 0) AS total_uniones,
  IFNULL(agg.end_requeridos, 0) AS end_requeridos,
  IFNULL(agg.end_realizados, 0) AS end_realizados,
  GREATEST(IFNULL(agg.end_requeridos, 0) - IFNULL(agg.end_realizados, 0), 0) AS end_pendientes,
  NOW() AS f_calculo
FROM (
  SELECT en.id_end, en.cod_end, en.orden
  FROM gstpr_wm_end en
  WHERE EXISTS (
    SELECT 1 FROM dodom_especificacion_porcentaje_end r
    WHERE r.id_end = en.id_end AND r.id_asunto = " & idAsuntoTxt & " AND r.f_eliminar IS NULL
  )
) cat
LEFT JOIN (
  SELECT ae.id_end,
         SUM(ae.total_uniones) AS total_uniones,
         SUM(ae.end_requeridos) AS end_requeridos,
         SUM(IFNULL(ae.end_realizados, 0)) AS end_realizados
  FROM DodoM_porcentaje_end_ambito_estado ae
  INNER JOIN gstpr_wm_isometricos i
    ON i.id_isometrico = ae.ambito_id AND i.f_eliminar IS NULL AND i.id_asunto = " & idAsuntoTxt & "
  INNER JOIN gstpr_wm_end en2 ON en2.id_end = ae.id_end
  WHERE ae.id_asunto = " & idAsuntoTxt & " AND ae.ambito = 'ISOMETRICO'" & filtroIso & "
  GROUP BY ae.id_end
) agg ON agg.id_end = cat.id_end
ORDER BY CAST(cat.orden AS UNSIGNED), cat.cod_end" &
            SqlLimitFilas(limiteFilas)
    End Function

    ''' <summary>
    ''' Unfiltered per-END summary that adds the batch aggregate and, when the asunto has 100% ENDs,
    ''' a second aggregate for them. Both are summed per END through UNION ALL. Each added branch
    ''' must return the same columns in the same order as the batch branch.
    ''' </summary>
    Private Function SqlResumenAmbitoPorEndRapido(idAsunto As Integer) As String
        Dim idAsuntoTxt As String = idAsunto.ToString(CultureInfo.InvariantCulture)
        Dim unionPct100 As String = ""
        ' Without 100% ENDs the second branch is omitted entirely, leaving the batch aggregate
        ' alone inside combined.
        If TieneEndsMarcajePct100(idAsunto) Then
            ' Stored state is used when it has data for the asunto; otherwise the 100% aggregate
            ' is computed from the rule tables.
            Dim bloquePct100 As String = If(AmbitoEstadoTieneDatos(idAsunto),
                SqlAggAmbitoPorEndDesdeAmbitoEstado(idAsunto, ""),
                SqlAggAmbitoPorEndPct100(idAsunto, ""))
            unionPct100 = "
    UNION ALL
" & bloquePct100
        End If
        Return "
SELECT
  'END' AS ambito,
  cat.id_end AS ambito_id,
  cat.id_end,
  cat.cod_end,
  IFNULL(agg.total_uniones, 0) AS total_uniones,
  IFNULL(agg.end_requeridos, 0) AS end_requeridos,
  IFNULL(agg.end_realizados, 0) AS end_realizados,
  GREATEST(IFNULL(agg.end_requeridos, 0) - IFNULL(agg.end_realizados, 0), 0) AS end_pendientes,
  NOW() AS f_calculo
FROM (
  SELECT en.id_end, en.cod_end, en.orden
  FROM gstpr_wm_end en
  WHERE EXISTS (
    SELECT 1 FROM dodom_especificacion_porcentaje_end r
    WHERE r.id_end = en.id_end AND r.id_asunto = " & idAsuntoTxt & " AND r.f_eliminar IS NULL
  )
) cat
LEFT JOIN (
  SELECT id_end,
         SUM(total_uniones) AS total_uniones,
         SUM(end_requeridos) AS end_requeridos,
         SUM(IFNULL(end_realizados, 0)) AS end_realizados
  FROM (
" & SqlAggAmbitoPorEndBatch(idAsunto, "") & unionPct100 & "
  ) combined
  GROUP BY id_end
) agg ON agg.id_end = cat.id_end
ORDER BY CAST(cat.orden AS UNSIGNED), cat.cod_end"
    End Function

    ''' <summary>
    ''' Per-circuit, per-END counts. filtroExtra is appended after the marking filter, so it must
    ''' start with its own AND.
    ''' </summary>
    Private Function SqlResumenAmbitoCircuito(idAsunto As Integer, f As FiltroMarcajeEnd, Optional filtroExtra As String = "") As String
        Dim idAsuntoTxt As String = idAsunto.ToString(CultureInfo.InvariantCulture)
        Dim filtro As String = FiltrosMarcajeSql(f) & filtroExtra
        ' A missing filter or batch number becomes an empty string before it is passed down.
        Dim batchNoRapido As String = If(f?.BatchNo, "")
        ' The LEFT JOIN keeps aggregate rows whose circuit is missing or deleted; they show '—'
        ' and sort together by that text.
        Return "
SELECT
  agg.id_circuito,
  IFNULL(ct.cod_circuito, '—') AS cod_circuito,
  agg.id_end,
  en.cod_end,
  agg.total_uniones,
  agg.end_requeridos,
  IFNULL(agg.end_realizados, 0) AS end_realizados,
  GREATEST(agg.end_requeridos - IFNULL(agg.end_realizados, 0), 0) AS end_pendientes
FROM (" & SqlAggAmbitoCircuito(idAsunto, filtro, batchNoRapido) & ") agg
LEFT JOIN gstpr_wm_circuitos ct
  ON ct.id_circuito = agg.id_circuito AND ct.f_eliminar IS NULL
INNER JOIN gstpr_wm_end en ON en.id_end = agg.id_end
ORDER BY IFNULL(ct.cod_circuito, '—'), CAST(en.orden AS UNSIGNED), en.cod_end"
    End Function

    ''' <summary>
    ''' Turns long rows (one per circuit and END) into one row per circuit, with _req, _ok and _pte
    ''' columns for each code in codEnds. The column names come from SafeCodEndCol, both when
    ''' columns are created and when they are looked up.
    ''' </summary>
    Private Function PivotAmbitoPorCircuito(codEnds As IList(Of String), dtLong As DataTable) As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("id_circuito", GetType(Integer))
        dt.Columns.Add("cod_circuito", GetType(String))
        dt.Columns.Add("total_uniones", GetType(Integer))
        For Each codEnd In codEnds
            Dim colBase As String = SafeCodEndCol(codEnd)
            dt.Columns.Add(colBase & "_req", GetType(Integer))
            dt.Columns.Add(colBase & "_ok", GetType(Integer))
            dt.Columns.Add(colBase & "_pte", GetType(Integer))
        Next
        ' With no input rows the caller still gets the full set of columns, with no rows.
        If dtLong Is Nothing OrElse dtLong.Rows.Count = 0 Then Return dt
        ' Rows are grouped by id and code together, so key "7|C-01" and key "7|C-02" become
        ' separate rows. A NULL circuit id is stored as 0.
        Dim filasPorCircuito As New Dictionary(Of String, DataRow)(StringComparer.Ordinal)
        For Each row As DataRow In dtLong.Rows
            Dim idC As Integer = If(row.IsNull("id_circuito"), 0, Convert.ToInt32(row("id_circuito"), CultureInfo.InvariantCulture))
            ' A DBNull code converts to an empty string, so a row with no circuit still has a key.
            Dim codC As String = Convert.ToString(row("cod_circuito"), CultureInfo.InvariantCulture).Trim()
            Dim clave As String = idC.ToString(CultureInfo.InvariantCulture) & "|" & codC
            Dim fila As DataRow = Nothing
            If Not filasPorCircuito.TryGetValue(clave, fila) Then
                fila = dt.NewRow()
                fila("id_circuito") = idC
                fila("cod_circuito") = codC
                fila("total_uniones") = 0
                For Each codEnd In codEnds
                    Dim colBase As String = SafeCodEndCol(codEnd)
                    fila(colBase & "_req") = 0
                    fila(colBase & "_ok") = 0
                    fila(colBase & "_pte") = 0
                Next
                filasPorCircuito(clave) = fila
                dt.Rows.Add(fila)
            End If
            ' total_uniones keeps the largest value seen, not a sum. Rows of 12 and 15 for one
            ' circuit give 15.
            If Not row.IsNull("total_uniones") Then
                Dim tu As Integer = Convert.ToInt32(row("total_uniones"), CultureInfo.InvariantCulture)
                Dim actual As Integer = If(fila.IsNull("total_uniones"), 0, Convert.ToInt32(fila("total_uniones"), CultureInfo.InvariantCulture))
                If tu > actual Then fila("total_uniones") = tu
            End If
            ' An END code missing from codEnds finds no column and is skipped. Its circuit row is
            ' still created, with zeros.
            Dim colPrefijo As String = SafeCodEndCol(Convert.ToString(row("cod_end"), CultureInfo.InvariantCulture).Trim())
            If dt.Columns.Contains(colPrefijo & "_req") Then
                fila(colPrefijo & "_req") = Convert.ToInt32(row("end_requeridos"), CultureInfo.InvariantCulture)
                fila(colPrefijo & "_ok") = Convert.ToInt32(row("end_realizados"), CultureInfo.InvariantCulture)
                fila(colPrefijo & "_pte") = Convert.ToInt32(row("end_pendientes"), CultureInfo.InvariantCulture)
            End If
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Decides the row limit for summary queries. SinLimiteFilas returns 0 ahead of everything
    ''' else. Otherwise a positive limit wins, so 200 gives 200. A limit of 0 or less falls back to
    ''' the default.
    ''' </summary>
    Private Function ResolverLimiteAmbitoMarcaje(f As FiltroMarcajeEnd, limiteFilas As Integer,
                                                   limiteDefecto As Integer) As Integer
        If f IsNot Nothing AndAlso f.SinLimiteFilas Then Return 0
        If limiteFilas > 0 Then Return limiteFilas
        Return limiteDefecto
    End Function

End Module
