' Builds the MySQL text for the marking detail, one row per union and END, and trims duplicate
' rule rows from a loaded DataTable. SqlDetalleMarcajeUnificado writes a WITH query.
' SqlScopedUnionesCteMarcaje can first narrow the unions into a scoped_uniones CTE.
' SqlJoinBatchLongMarcajeDetalle attaches batch data, and a ranked CTE keeps one percentage rule
' per union and END. Ids are formatted with the invariant culture, and the batch number and END
' code are quoted with SqlLit before being concatenated. FiltrarReglasPrioritariasDetalleMarcaje
' redoes the rule choice in memory, ranking rows with PuntuacionEspecificidadReglaDetalle.
Imports MySqlConnector

Partial Public Module PorcentajeEndLiberacionConsultas

    ''' <summary>
    ''' Picks one of three ways to reach the END rows, and the choice decides how rules, batch data
    ''' and remesa/informe links are joined. Remesa/informe starts from required ENDs, batch starts
    ''' from the batch core join, and the default starts from every rule of the matter. The result
    ''' ends with the detalle_regla_rank CTE and an outer select that keeps only rn_regla_prio = 1.
    ''' </summary>
    Private Function SqlDetalleMarcajeUnificado(idAsunto As Integer,
                                                Optional f As FiltroMarcajeEnd = Nothing,
                                                Optional limiteFilas As Integer = 0,
                                                Optional idsUniones As IList(Of Integer) = Nothing,
                                                Optional catalogoObra As Boolean = False) As String
        Dim idA = idAsunto.ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim whereUniones = SqlFiltroUnionesIn(idsUniones)
        Dim filtrandoUniones = whereUniones <> ""
        ' An explicit union list takes priority over the filter-driven scope. With ids given, no
        ' scoped_uniones CTE is built and the ids filter the WHERE directly.
        Dim usaScope = TieneFiltroUnionMarcajeSql(f) AndAlso Not filtrandoUniones
        Dim usaScopedUniones = usaScope OrElse filtrandoUniones
        ' Returns an empty string unless usaScope is true, so withClause and ctePrefix below
        ' depend on whether this produced text.
        Dim scopeCte = SqlScopedUnionesCteMarcaje(idAsunto, f, usaScope, limiteFilas)
        Dim joinScopedUniones = If(usaScope,
            vbCrLf & "INNER JOIN scoped_uniones sc ON sc.id_union = u.id_union",
            "")
        Dim sqlFiltrosCodEnd = FiltrosMarcajeSql(f) & SqlFiltroFechaProduccion(f, "p") & SqlFiltroSoloConProduccion(f, "p")
        ' When scoped_uniones already applied the general filters, only the END-code part is
        ' reapplied in the outer WHERE.
        Dim sqlCodEndWhere = If(usaScope, SqlFiltroCodEndMarcajeDetalle(f), sqlFiltrosCodEnd)
        Dim withClause = If(String.IsNullOrWhiteSpace(scopeCte), "", "WITH " & scopeCte)
        Dim filtroRemesaInformeDetalle = DetalleMarcajeFiltradoPorRemesaInforme(f)
        ' A remesa/informe filter overrides batch mode, so at most one of these two flags is true.
        Dim porBatch = Not filtroRemesaInformeDetalle AndAlso DetalleMarcajeFiltradoPorBatch(f)
        ' The batch join needs an END id to match on. In the batch and remesa modes the rule r is
        ' a LEFT JOIN and can be NULL, so en is used there. In the default mode r is inner-joined
        ' and r.id_end equals en.id_end.
        Dim aliasJoinEnd = If(porBatch OrElse filtroRemesaInformeDetalle, "en", "r")
        Dim joinBatch = SqlJoinBatchLongMarcajeDetalle(idAsunto, f, usaScope, aliasJoinEnd, If(filtrandoUniones, idsUniones, Nothing))
        Dim posicionBatchExpr = "bh.posicion_en_batch"
        ' In batch mode the batch rows already come from SqlJoinBatchDetalleMarcajeNucleo inside
        ' joinFromRemesaInforme. Joining bh again would duplicate the alias, so the long join is
        ' dropped.
        If porBatch Then joinBatch = ""

        Dim ruleOnBatchUnion = SqlOnReglaUnionEndDetalleMarcaje(usaScopedUniones)
        ' In batch mode a union with no matching rule still has a row through the LEFT JOIN, so
        ' the batch percentage fills in. Example: r.porcentaje NULL and bh.porcentaje 10 gives 10.
        Dim porcentajeExpr = If(porBatch, "COALESCE(r.porcentaje, bh.porcentaje)", "r.porcentaje")
        ' Outside remesa mode, each union/END pair is numbered by rule specificity and the outer
        ' WHERE keeps number 1. In remesa mode every row gets 1 and nothing is discarded.
        Dim rnReglaPrio = If(
            filtroRemesaInformeDetalle,
            "1",
            "
  ROW_NUMBER() OVER (
    PARTITION BY u.id_union, en.id_end
    ORDER BY " & SqlOrderByReglaPrioridadEspecificidad("r", "g") & "
  )")

        Dim joinFromRemesaInforme = ""
        ' Remesa/informe mode starts from required END rows linked to the filtered remesa/informe.
        ' The rule is optional here, so unions without a rule still appear.
        If filtroRemesaInformeDetalle Then
            joinFromRemesaInforme = "
INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g
  ON g.id_union = u.id_union AND g.f_eliminar IS NULL
INNER JOIN gstpr_wm_end_requeridos rq
  ON rq.id_union = u.id_union AND rq.f_eliminar IS NULL
INNER JOIN gstpr_wm_end_requeridos_r_i ri_rq
  ON ri_rq.id_end_requerido = rq.id_end_requerido AND ri_rq.f_eliminar IS NULL" &
  SqlFiltroRiRemesaInformeDetalle(f, "ri_rq") & "
INNER JOIN gstpr_wm_end en ON en.id_end = rq.id_end
LEFT JOIN dodom_especificacion_porcentaje_end r
  ON r.f_eliminar IS NULL AND r.id_asunto = " & idA & " AND r.id_end = en.id_end" & ruleOnBatchUnion
        ElseIf porBatch Then
            ' Batch mode takes the END from the batch row (bh.id_end) and attaches a rule only
            ' when one exists.
            joinFromRemesaInforme = "
INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g
  ON g.id_union = u.id_union AND g.f_eliminar IS NULL
" & SqlJoinBatchDetalleMarcajeNucleo(idAsunto, f) & "
INNER JOIN gstpr_wm_end en ON en.id_end = bh.id_end
LEFT JOIN dodom_especificacion_porcentaje_end r
  ON r.f_eliminar IS NULL AND r.id_asunto = " & idA & " AND r.id_end = en.id_end" & ruleOnBatchUnion
        Else
            ' The default mode inner-joins every live rule of the matter and keeps only pairs
            ' where ruleOnBatchUnion matches the union's characteristics. A union with no matching
            ' rule yields no row.
            joinFromRemesaInforme = "
INNER JOIN dodom_especificacion_porcentaje_end r
  ON r.f_eliminar IS NULL AND r.id_asunto = " & idA & "
INNER JOIN gstpr_wm_end en ON en.id_end = r.id_end
INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g
  ON g.id_union = u.id_union AND g.f_eliminar IS NULL" & ruleOnBatchUnion
        End If

        Dim selectRemesaInforme = ""
        Dim joinRiEnd = ""
        Dim remesaInformeExpr = SqlExprRemesaInformeDetalleMarcaje(f)
        ' Outside remesa mode, the requested-END row and the remesa/informe links are resolved per
        ' union by helper joins. In remesa mode rq and ri_rq are already joined, so only the END
        ' link is added.
        If filtroRemesaInformeDetalle Then
            joinRiEnd = SqlJoinRiEndRemesaInformeFiltro(f)
        Else
            selectRemesaInforme = SqlJoinRequeridoPreferidoDetalle(
                idAsunto, usaScope, If(filtrandoUniones, idsUniones, Nothing), "en")
            joinRiEnd = SqlJoinRiEndUltimoDetalle(idAsunto, usaScope, If(filtrandoUniones, idsUniones, Nothing))
        End If
        ' scoped_uniones must come before detalle_regla_rank because the ranked CTE joins it.
        ' Example: with a scope this yields "WITH scoped_uniones AS (...), detalle_regla_rank AS
        ' (". Without a scope it yields "WITH detalle_regla_rank AS (".
        Dim ctePrefix = If(String.IsNullOrWhiteSpace(scopeCte), "WITH ", withClause & ", ")

        Dim aliasRiEnd = If(filtroRemesaInformeDetalle, "ri_rq", "ri_u")
        ' Deleted or annulled unions are excluded. catalogoObra keeps only union types that count
        ' as welds or supports. fecha_soldado becomes NULL for zero dates whose year is not above
        ' 1.
        Return ctePrefix & "detalle_regla_rank AS (
SELECT
  u.id_union,
  en.id_end,
  en.cod_end,
  " & porcentajeExpr & " AS porcentaje,
  " & SqlExprColumnasReglaPrioridad("r") & ",
  i.id_isometrico,
  i.id_contrato_unidad,
  i.cod_isometrico,
  l.linea AS cod_linea,
  IFNULL(tr.cod_tramo, '') AS cod_spool,
  u.cod_union,
  IFNULL(esp.cod_especificacion, '—') AS especificacion,
  IFNULL(tu.tipo_union, '—') AS tipo_union,
  IFNULL(tu.cuenta_soldadas, 0) AS cuenta_soldadas,
  IFNULL(tu.cuenta_soportes, 0) AS cuenta_soportes,
  IFNULL(ub.cod_ubicacion, '—') AS zona,
  IFNULL(dia.diametro_pulgadas, '—') AS diametro,
  IFNULL(sch.`schedule`, '—') AS schedule,
  g.material AS id_material_union,
  IFNULL(mat.material, '') AS material,
  IFNULL(ct.cod_circuito, '') AS cod_circuito,
  " & SqlExprNombreTecnicoCalidad(idAsunto) & " AS nombre_tecnico,
  " & SqlExprCampoTaller(idAsunto, "ub") & " AS campo_taller,
  IFNULL(TRIM(CONVERT(e_prod.cod_soldador USING utf8mb4)), '') AS cod_soldado,
  IFNULL(w_prod.procedimiento, '') AS wps_produccion,
  IFNULL(w_bh.procedimiento, '') AS wps_batch,
  " & SqlExprIdSoldador("p") & " AS n_soldador_prod,
  IFNULL(NULLIF(p.wps, 0), 0) AS id_wps_prod,
  CASE WHEN p.fecha_soldado IS NOT NULL AND YEAR(IFNULL(p.fecha_soldado, '1900-01-01')) > 1
       THEN p.fecha_soldado ELSE NULL END AS fecha_soldado,
  mc.f_marcado AS f_marcado_campo,
  rq.id_end_requerido,
  rq.v_b_ok,
  rq.n_a,
  " & remesaInformeExpr.Item1 & " AS remesa,
  " & remesaInformeExpr.Item2 & " AS informe,
  " & SqlExprEstadoEndConJoins(aliasRiEnd) & " AS estado_end,
  " & SqlExprSectoresEndUnion("u.id_union", "en.id_end", aliasRiEnd) & " AS sectores_end,
  bh.batch_no_ep,
  " & posicionBatchExpr & " AS posicion_en_batch,
  IFNULL(bh.id_soldador, 0) AS batch_id_soldador,
  IFNULL(bh.id_wps, 0) AS batch_id_wps,
  IFNULL(bh.ensayo_realizado, 0) AS batch_ensayado,
  bh.porcentaje AS batch_porcentaje_ep,
  IFNULL(pz1.tipo_pieza, '') AS tipo_elem1,
  IFNULL(pz2.tipo_pieza, '') AS tipo_elem2,
  IFNULL(pz1.nombre_wm, '') AS elem1_nombre_wm,
  IFNULL(pz2.nombre_wm, '') AS elem2_nombre_wm,
  IFNULL(esp.is_tratamiento_termico, 0) AS is_tratamiento_termico,
  COALESCE(NULLIF(TRIM(tec.tecnica_override), ''), utrx.end_ut_rx) AS end_ut_rx_override,
  IFNULL(NULLIF(TRIM(tec.tecnica_auto), ''), '') AS tecnica_auto_bd,
  IFNULL(NULLIF(TRIM(tec.tecnica_efectiva), ''), '') AS tecnica_efectiva_bd,
  '' AS aviso_produccion,
  " & rnReglaPrio & " AS rn_regla_prio
FROM gstpr_wm_uniones u" & joinScopedUniones & "
INNER JOIN gstpr_wm_isometricos i
  ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & idA & joinFromRemesaInforme & "
LEFT JOIN gstpr_wm_datos_produccion_union p
  ON p.id_union = u.id_union AND p.f_eliminar IS NULL
LEFT JOIN empleados e_prod ON e_prod.cod_empleado = p.soldador1
LEFT JOIN gstpr_wm_uniones_especificacion esp ON esp.id_especificacion = g.cod_especificacion
LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union
LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo
LEFT JOIN gstpr_iso_diametros dia ON dia.id_diametro = g.diametro
LEFT JOIN gstpr_iso_schedule sch ON sch.id_schedule = g.schedule AND sch.f_eliminar IS NULL
LEFT JOIN gstpr_iso_material mat ON mat.id_material = g.material
LEFT JOIN gstpr_wm_circuitos ct ON ct.id_circuito = u.id_circuito AND ct.f_eliminar IS NULL
LEFT JOIN gstpr_wm_datos_caracteristicas_isometrico_generales gi
  ON gi.id_isometrico = i.id_isometrico AND gi.f_eliminar IS NULL
LEFT JOIN gstpr_iso_linea l ON l.id_linea = gi.linea AND l.f_eliminar IS NULL
LEFT JOIN gstpr_wm_tramos tr ON tr.id_tramo = u.id_tramo AND tr.f_eliminar IS NULL
LEFT JOIN gstpr_calidad_wps w_prod ON w_prod.id_wps = p.wps AND w_prod.f_eliminar IS NULL
LEFT JOIN DodoM_marcado_union_en_campo mc
  ON mc.id_union = u.id_union AND mc.f_eliminar IS NULL
LEFT JOIN DodoM_wm_union_tecnica_rx tec ON tec.id_union = u.id_union
LEFT JOIN DodoM_porcentaje_end_ut_rx_override utrx
  ON utrx.id_union = u.id_union AND utrx.f_eliminar IS NULL" &
 selectRemesaInforme & "
" & joinRiEnd & "
" & joinBatch & "
" & SqlJoinTipoPiezaUnion() & "
WHERE u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0" & whereUniones &
 If(usaScope, sqlCodEndWhere, sqlFiltrosCodEnd) &
 If(catalogoObra, " AND (IFNULL(tu.cuenta_soldadas, 0) = 1 OR IFNULL(tu.cuenta_soportes, 0) = 1)", "") & "
)
SELECT
  id_union, id_end, cod_end, porcentaje, regla_id_especificacion, regla_id_tipo_union,
  regla_id_ubicacion, regla_id_diametro, regla_id_material, id_isometrico, id_contrato_unidad, cod_isometrico,
  cod_linea, cod_spool, cod_union, especificacion, tipo_union, cuenta_soldadas, cuenta_soportes, zona, diametro, `schedule`, id_material_union, material, cod_circuito,
  nombre_tecnico, campo_taller, cod_soldado, wps_produccion, wps_batch, n_soldador_prod,
  id_wps_prod, fecha_soldado, f_marcado_campo, id_end_requerido, v_b_ok, n_a, remesa, informe,
  estado_end, batch_no_ep, posicion_en_batch, batch_id_soldador, batch_id_wps, batch_ensayado, batch_porcentaje_ep,
  tipo_elem1, tipo_elem2, elem1_nombre_wm, elem2_nombre_wm, is_tratamiento_termico,
  end_ut_rx_override, tecnica_auto_bd, tecnica_efectiva_bd, aviso_produccion
FROM detalle_regla_rank
WHERE rn_regla_prio = 1"
    End Function

    ''' <summary>
    ''' Returns True only when a batch number is in effect, taken from batchNo or else from
    ''' f.BatchNo, and a union filter is active. Also, either the filter has no batch of its own or
    ''' its batch equals that number.
    ''' </summary>
    Private Function BatchFiltradoEnConsultaMarcaje(f As FiltroMarcajeEnd, batchNo As String) As Boolean
        If f Is Nothing Then Return False
        ' The argument wins over the filter. Example: batchNo " B-7 " with f.BatchNo "b-7" gives
        ' bn "B-7", and the case-insensitive comparison below returns True.
        Dim bn = If(Not String.IsNullOrWhiteSpace(batchNo), batchNo.Trim(), If(f.BatchNo, "").Trim())
        If bn = "" Then Return False
        If Not TieneFiltroUnionMarcajeSql(f) Then Return False
        ' A batch supplied only as the argument counts when the filter sets no batch. If both are
        ' set and differ, for example "A" and "B", the result is False.
        If String.IsNullOrWhiteSpace(f.BatchNo) Then Return True
        Return String.Equals(f.BatchNo.Trim(), bn, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Produces a LEFT JOIN that exposes one batch row per union and END as alias bh, plus the
    ''' batch WPS as w_bh. The join matches bh.id_end against aliasEndJoin.
    ''' </summary>
    Private Function SqlJoinBatchLongMarcajeDetalle(idAsunto As Integer, f As FiltroMarcajeEnd,
                                                    Optional usaScopeAcotado As Boolean = False,
                                                    Optional aliasEndJoin As String = "r",
                                                    Optional idsUniones As IList(Of Integer) = Nothing) As String
        Dim idA = idAsunto.ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim whereUniones As String = ""
        ' Duplicate ids are removed before building the list. Example: {5, 5, 9} gives " AND
        ' bu.id_union IN (5,9)".
        If idsUniones IsNot Nothing AndAlso idsUniones.Count > 0 Then
            whereUniones = " AND bu.id_union IN (" &
                           String.Join(",", idsUniones.Distinct().Select(Function(id) id.ToString(System.Globalization.CultureInfo.InvariantCulture))) & ")"
        End If

        ' Only the branch without a batch filter uses this scope join. The batch-filtered branch
        ' below ignores usaScopeAcotado.
        Dim joinScopeBaseBatch = If(usaScopeAcotado,
            vbCrLf & "    INNER JOIN scoped_uniones sc_bh ON sc_bh.id_union = bu.id_union",
            "")

        ' With no batch filter, a union/END pair can belong to several batches. The most recently
        ' modified batch is kept, falling back to the creation date, and the higher id_batch
        ' breaks ties.
        If f Is Nothing OrElse String.IsNullOrWhiteSpace(f.BatchNo) Then
            Return vbCrLf & "LEFT JOIN (
  SELECT id_union, id_end, batch_no_ep, posicion_en_batch, id_soldador, id_wps, ensayo_realizado, porcentaje
  FROM (
    SELECT bu.id_union, bh.id_end, bh.batch_no_ep, bu.posicion_en_batch,
           IFNULL(bh.id_soldador, 0) AS id_soldador,
           IFNULL(bh.id_wps, 0) AS id_wps,
           IFNULL(bh.ensayo_realizado, 0) AS ensayo_realizado,
           bh.porcentaje,
           ROW_NUMBER() OVER (
             PARTITION BY bu.id_union, bh.id_end
             ORDER BY IFNULL(bh.f_modif, bh.f_crear) DESC, bh.id_batch DESC
           ) AS rn_bh_pick
    FROM DodoM_porcentaje_end_batch_union bu
    INNER JOIN DodoM_porcentaje_end_batch bh
      ON bh.id_batch = bu.id_batch AND bh.f_eliminar IS NULL AND bh.id_asunto = " & idA & joinScopeBaseBatch & "
    WHERE 1=1" & whereUniones & "
  ) bh_pick WHERE rn_bh_pick = 1
) bh ON bh.id_union = u.id_union AND bh.id_end = " & aliasEndJoin & ".id_end
LEFT JOIN gstpr_calidad_wps w_bh ON w_bh.id_wps = bh.id_wps AND w_bh.f_eliminar IS NULL"
        End If

        Dim joinCodEndBase = ""
        ' An END code narrows the batch rows to that code's END through the joined gstpr_wm_end
        ' row.
        If Not String.IsNullOrWhiteSpace(f.CodEnd) Then
            joinCodEndBase = " AND en_bj.cod_end = " & SqlLit(f.CodEnd.Trim())
        End If

        ' With a batch number, only rows of that batch are joined and no ranking is applied.
        ' Unions outside the batch get NULL batch columns.
        Return vbCrLf & "LEFT JOIN (
  SELECT bu.id_union, bh.id_end, bh.batch_no_ep, bu.posicion_en_batch,
         IFNULL(bh.id_soldador, 0) AS id_soldador,
         IFNULL(bh.id_wps, 0) AS id_wps,
         IFNULL(bh.ensayo_realizado, 0) AS ensayo_realizado,
         bh.porcentaje
  FROM DodoM_porcentaje_end_batch_union bu
  INNER JOIN DodoM_porcentaje_end_batch bh
    ON bh.id_batch = bu.id_batch AND bh.f_eliminar IS NULL AND bh.id_asunto = " & idA & "
   AND bh.batch_no_ep = " & SqlLit(f.BatchNo.Trim()) & "
  INNER JOIN gstpr_wm_end en_bj ON en_bj.id_end = bh.id_end" & joinCodEndBase & "
  WHERE 1=1" & whereUniones & "
) bh ON bh.id_union = u.id_union AND bh.id_end = " & aliasEndJoin & ".id_end
LEFT JOIN gstpr_calidad_wps w_bh ON w_bh.id_wps = bh.id_wps AND w_bh.f_eliminar IS NULL"
    End Function

    ''' <summary>
    ''' Builds the scoped_uniones CTE body, without the WITH keyword. It lists id_union with
    ''' cod_isometrico and cod_union so the optional ORDER BY ... LIMIT can run on a DISTINCT
    ''' select.
    ''' </summary>
    Private Function SqlScopedUnionesCteMarcaje(idAsunto As Integer,
                                                f As FiltroMarcajeEnd,
                                                usaScope As Boolean,
                                                Optional limiteFilas As Integer = 0) As String
        ' No scope is wanted, or there is no filter, so the caller gets an empty string and emits
        ' no WITH part for it.
        If Not usaScope OrElse f Is Nothing Then Return ""

        ' A remesa/informe filter has its own scope query and bypasses every branch below.
        If f.TieneFiltroRemesaInformeDetalle Then
            Return SqlScopedUnionesRemesaInformeSolo(idAsunto, f, limiteFilas)
        End If

        Dim idA = idAsunto.ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim whereUnion = FiltrosMarcajeSql(f) & SqlFiltroFechaProduccion(f, "p") & SqlFiltroSoloConProduccion(f, "p") &
                         SqlFiltroUnionRemesaInformeDetalle(f, "u")
        ' A positive limit makes the scope a deterministic slice ordered by isometric and union
        ' code. Zero or less means no limit.
        Dim maxUniones = LimiteUnionesScopeDetalleMarcaje(f, limiteFilas)
        Dim orderLimit = If(maxUniones > 0,
            " ORDER BY i.cod_isometrico, u.cod_union LIMIT " & maxUniones.ToString(System.Globalization.CultureInfo.InvariantCulture),
            "")

        ' Branches are tested in order: batch number, then isometric code, then END code, then the
        ' rule-based default. The first match returns.
        If Not String.IsNullOrWhiteSpace(f.BatchNo) Then
            ' This flag limits the scope to the batch alone, without the general filters.
            If f.BatchIgnorarFiltrosGenerales Then
                Return SqlScopedUnionesBatchSolo(idAsunto, f.BatchNo, f.CodEnd, maxUniones)
            End If
            ' The END code is checked against the batch's own END, so a union in the batch
            ' qualifies only for that code.
            Dim joinCodEndBatch = ""
            If Not String.IsNullOrWhiteSpace(f.CodEnd) Then
                joinCodEndBatch = " AND EXISTS (SELECT 1 FROM gstpr_wm_end en_b WHERE en_b.id_end = bh.id_end AND en_b.cod_end = " &
                                  SqlLit(f.CodEnd.Trim()) & ")"
            End If
            ' The CodEnd and batch conditions are already applied through the batch tables, so the
            ' variant of the filters without them is used.
            Dim whereUnionBatch = FiltrosMarcajeSqlSinCodEndYBatch(f) & SqlFiltroFechaProduccion(f, "p") & SqlFiltroSoloConProduccion(f, "p") &
                                  SqlFiltroUnionRemesaInformeDetalle(f, "u")
            Return vbCrLf & "scoped_uniones AS (
  SELECT DISTINCT u.id_union, i.cod_isometrico, u.cod_union
  FROM DodoM_porcentaje_end_batch bh
  INNER JOIN DodoM_porcentaje_end_batch_union bu ON bu.id_batch = bh.id_batch
  INNER JOIN gstpr_wm_uniones u
    ON u.id_union = bu.id_union AND u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0
  INNER JOIN gstpr_wm_isometricos i
    ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & idA & "
  LEFT JOIN gstpr_wm_datos_produccion_union p
    ON p.id_union = u.id_union AND p.f_eliminar IS NULL
  WHERE bh.id_asunto = " & idA & " AND bh.f_eliminar IS NULL AND bh.batch_no_ep = " & SqlLit(f.BatchNo.Trim()) &
         joinCodEndBatch & whereUnionBatch & orderLimit & "
)"
        End If

        ' An isometric filter scopes to the matter's unions whose type counts as weld or support,
        ' ignoring rules and batches. The END code is left to the outer query.
        If Not String.IsNullOrWhiteSpace(f.CodIsometrico) AndAlso
           String.IsNullOrWhiteSpace(f.BatchNo) AndAlso
           Not f.TieneFiltroRemesaInformeDetalle Then
            Dim whereUnionIso = FiltrosMarcajeSqlSinCodEndYBatch(f) & SqlFiltroFechaProduccion(f, "p") & SqlFiltroSoloConProduccion(f, "p") &
                                SqlFiltroUnionRemesaInformeDetalle(f, "u")
            Return vbCrLf & "scoped_uniones AS (
  SELECT DISTINCT u.id_union, i.cod_isometrico, u.cod_union
  FROM gstpr_wm_uniones u
  INNER JOIN gstpr_wm_isometricos i
    ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & idA & "
  INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g
    ON g.id_union = u.id_union AND g.f_eliminar IS NULL
  INNER JOIN gstpr_iso_tipo_union tu
    ON tu.id_tipo_union = g.tipo_union AND (IFNULL(tu.cuenta_soldadas, 0) = 1 OR IFNULL(tu.cuenta_soportes, 0) = 1)
  LEFT JOIN gstpr_wm_datos_produccion_union p
    ON p.id_union = u.id_union AND p.f_eliminar IS NULL
  WHERE u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0" & whereUnionIso & orderLimit & "
)"
        End If

        ' An END code alone scopes to unions that appear in any live batch of that END in the
        ' matter.
        If Not String.IsNullOrWhiteSpace(f.CodEnd) AndAlso
           String.IsNullOrWhiteSpace(f.BatchNo) AndAlso
           String.IsNullOrWhiteSpace(f.CodIsometrico) Then
            Dim whereUnionCodEnd = FiltrosMarcajeSqlSinCodEnd(f) & SqlFiltroFechaProduccion(f, "p") & SqlFiltroSoloConProduccion(f, "p") &
                                   SqlFiltroUnionRemesaInformeDetalle(f, "u")
            Return vbCrLf & "scoped_uniones AS (
  SELECT DISTINCT bu.id_union, i.cod_isometrico, u.cod_union
  FROM DodoM_porcentaje_end_batch bh
  INNER JOIN gstpr_wm_end en ON en.id_end = bh.id_end AND en.cod_end = " & SqlLit(f.CodEnd.Trim()) & "
  INNER JOIN DodoM_porcentaje_end_batch_union bu ON bu.id_batch = bh.id_batch
  INNER JOIN gstpr_wm_uniones u
    ON u.id_union = bu.id_union AND u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0
  INNER JOIN gstpr_wm_isometricos i
    ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & idA & "
  LEFT JOIN gstpr_wm_datos_produccion_union p
    ON p.id_union = u.id_union AND p.f_eliminar IS NULL
  WHERE bh.id_asunto = " & idA & " AND bh.f_eliminar IS NULL" & whereUnionCodEnd & orderLimit & "
)"
        End If

        ' The default scope keeps unions matched by at least one live rule of the matter. A NULL
        ' rule column matches any value for specification, location and diameter, and type
        ' matching is delegated to SqlCondReglaTipoUnionCoincide.
        Return vbCrLf & "scoped_uniones AS (
  SELECT DISTINCT u.id_union, i.cod_isometrico, u.cod_union
  FROM gstpr_wm_uniones u
  INNER JOIN gstpr_wm_isometricos i
    ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & idA & "
  INNER JOIN dodom_especificacion_porcentaje_end r
    ON r.f_eliminar IS NULL AND r.id_asunto = " & idA & "
  INNER JOIN gstpr_wm_end en ON en.id_end = r.id_end
  INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g
    ON g.id_union = u.id_union AND g.f_eliminar IS NULL
   AND (r.id_especificacion IS NULL OR r.id_especificacion = g.cod_especificacion)" & SqlCondReglaTipoUnionCoincide("r", "g") & "
   AND (r.id_ubicacion IS NULL OR r.id_ubicacion = g.zona_trabajo)
   AND (r.id_diametro IS NULL OR r.id_diametro = g.diametro)
  LEFT JOIN gstpr_wm_datos_produccion_union p
    ON p.id_union = u.id_union AND p.f_eliminar IS NULL
  WHERE u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0" & whereUnion & orderLimit & "
)"
    End Function

    ''' <summary>
    ''' Keeps, for each union/END pair, the row whose rule is most specific and rewrites the table
    ''' in place, so callers holding dt see the result.
    ''' </summary>
    Private Sub FiltrarReglasPrioritariasDetalleMarcaje(dt As DataTable)
        ' With zero or one row, or without the key columns, there is nothing to reduce.
        If dt Is Nothing OrElse dt.Rows.Count <= 1 Then Return
        If Not dt.Columns.Contains("id_union") OrElse Not dt.Columns.Contains("id_end") Then Return

        ' Both dictionaries share the same key: one holds the winning row and the other its score.
        Dim mejorPorUnionEnd As New Dictionary(Of String, DataRow)(StringComparer.Ordinal)
        Dim mejorScorePorUnionEnd As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        For Each row As DataRow In dt.Rows
            If row.IsNull("id_union") OrElse row.IsNull("id_end") Then Continue For
            ' The "|" separator keeps keys such as union 1 and END 23 ("1|23") apart from union 12
            ' and END 3 ("12|3").
            Dim k = Convert.ToString(row("id_union"), Globalization.CultureInfo.InvariantCulture) & "|" &
                    Convert.ToString(row("id_end"), Globalization.CultureInfo.InvariantCulture)
            Dim score = PuntuacionEspecificidadReglaDetalle(row)
            ' The comparison is strictly greater, so on equal scores the first row read is kept.
            If Not mejorPorUnionEnd.ContainsKey(k) OrElse score > mejorScorePorUnionEnd(k) Then
                mejorPorUnionEnd(k) = row
                mejorScorePorUnionEnd(k) = score
            End If
        Next

        ' Every row already had its own key, so nothing is removed. Once a rebuild happens, rows
        ' with a NULL id_union or id_end do not survive, because they were never stored.
        If mejorPorUnionEnd.Count = dt.Rows.Count Then Return

        ' The kept rows belong to dt. They are copied into a clone with the same schema before dt
        ' is cleared, so clearing does not lose them.
        Dim dtFiltrado = dt.Clone()
        For Each kv In mejorPorUnionEnd
            dtFiltrado.ImportRow(kv.Value)
        Next
        dt.Clear()
        For Each row As DataRow In dtFiltrado.Rows
            dt.ImportRow(row)
        Next
    End Sub

    ''' <summary>
    ''' Each weight exceeds the sum of all lower ones (1111 &lt; 10000), so a rule with a more
    ''' significant column always wins. Example: specification plus diameter scores 10010 and beats
    ''' type, location, diameter and material at 1111.
    ''' </summary>
    Private Function PuntuacionEspecificidadReglaDetalle(row As DataRow) As Integer
        If row Is Nothing OrElse row.Table Is Nothing Then Return 0
        Dim score As Integer = 0
        ' A missing column or a NULL value adds nothing, so a rule that sets no column scores 0.
        If row.Table.Columns.Contains("regla_id_especificacion") AndAlso Not row.IsNull("regla_id_especificacion") Then score += 10000
        If row.Table.Columns.Contains("regla_id_tipo_union") AndAlso Not row.IsNull("regla_id_tipo_union") Then score += 1000
        If row.Table.Columns.Contains("regla_id_ubicacion") AndAlso Not row.IsNull("regla_id_ubicacion") Then score += 100
        If row.Table.Columns.Contains("regla_id_diametro") AndAlso Not row.IsNull("regla_id_diametro") Then score += 10
        If row.Table.Columns.Contains("regla_id_material") AndAlso Not row.IsNull("regla_id_material") Then score += 1
        Return score
    End Function

    ''' <summary>
    ''' Ranks duplicate detail rows. A completed test (1000) outweighs a pending test mark plus a
    ''' requested END row together (600). Among otherwise equal rows, having id_end_requerido adds
    ''' 100.
    ''' </summary>
    Private Function PuntuacionFilaDedupDetalleMarcaje(row As DataRow) As Integer
        If row Is Nothing Then Return 0
        Dim score As Integer = 0
        If EnsayoCumplidoMarcaje(row) Then score += 1000
        If TieneMarcaEnsayoPendienteMarcaje(row) Then score += 500
        If row.Table.Columns.Contains("id_end_requerido") AndAlso Not row.IsNull("id_end_requerido") Then score += 100
        Return score
    End Function

End Module
