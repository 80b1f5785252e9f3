' Moves a batch of union/end pairs to another report. It validates the destination and the
' subject, loads one prefetched context for all pairs, and turns each eligible pair into an update
' row for its r_i record. A pair is eligible only when the context has a positive required id for
' it and an r_i row with a linked report other than the destination. All rows then go to
' update_manteniendo_historico in a single call. The result holds the updated count, the skipped
' count and an error message.
Partial Public Module PorcentajeEndMarcajeAcciones

    ''' <summary>Cambio de informe en lote (un contexto prefetch + una única actualización con histórico).</summary>
    Public Async Function CambiarInformeUnionesAsync(funciones As Funciones, authId As String, idAsunto As Integer, pares As IEnumerable(Of (IdUnion As Integer, IdEnd As Integer)), idInformeDestino As Integer) As Task(Of (Actualizados As Integer, OmitidosDestino As Integer, ErrorMsg As String))
        If idInformeDestino <= 0 Then Return (0, 0, "Seleccione el informe destino.")
        If funciones Is Nothing OrElse idAsunto <= 0 Then Return (0, 0, "Asunto no válido.")
        If CodInformePorId(funciones, idInformeDestino) = "" Then Return (0, 0, "Informe destino no encontrado en el asunto.")
        ' A null sequence becomes an empty list, so it ends in the "no unions selected" return.
        Dim listaParesUnicos = If(pares, Enumerable.Empty(Of (IdUnion As Integer, IdEnd As Integer))()).ToList()
        If listaParesUnicos.Count = 0 Then Return (0, 0, "No hay uniones seleccionadas.")

        ' Both dictionaries used below are keyed by ClaveParUnionEnd. Loading them once avoids a
        ' lookup per pair.
        Dim ctxCambioInf As ContextoCambiarInformePrefetch = CargarContextoCambiarInforme(funciones, listaParesUnicos)
        Dim ripsCambioInf As New List(Of Hashtable)()
        ' Counts every skipped pair, whatever the reason, not only pairs already in the
        ' destination.
        Dim omitidosDestinoMismo As Integer = 0

        For Each u In listaParesUnicos
            If u.IdUnion <= 0 OrElse u.IdEnd <= 0 Then
                omitidosDestinoMismo += 1
                Continue For
            End If
            Dim claveParCambioInf As String = ClaveParUnionEnd(u.IdUnion, u.IdEnd)
            Dim idRequeridoEsperado As Integer = 0
            ' The required id is checked only for being present and positive. It is not written to
            ' the update row.
            If Not ctxCambioInf.RequeridoPorPar.TryGetValue(claveParCambioInf, idRequeridoEsperado) OrElse idRequeridoEsperado <= 0 Then
                omitidosDestinoMismo += 1
                Continue For
            End If
            Dim rowCambioInf As (IdRi As Integer, IdInforme As Integer, IdMotivoRechazo As Integer)
            If Not ctxCambioInf.RiInformePorPar.TryGetValue(claveParCambioInf, rowCambioInf) OrElse rowCambioInf.IdRi <= 0 OrElse rowCambioInf.IdInforme <= 0 Then
                omitidosDestinoMismo += 1
                Continue For
            End If
            ' For example, if the r_i row is in report 7 and idInformeDestino is 7, the pair is
            ' skipped and counted.
            If rowCambioInf.IdInforme = idInformeDestino Then
                omitidosDestinoMismo += 1
                Continue For
            End If
            Dim reqORi As New Hashtable From {
                {"id_end_requerido_r_i", rowCambioInf.IdRi},
                {"id_end_informe", idInformeDestino},
                {"e_crear", authId},
                {"f_crear", Now}
            }
            ' A row that carries a rejection motive has it reset to 0 when it changes report.
            If rowCambioInf.IdMotivoRechazo > 0 Then reqORi("id_motivo_rechazo") = 0
            ripsCambioInf.Add(reqORi)
        Next

        If ripsCambioInf.Count = 0 Then
            Return (0, omitidosDestinoMismo, If(omitidosDestinoMismo > 0, "", "Ninguna unión puede cambiar de informe (requiere r_i con informe vinculado). Use «Añadir selección a informe» si aún no tiene informe."))
        End If

        Dim actualizados As Integer = 0
        Try
            Await funciones.update_manteniendo_historico(ripsCambioInf, "gstpr_wm_end_requeridos_r_i", "id_end_requerido_r_i", "cambiar_informe_pe")
            ' The count is set only after the awaited update finishes. If the update throws, the
            ' result is 0 updated plus the exception message.
            actualizados = ripsCambioInf.Count
            Return (actualizados, omitidosDestinoMismo, "")
        Catch ex As Exception
            Return (actualizados, omitidosDestinoMismo, ex.Message)
        End Try
    End Function

    Public Structure MarcajeItemInforme
        Public IdEndRequerido As Integer
        Public IdUnion As Integer
        Public IdEnd As Integer
    End Structure

End Module
