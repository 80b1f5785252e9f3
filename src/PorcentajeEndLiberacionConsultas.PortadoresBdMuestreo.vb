' Resolves sampling percentages per batch and END from a DataTable of percentage rows, and loads,
' per idAsunto, the carrier rows and carrier-per-batch maps for those batches. Percentages are
' looked up in a fixed order: first a precomputed map keyed "batch|id_end" or "batch|UT_RX" built
' by ConstruirMapaPctMuestreoBatchEndEnDt, then the rule in force, then a scan of the table's
' rows. Carrier data comes from one joined MySQL query and is kept in two module-level caches
' keyed by idAsunto, each guarded by its own lock. Widening a cache builds a copy and swaps it in,
' so lists and maps already returned keep their contents.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Spreadsheet
Imports MySqlConnector
Imports System.Globalization

Partial Public Module PorcentajeEndLiberacionConsultas

    ''' <summary>
    ''' Returns a percentage strictly between 0 and 100, or 0 when none is found; every candidate
    ''' outside that open range is skipped. Example: if mapaPct holds "B1|7" = 25, then bn "B1" with
    ''' idEnd 7 returns 25 at once. If it held 100 instead, the lookup would fall through to the
    ''' UT_RX key and then to the table.
    ''' </summary>
    Private Function ResolverPctMuestreoBatchEndEnDt(dt As DataTable,
                                                       bn As String,
                                                       idEnd As Integer,
                                                       codEnd As String,
                                                       ctx As ContextoMuestreoMarcaje,
                                                       Optional mapaPct As Dictionary(Of String, Decimal) = Nothing) As Decimal
        ' An empty batch cannot match any key or row, so it returns 0 straight away.
        If bn = "" Then : Return 0 : End If
        ' Jerarquía: 1) batch+id_end exacto; 2) UT_RX complementario; 3) regla vigente; 4) escaneo grupos.
        If mapaPct IsNot Nothing Then
            ' The key format must match the one ConstruirMapaPctMuestreoBatchEndEnDt writes: the
            ' batch, a pipe, and the id in invariant digits, e.g. "B1|7".
            Dim kEndExacto As String = bn & "|" & idEnd.ToString(CultureInfo.InvariantCulture)
            Dim pctExacto As Decimal = 0D
            If mapaPct.TryGetValue(kEndExacto, pctExacto) AndAlso pctExacto > 0D AndAlso pctExacto < 100D Then
                Return pctExacto
            End If
            ' Only ENDs that EsEndUtRxComplementario accepts may use the batch-wide UT_RX entry,
            ' which the map builder fills in its second pass.
            If EsEndUtRxComplementario(codEnd) Then
                Dim kUtRx As String = bn & "|UT_RX"
                If mapaPct.TryGetValue(kUtRx, pctExacto) AndAlso pctExacto > 0D AndAlso pctExacto < 100D Then
                    Return pctExacto
                End If
            End If
        End If
        ' A missing table still allows the map hits above; without it nothing more can be
        ' resolved.
        If dt Is Nothing Then : Return 0D : End If
        If EsEndRxSimple(codEnd) Then
            ' The rule in force is consulted only for simple RX ENDs; other codes go straight to
            ' the row scan.
            Dim pctReglaVigente As Decimal = ResolverPctReglaVigenteBatchEndEnDt(dt, bn, idEnd, 0D)
            If pctReglaVigente > 0D AndAlso pctReglaVigente < 100D Then
                Return pctReglaVigente
            End If
        End If
        ' Rows are scanned in table order, and the first usable one wins.
        For Each rowPct As DataRow In dt.Rows
            If rowPct.IsNull("porcentaje") OrElse rowPct.IsNull("id_end") Then : Continue For : End If
            Dim pct As Decimal = Convert.ToDecimal(rowPct("porcentaje"), CultureInfo.InvariantCulture)
            ' A row's own percentage must be in range even when its group percentage is what gets
            ' returned.
            If pct <= 0D OrElse pct >= 100D Then : Continue For : End If
            Dim bnRow As String = ""
            If rowPct.Table.Columns.Contains("batch_no_ep") AndAlso Not rowPct.IsNull("batch_no_ep") Then
                bnRow = Convert.ToString(rowPct("batch_no_ep"), CultureInfo.InvariantCulture).Trim()
            End If
            ' Rows without their own batch number borrow one from ResolverBatchGrupoUtRx, the same
            ' fallback the map builder uses, so both paths group rows alike.
            If bnRow = "" Then bnRow = ResolverBatchGrupoUtRx(rowPct, ctx)
            If Not String.Equals(bnRow, bn, StringComparison.Ordinal) Then : Continue For : End If
            Dim rowIdEnd As Integer = Convert.ToInt32(rowPct("id_end"), CultureInfo.InvariantCulture)
            ' For complementary UT_RX ENDs, the group percentage of any row in the batch is
            ' accepted before the id_end comparison, so it can come from a row of a different END.
            If EsEndUtRxComplementario(codEnd) Then
                Dim pctGrupo As Decimal = ResolverPctGrupoMuestreoRow(rowPct, ctx)
                If pctGrupo > 0D AndAlso pctGrupo < 100D Then Return pctGrupo
            End If
            If rowIdEnd = idEnd Then
                Return pct
            End If
        Next
        Return 0D
    End Function

    ''' <summary>
    ''' Builds the case-insensitive map that ResolverPctMuestreoBatchEndEnDt reads as mapaPct. Exact
    ''' "batch|id_end" entries come from the rule in force; "batch|UT_RX" entries come from group
    ''' percentages of complementary rows.
    ''' </summary>
    Private Function ConstruirMapaPctMuestreoBatchEndEnDt(dt As DataTable, ctx As ContextoMuestreoMarcaje) As Dictionary(Of String, Decimal)
        Dim mapa As New Dictionary(Of String, Decimal)(StringComparer.OrdinalIgnoreCase)
        If dt Is Nothing Then : Return mapa : End If

        ' Distinct keys are gathered first, so the rule in force is resolved once per batch and
        ' END however many rows share them.
        Dim claves As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each row As DataRow In dt.Rows
            If row.IsNull("id_end") Then : Continue For : End If
            Dim bn As String = ""
            If row.Table.Columns.Contains("batch_no_ep") AndAlso Not row.IsNull("batch_no_ep") Then
                bn = Convert.ToString(row("batch_no_ep"), CultureInfo.InvariantCulture).Trim()
            End If
            If bn = "" Then bn = ResolverBatchGrupoUtRx(row, ctx)
            If bn = "" Then : Continue For : End If
            Dim idEnd As Integer = Convert.ToInt32(row("id_end"), CultureInfo.InvariantCulture)
            claves.Add(bn & "|" & idEnd.ToString(CultureInfo.InvariantCulture))
        Next

        For Each clave As String In claves
            Dim partes() As String = clave.Split("|"c)
            If partes.Length < 2 Then : Continue For : End If
            Dim bn As String = partes(0)
            Dim idEnd As Integer = 0
            ' Keys whose id does not parse back as a positive integer are dropped.
            If Not Integer.TryParse(partes(1), Globalization.NumberStyles.Integer, CultureInfo.InvariantCulture, idEnd) OrElse idEnd <= 0 Then
                Continue For
            End If
            Dim pct As Decimal = ResolverPctReglaVigenteBatchEndEnDt(dt, bn, idEnd, 0D)
            ' Out-of-range results are left out of the map, so the resolver falls through to its
            ' later steps.
            If pct > 0D AndAlso pct < 100D Then
                mapa(clave) = pct
            End If
        Next

        ' Segunda pasada: resolver UT_RX complementario por grupo.
        For Each row As DataRow In dt.Rows
            ' Unlike the first pass, this pass also skips rows without a percentage.
            If row.IsNull("porcentaje") OrElse row.IsNull("id_end") Then : Continue For : End If
            Dim bn As String = ""
            If row.Table.Columns.Contains("batch_no_ep") AndAlso Not row.IsNull("batch_no_ep") Then
                bn = Convert.ToString(row("batch_no_ep"), CultureInfo.InvariantCulture).Trim()
            End If
            If bn = "" Then bn = ResolverBatchGrupoUtRx(row, ctx)
            If bn = "" Then : Continue For : End If
            Dim codEnd As String = If(row.IsNull("cod_end"), "", Convert.ToString(row("cod_end"), CultureInfo.InvariantCulture))
            If Not EsEndUtRxComplementario(codEnd) Then : Continue For : End If
            Dim pctGrupo As Decimal = ResolverPctGrupoMuestreoRow(row, ctx)
            If pctGrupo > 0D AndAlso pctGrupo < 100D Then
                Dim clave As String = bn & "|UT_RX"
                ' The first row with a valid group percentage fixes the UT_RX value for its batch;
                ' later rows do not overwrite it.
                If Not mapa.ContainsKey(clave) Then mapa(clave) = pctGrupo
            End If
        Next

        Return mapa
    End Function

    ''' <summary>
    ''' Returns the whole carrier list for idAsunto, querying without a batch filter on first use.
    ''' The lock is not held during the query, so two callers may both query, and the later
    ''' assignment replaces the earlier list.
    ''' </summary>
    Private Function CargarPortadoresBdMuestreoAsunto(idAsunto As Integer) As List(Of PortadorBdMuestreoRow)
        If idAsunto <= 0 Then : Return New List(Of PortadorBdMuestreoRow)() : End If
        SyncLock _cachePortadorBdLock
            Dim cached As List(Of PortadorBdMuestreoRow) = Nothing
            ' The cached list itself is returned, so every caller shares the same instance.
            If _cachePortadorBdAsunto.TryGetValue(idAsunto, cached) AndAlso cached IsNot Nothing Then : Return cached : End If
        End SyncLock
        Dim list As List(Of PortadorBdMuestreoRow) = ConsultarPortadoresBdMuestreo(idAsunto, Nothing)
        SyncLock _cachePortadorBdLock
            _cachePortadorBdAsunto(idAsunto) = list
        End SyncLock
        Return list
    End Function

    ''' <summary>
    ''' Returns the carrier rows for the requested batches, taking what the cache holds and querying
    ''' only for batches not found there.
    ''' </summary>
    Private Function ObtenerPortadoresBdMuestreoParaBatches(idAsunto As Integer, batches As HashSet(Of String)) As List(Of PortadorBdMuestreoRow)
        Dim out As New List(Of PortadorBdMuestreoRow)()
        If idAsunto <= 0 OrElse batches Is Nothing OrElse batches.Count = 0 Then : Return out : End If

        ' Holds the batches still to be loaded; each batch seen in the cached rows is removed.
        Dim pendientes As New HashSet(Of String)(batches, StringComparer.OrdinalIgnoreCase)
        SyncLock _cachePortadorBdLock
            Dim cached As List(Of PortadorBdMuestreoRow) = Nothing
            If _cachePortadorBdAsunto.TryGetValue(idAsunto, cached) AndAlso cached IsNot Nothing Then
                For Each row As PortadorBdMuestreoRow In cached
                    If batches.Contains(row.BatchNoEp) Then
                        out.Add(row)
                        pendientes.Remove(row.BatchNoEp)
                    End If
                Next
            End If
        End SyncLock

        ' When every batch came from the cache, no query runs.
        If pendientes.Count = 0 Then : Return out : End If

        ' Se cargan SOLO los batches pedidos (filtro SQL sobre bh.batch_no_ep): ligero aunque el asunto
        ' tenga muchos ENDs/uniones. Esto es clave para el rendimiento (la caché por asunto solo guarda
        ' lo cargado a demanda, no toda la tabla).
        Dim nuevos As List(Of PortadorBdMuestreoRow) = ConsultarPortadoresBdMuestreo(idAsunto, pendientes)
        ' An empty result is not cached, so those batches are queried again on the next call.
        If nuevos.Count > 0 Then
            out.AddRange(nuevos)
            SyncLock _cachePortadorBdLock
                Dim cached As List(Of PortadorBdMuestreoRow) = Nothing
                ' New rows are appended only when a list for idAsunto already exists; otherwise
                ' they are returned but not cached. Building a copy keeps previously returned
                ' lists unchanged.
                If _cachePortadorBdAsunto.TryGetValue(idAsunto, cached) AndAlso cached IsNot Nothing Then
                    Dim ampliada As New List(Of PortadorBdMuestreoRow)(cached)
                    ampliada.AddRange(nuevos)
                    _cachePortadorBdAsunto(idAsunto) = ampliada
                End If
            End SyncLock
        End If
        Return out
    End Function

    ''' <summary>
    ''' Runs one joined query for idAsunto, optionally restricted to a set of batches, and turns
    ''' each result row into a PortadorBdMuestreoRow with its state flags.
    ''' </summary>
    Private Function ConsultarPortadoresBdMuestreo(idAsunto As Integer, batches As HashSet(Of String)) As List(Of PortadorBdMuestreoRow)
        Dim out As New List(Of PortadorBdMuestreoRow)()
        If idAsunto <= 0 Then : Return out : End If

        ' Filtro SQL sobre bh.batch_no_ep cuando se acotan batches concretos (o null para cargar todo
        ' el asunto).
        Dim filtroBatch As String = ""
        If batches IsNot Nothing AndAlso batches.Count > 0 Then
            ' Blank batch names are dropped; the rest are trimmed and passed through SqlLit before
            ' being joined into the IN list. If none remain, the method returns an empty list
            ' rather than loading the whole idAsunto.
            Dim hexes As List(Of String) = batches.
                Where(Function(b) Not String.IsNullOrWhiteSpace(b)).
                Select(Function(b) SqlLit(b.Trim())).
                Distinct(StringComparer.OrdinalIgnoreCase).
                ToList()
            If hexes.Count = 0 Then : Return out : End If
            filtroBatch = " AND TRIM(bh.batch_no_ep) IN (" & String.Join(",", hexes) & ")"
        End If

        ' A requirement row appears only when its union is linked to a non-deleted batch of the
        ' same idAsunto and the same END, and batches with empty numbers are excluded.
        ' tiene_informe and tiene_remesa are 1 when a non-deleted link row has id_end_informe or
        ' id_end_remesa set.
        Dim tDbBatchBdAsunto As DataTable = EjecutarConsulta(
                      "SELECT bh.batch_no_ep, " &
                "rq.id_union, rq.id_end, en.cod_end, TRIM(u.cod_union) AS cod_union, " &
                "IFNULL(rq.liberado, 0) AS liberado, " &
                "IFNULL(bh.ensayo_realizado, 0) AS ensayo_realizado, " &
                "CASE WHEN EXISTS (SELECT 1 FROM gstpr_wm_end_requeridos_r_i ri   WHERE ri.f_eliminar IS NULL " &
                "AND ri.id_end_requerido = rq.id_end_requerido AND ri.id_end_informe IS NOT NULL) THEN 1 ELSE 0 END AS tiene_informe, " &
                "CASE WHEN EXISTS (SELECT 1 FROM gstpr_wm_end_requeridos_r_i ri_r   WHERE ri_r.f_eliminar IS NULL " &
                "AND ri_r.id_end_requerido = rq.id_end_requerido AND ri_r.id_end_remesa IS NOT NULL) THEN 1 ELSE 0 END AS tiene_remesa " &
                "FROM gstpr_wm_end_requeridos rq " &
                "INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL " &
                "INNER JOIN gstpr_wm_end en ON en.id_end = rq.id_end AND en.f_eliminar IS NULL " &
                "INNER JOIN DodoM_porcentaje_end_batch_union bu ON bu.id_union = u.id_union " &
                "INNER JOIN DodoM_porcentaje_end_batch bh ON bh.id_batch = bu.id_batch AND bh.f_eliminar IS NULL   " &
                "AND bh.id_asunto = @a AND bh.id_end = rq.id_end " &
                "WHERE rq.f_eliminar IS NULL AND bh.batch_no_ep IS NOT NULL AND TRIM(bh.batch_no_ep) <> ''" &
                filtroBatch,
                Sub(cmd As MySqlCommand)
                    cmd.Parameters.AddWithValue("@a", idAsunto)
                End Sub,
                0)
        If tDbBatchBdAsunto Is Nothing Then : Return out : End If

        For Each row As DataRow In tDbBatchBdAsunto.Rows
            If row.IsNull("batch_no_ep") OrElse row.IsNull("id_end") OrElse row.IsNull("id_union") Then
                Continue For
            End If

            Dim codUnion As String = Convert.ToString(row("cod_union"), CultureInfo.InvariantCulture).Trim()
            ' Rows with a blank union code are discarded.
            If codUnion = "" Then : Continue For : End If
            Dim liberado As Integer = If(row.IsNull("liberado"), 0, Convert.ToInt32(row("liberado"), CultureInfo.InvariantCulture))
            Dim ensayoRealizado As Integer = If(row.IsNull("ensayo_realizado"), 0, Convert.ToInt32(row("ensayo_realizado"), CultureInfo.InvariantCulture))
            Dim tieneInforme As Integer = If(row.IsNull("tiene_informe"), 0, Convert.ToInt32(row("tiene_informe"), CultureInfo.InvariantCulture))
            Dim tieneRemesa As Integer = If(row.IsNull("tiene_remesa"), 0, Convert.ToInt32(row("tiene_remesa"), CultureInfo.InvariantCulture))
            ' The two flags are not exclusive. liberado 0, no informe and ensayo_realizado 1 makes
            ' both esPendiente and esLiberada true; liberado 0 with an informe makes only
            ' esLiberada true.
            Dim esPendiente As Boolean = (liberado = 0 AndAlso tieneInforme = 0)
            Dim esLiberada As Boolean = (liberado = 1 OrElse ensayoRealizado = 1 OrElse tieneInforme = 1)

            out.Add(New PortadorBdMuestreoRow With {
                        .BatchNoEp = Convert.ToString(row("batch_no_ep"), CultureInfo.InvariantCulture).Trim(),
                        .IdUnion = Convert.ToInt32(row("id_union"), CultureInfo.InvariantCulture),
                        .IdEnd = Convert.ToInt32(row("id_end"), CultureInfo.InvariantCulture),
                        .CodEnd = Convert.ToString(row("cod_end"), CultureInfo.InvariantCulture).Trim(),
                        .CodUnion = codUnion,
                        .EsPendiente = esPendiente,
                        .EsLiberada = esLiberada,
                        .TieneRemesa = (tieneRemesa = 1)
                    })
        Next

        Return out
    End Function

    ''' <summary>
    ''' Public entry point for the carrier-per-batch map of idAsunto, loaded in full on first use
    ''' and then cached. It uses the same check, query and store steps as
    ''' CargarPortadoresBdMuestreoAsunto and returns the cached dictionary itself.
    ''' </summary>
    Public Function ObtenerMapaPortadoresBatchAsunto(idAsunto As Integer) As Dictionary(Of String, PortadorBatchAsuntoInfo)
        If idAsunto <= 0 Then
            Return New Dictionary(Of String, PortadorBatchAsuntoInfo)(StringComparer.OrdinalIgnoreCase)
        End If
        SyncLock _cachePortadorBatchAsuntoLock
            Dim cached As Dictionary(Of String, PortadorBatchAsuntoInfo) = Nothing
            If _cachePortadorBatchAsunto.TryGetValue(idAsunto, cached) AndAlso cached IsNot Nothing Then : Return cached : End If
        End SyncLock
        Dim map As Dictionary(Of String, PortadorBatchAsuntoInfo) = ConsultarMapaPortadoresBatchAsunto(idAsunto, Nothing)
        SyncLock _cachePortadorBatchAsuntoLock
            _cachePortadorBatchAsunto(idAsunto) = map
        End SyncLock
        Return map
    End Function

    ''' <summary>
    ''' Adds the given batches to a map that is already cached. When idAsunto has no cached map it
    ''' does nothing, leaving the full load to ObtenerMapaPortadoresBatchAsunto.
    ''' </summary>
    Private Sub FusionarMapaPortadoresBatchAsuntoBatches(idAsunto As Integer, batches As HashSet(Of String))
        If idAsunto <= 0 OrElse batches Is Nothing OrElse batches.Count = 0 Then : Return : End If
        ' Carga a demanda (filtrada) y fusiona sobre una copia del mapa cacheado: sin releer el asunto entero.
        Dim nuevos As Dictionary(Of String, PortadorBatchAsuntoInfo)
        SyncLock _cachePortadorBatchAsuntoLock
            Dim hay As Boolean = False
            Dim cached As Dictionary(Of String, PortadorBatchAsuntoInfo) = Nothing
            If _cachePortadorBatchAsunto.TryGetValue(idAsunto, cached) AndAlso cached IsNot Nothing Then : hay = True : End If
            If Not hay Then : Return : End If
        End SyncLock
        nuevos = ConsultarMapaPortadoresBatchAsunto(idAsunto, batches)
        If nuevos.Count = 0 Then : Return : End If
        SyncLock _cachePortadorBatchAsuntoLock
            Dim cached As Dictionary(Of String, PortadorBatchAsuntoInfo) = Nothing
            ' The entry is looked up again because the lock was released during the query; if it
            ' is gone, the new rows are dropped.
            If Not _cachePortadorBatchAsunto.TryGetValue(idAsunto, cached) OrElse cached Is Nothing Then : Return : End If
            ' The copy keeps the cached comparer, and each new entry goes through
            ' RegistrarPortadorBatchAsuntoEnMapa rather than a plain assignment.
            Dim ampliado As New Dictionary(Of String, PortadorBatchAsuntoInfo)(cached, cached.Comparer)
            For Each kv In nuevos
                RegistrarPortadorBatchAsuntoEnMapa(ampliado, kv.Key, kv.Value)
            Next
            _cachePortadorBatchAsunto(idAsunto) = ampliado
        End SyncLock
    End Sub

End Module
