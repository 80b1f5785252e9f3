' Finds simple RX rows whose EP batch carries a percentage different from the current rule, and
' puts those batches into shared sampling groups so that several batches map to one group key.
' ConstruirMapaConsolidacionBatchRx scans the detail table, buckets mismatched rows by contract
' unit, END, welder and WPS, and maps each batch key to a "B|CONS|..." key.
' ConstruirContextoMuestreoMarcaje stores that map in the sampling context, where
' ResolverClaveGrupoConsolidadoBatchRx reads it per row. ObtenerBatchesEpSuperGrupoConsolidadoRx
' rebuilds one group from the database for an anchor batch, and
' ExpandirDetalleLongConPortadoresBatchExternos appends rows for unions that share a batch with
' the loaded rows but are missing from them.
Imports MySqlConnector

Partial Public Module PorcentajeEndLiberacionConsultas

    Public Sub AlinearContadoresReqUtRxAgregado(contadores As Dictionary(Of String, Integer), codEnds As IList(Of String), porcentajesPorEnd As Dictionary(Of String, List(Of Decimal)))
    End Sub

    ''' <summary>
    ''' Looks up the trimmed END code and returns a new list sorted from highest to lowest, leaving
    ''' the stored list in its original order. A null map, an unknown code or a null entry all give
    ''' an empty list.
    ''' </summary>
    Private Function PorcentajesEndOrdenadosPublico(codEnd As String, pcts As Dictionary(Of String, List(Of Decimal))) As List(Of Decimal)
        If pcts Is Nothing Then Return New List(Of Decimal)
        Dim lst As List(Of Decimal) = Nothing
        If Not pcts.TryGetValue(If(codEnd, "").Trim(), lst) OrElse lst Is Nothing Then Return New List(Of Decimal)
        Return lst.OrderByDescending(Function(x) x).ToList()
    End Function

    ''' <summary>
    ''' Counters are keyed as column key, a pipe and metric code, e.g. "C1|UT". A missing key or a
    ''' null map gives 0.
    ''' </summary>
    Private Function ContadorMetricaAgregado(contadores As Dictionary(Of String, Integer), claveCol As String, codMetrica As String) As Integer
        Dim val As Integer = 0
        ' On a miss, TryGetValue leaves val at its default of 0, so no separate branch is needed.
        If contadores IsNot Nothing Then contadores.TryGetValue(claveCol & "|" & codMetrica, val)
        Return val
    End Function

    ''' <summary>
    ''' Builds every per-union map from the same table. It then builds the portador map last because
    ''' its builder takes a context that already holds the other maps.
    ''' </summary>
    Private Function ConstruirContextoMuestreoMarcaje(dt As DataTable, Optional idAsunto As Integer = 0, Optional enriquecerPortadorDesdeBd As Boolean = True) As ContextoMuestreoMarcaje
        Dim mapPct = ConstruirMapaPctRadiografiaPorUnion(dt)
        Dim mapPctBatch = ConstruirMapaPctBatchEpPorUnion(dt)
        Dim mapBatch = ConstruirMapaBatchRadiografiaPorUnion(dt)
        Dim mapEnsayoUtRx = ConstruirMapaEnsayoUtRxPorUnion(dt)
        Dim mapConsolidacionBatchRx = ConstruirMapaConsolidacionBatchRx(dt)
        Dim mapBatchEnsayado = ConstruirMapaBatchConjuntoEnsayado(dt, idAsunto)
        Dim mapPortadorGrupo As Dictionary(Of String, PortadorGrupoMuestreoInfo) = Nothing
        ' A temporary context whose PortadorPorClaveGrupo is still Nothing. It is only passed to
        ' the portador map builder and is not returned.
        Dim ctx As New ContextoMuestreoMarcaje With {
            .IdAsunto = idAsunto,
            .PctRxPorUnion = mapPct,
            .PctBatchEpPorUnion = mapPctBatch,
            .BatchRxPorUnion = mapBatch,
            .EnsayoUtRxPorUnion = mapEnsayoUtRx,
            .PortadorPorClaveGrupo = mapPortadorGrupo,
            .BatchConjuntoEnsayado = mapBatchEnsayado,
            .ConsolidacionBatchRx = mapConsolidacionBatchRx
        }
        ' The returned context carries the same map instances as the temporary one, plus the
        ' portador map built from it.
        Return New ContextoMuestreoMarcaje With {
            .IdAsunto = idAsunto,
            .PctRxPorUnion = mapPct,
            .PctBatchEpPorUnion = mapPctBatch,
            .BatchRxPorUnion = mapBatch,
            .EnsayoUtRxPorUnion = mapEnsayoUtRx,
            .BatchConjuntoEnsayado = mapBatchEnsayado,
            .ConsolidacionBatchRx = mapConsolidacionBatchRx,
            .PortadorPorClaveGrupo = ConstruirMapaPortadorActivoGrupoMuestreo(idAsunto, dt, ctx, enriquecerPortadorDesdeBd)
        }
    End Function

    ''' <summary>
    ''' Returns 0 when the row is null, the column is absent or the value is DBNull. Callers treat 0
    ''' as "no batch percentage", because every check that follows requires a value strictly between
    ''' 0 and 100.
    ''' </summary>
    Private Function LeerBatchPorcentajeEpRow(row As DataRow) As Decimal
        If row Is Nothing Then Return 0D
        If row.Table.Columns.Contains("batch_porcentaje_ep") AndAlso Not row.IsNull("batch_porcentaje_ep") Then
            Return CDec(Convert.ToDecimal(row("batch_porcentaje_ep"), Globalization.CultureInfo.InvariantCulture))
        End If
        Return 0D
    End Function

    ''' <summary>
    ''' This reader and the two below return 0 for a null row, a missing column or a DBNull value. A
    ''' 0 therefore takes part in scope keys like any real id.
    ''' </summary>
    Private Function LeerIdContratoUnidadRow(row As DataRow) As Integer
        If row Is Nothing OrElse Not row.Table.Columns.Contains("id_contrato_unidad") OrElse row.IsNull("id_contrato_unidad") Then Return 0
        Return Convert.ToInt32(row("id_contrato_unidad"), Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Function LeerBatchIdSoldadorRow(row As DataRow) As Integer
        If row Is Nothing OrElse Not row.Table.Columns.Contains("batch_id_soldador") OrElse row.IsNull("batch_id_soldador") Then Return 0
        Return Convert.ToInt32(row("batch_id_soldador"), Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Function LeerBatchIdWpsRow(row As DataRow) As Integer
        If row Is Nothing OrElse Not row.Table.Columns.Contains("batch_id_wps") OrElse row.IsNull("batch_id_wps") Then Return 0
        Return Convert.ToInt32(row("batch_id_wps"), Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Scope key in the form contract unit|END|welder|WPS, with invariant digits, e.g. 3|7|0|12
    ''' when no welder is set.
    ''' </summary>
    Private Function ClaveAmbitoConsolidacionBatchRx(idCu As Integer, idEnd As Integer, idSold As Integer, idWps As Integer) As String
        Return idCu.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & idEnd.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & idSold.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & idWps.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Prefixes the trimmed batch number to the scope key, e.g. "EP-04|3|7|0|12". Both the map
    ''' builder and the row resolver must go through this so that their keys match.
    ''' </summary>
    Private Function ClaveBatchEnAmbitoConsolidacionRx(bn As String, idCu As Integer, idEnd As Integer, idSold As Integer, idWps As Integer) As String
        Return If(bn, "").Trim() & "|" & ClaveAmbitoConsolidacionBatchRx(idCu, idEnd, idSold, idWps)
    End Function

    ''' <summary>
    ''' True only for a simple RX END row that has a non-empty batch number, a rule percentage and a
    ''' batch percentage each strictly inside (0, 100), and two percentages that differ. 0 and 100
    ''' mean no sampling, so they never count as a mismatch.
    ''' </summary>
    Private Function TieneDesfaseBatchReglaRx(row As DataRow) As Boolean
        If row Is Nothing OrElse row.IsNull("porcentaje") Then Return False
        If Not EsEndRxSimple(CodEndFilaMarcaje(row)) Then Return False
        Dim bn As String = ""
        If row.Table.Columns.Contains("batch_no_ep") AndAlso Not row.IsNull("batch_no_ep") Then
            bn = Convert.ToString(row("batch_no_ep"), Globalization.CultureInfo.InvariantCulture).Trim()
        End If
        If bn = "" Then Return False
        Dim pctReg As Decimal = Convert.ToDecimal(row("porcentaje"), Globalization.CultureInfo.InvariantCulture)
        If pctReg <= 0 OrElse pctReg >= 100 Then Return False
        Dim pctBatch As Decimal = LeerBatchPorcentajeEpRow(row)
        If pctBatch <= 0 OrElse pctBatch >= 100 Then Return False
        Return pctBatch <> pctReg
    End Function

    ''' <summary>
    ''' Returns how many batches are folded into one group. The result is 1 (no consolidation)
    ''' unless both percentages are in (0, 100), they differ, and the rule's block size is larger
    ''' than the batch's.
    ''' </summary>
    Private Function RatioConsolidacionBatchRegla(pctBatch As Decimal, pctRegla As Decimal) As Integer
        If pctBatch <= 0 OrElse pctRegla <= 0 OrElse pctBatch >= 100 OrElse pctRegla >= 100 Then Return 1
        If pctBatch = pctRegla Then Return 1
        Dim bp As Integer = TamanoBloqueEndPct(pctBatch)
        Dim br As Integer = TamanoBloqueEndPct(pctRegla)
        ' A rule block no larger than the batch block would leave fewer than one batch per group,
        ' so it falls back to 1.
        If bp <= 0 OrElse br <= 0 OrElse br <= bp Then Return 1
        ' Integer division rounds down. For example, block sizes of 5 for the batch and 12 for the
        ' rule give 12 \ 5 = 2 batches per group.
        Return Math.Max(1, CInt(br \ bp))
    End Function

    ''' <summary>
    ''' Uses an ordinal, case-sensitive prefix check that matches the literal prefix written by
    ''' ConstruirMapaConsolidacionBatchRx.
    ''' </summary>
    Private Function EsGrupoMuestreoConsolidado(claveGrupo As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(claveGrupo) AndAlso claveGrupo.StartsWith("B|CONS|", StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Returns the consolidated group key for the row's batch, or "" when the row has no END or
    ''' batch number, the context has no consolidation map, or the batch was not consolidated.
    ''' </summary>
    Private Function ResolverClaveGrupoConsolidadoBatchRx(row As DataRow, ctx As ContextoMuestreoMarcaje) As String
        If row Is Nothing OrElse row.IsNull("id_end") Then Return ""
        If ctx.ConsolidacionBatchRx Is Nothing OrElse ctx.ConsolidacionBatchRx.Count = 0 Then Return ""
        Dim bn As String = ""
        If row.Table.Columns.Contains("batch_no_ep") AndAlso Not row.IsNull("batch_no_ep") Then
            bn = Convert.ToString(row("batch_no_ep"), Globalization.CultureInfo.InvariantCulture).Trim()
        End If
        If bn = "" Then Return ""
        Dim idEnd As Integer = Convert.ToInt32(row("id_end"), Globalization.CultureInfo.InvariantCulture)
        ' The key is rebuilt exactly as the map builder built it, so 0 ids from missing columns
        ' still line up on both sides.
        Dim clave As String = ClaveBatchEnAmbitoConsolidacionRx(bn, LeerIdContratoUnidadRow(row), idEnd, LeerBatchIdSoldadorRow(row), LeerBatchIdWpsRow(row))
        Dim cons As String = Nothing
        ' The map compares keys case-insensitively, so batch numbers that differ only in letter
        ' case resolve to the same group.
        If ctx.ConsolidacionBatchRx.TryGetValue(clave, cons) AndAlso Not String.IsNullOrWhiteSpace(cons) Then Return cons.Trim()
        Return ""
    End Function

    ''' <summary>
    ''' Maps each consolidated batch key to its group key. Only scopes whose ratio is above 1 get
    ''' entries, so every other row resolves to "" later.
    ''' </summary>
    Private Function ConstruirMapaConsolidacionBatchRx(dt As DataTable) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return result
        Dim ambitos As New Dictionary(Of String, ConsolidacionBatchRxAmbito)(StringComparer.Ordinal)
        For Each row As DataRow In dt.Rows
            ' Only rows flagged as a batch/rule mismatch take part; every other row is left out of
            ' consolidation.
            If Not TieneDesfaseBatchReglaRx(row) OrElse row.IsNull("id_end") Then Continue For
            Dim bn As String = Convert.ToString(row("batch_no_ep"), Globalization.CultureInfo.InvariantCulture).Trim()
            If bn = "" Then Continue For
            Dim idEnd As Integer = Convert.ToInt32(row("id_end"), Globalization.CultureInfo.InvariantCulture)
            Dim idCu As Integer = LeerIdContratoUnidadRow(row)
            Dim idSold As Integer = LeerBatchIdSoldadorRow(row)
            Dim idWps As Integer = LeerBatchIdWpsRow(row)
            Dim clave As String = ClaveAmbitoConsolidacionBatchRx(idCu, idEnd, idSold, idWps)
            Dim amb As ConsolidacionBatchRxAmbito = Nothing
            ' The first row seen for a scope fixes PctRegla and PctBatch for the whole scope.
            ' Later rows in the same scope only add their batch number.
            If Not ambitos.TryGetValue(clave, amb) Then
                amb = New ConsolidacionBatchRxAmbito With {.IdContratoUnidad = idCu, .IdEnd = idEnd, .IdSoldador = idSold, .IdWps = idWps, .PctRegla = Convert.ToDecimal(row("porcentaje"), Globalization.CultureInfo.InvariantCulture), .PctBatch = LeerBatchPorcentajeEpRow(row)}
                ambitos(clave) = amb
            End If
            amb.Batches.Add(bn)
        Next
        For Each amb As ConsolidacionBatchRxAmbito In ambitos.Values
            Dim ratio As Integer = RatioConsolidacionBatchRegla(amb.PctBatch, amb.PctRegla)
            ' With a ratio of 1 each batch would be its own group, so no entries are written and
            ' these rows keep their normal grouping.
            If ratio <= 1 Then Continue For
            ' A case-insensitive sort gives a stable order, and
            ' ObtenerBatchesEpSuperGrupoConsolidadoRx slices by the same order.
            Dim ordenados As List(Of String) = amb.Batches.OrderBy(Function(x) x, StringComparer.OrdinalIgnoreCase).ToList()
            For i As Integer = 0 To ordenados.Count - 1
                ' Consecutive runs of ratio batches share an index. With ratio 3 and batches A, B,
                ' C, D, the indexes are 0, 0, 0, 1.
                Dim idxGrupo As Integer = CInt(i \ ratio)
                ' The group key carries END, rule percentage, contract unit, welder, WPS and group
                ' index, so groups from different scopes or rules never collide.
                Dim claveGrupo As String = "B|CONS|" & amb.IdEnd.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & amb.PctRegla.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & amb.IdContratoUnidad.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & amb.IdSoldador.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & amb.IdWps.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & idxGrupo.ToString(Globalization.CultureInfo.InvariantCulture)
                result(ClaveBatchEnAmbitoConsolidacionRx(ordenados(i), amb.IdContratoUnidad, amb.IdEnd, amb.IdSoldador, amb.IdWps)) = claveGrupo
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Builds the explanatory text for a consolidated batch. The "0.##" format drops trailing
    ''' zeros, so 12.50 prints as "12.5" and 10 prints as "10".
    ''' </summary>
    Public Function TooltipBatchRxConsolidado(pctBatch As Decimal, pctRegla As Decimal, ratioBatches As Integer, Optional codUnionPortador As String = "", Optional batchNoFila As String = "") As String
        Dim sb As New Text.StringBuilder()
        sb.Append("Batch LorneRel al ").Append(pctBatch.ToString("0.##", Globalization.CultureInfo.InvariantCulture))
        sb.Append("% · regla actual ").Append(pctRegla.ToString("0.##", Globalization.CultureInfo.InvariantCulture)).Append("%.")
        ' The grouping sentence appears only when more than one batch is actually folded together.
        If ratioBatches > 1 Then
            sb.Append(" Agrupados ").Append(ratioBatches.ToString(Globalization.CultureInfo.InvariantCulture))
            sb.Append(" batches EP → 1 ensayo requerido.")
        End If
        If Not String.IsNullOrWhiteSpace(batchNoFila) Then
            sb.Append(" Batch ").Append(batchNoFila.Trim()).Append(".")
        End If
        ' The portador code is optional. A null or blank value omits the sentence, and the final
        ' Trim removes stray edges.
        Dim cupc As String = (If(codUnionPortador, "")).Trim()
        If cupc <> "" Then sb.Append(" Portador: ").Append(cupc).Append(".")
        Return sb.ToString().Trim()
    End Function

    ''' <summary>
    ''' Returns the batch numbers in the same consolidated group as the anchor batch. The result
    ''' holds at least one element; when no grouping applies, that element is the trimmed anchor
    ''' alone, which may be "".
    ''' </summary>
    Private Function ObtenerBatchesEpSuperGrupoConsolidadoRx(idAsunto As Integer, idEnd As Integer, idContratoUnidad As Integer, idSoldador As Integer, idWps As Integer, pctBatch As Decimal, pctRegla As Decimal, batchNoAnchor As String) As List(Of String)
        Dim batchBase As New List(Of String) From {(If(batchNoAnchor, "")).Trim()}
        Dim ratio As Integer = RatioConsolidacionBatchRegla(pctBatch, pctRegla)
        ' Grouping needs a ratio above 1 and positive ids for the asunto and END; otherwise only
        ' the anchor is returned.
        If ratio <= 1 OrElse idAsunto <= 0 OrElse idEnd <= 0 Then Return batchBase
        Dim ep As String = (If(batchNoAnchor, "")).Trim()
        If ep = "" Then Return batchBase
        ' Lists the distinct, non-deleted batch numbers for this asunto, END, welder, WPS and
        ' batch percentage that are linked to at least one live union in an isometric of the same
        ' contract unit.
        Dim dt As DataTable = EjecutarConsulta(
            "SELECT DISTINCT bh.batch_no_ep " &
            "FROM DodoM_porcentaje_end_batch bh " &
            "INNER JOIN DodoM_porcentaje_end_batch_union bu ON bu.id_batch = bh.id_batch " &
            "INNER JOIN gstpr_wm_uniones u ON u.id_union = bu.id_union AND u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0 " &
            "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL  AND i.id_asunto = @a AND i.id_contrato_unidad = @cu " &
            "WHERE bh.f_eliminar IS NULL AND bh.id_asunto = @a AND bh.id_end = @e  AND IFNULL(bh.id_soldador, 0) = @sold AND IFNULL(bh.id_wps, 0) = @wps  AND bh.porcentaje = @pctBatch " &
            "ORDER BY bh.batch_no_ep",
            Sub(cmd)
                AddParamCatalogManager(cmd, "@a", idAsunto)
                AddParamCatalogManager(cmd, "@e", idEnd)
                AddParamCatalogManager(cmd, "@cu", idContratoUnidad)
                ' The query compares welder and WPS through IFNULL(..., 0), so the 0 that the row
                ' readers return for a missing id matches batches stored with NULL.
                AddParamCatalogManager(cmd, "@sold", idSoldador)
                AddParamCatalogManager(cmd, "@wps", idWps)
                AddParamCatalogManager(cmd, "@pctBatch", pctBatch)
            End Sub, 0)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return batchBase
        ' Trims, drops blanks, removes case-insensitive duplicates and sorts exactly as the
        ' in-memory grouping does, so the index arithmetic below picks the same slice.
        Dim todos As List(Of String) = dt.Rows.Cast(Of DataRow)().Select(Function(r) Convert.ToString(r("batch_no_ep"), Globalization.CultureInfo.InvariantCulture).Trim()).Where(Function(x) x <> "").Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(Function(x) x, StringComparer.OrdinalIgnoreCase).ToList()
        Dim idxEp As Integer = todos.FindIndex(Function(x) String.Equals(x, ep, StringComparison.OrdinalIgnoreCase))
        If idxEp < 0 Then Return batchBase
        ' Rounds the anchor index down to the start of its block. With ratio 2 and anchor C in [A,
        ' B, C, D, E], index 2 gives a start of 2.
        Dim inicioGrupo As Integer = CInt(idxEp \ ratio) * ratio
        ' The last block may be short. With ratio 2 and anchor E at index 4, the end is Min(4, 5)
        ' = 4, so only [E] comes back.
        Dim finGrupo As Integer = Math.Min(todos.Count - 1, inicioGrupo + ratio - 1)
        Return todos.GetRange(inicioGrupo, finGrupo - inicioGrupo + 1)
    End Function

    ''' <summary>
    ''' Appends to dtLong, in place, the detail rows of other unions that share an EP batch number
    ''' with the loaded rows. Returns True only when at least one new row was imported.
    ''' </summary>
    Private Function ExpandirDetalleLongConPortadoresBatchExternos(idAsunto As Integer, dtLong As DataTable, Optional f As FiltroMarcajeEnd = Nothing) As Boolean
        If idAsunto <= 0 OrElse dtLong Is Nothing OrElse dtLong.Rows.Count = 0 OrElse Not dtLong.Columns.Contains("batch_no_ep") Then Return False
        Dim idsPresentes As New HashSet(Of Integer)()
        For Each row As DataRow In dtLong.Rows
            If Not row.IsNull("id_union") Then idsPresentes.Add(Convert.ToInt32(row("id_union"), Globalization.CultureInfo.InvariantCulture))
        Next
        ' Collects distinct batch numbers, ignoring case, only from rows with a sampling
        ' percentage strictly inside (0, 100).
        Dim bnsSel As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each row As DataRow In dtLong.Rows
            If row.IsNull("porcentaje") Then Continue For
            Dim pct As Decimal = Convert.ToDecimal(row("porcentaje"), Globalization.CultureInfo.InvariantCulture)
            If pct <= 0 OrElse pct >= 100 Then Continue For
            If Not row.Table.Columns.Contains("batch_no_ep") OrElse row.IsNull("batch_no_ep") Then Continue For
            Dim bn As String = Convert.ToString(row("batch_no_ep"), Globalization.CultureInfo.InvariantCulture).Trim()
            If bn <> "" Then bnsSel.Add(bn)
        Next
        If bnsSel.Count = 0 Then Return False
        Dim bnsLista As List(Of String) = bnsSel.ToList()
        ' Builds one placeholder per batch, "@bn0, @bn1, ...", using the index overload of Select.
        ' The values are bound below in the same order.
        Dim lista As String = String.Join(", ", bnsLista.Select(Function(b, idx) "@bn" & idx.ToString(Globalization.CultureInfo.InvariantCulture)))
        ' Finds unions in those batches within this asunto whose END requirement for the batch's
        ' END is not released and has no linked report.
        Dim dtAsu As DataTable = EjecutarConsulta(
            "SELECT DISTINCT bh.batch_no_ep, rq.id_union " &
            "FROM gstpr_wm_end_requeridos rq " &
            "INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0 " &
            "INNER JOIN DodoM_porcentaje_end_batch_union bu ON bu.id_union = u.id_union " &
            "INNER JOIN DodoM_porcentaje_end_batch bh ON bh.id_batch = bu.id_batch AND bh.f_eliminar IS NULL   AND bh.id_asunto = @a AND bh.id_end = rq.id_end " &
            "WHERE rq.f_eliminar IS NULL AND IFNULL(rq.liberado, 0) = 0 AND bh.batch_no_ep IN (" & lista & ") AND NOT EXISTS (SELECT 1 FROM gstpr_wm_end_requeridos_r_i ri   WHERE ri.f_eliminar IS NULL AND ri.id_end_requerido = rq.id_end_requerido AND ri.id_end_informe IS NOT NULL)",
            Sub(cmd)
                AddParamCatalogManager(cmd, "@a", idAsunto)
                ' Each placeholder is bound from bnsLista at the same index used when the IN list
                ' was built. Both loops walk the same list, so the names stay aligned.
                For idx As Integer = 0 To bnsLista.Count - 1
                    cmd.Parameters.AddWithValue("@bn" & idx.ToString(Globalization.CultureInfo.InvariantCulture), bnsLista(idx))
                Next
            End Sub, 0)
        If dtAsu Is Nothing OrElse dtAsu.Rows.Count = 0 Then Return False
        Dim idsExt As New List(Of Integer)()
        For Each row As DataRow In dtAsu.Rows
            If row.IsNull("id_union") Then Continue For
            Dim idU As Integer = Convert.ToInt32(row("id_union"), Globalization.CultureInfo.InvariantCulture)
            ' Unions already in the table and non-positive ids are skipped, so only the missing
            ' unions are loaded.
            If idU > 0 AndAlso Not idsPresentes.Contains(idU) Then idsExt.Add(idU)
        Next
        idsExt = idsExt.Distinct().ToList()
        If idsExt.Count = 0 Then Return False
        ' Loads the full detail only for the missing unions, using the same filter as the caller.
        Dim dtExtra As DataTable = CargarDetalleMarcajeLong(idAsunto, f, 0, Nothing, idsExt)
        If dtExtra Is Nothing OrElse dtExtra.Rows.Count = 0 Then Return False
        ' Deduplicates by union/END pair, not by union alone, because one union can hold rows for
        ' several ENDs.
        Dim clavesPresentes As New HashSet(Of String)(StringComparer.Ordinal)
        For Each row As DataRow In dtLong.Rows
            If Not row.IsNull("id_union") AndAlso Not row.IsNull("id_end") Then clavesPresentes.Add(ClaveUnionEnd(Convert.ToInt32(row("id_union"), Globalization.CultureInfo.InvariantCulture), Convert.ToInt32(row("id_end"), Globalization.CultureInfo.InvariantCulture)))
        Next
        Dim huboNuevos As Boolean = False
        For Each rowEx As DataRow In dtExtra.Rows
            If rowEx.IsNull("id_union") OrElse rowEx.IsNull("id_end") Then Continue For
            Dim cl As String = ClaveUnionEnd(Convert.ToInt32(rowEx("id_union"), Globalization.CultureInfo.InvariantCulture), Convert.ToInt32(rowEx("id_end"), Globalization.CultureInfo.InvariantCulture))
            If clavesPresentes.Contains(cl) Then Continue For
            ' ImportRow copies the row into dtLong's schema. Adding the key right after keeps
            ' duplicate pairs inside dtExtra from being imported twice.
            dtLong.ImportRow(rowEx)
            clavesPresentes.Add(cl)
            huboNuevos = True
        Next
        Return huboNuevos
    End Function

End Module
