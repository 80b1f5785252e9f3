' Makes sure selected joints have END requirement rows and records a "not applicable without
' report" date on them. NaSinInformeEndAsync passes the items to AsegurarRequeridosMarcajeAsync,
' which resolves or creates one requirement id per union/END pair. It then loads those rows, drops
' the ones whose report is accepted, and writes the N/A date through a history-keeping update. A
' separate private routine groups revisions that lack a remesa by remesa id, falling back to a
' generic remesa per END. It bulk-inserts the requirements and then sets union test status to 3.
' Every routine reports failure as a message string, and an empty string means success.
Imports System.Globalization

Partial Public Module PorcentajeEndMarcajeAcciones

    Private Async Function AsegurarRemesaAbiertaParaInformeBulkAsync(
        funciones As Funciones,
        authId As String,
        idAsunto As Integer,
        sinRemesa As IList(Of (IdRevision As Integer, IdUnion As Integer, IdEnd As Integer))) As Task(Of String)

        ' Null or empty input counts as success and does no work.
        If sinRemesa Is Nothing OrElse sinRemesa.Count = 0 Then Return ""

        ' Pairs are deduplicated so the batch lookup queries each union/END pair once.
        Dim paresUnicos = sinRemesa.Select(Function(x) (x.IdUnion, x.IdEnd)).Distinct().ToList()
        Dim mapaPares = CargarIdRemesaBatchPorPares(funciones, idAsunto, paresUnicos)
        Dim grupos As New Dictionary(Of Integer, List(Of Integer))()
        Dim informesCreados As New List(Of String)()
        Dim cacheGenericaPorEnd As New Dictionary(Of Integer, Integer)()

        For Each it In sinRemesa
            Dim cPar = ClaveParUnionEnd(it.IdUnion, it.IdEnd)
            Dim idRemesa As Integer = 0
            mapaPares.TryGetValue(cPar, idRemesa)
            ' If the pair has no mapped remesa, a generic remesa is created once per END and
            ' cached. For example, three items with END 5 and no mapping make only one call.
            If idRemesa <= 0 AndAlso Not cacheGenericaPorEnd.TryGetValue(it.IdEnd, idRemesa) Then
                Dim codEnd = CodEndPorId(funciones, it.IdEnd)
                Dim resG = AsegurarRemesaGenericaAsunto(funciones, idAsunto, codEnd)
                If resG.ok <= 0 Then
                    ' The first failure aborts the whole run, before any group is inserted.
                    Return If(resG.msg, "No se pudo crear la remesa genérica.")
                End If
                idRemesa = resG.ok
                cacheGenericaPorEnd(it.IdEnd) = idRemesa
            End If
            If Not grupos.ContainsKey(idRemesa) Then grupos(idRemesa) = New List(Of Integer)()
            grupos(idRemesa).Add(it.IdRevision)
            ' Union ids are kept as invariant-culture strings without duplicates, for the status
            ' update at the end.
            Dim codUnion = it.IdUnion.ToString(CultureInfo.InvariantCulture)
            If Not informesCreados.Contains(codUnion) Then informesCreados.Add(codUnion)
        Next

        For Each kvp In grupos
            Dim resInsReq = Await InsertarRequeridosRemesaBulkAsync(
                funciones, authId, kvp.Value.Distinct().ToList(), kvp.Key, "vincular_informe_pe", 0).ConfigureAwait(False)
            If resInsReq <= 0 Then
                Return "No se pudo crear la remesa abierta para vincular al informe."
            End If
        Next

        If informesCreados.Count > 0 Then
            ' The status update runs only after every group insert returned a positive result.
            Await ActualizarEstadoEnsayoUnionesAsync(funciones, authId, informesCreados, 3, "vincular_informe_pe").ConfigureAwait(False)
        End If

        Return ""
    End Function

    Friend Async Function AsegurarRequeridosMarcajeAsync(
        funciones As Funciones,
        authId As String,
        items As IList(Of MarcajeItemInforme)) As Task(Of (IdsRequeridos As List(Of Integer), Mensaje As String))

        Dim ids As New List(Of Integer)()
        If items Is Nothing OrElse items.Count = 0 Then
            Return (ids, "No hay uniones válidas.")
        End If

        Try
            For Each it In items
                ' Items with a non-positive union or END are skipped silently.
                If it.IdUnion <= 0 OrElse it.IdEnd <= 0 Then Continue For
                Dim idReq = it.IdEndRequerido
                ' An id already carried by the item is used first; otherwise it is looked up.
                If idReq <= 0 Then idReq = funciones.id_end_requerido(it.IdUnion, it.IdEnd)

                If idReq <= 0 Then
                    ' If there is still no requirement, the union is marked for END and the id is
                    ' read again. An error from marking ends the loop and returns the ids gathered
                    ' so far.
                    Dim msgEnd = Await MarcarUnionEndAsync(funciones, authId, it.IdUnion, it.IdEnd)
                    If Not String.IsNullOrWhiteSpace(msgEnd) Then
                        Return (ids, msgEnd)
                    End If
                    idReq = funciones.id_end_requerido(it.IdUnion, it.IdEnd)
                End If

                ' Repeated items add their requirement id only once.
                If idReq > 0 AndAlso Not ids.Contains(idReq) Then ids.Add(idReq)
            Next

            ' The result is a failure if every item was skipped or none could be resolved.
            If ids.Count = 0 Then
                Return (ids, "No se pudo marcar el END en las uniones seleccionadas.")
            End If

            Return (ids, "")
        Catch ex As Exception
            Return (ids, ex.Message)
        End Try
    End Function

    Public Async Function NaSinInformeEndAsync(
        funciones As Funciones,
        authId As String,
        items As IEnumerable(Of MarcajeItemInforme),
        fNa As Date) As Task(Of (RegistrosNa As Integer, Mensaje As String))

        ' A null sequence is treated like an empty one.
        Dim lista = If(items, CType(Enumerable.Empty(Of MarcajeItemInforme)(), IEnumerable(Of MarcajeItemInforme))).ToList()
        If lista.Count = 0 Then
            Return (0, "No hay uniones seleccionadas.")
        End If

        Try
            Dim ensureRes = Await AsegurarRequeridosMarcajeAsync(funciones, authId, lista)
            If Not String.IsNullOrWhiteSpace(ensureRes.Mensaje) Then
                Return (0, ensureRes.Mensaje)
            End If
            Dim tConsulta = CargarRequeridosPorIds(funciones, ensureRes.IdsRequeridos)

            Dim registros As New List(Of Hashtable)()
            For Each row As DataRow In tConsulta.Rows
                ' Rows whose report is accepted get no record. Each remaining row gets a record
                ' keyed by id_end_requerido, with the N/A date stripped of its time and the
                ' creator and current time.
                If Not InformeAceptadoEnRequerido(funciones, row) Then
                    registros.Add(New Hashtable From {
                        {"id_end_requerido", row("id_end_requerido")},
                        {"e_crear", authId},
                        {"f_crear", Now},
                        {"id_union", row("id_union")},
                        {"id_end", row("id_end")},
                        {"liberado", row("liberado")},
                        {"n_a", fNa.Date}
                    })
                End If
            Next

            If registros.Count = 0 Then
                Return (0, "Ninguna fila puede registrar N/A sin informe (informe aceptado o liberada).")
            End If

            Await funciones.update_manteniendo_historico(registros, "gstpr_wm_end_requeridos", "id_end_requerido", "na_sin_informe")
            ' The count returned is the number of records sent to the update.
            Return (registros.Count, "")
        Catch ex As Exception
            ' When the error text mentions n_a, ignoring case, a hint about the missing column is
            ' appended.
            Return (0, "N/A sin informe: " & ex.Message & If(ex.Message.IndexOf("n_a", StringComparison.OrdinalIgnoreCase) >= 0, vbCrLf & "Falta columna n_a en gstpr_wm_end_requeridos (ejecute db/porcentaje_end_na_sin_informe_pre.sql).", ""))
        End Try
    End Function

End Module
