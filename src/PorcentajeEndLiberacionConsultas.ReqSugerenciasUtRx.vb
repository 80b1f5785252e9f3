' Works out which marking detail rows are suggested and required, and fills union rows with UT/Rx
' technique data. CalcularReqYSugerenciasDetalleMarcaje first resets the per-row flags and
' tooltips. It then groups batch rows by key, suggests rows in each untested group through a
' cascade of predicates, and derives es_req last, because es_req reads the suggestion flag. The
' UT/Rx helpers build dictionaries keyed by id_union: a representative row, the auto and effective
' technique, TT flags and the Rx marking row, each taking the first qualifying row seen.
' EnriquecerUnionEndUtRx is the public entry point: it adds the columns its context needs, may
' load WDUMP groups, prepares the session's union rules and then calls AplicarUtRxUnionEndCore.
Partial Public Module PorcentajeEndLiberacionConsultas

    #Region "END Simplificado Consolidado · Sugeridas/Requeridas de base"
    ''' <summary>
    ''' The table must already hold batch_no_ep, posicion_en_batch, batch_id_soldador, batch_id_wps
    ''' and cod_end, because these are read with no Contains check and DataRow throws on an unknown
    ''' column name.
    ''' </summary>
    Private Sub CalcularReqYSugerenciasDetalleMarcaje(dt As DataTable, idAsunto As Integer)
        ' A null or empty table returns before any column is added, so the output columns are not
        ' guaranteed to exist afterwards.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Exit Sub

        ' Adding columns only when absent lets the method rerun on the same table, and the loop
        ' below overwrites any values left from an earlier run.
        If Not dt.Columns.Contains("sugerida") Then dt.Columns.Add("sugerida", GetType(Integer))
        If Not dt.Columns.Contains("es_req") Then dt.Columns.Add("es_req", GetType(Integer))
        If Not dt.Columns.Contains("batch_tooltip") Then dt.Columns.Add("batch_tooltip", GetType(String))

        ' Every row is reset to 0 so no stale suggestion or requirement survives a rerun. The
        ' tooltip is built only when both batch number and position are present; for example,
        ' position 3, welder 12 and a null WPS give "Pos. 3 · Sold. 12 · WPS ".
        For Each row As DataRow In dt.Rows
            row("sugerida") = 0
            row("es_req") = 0
            If Not row.IsNull("batch_no_ep") AndAlso Not row.IsNull("posicion_en_batch") Then
                Dim batchNo = Convert.ToString(row("batch_no_ep"), Globalization.CultureInfo.InvariantCulture).Trim()
                Dim pos = Convert.ToString(row("posicion_en_batch"), Globalization.CultureInfo.InvariantCulture)
                Dim batchSoldador = If(row.IsNull("batch_id_soldador"), "", Convert.ToString(row("batch_id_soldador"), Globalization.CultureInfo.InvariantCulture))
                Dim batchWps = If(row.IsNull("batch_id_wps"), "", Convert.ToString(row("batch_id_wps"), Globalization.CultureInfo.InvariantCulture))
                row("batch_tooltip") = "Pos. " & pos & " · Sold. " & batchSoldador & " · WPS " & batchWps
            Else
                row("batch_tooltip") = ""
            End If
        Next

        ' This one context feeds the participation test, the grouping key and the already-tested
        ' check, so all three judge rows against the same state.
        Dim ctxBatch = ConstruirContextoMuestreoMarcaje(dt, idAsunto, True)
        ' Keys compare case-insensitively, so "B1" and "b1" fall into the same group.
        Dim gruposBatch As New Dictionary(Of String, List(Of DataRow))(StringComparer.OrdinalIgnoreCase)
        For Each row As DataRow In dt.Rows
            If ParticipaMuestreoBatchRow(row, ctxBatch) Then
                Dim clave = ClaveBatchEpMuestreoRow(row, ctxBatch)
                ' Rows that participate but yield an empty key join no group and can only be
                ' picked up by MarcarSugeridasMuestreoSinBatch.
                If clave <> "" Then
                    Dim lst As List(Of DataRow) = Nothing
                    If Not gruposBatch.TryGetValue(clave, lst) Then
                        lst = New List(Of DataRow)()
                        gruposBatch(clave) = lst
                    End If
                    lst.Add(row)
                End If
            End If
        Next
        For Each kv In gruposBatch
            ' Sorting by position makes "first" mean the lowest-positioned row that matches each
            ' predicate.
            Dim grupoOrdenado = OrdenarListaBatchPorPosicion(kv.Value)
            ' A group judged as already tested gets no new suggestion at all.
            If Not GrupoBatchConjuntoYaEnsayado(grupoOrdenado, ctxBatch) Then
                ' AndAlso short-circuits on the Boolean results. The UT accessory rule runs only
                ' when the required+production rule returns False, and the TT and simple Rx/PM
                ' rules run only when both return False.
                If Not MarcarPrimeraSugeridaBatch(grupoOrdenado, Function(r) EsReqBaseDetalleMarcaje(r) AndAlso ProduccionCoincideBatch(r) AndAlso TieneSoldadoValido(r), "Sug: requerida+prod") AndAlso
                   Not MarcarPrimeraSugeridaBatch(grupoOrdenado,
                                                  Function(r) EsReqAccesorioUtRxMarcaje(
                                                      idAsunto,
                                                      r,
                                                      Convert.ToString(r("cod_end"), Globalization.CultureInfo.InvariantCulture)),
                                                  "Sug: UT automático") Then
                    ' TT is read from the first row in position order only, so the group's TT
                    ' status follows its lowest-positioned row.
                    Dim grupoTieneTT = grupoOrdenado.Count > 0 AndAlso EsUnionTratamientoTermico(grupoOrdenado(0))
                    ' Pairing needs at least one PWHT row that either has a marking id or has an
                    ' applicable END percentage.
                    Dim grupoTieneEndApareamiento = grupoOrdenado.Any(Function(r)
                                                                             If Not EsEndPwht(Convert.ToString(r("cod_end"), Globalization.CultureInfo.InvariantCulture)) Then Return False
                                                                             Return (r.Table.Columns.Contains("id_end_requerido") AndAlso Not r.IsNull("id_end_requerido")) OrElse FilaLongTienePorcentajeEndAplicable(r)
                                                                         End Function)
                    ' In both branches every call runs whatever the previous one returned, so one
                    ' group can take a suggestion from each technique predicate.
                    If grupoTieneTT AndAlso grupoTieneEndApareamiento Then
                        MarcarPrimeraSugeridaBatch(grupoOrdenado, Function(r) EsEndRxATT(Convert.ToString(r("cod_end"), Globalization.CultureInfo.InvariantCulture)) AndAlso TieneSoldadoValido(r), "Sug: TT → RxATT")
                        MarcarPrimeraSugeridaBatch(grupoOrdenado, Function(r) EsEndRxDTT(Convert.ToString(r("cod_end"), Globalization.CultureInfo.InvariantCulture)) AndAlso TieneSoldadoValido(r), "Sug: TT → RxDTT")
                        MarcarPrimeraSugeridaBatch(grupoOrdenado, Function(r) EsEndPmAtt(Convert.ToString(r("cod_end"), Globalization.CultureInfo.InvariantCulture)) AndAlso TieneSoldadoValido(r), "Sug: TT → PMAtt")
                        MarcarPrimeraSugeridaBatch(grupoOrdenado, Function(r) EsEndPmDtt(Convert.ToString(r("cod_end"), Globalization.CultureInfo.InvariantCulture)) AndAlso TieneSoldadoValido(r), "Sug: TT → PMDtt")
                    Else
                        MarcarPrimeraSugeridaBatch(grupoOrdenado, Function(r) EsEndRxSimple(Convert.ToString(r("cod_end"), Globalization.CultureInfo.InvariantCulture)) AndAlso TieneSoldadoValido(r), "Sug: Rx automático")
                        MarcarPrimeraSugeridaBatch(grupoOrdenado, Function(r) EsEndPmSimple(Convert.ToString(r("cod_end"), Globalization.CultureInfo.InvariantCulture)) AndAlso TieneSoldadoValido(r), "Sug: PM automático")
                    End If
                End If
            End If
        Next
        ' Rows outside batch groups are handled next, and this must happen before the es_req loop
        ' below because that loop reads sugerida.
        MarcarSugeridasMuestreoSinBatch(dt)

        ' A marking id makes a row required outright. Otherwise a row with an applicable
        ' percentage is required when it meets the detail rule or was suggested. A row with
        ' neither stays 0.
        For Each row As DataRow In dt.Rows
            Dim codActual = Convert.ToString(row("cod_end"), Globalization.CultureInfo.InvariantCulture)
            ' The column check is on the whole table, so a table without id_end_requerido never
            ' counts a row as marked.
            Dim tieneMarcajeRxEnUnionEnd = dt.Columns.Contains("id_end_requerido") AndAlso Not row.IsNull("id_end_requerido")
            Dim esReq = False
            If tieneMarcajeRxEnUnionEnd Then
                esReq = True
            ElseIf FilaLongTienePorcentajeEndAplicable(row) Then
                ' Example: a row with an applicable percentage that fails EsReqDetalleMarcaje but
                ' has sugerida = 1 still becomes required here, subject to the eligibility gate
                ' below.
                esReq = EsReqDetalleMarcaje(row, codActual) OrElse Convert.ToInt32(row("sugerida"), Globalization.CultureInfo.InvariantCulture) = 1
            End If
            ' UnionElegibleReqMarcaje gates every positive result, including rows marked through
            ' id_end_requerido.
            row("es_req") = If(esReq AndAlso UnionElegibleReqMarcaje(row), 1, 0)
        Next
    End Sub

    ''' <summary>
    ''' True only when the winning UT/Rx rule's accessory END equals codEnd, ignoring case. The
    ''' rule's code is trimmed but codEnd is not, and a null code is compared as "". Mode "CIEN"
    ''' makes the row required; any other mode falls back to the base requirement test.
    ''' </summary>
    Private Function EsReqAccesorioUtRxMarcaje(idAsunto As Integer, row As DataRow, codEnd As String) As Boolean
        If row Is Nothing Then Return False
        Dim regla = PorcentajeEndUtRxReglas.ResolverReglaUtRxGanadora(idAsunto, row)
        If regla Is Nothing Then Return False
        If Not String.Equals(If(regla.CodEndAccesorio, "").Trim(), codEnd, StringComparison.OrdinalIgnoreCase) Then Return False
        If If(regla.ModoPctAccesorio, "").Trim().ToUpperInvariant() = "CIEN" Then Return True
        Return EsReqBaseDetalleMarcaje(row)
    End Function
    #End Region

    ' =========================================================
    ' UT/Rx (End simplificado consolidado)
    ' =========================================================
    Private Function ConstruirRepPorUnionDesdeFilas(dt As DataTable) As Dictionary(Of Integer, DataRow)

        ' The first row read for each id_union becomes its representative; later rows for the same
        ' union and rows with a null id are ignored.
        Dim repPorUnion As New Dictionary(Of Integer, DataRow)
        If dt Is Nothing Then Return repPorUnion

        For Each r As DataRow In dt.Rows
            If r.IsNull("id_union") Then Continue For
            Dim idUnion As Integer = Convert.ToInt32(r("id_union"), Globalization.CultureInfo.InvariantCulture)
            If Not repPorUnion.ContainsKey(idUnion) Then repPorUnion(idUnion) = r
        Next

        Return repPorUnion

    End Function
    ''' <summary>
    ''' Builds one InfoUtRxUnion per representative row, holding the auto and effective technique,
    ''' TT flag, piece type and accessory END. Stored database techniques are used as a shortcut
    ''' where no accessory rule could change the result.
    ''' </summary>
    Private Function ConstruirInfoUtRxPorUnion(repPorUnion As Dictionary(Of Integer, DataRow),
                                               idAsunto As Integer,
                                               reglasActivas As List(Of PorcentajeEndUtRxReglas.ReglaUtRxAsunto),
                                               Optional progreso As Action(Of String) = Nothing) As Dictionary(Of Integer, InfoUtRxUnion)

        Dim info As New Dictionary(Of Integer, InfoUtRxUnion)
        If repPorUnion Is Nothing OrElse repPorUnion.Count = 0 Then Return info

        ' A single active rule with a non-blank accessory code turns the shortcut off for every
        ' union, since only full rule resolution fills endAccesorio.
        Dim hayReglasAccesorio As Boolean = False
        If reglasActivas IsNot Nothing Then
            For Each regla As PorcentajeEndUtRxReglas.ReglaUtRxAsunto In reglasActivas
                If regla IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(regla.CodEndAccesorio) Then
                    hayReglasAccesorio = True
                    Exit For
                End If
            Next
        End If

        Dim total As Integer = repPorUnion.Count
        Dim progresadas As Integer = 0

        For Each kv As KeyValuePair(Of Integer, DataRow) In repPorUnion
            progresadas += 1
            ' Progress is reported on the first union, every 5,000th and the last; for 12,000
            ' unions that is at 1, 5,000, 10,000 and 12,000.
            If progreso IsNot Nothing AndAlso (progresadas = 1 OrElse progresadas Mod 5000 = 0 OrElse progresadas = total) Then
                progreso("UT/Rx: indexando uniones " & progresadas.ToString("N0", Globalization.CultureInfo.CurrentCulture) &
                         "/" & total.ToString("N0", Globalization.CultureInfo.CurrentCulture) & "...")
            End If
            Dim r As DataRow = kv.Value
            If r Is Nothing Then Continue For
            Dim ctx As PorcentajeEndUtRxReglas.UnionUtRxEvalCtx = PorcentajeEndUtRxReglas.ConstruirUnionUtRxEvalCtx(r)
            Dim tecnicaAuto As String = PorcentajeEndTecnicaRx.NormalizarTecnica(LeerTextoColumnaFila(r, "tecnica_auto_bd"))
            Dim tecnicaEfectiva As String = PorcentajeEndTecnicaRx.NormalizarTecnica(LeerTextoColumnaFila(r, "tecnica_efectiva_bd"))
            Dim utRxAuto As String = ""
            Dim endAccesorio As String = ""
            ' Otherwise the rules decide, and the utRxAuto and endAccesorio values as they stand
            ' after the call are the ones stored in the info below.
            If tecnicaAuto <> "" AndAlso Not hayReglasAccesorio Then
                utRxAuto = tecnicaAuto
            Else
                PorcentajeEndUtRxReglas.ResolverUtRxUnionEnUnaPasada(reglasActivas, r, ctx, utRxAuto, endAccesorio)
            End If
            Dim utRxEfectivo As String
            ' The stored effective technique is trusted only when both stored techniques exist, no
            ' accessory rule is active and the override is missing, null or blank. Every other
            ' case derives the effective value from the auto value.
            If tecnicaAuto <> "" AndAlso tecnicaEfectiva <> "" AndAlso Not hayReglasAccesorio AndAlso
               (Not r.Table.Columns.Contains("end_ut_rx_override") OrElse r.IsNull("end_ut_rx_override") OrElse
                Convert.ToString(r("end_ut_rx_override"), Globalization.CultureInfo.InvariantCulture).Trim() = "") Then
                utRxEfectivo = NormalizarUtRxEfectivoTipoUnion(r, tecnicaEfectiva)
            Else
                utRxEfectivo = ResolverEndUtRxEfectivoDesdeAuto(r, utRxAuto)
            End If
            Dim q As New InfoUtRxUnion With {
                .Auto = utRxAuto,
                .Eff = utRxEfectivo,
                .IsTT = ctx.IsTT,
                .TipoPieza = ctx.TipoPieza,
                .EndAccesorio = endAccesorio
            }
            ' Keyed by id_union, matching the representative dictionary it was built from.
            info(kv.Key) = q
        Next

        Return info

    End Function
    ''' <summary>
    ''' SW union types return "Rx" before any override is read. Otherwise a non-blank trimmed
    ''' override wins over the auto value, and both pass through the same union-type normalisation.
    ''' </summary>
    Private Function ResolverEndUtRxEfectivoDesdeAuto(row As DataRow, auto As String) As String
        If EsTipoUnionSw(row) Then Return "Rx"
        If row IsNot Nothing AndAlso row.Table.Columns.Contains("end_ut_rx_override") AndAlso Not row.IsNull("end_ut_rx_override") Then
            Dim ov As String = Convert.ToString(row("end_ut_rx_override"), Globalization.CultureInfo.InvariantCulture).Trim()
            If ov <> "" Then Return NormalizarUtRxEfectivoTipoUnion(row, ov)
        End If
        Return NormalizarUtRxEfectivoTipoUnion(row, auto)
    End Function
    ''' <summary>
    ''' Only rows with aplica_ut_rx = 1 count. Flags are OR-accumulated over all of a union's rows,
    ''' and g is written back each time so the update holds even if FlagsEndTtUnion is a value type.
    ''' </summary>
    Private Function ConstruirMapaFlagsEndTtPorUnion(dt As DataTable) As Dictionary(Of Integer, FlagsEndTtUnion)

        Dim m As New Dictionary(Of Integer, FlagsEndTtUnion)
        If dt Is Nothing OrElse Not dt.Columns.Contains("aplica_ut_rx") Then Return m

        For Each r As DataRow In dt.Rows
            If r.IsNull("id_union") OrElse r.IsNull("aplica_ut_rx") Then Continue For
            If Convert.ToInt32(r("aplica_ut_rx"), Globalization.CultureInfo.InvariantCulture) <> 1 Then Continue For
            Dim idU As Integer = Convert.ToInt32(r("id_union"), Globalization.CultureInfo.InvariantCulture)
            Dim codEndRow As String = Convert.ToString(r("cod_end"), Globalization.CultureInfo.InvariantCulture).Trim()
            Dim g As FlagsEndTtUnion
            If m.ContainsKey(idU) Then g = m(idU) Else g = New FlagsEndTtUnion()
            If EsEndPwht(codEndRow) Then g.TienePwht = True
            ' Trimmed codes are compared to exactly "RxATT" and "RxDTT" ignoring case, separately
            ' from the PWHT test above.
            If String.Equals(codEndRow, "RxATT", StringComparison.OrdinalIgnoreCase) Then g.TieneRxAtt = True
            If String.Equals(codEndRow, "RxDTT", StringComparison.OrdinalIgnoreCase) Then g.TieneRxDtt = True
            m(idU) = g
        Next

        Return m

    End Function
    ''' <summary>
    ''' Keeps the first Rx-family row with a non-null marking id for each union; a table without
    ''' id_end_requerido gives an empty map.
    ''' </summary>
    Private Function ConstruirMarcajeRxPorUnion(dt As DataTable) As Dictionary(Of Integer, DataRow)
        Dim m As New Dictionary(Of Integer, DataRow)
        If dt Is Nothing OrElse Not dt.Columns.Contains("id_end_requerido") Then Return m
        For Each r As DataRow In dt.Rows
            If r.IsNull("id_union") OrElse r.IsNull("id_end_requerido") Then Continue For
            If Not EsEndFamiliaRx(Convert.ToString(r("cod_end"), Globalization.CultureInfo.InvariantCulture)) Then Continue For
            Dim idUn As Integer = Convert.ToInt32(r("id_union"), Globalization.CultureInfo.InvariantCulture)
            If Not m.ContainsKey(idUn) Then m(idUn) = r
        Next
        Return m
    End Function
    Private Sub AplicarExclusionMutuaMarcajeUtRxEnDetalle(dt As DataTable)
        Return
    End Sub
    ''' <summary>
    ''' Enriquece columnas de aplicabilidad y datos efectivos UT/Rx.
    ''' </summary>
    Public Sub EnriquecerUnionEndUtRx(idAsunto As Integer,
                                      dt As DataTable,
                                      contexto As UnionEndUtRxContexto,
                                      Optional progreso As Action(Of String) = Nothing,
                                      Optional omitirWdump As Boolean = False)

        ' A non-positive asunto, a null table or an empty table returns before any column is
        ' added.
        If idAsunto <= 0 OrElse dt Is Nothing OrElse dt.Rows.Count = 0 Then Exit Sub

        If Not dt.Columns.Contains("aplica_ut_rx") Then dt.Columns.Add("aplica_ut_rx", GetType(Integer))

        ' Snapshot analysis gets the material-name and group columns but neither end_ut_rx_auto
        ' nor es_req; any other context gets auto, effective and es_req instead.
        If contexto = UnionEndUtRxContexto.AnalisisSnapshot Then
            If Not dt.Columns.Contains("elem1_nombre_wm") Then dt.Columns.Add("elem1_nombre_wm", GetType(String))
            If Not dt.Columns.Contains("elem2_nombre_wm") Then dt.Columns.Add("elem2_nombre_wm", GetType(String))
            If Not dt.Columns.Contains("group_1_ep") Then dt.Columns.Add("group_1_ep", GetType(String))
            If Not dt.Columns.Contains("group_2_ep") Then dt.Columns.Add("group_2_ep", GetType(String))
            If Not dt.Columns.Contains("end_ut_rx_efectivo") Then dt.Columns.Add("end_ut_rx_efectivo", GetType(String))
        Else
            If Not dt.Columns.Contains("end_ut_rx_auto") Then dt.Columns.Add("end_ut_rx_auto", GetType(String))
            If Not dt.Columns.Contains("end_ut_rx_efectivo") Then dt.Columns.Add("end_ut_rx_efectivo", GetType(String))
            If Not dt.Columns.Contains("es_req") Then dt.Columns.Add("es_req", GetType(Integer))
        End If

        ' WDUMP groups are loaded only when the caller allows it and
        ' NecesitaGruposUtRxDetalleMarcaje reports that the table needs them.
        If Not omitirWdump AndAlso NecesitaGruposUtRxDetalleMarcaje(dt) Then
            If progreso IsNot Nothing Then progreso("UT/Rx: cargando grupos WDUMP (pipe-pipe)...")
            EnriquecerGruposWdumpDetalleMarcaje(idAsunto, dt, progreso)
        End If

        If progreso IsNot Nothing Then progreso("UT/Rx: aplicando reglas pipe-pipe / TT...")
        ' The session's union rules are prepared just before the core pass that applies them.
        PorcentajeEndEndUnionReglas.PrepararReglasUnionSesion(idAsunto)
        AplicarUtRxUnionEndCore(dt, idAsunto, contexto, progreso)

    End Sub
    ''' <summary>
    ''' Compatibilidad: API antigua (solo análisis).
    ''' </summary>
    Public Sub EnriquecerAnalisisUnionEndAplicabilidad(idAsunto As Integer,
                                                       dt As DataTable,
                                                       Optional progreso As Action(Of String) = Nothing)
        ' Forwards with the snapshot context and WDUMP loading enabled.
        EnriquecerUnionEndUtRx(idAsunto, dt, UnionEndUtRxContexto.AnalisisSnapshot, progreso, False)
    End Sub
End Module
