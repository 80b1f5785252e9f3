Imports MySqlConnector

Partial Module PorcentajeEndLiberacionConsultas

    ''' <summary>
    ''' Devuelve (y cachea) la lista de batch_no_ep que tienen conjunto_ensayado=1
    ''' para un asunto concreto. Se usa cuando haya_ensayo hizo que el SP
    ''' devolviera solo una parte de las uniones y no tenemos el conjunto_ensayado
    ''' completo en dt.
    ''' </summary>
    Private Function ObtenerBatchesEnsayadosConjuntoAsunto(idAsunto As Integer) As HashSet(Of String)
        ' Non-positive asunto ids get a fresh empty set that is never cached, so callers may
        ' modify it without touching the cache.
        If idAsunto <= 0 Then
            Return New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        End If

        ' Only the lookup and the store are locked. The query runs outside the lock, so two
        ' callers for the same asunto may each query, and the last store wins.
        SyncLock _cacheBatchConjuntoLock
            Dim cacheado As HashSet(Of String) = Nothing
            ' An entry holding Nothing counts as a miss and triggers a new query.
            If _cacheBatchConjuntoEnsayado.TryGetValue(idAsunto, cacheado) AndAlso cacheado IsNot Nothing Then
                ' The cached set is returned by reference and shared by every caller for this
                ' asunto. Callers must not add to it or remove from it.
                Return cacheado
            End If
        End SyncLock

        ' The comparer ignores case, so "b12" and "B12" are the same batch, matching the keys in
        ' ConstruirMapaBatchConjuntoEnsayado.
        Dim resultado As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim dt = EjecutarConsulta("SELECT DISTINCT bh.batch_no_ep " &
                                  "FROM DodoM_porcentaje_end_batch bh " &
                                  "WHERE bh.f_eliminar IS NULL " &
                                  "AND bh.id_asunto = @a " &
                                  "AND IFNULL(bh.ensayo_realizado, 0) = 1 " &
                                  "AND bh.batch_no_ep IS NOT NULL AND TRIM(bh.batch_no_ep) <> ''",
                              Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto), 0)
        ' If the query returns Nothing, an empty set is still stored, and later calls for this
        ' asunto return it without querying.
        If dt IsNot Nothing Then
            For Each row As DataRow In dt.Rows
                If row.IsNull("batch_no_ep") Then Continue For
                Dim bn As String = Convert.ToString(row("batch_no_ep"), Globalization.CultureInfo.InvariantCulture).Trim()
                If bn = "" Then Continue For
                resultado.Add(bn)
            Next
        End If

        SyncLock _cacheBatchConjuntoLock
            _cacheBatchConjuntoEnsayado(idAsunto) = resultado
        End SyncLock

        Return resultado
    End Function

    ''' <summary>
    ''' The map only ever holds True values. A batch that is absent from it has not been tested.
    ''' Only batches present in dt can appear, even when the asunto has other tested batches.
    ''' </summary>
    Private Function ConstruirMapaBatchConjuntoEnsayado(dt As DataTable, Optional idAsunto As Integer = 0) As Dictionary(Of String, Boolean)
        Dim mapa As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        Dim visibles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        If dt IsNot Nothing Then
            For Each r As DataRow In dt.Rows
                If Not r.Table.Columns.Contains("batch_no_ep") OrElse r.IsNull("batch_no_ep") Then Continue For
                Dim bn As String = Convert.ToString(r("batch_no_ep"), Globalization.CultureInfo.InvariantCulture).Trim()
                If bn = "" Then Continue For
                ' The batch is recorded as visible before its batch_ensayado flag is checked. This
                ' lets a batch with no flag, or flag 0, in dt still be marked from the asunto-wide
                ' query.
                visibles.Add(bn)
                If Not r.Table.Columns.Contains("batch_ensayado") OrElse r.IsNull("batch_ensayado") Then Continue For
                If Convert.ToInt32(r("batch_ensayado"), Globalization.CultureInfo.InvariantCulture) <> 1 Then Continue For
                mapa(bn) = True
            Next
        End If

        ' Without an asunto, only the flags in dt itself count.
        If idAsunto <= 0 OrElse visibles.Count = 0 Then Return mapa

        Dim ensayados = ObtenerBatchesEnsayadosConjuntoAsunto(idAsunto)
        For Each bn As String In visibles
            If ensayados.Contains(bn) Then
                mapa(bn) = True
            End If
        Next

        Return mapa
    End Function

    ''' <summary>
    ''' Preselecciona la primera fila candidata de un batch (lista ya ordenada por posicion)
    ''' que cumpla el predicado. Si el predicado falla en todas, no marca nada.
    ''' </summary>
    Private Function MarcarPrimeraSugeridaBatch(lista As IList(Of DataRow),
                                                 predicado As Func(Of DataRow, Boolean),
                                                 Optional sufijoTooltip As String = "") As Boolean
        ' The list must already be sorted (see OrdenarListaBatchPorPosicion) and the table must
        ' have a "sugerida" column. Only the first row that matches is marked. The result is True
        ' when a row was marked.
        If lista Is Nothing Then Return False
        For Each row In lista
            If predicado(row) Then
                row("sugerida") = 1
                If Not String.IsNullOrWhiteSpace(sufijoTooltip) AndAlso row.Table.Columns.Contains("batch_tooltip") Then
                    Dim tipTxt As String = Convert.ToString(row("batch_tooltip"), Globalization.CultureInfo.InvariantCulture).Trim()
                    ' The suffix is appended with " · ". For example, "Batch 12" plus "sugerida"
                    ' gives "Batch 12 · sugerida". An empty or null tooltip becomes just the
                    ' suffix.
                    row("batch_tooltip") = If(tipTxt = "", sufijoTooltip.Trim(), tipTxt & " · " & sufijoTooltip.Trim())
                End If
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Sorts in place and returns the same list. A null position sorts as 9999, after every smaller
    ''' position. For example, 3, null, 1 becomes 1, 3, null. List.Sort is not stable, so rows with
    ''' equal positions keep no fixed order.
    ''' </summary>
    Private Function OrdenarListaBatchPorPosicion(lista As List(Of DataRow)) As List(Of DataRow)
        lista.Sort(Function(a As DataRow, b As DataRow) As Integer
                       Dim pa As Integer = If(a.IsNull("posicion_en_batch"), 9999, Convert.ToInt32(a("posicion_en_batch"), Globalization.CultureInfo.InvariantCulture))
                       Dim pb As Integer = If(b.IsNull("posicion_en_batch"), 9999, Convert.ToInt32(b("posicion_en_batch"), Globalization.CultureInfo.InvariantCulture))
                       Return pa.CompareTo(pb)
                   End Function)
        Return lista
    End Function

    ''' <summary>
    ''' END donde no hay radiografía UT/Rx ni PAUT en la unión: no debe pintarse color de bloque
    ''' (rojo/naranja/amarillo) en UT/RX ni en PAUT/AUT (parches PAUT en cualquier tipo If/IT si la regla existe).
    ''' </summary>
    Public Function EndNoAplicaConservaColorBloque(codEndPref As String) As Boolean
        Return EsEndPwht(codEndPref) OrElse EsEndRxAttDtt(codEndPref) OrElse EsEndPmAttDtt(codEndPref)
    End Function

    ''' <summary>
    ''' "U" means an Rx-family END whose effective technique is UT. "R" means a UT-family END whose
    ''' effective technique is Rx. Any other case, including a blank technique, gives "·". The
    ''' technique compare ignores case.
    ''' </summary>
    Public Function ResolverCodReqColumnaNoAplica(codEndPref As String, endUtRxEfectivo As String) As String
        Dim raw As String = If(endUtRxEfectivo Is Nothing, "", endUtRxEfectivo.Trim())
        If raw = "" Then Return "·"

        If EsEndFamiliaRxPublico(codEndPref) AndAlso String.Equals(raw, "UT", StringComparison.OrdinalIgnoreCase) Then
            Return "U"
        End If
        If EsEndFamiliaUt(codEndPref) AndAlso String.Equals(raw, "Rx", StringComparison.OrdinalIgnoreCase) Then
            Return "R"
        End If

        Return "·"
    End Function

    Public Function TooltipCodReqColumnaNoAplica(codEndPref As String, endUtRxEfectivo As String) As String
        ' The text is chosen from the same resolver so that the tooltip always agrees with the
        ' code shown in the column.
        Dim codReq As String = ResolverCodReqColumnaNoAplica(codEndPref, endUtRxEfectivo)
        Select Case codReq
            Case "U" : Return "Radiografía no aplica en este contexto (regla/técnico)."
            Case "R" : Return "UT no aplica: en taller siempre radiografía Rx; en campo, técnica Rx/PAUT = Rx en esta unión."
            Case Else : Return "No aplica a esta unión (especificación, TT o complemento)."
        End Select
    End Function

    ''' <summary>
    ''' Contexto de muestreo (Rx/UT/PAUT) derivado **sólo** del resultado del SP (dt).
    ''' NO se usan consultas a tablas para calcular esto: las tablas sólo se usan
    ''' como guardado, admin y filtros, que ya operan aparte. Cualquier fila enriquecida
    ''' por el SP (cod_end, cod_end_ut_rx_eff, cod_end_rad_aut_eff, tipo_union,
    ''' famUt, etc.) es suficiente para decidir aplicabilidad.
    ''' </summary>
    Public Function ConstruirContextoMuestreoMarcajePublic(dt As DataTable) As ContextoMuestreoMarcaje
        Return ConstruirContextoMuestreoMarcaje(dt, 0, True)
    End Function

    Public Function EndUtRxAplicaMuestreoEnPivotPref(row As DataRow, pref As String) As Boolean
        ' A missing row or a blank prefix counts as not applicable.
        If row Is Nothing OrElse String.IsNullOrWhiteSpace(pref) Then Return False
        Return EndRadUtAplicaEnUnion(ResolverCriterioMuestreoUtRxFilaMarcaje(row), pref,
                                     EsUnionTratamientoTermicoEfectivoUtRx(row))
    End Function

    Public Function EndUtRxAplicaMuestreoEnPivotPrefTexto(endUtRxAuto As String,
                                                          endUtRxEfectivo As String,
                                                          pref As String,
                                                          isTratamientoTermico As Boolean) As Boolean
        ' The effective criterion takes precedence over the automatic one. When both are blank,
        ' sampling applies (True), unlike the False returned by EndUtRxAplicaMuestreoEnPivotPref
        ' for a blank prefix.
        Dim crit As String = If(endUtRxEfectivo, "").Trim()
        If crit = "" Then crit = If(endUtRxAuto, "").Trim()
        If crit = "" Then Return True
        Return EndRadUtAplicaEnUnion(crit, pref, isTratamientoTermico)
    End Function

    ''' <summary>
    ''' Returns -1 when there are no rows, no es_req column, or no row with es_req = 1. Returns 0
    ''' when required rows exist but none yields a union or a group key.
    ''' </summary>
    Public Function ContarReqMuestreoFilasUnionEnd(filas As IEnumerable(Of DataRow), ctx As ContextoMuestreoMarcaje) As Integer
        If filas Is Nothing Then Return -1
        ' The rows are materialized once because they are enumerated twice below.
        Dim lista = filas.ToList()
        If lista.Count = 0 Then Return -1
        If Not lista(0).Table.Columns.Contains("es_req") Then Return -1
        If Not lista.Any(Function(r) Not r.IsNull("es_req") AndAlso Convert.ToInt32(r("es_req"), Globalization.CultureInfo.InvariantCulture) = 1) Then
            Return -1
        End If

        Dim uniones = New HashSet(Of String)(StringComparer.Ordinal)
        For Each r As DataRow In lista
            If r.IsNull("es_req") Then Continue For
            If Convert.ToInt32(r("es_req"), Globalization.CultureInfo.InvariantCulture) <> 1 Then Continue For
            If r.IsNull("porcentaje") Then Continue For
            ' A row at 100% or more counts once per union, whatever its id_end. Union 5 at 100%
            ' with two ENDs, plus union 7 at 10% in one group, gives 2.
            If Convert.ToDecimal(r("porcentaje"), Globalization.CultureInfo.InvariantCulture) >= 100D Then
                If Not r.IsNull("id_union") Then
                    uniones.Add("U|" & Convert.ToInt32(r("id_union"), Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture))
                End If
                Continue For
            End If
            Dim grupo As String = ClaveGrupoMuestreoRow(r, ctx)
            If grupo <> "" Then uniones.Add(grupo)
        Next

        Return uniones.Count
    End Function

    ''' <summary>
    ''' Enriquece dt (proveniente de SP) con batch_no_ep y/o batch_id* y batch_ensayado por
    ''' (id_union, id_end), tomando datos desde:
    '''   DodoM_porcentaje_end_batch_union (cache materializada, par validado)
    ''' JOIN DodoM_porcentaje_end_batch (maestro, compartido con PAUT porque MS-06 lo regenera).
    '''
    ''' Contrato: SIEMPRE completa desde batch_union (par validado por
    ''' SP_DodoM_porcentaje_End_UT_RX optimizado) — NO del anterior batch_no_ep del
    ''' flujo legacy. La union fuente se resuelve EXCLUSIVAMENTE por (id_union, id_end)
    ''' dejando BatchRxPorUnion como helper de compatibilidad para UT Rx sin batch_no_ep.
    ''' </summary>
    Public Sub EnriquecerBatchAnalisisUnionEnd(idAsunto As Integer, dt As DataTable)
        ' An empty table or a non-positive asunto leaves dt untouched.
        If idAsunto <= 0 OrElse dt Is Nothing OrElse dt.Rows.Count = 0 Then Return
        ' The optional batch columns must exist before the copy loop writes into them.
        PrepararColumnasOpcionalesAnalisisUnion(dt)
        If Not dt.Columns.Contains("id_end") Then Return

        ' Cache materializada por MS-06; ante varias filas por par se prioriza la ensayada.
        Dim dtStep = EjecutarConsulta("SELECT bu.id_union, bh.id_end, bh.batch_no_ep, " &
                                      "bu.posicion_en_batch, " &
                                      "IFNULL(bh.id_soldador, 0) AS batch_id_soldador, " &
                                      "IFNULL(bh.id_wps, 0) AS batch_id_wps, " &
                                      "IFNULL(bh.ensayo_realizado, 0) AS batch_ensayado, " &
                                      "bh.porcentaje AS batch_porcentaje_ep " &
                                      "FROM DodoM_porcentaje_end_batch_union bu " &
                                      "INNER JOIN DodoM_porcentaje_end_batch bh " &
                                      "  ON bh.id_batch = bu.id_batch " &
                                      "AND bh.f_eliminar IS NULL " &
                                      "AND bh.id_asunto = @a",
                                      Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto), 0)

        ' Keys are "id_union|id_end", for example "42|3".
        Dim replicaPorUnionEnd As New Dictionary(Of String, DataRow)(StringComparer.Ordinal)
        If dtStep IsNot Nothing AndAlso dtStep.Rows.Count > 0 Then
            ' Punto B (fidelidad con SP): batch_union puede tener varias filas por (id_union,
            ' id_end) — la cache materializada por MS-06 pre-agrega, pero defensivo MAX.
            For Each rowStep As DataRow In dtStep.Rows
                If rowStep.IsNull("id_union") OrElse rowStep.IsNull("id_end") Then Continue For
                Dim unionEndKey As String = Convert.ToInt32(rowStep("id_union"), Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture) _
                                            & "|" & Convert.ToInt32(rowStep("id_end"), Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
                Dim existeteSt As DataRow = Nothing
                If replicaPorUnionEnd.TryGetValue(unionEndKey, existeteSt) AndAlso existeteSt IsNot Nothing Then
                    Dim bEstExist As Integer = If(existeteSt.IsNull("batch_ensayado"), 0, Convert.ToInt32(existeteSt("batch_ensayado"), Globalization.CultureInfo.InvariantCulture))
                    Dim bEstNuevo As Integer = If(rowStep.IsNull("batch_ensayado"), 0, Convert.ToInt32(rowStep("batch_ensayado"), Globalization.CultureInfo.InvariantCulture))
                    ' A later row replaces the kept one only when its batch_ensayado is higher. On
                    ' a tie the first row stays, so a tested row always beats an untested one.
                    If bEstNuevo <= bEstExist Then Continue For
                End If
                replicaPorUnionEnd(unionEndKey) = rowStep
            Next

            ' PASO 1: completar desde batch_union (batch_no_ep + metadata del batch).
            ' NO conservamos el anterior batch_no_ep del dt legacy — se reemplaza siempre.
            For Each row As DataRow In dt.Rows
                If row.IsNull("id_union") OrElse row.IsNull("id_end") Then Continue For
                Dim unionEndKey As String = Convert.ToInt32(row("id_union"), Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture) _
                                            & "|" & Convert.ToInt32(row("id_end"), Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
                Dim replicaRow As DataRow = Nothing
                ' A dt row with no matching pair keeps its existing batch values.
                If Not replicaPorUnionEnd.TryGetValue(unionEndKey, replicaRow) OrElse replicaRow Is Nothing Then Continue For

                ' Each field is copied only when the batch_union value is non-null. A null there
                ' never clears the value already in dt.
                If Not replicaRow.IsNull("batch_no_ep") Then
                    row("batch_no_ep") = Convert.ToString(replicaRow("batch_no_ep"), Globalization.CultureInfo.InvariantCulture).Trim()
                End If
                If Not replicaRow.IsNull("posicion_en_batch") Then row("posicion_en_batch") = replicaRow("posicion_en_batch")
                If Not replicaRow.IsNull("batch_id_soldador") Then row("batch_id_soldador") = replicaRow("batch_id_soldador")
                If Not replicaRow.IsNull("batch_id_wps") Then row("batch_id_wps") = replicaRow("batch_id_wps")
                If Not replicaRow.IsNull("batch_ensayado") Then row("batch_ensayado") = replicaRow("batch_ensayado")
                If Not replicaRow.IsNull("batch_porcentaje_ep") Then row("batch_porcentaje_ep") = replicaRow("batch_porcentaje_ep")
            Next

            ' UT Rx: respaldo cuando el SP deja batch_no_ep null/vacío y batch_union no
            ' tiene la par exacta (caso raro: fallback de card sin fila union_end_card).
            Dim ctx = ConstruirContextoMuestreoMarcaje(dt, idAsunto, True)
            For Each row As DataRow In dt.Rows
                If row.IsNull("id_union") OrElse row.IsNull("cod_end") Then Continue For
                If Not EsEndFamiliaUt(Convert.ToString(row("cod_end"), Globalization.CultureInfo.InvariantCulture)) Then Continue For
                Dim batchActual As String = Convert.ToString(If(row.IsNull("batch_no_ep"), "", row("batch_no_ep")), Globalization.CultureInfo.InvariantCulture).Trim()
                ' The fallback only fills empty batch numbers. It never replaces one that is
                ' already set.
                If batchActual <> "" Then Continue For

                Dim uId As Integer = Convert.ToInt32(row("id_union"), Globalization.CultureInfo.InvariantCulture)
                Dim batchRx As String = Nothing
                If ctx.BatchRxPorUnion IsNot Nothing AndAlso ctx.BatchRxPorUnion.TryGetValue(uId, batchRx) AndAlso Not String.IsNullOrWhiteSpace(batchRx) Then
                    row("batch_no_ep") = batchRx.Trim()
                End If
            Next
        End If
    End Sub

    ' --- PARCHE 7: pasada de muestreo con pares (id_union, id_end) únicos ---
    Public Sub AplicarMuestreoAnalisisUnionEnd(idAsunto As Integer, dt As DataTable)
        If idAsunto <= 0 OrElse dt Is Nothing OrElse dt.Rows.Count = 0 Then Return
        PrepararColumnasOpcionalesAnalisisUnion(dt)
        ' Batch data is filled before roles are assigned, so role assignment works on the enriched
        ' table.
        EnriquecerBatchAnalisisUnionEnd(idAsunto, dt)
        AsignarRolesMuestreoDetalleMarcaje(dt, idAsunto, True)
    End Sub

End Module
