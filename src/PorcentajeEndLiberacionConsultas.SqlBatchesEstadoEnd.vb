' Builds MySQL query text for batch and END status summaries of one asunto, and pivots per-state
' batch counts into a display table. Batch state is derived per batch header from the liberado,
' remesa and marcado joins and ranked ensayado, then remesa, then marcado, then pendiente. It is
' then rolled up again per batch_no_ep and END, so several blocks sharing one number count once.
' Union-level END state comes either from pre-joined aliases (rq, ri_u, u, en) or from correlated
' EXISTS subqueries, and both ladders check a rejected informe first. The helpers only concatenate
' text, so callers must supply every alias a fragment names and must run the SQL themselves.
Imports System.Collections.Generic
Imports System.Data
Imports System.Globalization
Imports System.Linq
Imports MySqlConnector

Partial Public Module PorcentajeEndLiberacionConsultas

#Region "Batches - Resumen"

    ''' <summary>
    ''' Turns rows of (estado_batch_cod, cod_end, n_batches) into one row per state group with one
    ''' column per END code plus a Total column. Example: with codEnds {RX, UT} and input rows
    ''' (pendiente, RX, 3), (marcado, RX, 2), (pendiente, UT, 1), the Total row gives RX=5, UT=1,
    ''' Total=6 and Pendientes gives RX=3, UT=1, Total=4. END codes missing from codEnds are dropped
    ''' from every row, including Total.
    ''' </summary>
    Private Function PivotResumenBatchTotal(codEnds As IList(Of String), dtConteos As DataTable) As DataTable
        ' Lookup is state, then END code, then count, and both levels ignore case. A repeated
        ' (state, END) pair in the input keeps only the last count.
        Dim porEstadoYEnd As New Dictionary(Of String, Dictionary(Of String, Integer))(StringComparer.OrdinalIgnoreCase)

        For Each drC As DataRow In dtConteos.Rows
            ' Input values are trimmed so stray spaces do not create separate keys. A DBNull state
            ' or code converts to an empty string.
            Dim estado As String = Convert.ToString(drC("estado_batch_cod"), CultureInfo.InvariantCulture).Trim()
            Dim codEnd As String = Convert.ToString(drC("cod_end"), CultureInfo.InvariantCulture).Trim()
            Dim n As Integer = Convert.ToInt32(drC("n_batches"), CultureInfo.InvariantCulture)
            If Not porEstadoYEnd.ContainsKey(estado) Then porEstadoYEnd(estado) = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            porEstadoYEnd(estado)(codEnd) = n
        Next

        Dim dtRes As New DataTable()
        dtRes.Columns.Add("grupo", GetType(String))
        dtRes.Columns.Add("orden", GetType(Integer))
        ' Each code becomes a column name. Codes must be distinct from each other and from grupo,
        ' orden and Total, or Columns.Add throws.
        For Each code As String In codEnds
            dtRes.Columns.Add(code, GetType(Integer))
        Next
        dtRes.Columns.Add("Total", GetType(Integer))

        ' Each tuple holds the label, the state key to look up and the sort order. An empty key
        ' marks the Total row, which adds up every state, including states outside these four.
        Dim filas = {
            Tuple.Create("Total", "", 0),
            Tuple.Create("Pendientes", "pendiente", 1),
            Tuple.Create("Marcados", "marcado", 2),
            Tuple.Create("En remesa", "remesa", 3),
            Tuple.Create("Ensayados", "ensayado", 4)
        }

        For Each fila In filas
            Dim row As DataRow = dtRes.NewRow()
            row("grupo") = fila.Item1
            row("orden") = fila.Item3
            Dim total As Integer = 0
            For Each code As String In codEnds
                Dim n As Integer = 0
                ' For the Total row, the counts for this END are summed across all states in the
                ' lookup.
                If String.IsNullOrEmpty(fila.Item2) Then
                    For Each kvp In porEstadoYEnd
                        Dim v As Integer = 0
                        If kvp.Value.TryGetValue(code, v) Then n += v
                    Next
                Else
                    Dim d As Dictionary(Of String, Integer) = Nothing
                    ' If the state or END is absent, TryGetValue leaves n at 0, so missing
                    ' combinations show as 0 instead of DBNull.
                    If porEstadoYEnd.TryGetValue(fila.Item2, d) Then d.TryGetValue(code, n)
                End If
                row(code) = n
                total += n
            Next
            ' The row Total only adds the listed END columns.
            row("Total") = total
            dtRes.Rows.Add(row)
        Next

        Return dtRes
    End Function

    ''' <summary>
    ''' Returns rows (grupo, n_batches, orden) for the whole asunto. Each UNION ALL branch reads its
    ''' own copy of the per-number subquery, so every count is over distinct (batch_no_ep, END)
    ''' pairs, not batch headers. The state branches use SUM, which yields NULL rather than 0 when
    ''' the subquery has no rows. Only the Total branch uses COUNT(*), which returns 0.
    ''' </summary>
    Private Function SqlResumenTotalesBatchGlobal(idAsunto As Integer) As String
        Dim ia = idAsunto.ToString(CultureInfo.InvariantCulture)
        Dim u0 As String = SqlSubqueryEstadosBatchNoEpGlobal(idAsunto)
        Dim u1 = SqlSubqueryEstadosBatchNoEpGlobal(idAsunto)
        Dim u2 = SqlSubqueryEstadosBatchNoEpGlobal(idAsunto)
        Dim u3 = SqlSubqueryEstadosBatchNoEpGlobal(idAsunto)
        Dim u4 = SqlSubqueryEstadosBatchNoEpGlobal(idAsunto)
        Return "
SELECT grupo, n_batches, orden
FROM (
  SELECT 'Total' AS grupo,
         COUNT(*) AS n_batches,
         0 AS orden
  FROM (" & u0 & ") t0
  UNION ALL
  SELECT 'Pendientes',
         SUM(CASE WHEN estado_batch_cod = 'pendiente' THEN 1 ELSE 0 END),
         1
  FROM (" & u1 & ") t1
  UNION ALL
  SELECT 'Marcados',
         SUM(CASE WHEN estado_batch_cod = 'marcado' THEN 1 ELSE 0 END),
         2
  FROM (" & u2 & ") t2
  UNION ALL
  SELECT 'En remesa',
         SUM(CASE WHEN estado_batch_cod = 'remesa' THEN 1 ELSE 0 END),
         3
  FROM (" & u3 & ") t3
  UNION ALL
  SELECT 'Ensayados',
         SUM(CASE WHEN estado_batch_cod = 'ensayado' THEN 1 ELSE 0 END),
         4
  FROM (" & u4 & ") t4
) x
ORDER BY orden"
    End Function

    ''' <summary>
    ''' Produces one row per batch header of the asunto. Only headers with at least one union that
    ''' is neither deleted nor annulled appear, because the union joins are INNER. The state CASE
    ''' expects the appended joins to expose aliases bl, br and bm keyed by id_batch. Because the
    ''' union join repeats each header once per union, the per-row code is folded back with the
    ''' grouped priority expression.
    ''' </summary>
    Private Function SqlSubqueryEstadosBatchGlobal(idAsunto As Integer) As String
        Dim ia = idAsunto.ToString(CultureInfo.InvariantCulture)
        Dim xBl = SqlJoinBatchesLiberados(idAsunto, "bl", "bh")
        Dim xBmBm = SqlJoinBatchesMarcados(idAsunto)
        Dim xBrBm = SqlJoinBatchesRemesa(idAsunto)
        Return "
  SELECT bh.id_batch,
         bh.batch_no_ep,
         en.id_end,
         en.cod_end,
         en.orden,
         " & SqlExprEstadoBatchEpGrupo(SqlExprEstadoBatchCodigo("bl", "br", "bm", "bh")) & " AS estado_batch_cod
  FROM DodoM_porcentaje_end_batch bh
  INNER JOIN gstpr_wm_end en ON en.id_end = bh.id_end
  INNER JOIN DodoM_porcentaje_end_batch_union bu ON bu.id_batch = bh.id_batch
  INNER JOIN gstpr_wm_uniones u ON u.id_union = bu.id_union AND u.f_eliminar IS NULL AND u.f_anular IS NULL
" & xBl & "
" & xBmBm & "
" & xBrBm & "
  WHERE bh.id_asunto = " & ia & " AND bh.f_eliminar IS NULL
  GROUP BY bh.id_batch, bh.batch_no_ep, en.id_end, en.cod_end, en.orden"
    End Function

    ''' <summary>
    ''' Collapses blocks that share a batch_no_ep and END into one row, keeping the smallest
    ''' id_batch as its representative and the highest-ranked state among the blocks. Example:
    ''' blocks 10 (pendiente) and 12 (marcado), both numbered B1 for RX, give one row with id_batch
    ''' 10 and state marcado. Rows whose trimmed number is empty or NULL are excluded.
    ''' </summary>
    Private Function SqlSubqueryEstadosBatchNoEpGlobal(idAsunto As Integer) As String
        Return "
  SELECT t.batch_no_ep,
         t.id_end,
         t.cod_end,
         t.orden,
         MIN(t.id_batch) AS id_batch,
         " & SqlExprEstadoBatchEpGrupo("t.estado_batch_cod") & " AS estado_batch_cod
  FROM (" & SqlSubqueryEstadosBatchGlobal(idAsunto) & ") t
  WHERE " & SqlExprBatchNoEp("t") & " IS NOT NULL
  GROUP BY t.batch_no_ep, t.id_end, t.cod_end, t.orden"
    End Function

    ''' <summary>
    ''' Lists the grouped batches with their union, isometric and block counts and remesa code.
    ''' filtroEstado is appended verbatim after WHERE 1 = 1, so it must start with AND. References
    ''' to ep_s.estado_batch_cod are rewritten to this query's ep alias. A blank codEnd means no END
    ''' filter.
    ''' </summary>
    Private Function SqlListadoBatchesNoEpGlobal(idAsunto As Integer, filtroEstado As String, Optional codEnd As String = "") As String
        Dim ia = idAsunto.ToString(CultureInfo.InvariantCulture)
        Dim sqlBase As String = SqlSubqueryEstadosBatchNoEpGlobal(idAsunto)
        Dim filtro As String = ""
        If Not String.IsNullOrWhiteSpace(codEnd) Then
            filtro &= " AND ep.cod_end = " & SqlLit(codEnd.Trim())
        End If
        If Not String.IsNullOrWhiteSpace(filtroEstado) Then
            filtro &= filtroEstado.Replace("ep_s.estado_batch_cod", "ep.estado_batch_cod")
        End If

        ' agg counts blocks, unions and isometrics per number and END, limited to isometrics of
        ' the same asunto. When there is no agg row, the counts fall back to 1 block and 0 unions.
        ' uniones_asignadas and uniones_en_batch carry the same value. aviso_batch is non-empty
        ' only for several blocks, for example "Varios bloques (2)". soldador, wps and porcentaje
        ' are fixed empty or NULL values here. rem_agg takes the highest remesa code among the
        ' number's required END rows, or '' when there is none.
        Return "
SELECT
  ep.id_batch,
  ep.batch_no_ep,
  ep.cod_end,
  IFNULL(agg.n_bloques, 1) AS n_bloques_internos,
  IFNULL(agg.uniones_ep, 0) AS uniones_asignadas,
  IFNULL(agg.uniones_ep, 0) AS uniones_en_batch,
  IFNULL(agg.n_isometricos, 0) AS n_isometricos,
  CASE ep.estado_batch_cod
    WHEN 'ensayado' THEN 'Ensayado'
    WHEN 'remesa' THEN 'En remesa'
    WHEN 'marcado' THEN 'Marcado'
    ELSE 'Pendiente'
  END AS estado_batch,
  ep.estado_batch_cod,
  IF(ep.estado_batch_cod = 'ensayado', 1, 0) AS batch_liberado,
  IFNULL(rem_agg.remesa, '') AS remesa,
  IF(IFNULL(agg.n_bloques, 1) > 1, CONCAT('Varios bloques (', agg.n_bloques, ')'), '') AS aviso_batch,
  '' AS soldador,
  '' AS wps,
  NULL AS id_soldador,
  NULL AS porcentaje,
  NULL AS tamano_bloque
FROM (" & sqlBase & ") ep
LEFT JOIN (
  SELECT bh_g.batch_no_ep,
         bh_g.id_end,
         COUNT(DISTINCT bh_g.id_batch) AS n_bloques,
         COUNT(DISTINCT bu_g.id_union) AS uniones_ep,
         COUNT(DISTINCT i_g.id_isometrico) AS n_isometricos
  FROM DodoM_porcentaje_end_batch bh_g
  INNER JOIN DodoM_porcentaje_end_batch_union bu_g ON bu_g.id_batch = bh_g.id_batch
  INNER JOIN gstpr_wm_uniones u_g
    ON u_g.id_union = bu_g.id_union AND u_g.f_eliminar IS NULL AND u_g.f_anular IS NULL
  INNER JOIN gstpr_wm_isometricos i_g
    ON i_g.id_isometrico = u_g.id_isometrico AND i_g.f_eliminar IS NULL AND i_g.id_asunto = " & ia & "
  WHERE bh_g.id_asunto = " & ia & " AND bh_g.f_eliminar IS NULL
  GROUP BY bh_g.batch_no_ep, bh_g.id_end
) agg ON agg.batch_no_ep = ep.batch_no_ep AND agg.id_end = ep.id_end
LEFT JOIN (
  SELECT bh_r.batch_no_ep,
         bh_r.id_end,
         MAX(rem.cod_end_remesa) AS remesa
  FROM DodoM_porcentaje_end_batch_union bu_r
  INNER JOIN DodoM_porcentaje_end_batch bh_r
    ON bh_r.id_batch = bu_r.id_batch AND bh_r.f_eliminar IS NULL AND bh_r.id_asunto = " & ia & "
  INNER JOIN gstpr_wm_end_requeridos rq_r
    ON rq_r.id_union = bu_r.id_union AND rq_r.id_end = bh_r.id_end AND rq_r.f_eliminar IS NULL
  LEFT JOIN gstpr_wm_end_requeridos_r_i ri_r
    ON ri_r.id_end_requerido = rq_r.id_end_requerido AND ri_r.f_eliminar IS NULL
  LEFT JOIN gstpr_wm_end_remesas rem
    ON rem.id_end_remesa = ri_r.id_end_remesa AND rem.f_eliminar IS NULL
  GROUP BY bh_r.batch_no_ep, bh_r.id_end
) rem_agg ON rem_agg.batch_no_ep = ep.batch_no_ep AND rem_agg.id_end = ep.id_end
WHERE 1 = 1" & filtro & "
ORDER BY ep.batch_no_ep, ep.cod_end"
    End Function

    ''' <summary>
    ''' Trims the number and turns an empty result into NULL, so blank numbers drop out of
    ''' COUNT(DISTINCT) and IS NOT NULL filters.
    ''' </summary>
    Private Function SqlExprBatchNoEp(bhAlias As String) As String
        Return "NULLIF(TRIM(" & bhAlias & ".batch_no_ep), '')"
    End Function

    Private Function SqlCountDistinctBatchNoEp(bhAlias As String) As String
        Return "COUNT(DISTINCT " & SqlExprBatchNoEp(bhAlias) & ")"
    End Function

    Private Function SqlCountDistinctBatchNoEpEnd(bhAlias As String) As String
        ' MySQL's multi-argument COUNT(DISTINCT) counts distinct (number, END) pairs and skips
        ' rows where either is NULL. Number B1 used for RX and UT counts 2.
        Return "COUNT(DISTINCT " & SqlExprBatchNoEp(bhAlias) & ", " & bhAlias & ".id_end)"
    End Function

    Private Function SqlCountDistinctBatchNoEpLiberado(bhAlias As String, blAlias As String) As String
        ' The CASE has no ELSE, so non-released rows become NULL and are not counted. A row counts
        ' when a liberado join matched or ensayo_realizado is 1.
        Return "COUNT(DISTINCT CASE WHEN " & blAlias & ".id_batch IS NOT NULL OR IFNULL(" & bhAlias & ".ensayo_realizado, 0) = 1 THEN " & SqlExprBatchNoEp(bhAlias) & " END)"
    End Function

    Private Function SqlCountDistinctBatchNoEpEndLiberado(bhAlias As String, blAlias As String) As String
        ' COUNT(DISTINCT) here takes a single CASE value, so number and END are joined with '|'
        ' into one key. A NULL number makes CONCAT NULL, which leaves the row uncounted.
        Return "COUNT(DISTINCT CASE WHEN " & blAlias & ".id_batch IS NOT NULL OR IFNULL(" & bhAlias & ".ensayo_realizado, 0) = 1 THEN CONCAT(" & SqlExprBatchNoEp(bhAlias) & ", '|', " & bhAlias & ".id_end) END)"
    End Function

    Private Function SqlCountDistinctIdBatch(bhAlias As String) As String
        Return "COUNT(DISTINCT " & bhAlias & ".id_batch)"
    End Function

    Private Function SqlCountDistinctIdBatchLiberado(bhAlias As String, blAlias As String) As String
        Return "COUNT(DISTINCT CASE WHEN " & blAlias & ".id_batch IS NOT NULL OR IFNULL(" & bhAlias & ".ensayo_realizado, 0) = 1 THEN " & bhAlias & ".id_batch END)"
    End Function

    ''' <summary>
    ''' Expects the outer query to alias the union as u. It adds production data as p and that
    ''' data's WPS as w_prod; both are LEFT joins, so unions without production rows are kept.
    ''' </summary>
    Private Function SqlJoinProduccionUnion() As String
        Return "
LEFT JOIN gstpr_wm_datos_produccion_union p
  ON p.id_union = u.id_union AND p.f_eliminar IS NULL
LEFT JOIN gstpr_calidad_wps w_prod
  ON w_prod.id_wps = p.wps AND w_prod.f_eliminar IS NULL"
    End Function

    ''' <summary>
    ''' Builds a '; '-separated warning list comparing production data with the batch. CONCAT_WS
    ''' skips the NULL branches, so only triggered warnings appear, and the result is '' when none
    ''' apply. A soldering date with year below 2 counts as missing. The soldador warning needs a
    ''' production soldador above 0, and the WPS warning needs both ids above 0. Example: production
    ''' soldador 7 against batch soldador 5 gives "Soldador prod. (7) distinto del batch (5)".
    ''' </summary>
    Private Function SqlExprAvisoProduccionBatch(bhAlias As String, pAlias As String, wBhAlias As String, wProdAlias As String, idAsunto As Integer) As String
        Dim exprSold = SqlExprIdSoldador(pAlias)
        Dim exprWps = SqlExprIdWps(pAlias)
        Return "TRIM(BOTH '; ' FROM CONCAT_WS('; ', " &
            "CASE WHEN " & pAlias & ".fecha_soldado IS NULL OR YEAR(IFNULL(" & pAlias & ".fecha_soldado,'1900-01-01')) < 2 THEN 'Sin fecha soldadura' END, " &
            "CASE WHEN " & exprSold & " > 0 AND " & exprSold & " <> " & bhAlias & ".id_soldador THEN " &
            "CONCAT('Soldador prod. (', " & exprSold & ", ') distinto del batch (', " & bhAlias & ".id_soldador, ')') END, " &
            "CASE WHEN IFNULL(" & wBhAlias & ".id_wps, 0) > 0 AND " & exprWps & " > 0 AND IFNULL(" & wBhAlias & ".id_wps, 0) <> " & exprWps & " THEN " &
            "CONCAT('WPS prod. (', IFNULL(" & wProdAlias & ".procedimiento,''), ') distinto del batch (', IFNULL(" & wBhAlias & ".procedimiento,''), ')') END))"
    End Function

    ''' <summary>
    ''' Returns a parenthesised derived table that numbers each batch's unions within each isometric
    ''' by posicion_en_batch, then id_union. rn_iso = 1 marks the first union of each isometric in a
    ''' batch. The trailing space lets the caller append an alias directly.
    ''' </summary>
    Private Function SqlSubquerySugerenciaIsometrica(idAsunto As Integer) As String
        Dim ia = idAsunto.ToString(CultureInfo.InvariantCulture)
        Return "(
  SELECT bu_s.id_batch, bu_s.id_union,
    ROW_NUMBER() OVER (
      PARTITION BY bu_s.id_batch, i_s.id_isometrico
      ORDER BY bu_s.posicion_en_batch, u_s.id_union
    ) AS rn_iso
  FROM DodoM_porcentaje_end_batch_union bu_s
  INNER JOIN DodoM_porcentaje_end_batch bh_s
    ON bh_s.id_batch = bu_s.id_batch AND bh_s.f_eliminar IS NULL AND bh_s.id_asunto = " & ia & "
  INNER JOIN gstpr_wm_uniones u_s
    ON u_s.id_union = bu_s.id_union AND u_s.f_eliminar IS NULL AND u_s.f_anular IS NULL
  INNER JOIN gstpr_wm_isometricos i_s
    ON i_s.id_isometrico = u_s.id_isometrico AND i_s.f_eliminar IS NULL
) "
    End Function

    ''' <summary>
    ''' This is an aggregate, so it must sit in a grouped query. It returns the highest-ranked code
    ''' present in the group. Example: codes pendiente, remesa and marcado give remesa. Any code
    ''' outside the four, or none, gives pendiente.
    ''' </summary>
    Private Function SqlExprEstadoBatchEpGrupo(estadoExpr As String) As String
        Return "CASE WHEN SUM(CASE WHEN " & estadoExpr & " = 'ensayado' THEN 1 ELSE 0 END) > 0 " &
               "THEN 'ensayado' " &
               "WHEN SUM(CASE WHEN " & estadoExpr & " = 'remesa' THEN 1 ELSE 0 END) > 0 " &
               "THEN 'remesa' " &
               "WHEN SUM(CASE WHEN " & estadoExpr & " = 'marcado' THEN 1 ELSE 0 END) > 0 " &
               "THEN 'marcado' " &
               "ELSE 'pendiente' END"
    End Function

    ''' <summary>
    ''' Scalar subquery giving f_crear of the non-deleted required-END row with the lowest id for
    ''' this union and END, or NULL if there is none.
    ''' </summary>
    Private Function SqlExprFMarcadoEnd(unionIdExpr As String, endIdExpr As String) As String
        Return "(SELECT rq_fm.f_crear " &
               "FROM gstpr_wm_end_requeridos rq_fm " &
               "WHERE rq_fm.id_union = " & unionIdExpr & " " &
               "AND rq_fm.id_end = " & endIdExpr & " " &
               "AND rq_fm.f_eliminar IS NULL " &
               "ORDER BY rq_fm.id_end_requerido ASC " &
               "LIMIT 1)"
    End Function

    ''' <summary>
    ''' Needs aliases rq, ri_u, u and en in the outer query. The WHEN order sets precedence, so a
    ''' rejected informe wins over liberado, liberado wins over a plain informe, and so on down to
    ''' sin_marcar.
    ''' </summary>
    Private Function SqlExprEstadoEndDesdeJoins() As String
        Return "CASE WHEN ri_u.id_end_informe IS NOT NULL AND " & SqlExprInformeRechazadoEndUnion("u.id_union", "en.id_end") & " THEN 'informe_rechazado' " &
               "WHEN IFNULL(rq.liberado, 0) = 1 THEN 'liberado' " &
               "WHEN ri_u.id_end_informe IS NOT NULL THEN 'informe' " &
               "WHEN ri_u.id_end_remesa IS NOT NULL THEN 'remesa' " &
               "WHEN rq.id_end_requerido IS NOT NULL THEN 'marcado' " &
               "ELSE 'sin_marcar' END"
    End Function

    ''' <summary>
    ''' Same ladder with two extra states between remesa and marcado, set when n_a or v_b_ok holds a
    ''' date with year above 1. aliasRi changes only the ri columns. The rejection check still uses
    ''' u.id_union and en.id_end.
    ''' </summary>
    Private Function SqlExprEstadoEndConJoins(Optional aliasRi As String = "ri_u") As String
        Return "CASE WHEN " & aliasRi & ".id_end_informe IS NOT NULL AND " & SqlExprInformeRechazadoEndUnion("u.id_union", "en.id_end") & " THEN 'informe_rechazado' " &
               "WHEN IFNULL(rq.liberado, 0) = 1 THEN 'liberado' " &
               "WHEN " & aliasRi & ".id_end_informe IS NOT NULL THEN 'informe' " &
               "WHEN " & aliasRi & ".id_end_remesa IS NOT NULL THEN 'remesa' " &
               "WHEN rq.n_a IS NOT NULL AND YEAR(IFNULL(rq.n_a, '1900-01-01')) > 1 THEN 'n_a_sin_informe' " &
               "WHEN rq.v_b_ok IS NOT NULL AND YEAR(IFNULL(rq.v_b_ok, '1900-01-01')) > 1 THEN 'ok_sin_informe' " &
               "WHEN rq.id_end_requerido IS NOT NULL THEN 'marcado' " &
               "ELSE 'sin_marcar' END"
    End Function

    Private Function SqlJoinRiEndUltimo() As String
        ' idAsunto 0 takes the unrestricted branch of the detail builder.
        Return SqlJoinRiEndUltimoPorAsunto(0)
    End Function

    Private Function SqlJoinRiEndUltimoPorAsunto(idAsunto As Integer) As String
        Return SqlJoinRiEndUltimoDetalle(idAsunto, False, Nothing)
    End Function

    ''' <summary>
    ''' Left-joins, as ri_u, one remesa/informe link per required-END row: an informe first, then a
    ''' remesa, then anything else, newest link id within each tier. Example: links 5 and 8 (remesa)
    ''' and 3 (informe) pick 3. The outer query must expose rq.
    ''' </summary>
    Private Function SqlJoinRiEndUltimoDetalle(idAsunto As Integer,
                                               Optional acotarScopedUniones As Boolean = False,
                                               Optional idsUniones As IList(Of Integer) = Nothing) As String
        Dim condAprob As String
        ' Only a positive asunto adds the INNER joins that restrict links to live unions and
        ' isometrics of that asunto. With 0, the union filter and scoped flag are ignored.
        If idAsunto > 0 Then
            Dim ia = idAsunto.ToString(CultureInfo.InvariantCulture)
            Dim filtroUniones As String = ""
            ' Ids are deduplicated before building the IN list, and an empty or null list adds no
            ' filter.
            If idsUniones IsNot Nothing AndAlso idsUniones.Count > 0 Then
                filtroUniones = " AND rq_ri.id_union IN (" &
                    String.Join(",", idsUniones.Distinct().Select(Function(id) id.ToString(CultureInfo.InvariantCulture))) &
                    ")"
            End If
            ' Joining scoped_uniones requires the surrounding statement to define a relation of
            ' that name with id_union.
            Dim joinScoped As String = If(acotarScopedUniones,
                vbCrLf & "  INNER JOIN scoped_uniones sc_ri ON sc_ri.id_union = rq_ri.id_union",
                "")
            condAprob =
vbCrLf & "  INNER JOIN gstpr_wm_end_requeridos rq_ri" &
vbCrLf & "    ON rq_ri.id_end_requerido = ri0.id_end_requerido AND rq_ri.f_eliminar IS NULL" & filtroUniones & joinScoped &
vbCrLf & "  INNER JOIN gstpr_wm_uniones u_ri" &
vbCrLf & "    ON u_ri.id_union = rq_ri.id_union AND u_ri.f_eliminar IS NULL AND IFNULL(u_ri.f_anular, 0) = 0" &
vbCrLf & "  INNER JOIN gstpr_wm_isometricos i_ri" &
vbCrLf & "    ON i_ri.id_isometrico = u_ri.id_isometrico AND i_ri.f_eliminar IS NULL AND i_ri.id_asunto = " & ia
        Else
            condAprob = ""
        End If
        Return vbCrLf & "LEFT JOIN (" &
        vbCrLf & "  SELECT ri0.id_end_requerido," &
        vbCrLf & "         rem0.cod_end_remesa AS cod_end_remesa," &
        vbCrLf & "         inf0.cod_end_informe AS cod_end_informe," &
        vbCrLf & "         ri0.id_end_remesa," &
        vbCrLf & "         ri0.id_end_informe," &
        vbCrLf & "         ROW_NUMBER() OVER (" &
        vbCrLf & "           PARTITION BY ri0.id_end_requerido" &
        vbCrLf & "           ORDER BY CASE" &
        vbCrLf & "                      WHEN ri0.id_end_informe IS NOT NULL THEN 0" &
        vbCrLf & "                      WHEN ri0.id_end_remesa IS NOT NULL THEN 1" &
        vbCrLf & "                      ELSE 2" &
        vbCrLf & "                    END," &
        vbCrLf & "                    ri0.id_end_requerido_r_i DESC" &
        vbCrLf & "         ) AS rn_ri" &
        vbCrLf & "  FROM gstpr_wm_end_requeridos_r_i ri0" & condAprob &
        vbCrLf & "  LEFT JOIN gstpr_wm_end_remesas rem0" &
        vbCrLf & "    ON rem0.id_end_remesa = ri0.id_end_remesa AND rem0.f_eliminar IS NULL" &
        vbCrLf & "  LEFT JOIN gstpr_wm_end_informes inf0" &
        vbCrLf & "    ON inf0.id_end_informe = ri0.id_end_informe AND inf0.f_eliminar IS NULL" &
        vbCrLf & "  WHERE ri0.f_eliminar IS NULL" &
        vbCrLf & ") ri_u ON ri_u.id_end_requerido = rq.id_end_requerido AND ri_u.rn_ri = 1"
    End Function

    ''' <summary>
    ''' True when some live required-END row for this union and END has an informe link and any live
    ''' sector tied to a link has resultado other than 1. A NULL resultado does not satisfy &lt;&gt;
    ''' 1, so it never marks rejection.
    ''' </summary>
    Private Function SqlExprInformeRechazadoEndUnion(unionIdExpr As String, endIdExpr As String) As String
        Return _
            "EXISTS (SELECT 1 FROM gstpr_wm_end_requeridos rq_e " &
               "INNER JOIN gstpr_wm_end_requeridos_r_i ri_e " &
               "ON ri_e.id_end_requerido = rq_e.id_end_requerido " &
               "AND ri_e.f_eliminar IS NULL AND ri_e.id_end_informe IS NOT NULL " &
               "WHERE rq_e.id_union = " & unionIdExpr & " " &
               "AND rq_e.id_end = " & endIdExpr & " " &
               "AND rq_e.f_eliminar IS NULL " &
               "AND EXISTS (" &
                 "SELECT 1 FROM gstpr_wm_end_sectores sc_e " &
                 "WHERE sc_e.id_end_requerido = rq_e.id_end_requerido " &
                 "AND sc_e.f_eliminar IS NULL AND sc_e.id_end_requerido_r_i IS NOT NULL " &
                 "AND sc_e.resultado <> 1" &
               "))"
    End Function

    ''' <summary>
    ''' When ri has an informe, the subquery returns NULL if every sector has resultado 1, and 'RF'
    ''' if any has 2. Otherwise it returns passed/total, for example resultados 1, 1, 1, 3 give
    ''' '3/4'. With no sectors, SUM is NULL and the expression comes out NULL.
    ''' </summary>
    Private Function SqlExprSectoresEndUnion(unionIdExpr As String, endIdExpr As String, aliasRi As String) As String
        Return "CASE WHEN " & aliasRi & ".id_end_informe IS NOT NULL THEN " &
               "(SELECT IF(SUM(sc_s.resultado = 1) = COUNT(*), NULL, " &
               "IF(SUM(sc_s.resultado = 2) > 0, 'RF', CONCAT(SUM(sc_s.resultado = 1), '/', COUNT(*)))) " &
               "FROM gstpr_wm_end_requeridos rq_s " &
               "INNER JOIN gstpr_wm_end_sectores sc_s ON sc_s.id_end_requerido = rq_s.id_end_requerido " &
               "AND sc_s.f_eliminar IS NULL AND sc_s.id_end_requerido_r_i IS NOT NULL " &
               "WHERE rq_s.id_union = " & unionIdExpr & " AND rq_s.id_end = " & endIdExpr & " AND rq_s.f_eliminar IS NULL) " &
               "ELSE NULL END"
    End Function

    ''' <summary>
    ''' An informe counts only for a required row not marked liberado, and only when the union/END
    ''' pair has no rejected informe.
    ''' </summary>
    Private Function SqlExprInformeEndUnion(unionIdExpr As String, endIdExpr As String) As String
        Return "EXISTS (SELECT 1 FROM gstpr_wm_end_requeridos rq_e " &
               "INNER JOIN gstpr_wm_end_requeridos_r_i ri_e " &
               "ON ri_e.id_end_requerido = rq_e.id_end_requerido " &
               "AND ri_e.f_eliminar IS NULL AND ri_e.id_end_informe IS NOT NULL " &
               "WHERE rq_e.id_union = " & unionIdExpr & " " &
               "AND rq_e.id_end = " & endIdExpr & " " &
               "AND rq_e.f_eliminar IS NULL " &
               "AND IFNULL(rq_e.liberado, 0) = 0 " &
               "AND NOT " & SqlExprInformeRechazadoEndUnion(unionIdExpr, endIdExpr) & ")"
    End Function

    ''' <summary>
    ''' Subquery form of the joined state ladder, usable without rq or ri joins. Each WHEN looks at
    ''' any live required row for the pair, so one released row is enough for liberado.
    ''' </summary>
    Private Function SqlExprEstadoEndUnion(unionIdExpr As String, endIdExpr As String) As String
        Return "CASE " &
               "WHEN " & SqlExprInformeRechazadoEndUnion(unionIdExpr, endIdExpr) & " " &
               "THEN 'informe_rechazado' " &
               "WHEN EXISTS (SELECT 1 FROM gstpr_wm_end_requeridos rq_e " &
               "WHERE rq_e.id_union = " & unionIdExpr & " AND rq_e.id_end = " & endIdExpr & " " &
               "AND rq_e.f_eliminar IS NULL AND IFNULL(rq_e.liberado, 0) = 1) THEN 'liberado' " &
               "WHEN " & SqlExprInformeEndUnion(unionIdExpr, endIdExpr) & " THEN 'informe' " &
               "WHEN EXISTS (SELECT 1 FROM gstpr_wm_end_requeridos rq_e " &
               "INNER JOIN gstpr_wm_end_requeridos_r_i ri_e " &
               "ON ri_e.id_end_requerido = rq_e.id_end_requerido AND ri_e.f_eliminar IS NULL " &
               "WHERE rq_e.id_union = " & unionIdExpr & " AND rq_e.id_end = " & endIdExpr & " " &
               "AND rq_e.f_eliminar IS NULL AND ri_e.id_end_remesa IS NOT NULL) THEN 'remesa' " &
               "WHEN EXISTS (SELECT 1 FROM gstpr_wm_end_requeridos rq_e " &
               "WHERE rq_e.id_union = " & unionIdExpr & " AND rq_e.id_end = " & endIdExpr & " " &
               "AND rq_e.f_eliminar IS NULL " &
               "AND rq_e.n_a IS NOT NULL AND YEAR(IFNULL(rq_e.n_a, '1900-01-01')) > 1) THEN 'n_a_sin_informe' " &
               "WHEN EXISTS (SELECT 1 FROM gstpr_wm_end_requeridos rq_e " &
               "WHERE rq_e.id_union = " & unionIdExpr & " AND rq_e.id_end = " & endIdExpr & " " &
               "AND rq_e.f_eliminar IS NULL " &
               "AND rq_e.v_b_ok IS NOT NULL AND YEAR(IFNULL(rq_e.v_b_ok, '1900-01-01')) > 1) THEN 'ok_sin_informe' " &
               "WHEN EXISTS (SELECT 1 FROM gstpr_wm_end_requeridos rq_e " &
               "WHERE rq_e.id_union = " & unionIdExpr & " AND rq_e.id_end = " & endIdExpr & " " &
               "AND rq_e.f_eliminar IS NULL) THEN 'marcado' " &
               "ELSE 'sin_marcar' END"
    End Function

    ''' <summary>
    ''' Newest remesa code linked to the union/END pair through a live required row, or NULL when
    ''' none exists.
    ''' </summary>
    Private Function SqlSubqueryRemesaUnionEnd(unionIdExpr As String, endIdExpr As String) As String
        Return "(SELECT rem.cod_end_remesa " &
               "FROM gstpr_wm_end_requeridos rq_r " &
               "INNER JOIN gstpr_wm_end_requeridos_r_i ri_r " &
               "ON ri_r.id_end_requerido = rq_r.id_end_requerido AND ri_r.f_eliminar IS NULL " &
               "INNER JOIN gstpr_wm_end_remesas rem ON rem.id_end_remesa = ri_r.id_end_remesa AND rem.f_eliminar IS NULL " &
               "WHERE rq_r.id_union = " & unionIdExpr & " " &
               "AND rq_r.id_end = " & endIdExpr & " " &
               "AND rq_r.f_eliminar IS NULL " &
               "AND ri_r.id_end_remesa IS NOT NULL " &
               "ORDER BY ri_r.id_end_requerido_r_i DESC " &
               "LIMIT 1)"
    End Function

    ''' <summary>
    ''' Newest informe code for the pair, chosen by the highest link id, or NULL when none exists.
    ''' </summary>
    Private Function SqlSubqueryInformeUnionEnd(unionIdExpr As String, endIdExpr As String) As String
        Return "(SELECT inf.cod_end_informe " &
               "FROM gstpr_wm_end_requeridos rq_i " &
               "INNER JOIN gstpr_wm_end_requeridos_r_i ri_i " &
               "ON ri_i.id_end_requerido = rq_i.id_end_requerido AND ri_i.f_eliminar IS NULL " &
               "INNER JOIN gstpr_wm_end_informes inf ON inf.id_end_informe = ri_i.id_end_informe AND inf.f_eliminar IS NULL " &
               "WHERE rq_i.id_union = " & unionIdExpr & " " &
               "AND rq_i.id_end = " & endIdExpr & " " &
               "AND rq_i.f_eliminar IS NULL " &
               "AND ri_i.id_end_informe IS NOT NULL " &
               "ORDER BY ri_i.id_end_requerido_r_i DESC " &
               "LIMIT 1)"
    End Function

    ''' <summary>
    ''' Per-row batch state code. These four values are the ones the grouped priority expression and
    ''' the summary pivot look for.
    ''' </summary>
    Private Function SqlExprEstadoBatchCodigo(blAlias As String, brAlias As String, bmAlias As String, bhAlias As String) As String
        Return "CASE WHEN " & blAlias & ".id_batch IS NOT NULL OR IFNULL(" & bhAlias & ".ensayo_realizado, 0) = 1 THEN 'ensayado' " &
               "WHEN " & brAlias & ".id_batch IS NOT NULL THEN 'remesa' " &
               "WHEN " & bmAlias & ".id_batch IS NOT NULL THEN 'marcado' ELSE 'pendiente' END"
    End Function

    ''' <summary>
    ''' Same conditions as the code version, but yields the display labels that the listing query
    ''' also uses.
    ''' </summary>
    Private Function SqlExprEstadoBatchLegible(blAlias As String, brAlias As String, bmAlias As String, bhAlias As String) As String
        Return "CASE WHEN " & blAlias & ".id_batch IS NOT NULL OR IFNULL(" & bhAlias & ".ensayo_realizado, 0) = 1 THEN 'Ensayado' " &
               "WHEN " & brAlias & ".id_batch IS NOT NULL THEN 'En remesa' " &
               "WHEN " & bmAlias & ".id_batch IS NOT NULL THEN 'Marcado' ELSE 'Pendiente' END"
    End Function

#End Region
End Module
