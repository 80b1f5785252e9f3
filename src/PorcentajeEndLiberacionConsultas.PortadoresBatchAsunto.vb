' Builds and uses lookups of which union acts as the carrier ("portador") for each batch and END
' within an asunto. ConsultarMapaPortadoresBatchAsunto reads one row per batch/union/requirement
' and keeps one winner per "batch|END" key, ranked by PrioridadPortadorBatchAsunto.
' TryObtenerPortadorBatchAsunto and AlinearPortadorConBatchAsunto read the map that
' ObtenerMapaPortadoresBatchAsunto returns. EnriquecerMapaPortadorActivoDesdeBd fills the
' sampling-group map in ctx in a fixed precedence order. ResolverPortadorGrupoMuestreo then reads
' that map to choose the carrier row for a group, with row-based fallbacks when the map gives
' none.
Imports MySqlConnector
Imports System
Imports System.Data

Partial Public Module PorcentajeEndLiberacionConsultas
    ''' <summary>
    ''' Returns a case-insensitive map keyed "batch|SafeCodEndCol(cod_end)", plus "batch|UTRX" for
    ''' complementary END codes. The map is empty when idAsunto &lt;= 0, when every supplied batch
    ''' is blank, or when the query returns Nothing.
    ''' </summary>
    Private Function ConsultarMapaPortadoresBatchAsunto(idAsunto As Integer, batches As HashSet(Of String)) As Dictionary(Of String, PortadorBatchAsuntoInfo)
        Dim map As New Dictionary(Of String, PortadorBatchAsuntoInfo)(StringComparer.OrdinalIgnoreCase)
        If idAsunto <= 0 Then Return map

        ' An empty filter, used when batches is Nothing or empty, reads every batch of the asunto.
        Dim filtroBn As String = ""
        If batches IsNot Nothing AndAlso batches.Count > 0 Then
            Dim listBn As List(Of String) =
                batches.Where(Function(b) Not String.IsNullOrWhiteSpace(b)).
                    Select(Function(b) SqlLit(b.Trim())).
                    Distinct(StringComparer.OrdinalIgnoreCase).
                    ToList()
            ' When every supplied batch is blank this returns an empty map instead of dropping the
            ' filter, which would load all batches.
            If listBn.Count = 0 Then Return map
            ' The comparison is against TRIM(bh.batch_no_ep), so trimmed input still matches
            ' stored values that have surrounding spaces.
            filtroBn = " AND TRIM(bh.batch_no_ep) IN (" & String.Join(",", listBn) & ")"
        End If

        ' cod_remesa and cod_informe take the newest non-deleted link by highest
        ' id_end_requerido_r_i. informe_rechazado is 1 when any non-deleted sector tied to a link
        ' has resultado other than 1. ok_sin_informe is 1 when v_b_ok has a year above 1. The
        ' batch must belong to the same asunto as the isometric and share the requirement's
        ' id_end.
        Dim dt As DataTable = EjecutarConsulta(
            "SELECT DISTINCT TRIM(bh.batch_no_ep) AS batch_no_ep, rq.id_union, en.cod_end, TRIM(u.cod_union) AS cod_union, TRIM(i.cod_isometrico) AS cod_isometrico, IFNULL(rq.liberado, 0) AS liberado, CASE WHEN rq.v_b_ok IS NOT NULL AND YEAR(IFNULL(rq.v_b_ok, '1900-01-01')) > 1 THEN 1 ELSE 0 END AS ok_sin_informe, (SELECT rem.cod_end_remesa FROM gstpr_wm_end_requeridos_r_i ri_r   INNER JOIN gstpr_wm_end_remesas rem ON rem.id_end_remesa = ri_r.id_end_remesa AND rem.f_eliminar IS NULL   WHERE ri_r.f_eliminar IS NULL AND ri_r.id_end_requerido = rq.id_end_requerido AND ri_r.id_end_remesa IS NOT NULL   ORDER BY ri_r.id_end_requerido_r_i DESC LIMIT 1) AS cod_remesa, (SELECT inf.cod_end_informe FROM gstpr_wm_end_requeridos_r_i ri_i   INNER JOIN gstpr_wm_end_informes inf ON inf.id_end_informe = ri_i.id_end_informe AND inf.f_eliminar IS NULL   WHERE ri_i.f_eliminar IS NULL AND ri_i.id_end_requerido = rq.id_end_requerido AND ri_i.id_end_informe IS NOT NULL   ORDER BY ri_i.id_end_requerido_r_i DESC LIMIT 1) AS cod_informe, CASE WHEN EXISTS (SELECT 1 FROM gstpr_wm_end_sectores sc_e   WHERE sc_e.id_end_requerido = rq.id_end_requerido AND sc_e.f_eliminar IS NULL   AND sc_e.id_end_requerido_r_i IS NOT NULL AND sc_e.resultado <> 1) THEN 1 ELSE 0 END AS informe_rechazado FROM gstpr_wm_end_requeridos rq INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0 INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = @a INNER JOIN gstpr_wm_end en ON en.id_end = rq.id_end AND en.f_eliminar IS NULL INNER JOIN DodoM_porcentaje_end_batch_union bu ON bu.id_union = u.id_union INNER JOIN DodoM_porcentaje_end_batch bh ON bh.id_batch = bu.id_batch AND bh.f_eliminar IS NULL   AND bh.id_asunto = @a AND bh.id_end = rq.id_end WHERE rq.f_eliminar IS NULL AND bh.batch_no_ep IS NOT NULL AND TRIM(bh.batch_no_ep) <> ''" &
            filtroBn,
            Sub(c)
                ' @a is referenced twice, once for the isometric and once for the batch, and both
                ' bind to this single parameter.
                c.Parameters.AddWithValue("@a", idAsunto)
            End Sub, 0)

        If dt Is Nothing Then Return map

        For Each row As DataRow In dt.Rows
            If row.IsNull("batch_no_ep") OrElse row.IsNull("id_union") Then Continue For
            Dim bn As String = Convert.ToString(row("batch_no_ep"), Globalization.CultureInfo.InvariantCulture).Trim()
            Dim codEnd As String = If(row.IsNull("cod_end"), "", Convert.ToString(row("cod_end"), Globalization.CultureInfo.InvariantCulture).Trim())
            ' The map key needs both the batch and the END code, so rows missing either are
            ' dropped.
            If bn = "" OrElse codEnd = "" Then Continue For

            Dim info As New PortadorBatchAsuntoInfo With {
                .IdUnion = Convert.ToInt32(row("id_union"), Globalization.CultureInfo.InvariantCulture),
                .CodUnion = If(row.IsNull("cod_union"), "", Convert.ToString(row("cod_union"), Globalization.CultureInfo.InvariantCulture).Trim()),
                .CodIsometrico = If(row.IsNull("cod_isometrico"), "", Convert.ToString(row("cod_isometrico"), Globalization.CultureInfo.InvariantCulture).Trim()),
                .CodEnd = codEnd,
                .CodRemesa = If(row.IsNull("cod_remesa"), "", Convert.ToString(row("cod_remesa"), Globalization.CultureInfo.InvariantCulture).Trim()),
                .CodInforme = If(row.IsNull("cod_informe"), "", Convert.ToString(row("cod_informe"), Globalization.CultureInfo.InvariantCulture).Trim()),
                .InformeRechazado = Convert.ToInt32(row("informe_rechazado"), Globalization.CultureInfo.InvariantCulture) = 1,
                .Liberado = Convert.ToInt32(row("liberado"), Globalization.CultureInfo.InvariantCulture) = 1,
                .OkSinInforme = Convert.ToInt32(row("ok_sin_informe"), Globalization.CultureInfo.InvariantCulture) = 1
            }
            ' These flags are derived from non-empty codes and feed PrioridadPortadorBatchAsunto.
            info.TieneRemesa = info.CodRemesa <> ""
            info.TieneInforme = info.CodInforme <> ""

            ' Example: batch "B7", with SafeCodEndCol returning "Rx", is stored under "B7|Rx".
            ' Ties and conflicts between unions are settled by RegistrarPortadorBatchAsuntoEnMapa.
            RegistrarPortadorBatchAsuntoEnMapa(map, bn & "|" & SafeCodEndCol(codEnd), info)
            ' Complementary END codes are also registered under a shared "UTRX" key, which
            ' TryObtenerPortadorBatchAsunto uses as a fallback.
            If EsEndUtRxComplementario(codEnd) Then
                RegistrarPortadorBatchAsuntoEnMapa(map, bn & "|UTRX", info)
            End If
        Next

        Return map
    End Function

    ''' <summary>
    ''' Keeps one winner per key: the higher priority wins, and on a tie the lower positive IdUnion
    ''' stays. On a tie where either id is &lt;= 0, the existing entry is kept. Example: existing
    ''' entry priority 4, id 20, and new entry priority 4, id 12, gives 20 &lt;= 12 = False, so id
    ''' 12 replaces it. A new entry at priority 5 replaces one at 4 whatever the ids.
    ''' </summary>
    Private Sub RegistrarPortadorBatchAsuntoEnMapa(map As Dictionary(Of String, PortadorBatchAsuntoInfo), clave As String, info As PortadorBatchAsuntoInfo)
        If map Is Nothing OrElse clave = "" OrElse info Is Nothing Then Return
        Dim actual As PortadorBatchAsuntoInfo = Nothing
        If map.TryGetValue(clave, actual) AndAlso actual IsNot Nothing Then
            Dim priActual As Integer = PrioridadPortadorBatchAsunto(actual)
            Dim priNueva As Integer = PrioridadPortadorBatchAsunto(info)
            If priActual > priNueva OrElse (priActual = priNueva AndAlso (actual.IdUnion <= 0 OrElse info.IdUnion <= 0 OrElse actual.IdUnion <= info.IdUnion)) Then Return
        End If
        map(clave) = info
    End Sub

    ''' <summary>
    ''' Ranking from lowest to highest: Nothing -1, rejected report 1, plain 2, ok without report 3,
    ''' remesa 4, released or with report 5. The rejection check comes first, so a rejected report
    ''' that is also Liberado still ranks 1.
    ''' </summary>
    Private Function PrioridadPortadorBatchAsunto(info As PortadorBatchAsuntoInfo) As Integer
        If info Is Nothing Then Return -1
        If info.InformeRechazado Then Return 1
        If info.Liberado Then Return 5
        If info.TieneInforme Then Return 5
        If info.TieneRemesa Then Return 4
        If info.OkSinInforme Then Return 3
        Return 2
    End Function

    ''' <summary>
    ''' The ByRef outputs change only when a union with a positive id is found. Code and END are
    ''' replaced only when the found values are non-blank, so otherwise the caller's values survive.
    ''' </summary>
    Private Sub AlinearPortadorConBatchAsunto(ctx As ContextoMuestreoMarcaje, batchNo As String, ByRef portadorId As Integer, ByRef portadorCod As String, ByRef portadorEnd As String)
        Dim bn As String = If(batchNo, "").Trim()
        If ctx.IdAsunto <= 0 OrElse bn = "" Then Return
        Dim pref As String = SafeCodEndCol(If(portadorEnd, ""))
        ' A blank END prefix falls back to the "Rx" key.
        If pref = "" Then pref = "Rx"
        Dim info As PortadorBatchAsuntoInfo = TryObtenerPortadorBatchAsunto(ctx.IdAsunto, bn, pref)
        If info Is Nothing OrElse info.IdUnion <= 0 Then Return
        portadorId = info.IdUnion
        If Not String.IsNullOrWhiteSpace(info.CodUnion) Then portadorCod = info.CodUnion.Trim()
        If Not String.IsNullOrWhiteSpace(info.CodEnd) Then portadorEnd = info.CodEnd.Trim()
    End Sub

    ''' <summary>
    ''' Tries the exact key "bn|p" first, then "bn|UTRX" when p is complementary. p is only trimmed
    ''' here, not passed through SafeCodEndCol, so it must already be in the form used when the keys
    ''' were built; AlinearPortadorConBatchAsunto passes it that way.
    ''' </summary>
    Public Function TryObtenerPortadorBatchAsunto(idAsunto As Integer, batchNo As String, pref As String) As PortadorBatchAsuntoInfo
        Dim bn As String = (If(batchNo, "")).Trim()
        Dim p As String = (If(pref, "")).Trim()
        If idAsunto <= 0 OrElse bn = "" OrElse p = "" Then Return Nothing
        Dim map As Dictionary(Of String, PortadorBatchAsuntoInfo) = ObtenerMapaPortadoresBatchAsunto(idAsunto)
        If map Is Nothing OrElse map.Count = 0 Then Return Nothing
        Dim info As PortadorBatchAsuntoInfo = Nothing
        If map.TryGetValue(bn & "|" & p, info) Then Return info
        If EsEndUtRxComplementario(p) AndAlso map.TryGetValue(bn & "|UTRX", info) Then Return info
        Return Nothing
    End Function

    ''' <summary>
    ''' Collects the batches of participating rows, using batch_no_ep or else the UT/RX resolution.
    ''' It then fetches their carriers once, splits them into pending-with-remesa,
    ''' pending-without-remesa and released tables, and registers each table into map.
    ''' </summary>
    Private Sub EnriquecerMapaPortadorActivoDesdeBd(idAsunto As Integer, dt As DataTable, ctx As ContextoMuestreoMarcaje, map As Dictionary(Of String, PortadorGrupoMuestreoInfo))
        If dt Is Nothing OrElse map Is Nothing OrElse idAsunto <= 0 Then Return

        Dim batches As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each row As DataRow In dt.Rows
            If Not ParticipaMuestreoBatchRow(row, ctx) Then Continue For
            Dim bn As String = ""
            If row.Table.Columns.Contains("batch_no_ep") AndAlso Not row.IsNull("batch_no_ep") Then
                bn = Convert.ToString(row("batch_no_ep"), Globalization.CultureInfo.InvariantCulture).Trim()
            End If
            If bn = "" Then bn = ResolverBatchGrupoUtRx(row, ctx)
            If bn <> "" Then batches.Add(bn)
        Next
        ' With no batches, no carrier query is issued.
        If batches.Count = 0 Then Return

        Dim mapaPct As Dictionary(Of String, Decimal) = ConstruirMapaPctMuestreoBatchEndEnDt(dt, ctx)
        Dim portadores As List(Of PortadorBdMuestreoRow) = ObtenerPortadoresBdMuestreoParaBatches(idAsunto, batches)
        If portadores.Count = 0 Then Return

        Dim dtPendConRemesa As DataTable = Nothing
        Dim dtPendSinRemesa As DataTable = Nothing
        Dim dtLiberadas As DataTable = Nothing
        For Each pr As PortadorBdMuestreoRow In portadores
            ' The HashSet uses an OrdinalIgnoreCase comparer, so batch names match regardless of
            ' case.
            If Not batches.Contains(pr.BatchNoEp) Then Continue For
            ' A carrier counted as pending is never also treated as released. Rows that are
            ' neither pending nor released are ignored.
            If pr.EsPendiente Then
                If pr.TieneRemesa Then
                    If dtPendConRemesa Is Nothing Then dtPendConRemesa = CrearTablaPortadorBdMuestreo()
                    AgregarFilaPortadorBdMuestreo(dtPendConRemesa, pr)
                Else
                    If dtPendSinRemesa Is Nothing Then dtPendSinRemesa = CrearTablaPortadorBdMuestreo()
                    AgregarFilaPortadorBdMuestreo(dtPendSinRemesa, pr)
                End If
            ElseIf pr.EsLiberada Then
                If dtLiberadas Is Nothing Then dtLiberadas = CrearTablaPortadorBdMuestreo()
                AgregarFilaPortadorBdMuestreo(dtLiberadas, pr)
            End If
        Next

        ' The order matters. Pending carriers with a remesa overwrite existing keys
        ' (soloSiClaveLibre False). Pending carriers without one only fill free keys. Released
        ' carriers overwrite, but only in batches present in BatchConjuntoEnsayado. So a pending
        ' carrier without remesa never displaces one with a remesa.
        If dtPendConRemesa IsNot Nothing AndAlso dtPendConRemesa.Rows.Count > 0 Then
            RegistrarPortadorGrupoMuestreoDesdeConsulta(dt, ctx, map, dtPendConRemesa, False, False, Nothing, mapaPct)
        End If
        If dtPendSinRemesa IsNot Nothing AndAlso dtPendSinRemesa.Rows.Count > 0 Then
            RegistrarPortadorGrupoMuestreoDesdeConsulta(dt, ctx, map, dtPendSinRemesa, True, False, Nothing, mapaPct)
        End If
        If dtLiberadas IsNot Nothing AndAlso dtLiberadas.Rows.Count > 0 Then
            RegistrarPortadorGrupoMuestreoDesdeConsulta(dt, ctx, map, dtLiberadas, False, True, ctx, mapaPct)
        End If
    End Sub

    ''' <summary>
    ''' The column names and types must match those read by
    ''' RegistrarPortadorGrupoMuestreoDesdeConsulta.
    ''' </summary>
    Private Function CrearTablaPortadorBdMuestreo() As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("batch_no_ep", GetType(String))
        dt.Columns.Add("id_union", GetType(Integer))
        dt.Columns.Add("id_end", GetType(Integer))
        dt.Columns.Add("cod_end", GetType(String))
        dt.Columns.Add("cod_union", GetType(String))
        Return dt
    End Function

    Private Sub AgregarFilaPortadorBdMuestreo(dt As DataTable, pr As PortadorBdMuestreoRow)
        ' The values are added by position, so their order must follow the column order in
        ' CrearTablaPortadorBdMuestreo.
        dt.Rows.Add(pr.BatchNoEp, pr.IdUnion, pr.IdEnd, pr.CodEnd, pr.CodUnion)
    End Sub

    ''' <summary>
    ''' Copies info onto every alias key that ConsolidacionBatchRx lists for this batch. The prefix
    ''' includes the pipe, so batch "B7" matches "B7|Rx" but not "B70|Rx".
    ''' </summary>
    Private Sub RegistrarPortadorAliasConsolidacionBatch(bn As String, info As PortadorGrupoMuestreoInfo, ctx As ContextoMuestreoMarcaje, map As Dictionary(Of String, PortadorGrupoMuestreoInfo), Optional soloSiClaveLibre As Boolean = False)
        Dim batch As String = If(bn, "").Trim()
        If batch = "" OrElse map Is Nothing OrElse ctx.ConsolidacionBatchRx Is Nothing OrElse ctx.ConsolidacionBatchRx.Count = 0 Then Return
        Dim prefijo As String = batch & "|"
        For Each kv As KeyValuePair(Of String, String) In ctx.ConsolidacionBatchRx
            If Not kv.Key.StartsWith(prefijo, StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim clave As String = If(kv.Value, "").Trim()
            If clave = "" Then Continue For
            ' With soloSiClaveLibre set, only keys not yet in map are written.
            If Not soloSiClaveLibre OrElse Not map.ContainsKey(clave) Then
                map(clave) = info
            End If
        Next
    End Sub

    ''' <summary>
    ''' For each carrier row, registers the info under "B|idEnd|pct|batch", the global batch/END
    ''' key, the consolidation aliases and the visible group keys. Complementary END codes also get
    ''' "B|UT_RX|pct|batch".
    ''' </summary>
    Private Sub RegistrarPortadorGrupoMuestreoDesdeConsulta(dt As DataTable, ctx As ContextoMuestreoMarcaje, map As Dictionary(Of String, PortadorGrupoMuestreoInfo), dtPort As DataTable, Optional soloSiClaveLibre As Boolean = True, Optional soloSiConjuntoEnsayado As Boolean = False, Optional ctxConjunto As ContextoMuestreoMarcaje? = Nothing, Optional mapaPct As Dictionary(Of String, Decimal) = Nothing)
        If dtPort Is Nothing OrElse map Is Nothing Then Return

        For Each row As DataRow In dtPort.Rows
            If row.IsNull("batch_no_ep") OrElse row.IsNull("id_end") OrElse row.IsNull("id_union") Then Continue For
            Dim codUnion As String = Convert.ToString(row("cod_union"), Globalization.CultureInfo.InvariantCulture).Trim()
            If codUnion = "" Then Continue For

            Dim idUnion As Integer = Convert.ToInt32(row("id_union"), Globalization.CultureInfo.InvariantCulture)
            Dim codEnd As String = Convert.ToString(row("cod_end"), Globalization.CultureInfo.InvariantCulture).Trim()
            Dim idEnd As Integer = Convert.ToInt32(row("id_end"), Globalization.CultureInfo.InvariantCulture)
            Dim bn As String = Convert.ToString(row("batch_no_ep"), Globalization.CultureInfo.InvariantCulture).Trim()

            If soloSiConjuntoEnsayado Then
                ' A nullable ctxConjunto with no value falls back to ctx when checking whether the
                ' batch's set has been tested.
                Dim ctxC As ContextoMuestreoMarcaje = If(ctxConjunto.HasValue, ctxConjunto.Value, ctx)
                If ctxC.BatchConjuntoEnsayado Is Nothing OrElse Not ctxC.BatchConjuntoEnsayado.ContainsKey(bn) Then Continue For
            End If

            Dim pct As Decimal = ResolverPctMuestreoBatchEndEnDt(dt, bn, idEnd, codEnd, ctx, mapaPct)
            ' Only percentages strictly between 0 and 100 form a key; a batch/END at 0 or 100
            ' registers nothing.
            If pct <= 0D OrElse pct >= 100D Then Continue For

            ' Example: idEnd 3, pct 10, batch "B7" gives "B|3|10|B7". Decimal keeps its scale when
            ' formatted, so 10.50 gives "10.50"; readers must build the percentage text the same
            ' way.
            Dim clave As String = "B|" & idEnd.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & pct.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & bn
            ' This skips building an info object when the main key is already taken. The later
            ' registrations apply soloSiClaveLibre again per key.
            If soloSiClaveLibre AndAlso map.ContainsKey(clave) Then Continue For

            Dim info As New PortadorGrupoMuestreoInfo()
            info.IdUnion = idUnion
            info.CodUnion = codUnion
            info.CodEnd = codEnd
            RegistrarPortadorEnMapaClave(map, clave, info, soloSiClaveLibre)
            RegistrarPortadorEnMapaClave(map, ClavePortadorGlobalBatchEnd(bn, idEnd), info, soloSiClaveLibre)
            RegistrarPortadorAliasConsolidacionBatch(bn, info, ctx, map, soloSiClaveLibre)
            ReplicarPortadorEnClavesGrupoVisibles(dt, ctx, bn, idEnd, info, map, soloSiClaveLibre)
            If EsEndUtRxComplementario(codEnd) Then
                Dim claveUtRx As String = "B|UT_RX|" & pct.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & bn
                RegistrarPortadorEnMapaClave(map, claveUtRx, info, soloSiClaveLibre)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Resets every output, then looks up claveGrupo in PortadorPorClaveGrupo. If that misses, it
    ''' tries the global batch/END key taken from the first row of lista. A map hit is then matched
    ''' to a row by id, or by code when the entry has no id. Otherwise it falls back to a row with a
    ''' pending test mark, then SeleccionarFilaPortadorMuestreo.
    ''' </summary>
    Private Sub ResolverPortadorGrupoMuestreo(lista As List(Of DataRow), cumplidos As IList(Of DataRow), pendSlots As IList(Of DataRow), ctx As ContextoMuestreoMarcaje, claveGrupo As String, ByRef portadorFila As DataRow, ByRef portadorCod As String, ByRef portadorEnd As String, Optional ByRef portadorCodCampo As String = Nothing, Optional ByRef portadorIdCampo As Integer = 0)
        portadorFila = Nothing
        portadorCod = ""
        portadorEnd = ""
        portadorIdCampo = 0
        ' When the caller omits portadorCodCampo it stays Nothing, and every later write to it is
        ' skipped.
        If portadorCodCampo IsNot Nothing Then portadorCodCampo = ""

        If ctx.PortadorPorClaveGrupo IsNot Nothing Then
            Dim info As PortadorGrupoMuestreoInfo = Nothing
            Dim encontrado As Boolean = False

            ' An entry counts as found only if it carries a positive id or a non-empty code.
            If claveGrupo <> "" AndAlso ctx.PortadorPorClaveGrupo.TryGetValue(claveGrupo, info) AndAlso (info.IdUnion > 0 OrElse info.CodUnion <> "") Then
                encontrado = True
            ElseIf lista IsNot Nothing AndAlso lista.Count > 0 Then
                ' Only the first row is used to derive the batch and END for the global key.
                Dim fila0 As DataRow = lista(0)
                If Not fila0.IsNull("id_end") Then
                    Dim idEnd As Integer = Convert.ToInt32(fila0("id_end"), Globalization.CultureInfo.InvariantCulture)
                    Dim bn As String = ""
                    If fila0.Table.Columns.Contains("batch_no_ep") AndAlso Not fila0.IsNull("batch_no_ep") Then
                        bn = Convert.ToString(fila0("batch_no_ep"), Globalization.CultureInfo.InvariantCulture).Trim()
                    End If
                    If bn = "" Then bn = ResolverBatchGrupoUtRx(fila0, ctx)
                    If bn <> "" AndAlso idEnd > 0 Then
                        Dim claveGlobal As String = ClavePortadorGlobalBatchEnd(bn, idEnd)
                        If claveGlobal <> "" AndAlso ctx.PortadorPorClaveGrupo.TryGetValue(claveGlobal, info) AndAlso (info.IdUnion > 0 OrElse info.CodUnion <> "") Then
                            encontrado = True
                        End If
                    End If
                End If
            End If

            If encontrado Then
                portadorCod = info.CodUnion.Trim()
                portadorEnd = If(info.CodEnd, "").Trim()
                If info.IdUnion > 0 Then portadorIdCampo = info.IdUnion
                If lista IsNot Nothing Then
                    For Each fila As DataRow In lista
                        ' On an id match, the code and END are re-read from the row instead of
                        ' taken from the map entry.
                        If info.IdUnion > 0 AndAlso Not fila.IsNull("id_union") AndAlso Convert.ToInt32(fila("id_union"), Globalization.CultureInfo.InvariantCulture) = info.IdUnion Then
                            portadorFila = fila
                            portadorCod = CodUnionFilaMarcaje(fila)
                            portadorEnd = CodEndFilaMarcaje(fila)
                            Exit For
                        End If
                    Next
                    ' Matching by code is tried only when the map entry has no positive id.
                    If portadorFila Is Nothing AndAlso portadorCod <> "" AndAlso info.IdUnion <= 0 Then
                        For Each fila As DataRow In lista
                            If String.Equals(CodUnionFilaMarcaje(fila), portadorCod, StringComparison.OrdinalIgnoreCase) Then
                                portadorFila = fila
                                portadorEnd = CodEndFilaMarcaje(fila)
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
        End If

        If portadorCod = "" OrElse portadorFila Is Nothing Then
            ' If the map named a carrier that is not among the rows, the code is exposed only
            ' through portadorCodCampo. portadorFila stays Nothing, though portadorIdCampo may
            ' already hold the id.
            If portadorCod <> "" AndAlso portadorFila Is Nothing AndAlso lista IsNot Nothing AndAlso GrupoBatchConjuntoYaEnsayado(lista, ctx) Then
                If portadorCodCampo IsNot Nothing Then portadorCodCampo = portadorCod
            ElseIf portadorCod <> "" AndAlso portadorFila Is Nothing Then
                If portadorCodCampo IsNot Nothing Then portadorCodCampo = portadorCod
            Else
                ' This branch runs only when no carrier code was found, so a row with a pending
                ' test mark is preferred.
                If portadorFila Is Nothing AndAlso lista IsNot Nothing Then
                    For Each fila As DataRow In lista
                        If TieneMarcaEnsayoPendienteMarcaje(fila) Then
                            portadorFila = fila
                            portadorCod = CodUnionFilaMarcaje(fila)
                            portadorEnd = CodEndFilaMarcaje(fila)
                            Exit For
                        End If
                    Next
                End If
                If portadorFila Is Nothing Then
                    ' This is the last resort. It may still return Nothing, leaving every output
                    ' at its reset value.
                    portadorFila = SeleccionarFilaPortadorMuestreo(cumplidos, pendSlots, ctx)
                    If portadorFila IsNot Nothing Then
                        portadorCod = CodUnionFilaMarcaje(portadorFila)
                        portadorEnd = CodEndFilaMarcaje(portadorFila)
                    End If
                End If
            End If
        End If
    End Sub

End Module
