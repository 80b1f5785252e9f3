' Registers internal lab reports for the selected joints and also offers a history-preserving
' batch update. RegistrarInformesInternosAsync first validates its input. It then optionally
' uploads one PDF and loads a lookup context once. For each valid item it resolves the
' requirement, shipment and batch ids and builds one Hashtable row. All rows are written in a
' single batch call. Both functions catch exceptions and return the message as a string, so
' callers must check the returned text instead of expecting a throw.
Partial Public Module PorcentajeEndMarcajeAcciones

    ' =========================================================
    ' CREAR INFORME INTERNO LAB
    ' =========================================================
    Public Async Function RegistrarInformesInternosAsync(funciones As Funciones, authId As String, idAsunto As Integer, idCliente As Integer,
                                                      items As IList(Of MarcajeItemInforme),
                                                      codInformeLab As String, fechaInforme As DateTime, idLaboratorio As Integer,
                                                      idMotivoRechazo As Integer, observaciones As String, avisoProduccion As Boolean,
                                                      Optional rutaPdf As String = Nothing) As Task(Of (Total As Integer, Err As String))
        ' A null collection is treated as empty. Copying it into a list lets it be counted and
        ' iterated without enumerating the source twice.
        Dim lst = If(items, Enumerable.Empty(Of MarcajeItemInforme)()).ToList()
        If lst.Count = 0 Then Return (0, "No hay uniones seleccionadas.")

        ' A null code becomes an empty string and is trimmed, so missing and whitespace-only codes
        ' are rejected the same way.
        Dim cod As String = If(codInformeLab, "").Trim()
        If cod = "" Then Return (0, "Indique el código del informe de laboratorio.")
        If idMotivoRechazo <= 0 Then Return (0, "Seleccione el motivo de rechazo QA.")

        ' Subida del PDF: una sola subida reutilizada por todas las uniones
        Dim idUpload As Integer = 0
        ' The upload runs before anything is written. If it reports an error, no rows are inserted
        ' and its message is returned with a total of 0.
        If Not String.IsNullOrWhiteSpace(rutaPdf) Then
            Dim subida = SubirPdfInformeInterno(idAsunto, authId, idCliente, rutaPdf)
            If Not String.IsNullOrWhiteSpace(subida.Item2) Then Return (0, subida.Item2)
            idUpload = subida.Item1
        End If

        Dim total As Integer = 0
        Try
            ' The context is loaded once for the whole list and shared by the three resolvers
            ' below.
            Dim ctx = CargarContextoRegistroInformeInterno(funciones, idAsunto, lst)

            Dim listaInsert As New List(Of Hashtable)
            For Each it In lst
                ' Items without a positive union id and END id are skipped and do not count. For
                ' example, 3 items where one has IdUnion 0 give 2 rows and a total of 2.
                If it.IdUnion > 0 AndAlso it.IdEnd > 0 Then
                    Dim idEndReq = ResolverIdReqInformeInterno(funciones, ctx, it)
                    Dim idRemesa = ResolverIdRemesaInformeInterno(ctx, funciones, idAsunto, it)
                    Dim idBatch = ResolverIdBatchInformeInterno(ctx, funciones, idAsunto, it)
                    ' Optional ids that are 0 or less are stored as the string "Null" instead of
                    ' the number. Only the date part of fechaInforme is kept.
                    listaInsert.Add(New Hashtable From {
                    {"e_crear", authId},
                    {"f_crear", Now},
                    {"id_asunto", idAsunto},
                    {"id_union", it.IdUnion},
                    {"id_end", it.IdEnd},
                    {"id_end_requerido", If(idEndReq > 0, idEndReq, "Null")},
                    {"id_end_remesa", If(idRemesa > 0, idRemesa, "Null")},
                    {"id_batch", If(idBatch > 0, idBatch, "Null")},
                    {"cod_informe_lab", cod},
                    {"fecha_informe", fechaInforme.Date},
                    {"id_laboratorio", If(idLaboratorio > 0, idLaboratorio, "Null")},
                    {"id_motivo_rechazo", idMotivoRechazo},
                    {"observaciones", If(String.IsNullOrWhiteSpace(observaciones), "Null", observaciones.Trim())},
                    {"id_upload", If(idUpload > 0, idUpload, "Null")},
                    {"aviso_produccion", If(avisoProduccion, 1, 0)}
                })
                End If
            Next

            If listaInsert.Count = 0 Then Return (0, "Ninguna unión válida para registrar.")
            Dim dtIns As New DataTable()
            Await funciones.returning_update_multiple(listaInsert, TablaInformeInterno,
                                                      "id_end_informe_interno", dtIns,
                                                      "informe_interno_pe").ConfigureAwait(False)
            ' The total is the number of rows sent, not a count read back from dtIns.
            total = listaInsert.Count
            Return (total, "")
        Catch ex As Exception
            ' total is assigned only after the batch call succeeds, so any exception reports 0
            ' registered.
            Return (total, ex.Message)
        End Try
    End Function

    Public Async Function ActualizarListaConHistoricoAsync(funciones As Funciones, lista As List(Of Hashtable),
                                                           tabla As String, campoId As String,
                                                           procedimiento As String) As Task(Of String)
        ' A missing helper or an empty list returns an empty string, which is the same result as a
        ' successful update.
        If funciones Is Nothing OrElse lista Is Nothing OrElse lista.Count = 0 Then Return ""
        Try
            Await funciones.update_manteniendo_historico(lista, tabla, campoId, procedimiento)
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

End Module
