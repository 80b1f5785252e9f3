' Handles two row actions on the detail grid: correcting the welder and WPS recorded for a union's
' production, and marking a union's END, optionally sending it to a remittance. Both read
' identifiers from the selected DataGridViewRow and collect choices through dialogs. They then
' await update helpers whose non-blank return string is treated as a failure message: it is shown
' as a warning and the action stops. Otherwise a summary is shown and the affected unions are
' reloaded. The marking path checks its action token after each await, so a cancelled operation
' stops before showing further messages or writing more.
Imports System.Threading.Tasks
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports MySqlConnector
Imports JalnoVio.PorcentajeEndMarcajeAcciones
Imports JalnoVio.PorcentajeEndMarcajeRefresh
Imports JalnoVio.PorcentajeEndMarcajeTiempoTrabajoIta
Imports JalnoVio.PorcentajeEndMarcajeTrazabilidad
Imports JalnoVio.PorcentajeEndAsuntoConsultas

Partial Class PorcentajeEnd_Marcaje
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Collects the union's current ids, production ids and draft codes from the row so that the
    ''' correction dialog opens pre-filled.
    ''' </summary>
    Private Async Function CorregirProduccionFilaAsync(row As DataGridViewRow) As Task
        Dim idUnion = EnteroCelda(row, "id_union")
        ' Rows without a positive union id are ignored with no message.
        If idUnion <= 0 Then Return

        Dim codIso = Convert.ToString(row.Cells("cod_isometrico").Value, Globalization.CultureInfo.InvariantCulture)
        Dim codUnion = Convert.ToString(row.Cells("cod_union").Value, Globalization.CultureInfo.InvariantCulture)
        Dim idSoldador = EnteroCelda(row, "id_soldador")
        Dim idWps = EnteroCelda(row, "id_wps")
        Dim nSoldadorProd = EnteroCelda(row, "n_soldador_prod")
        Dim idWpsProd = EnteroCelda(row, "id_wps_prod")
        Dim codSoldadorDraft = ""
        Dim codWpsDraft = ""
        ' The welder draft prefers the cod_soldado column and falls back to soldador_batch. If
        ' neither column exists, the draft stays empty.
        If dgvDetalle.Columns.Contains("cod_soldado") Then
            codSoldadorDraft = Convert.ToString(row.Cells("cod_soldado").Value, Globalization.CultureInfo.InvariantCulture).Trim()
        ElseIf dgvDetalle.Columns.Contains("soldador_batch") Then
            codSoldadorDraft = Convert.ToString(row.Cells("soldador_batch").Value, Globalization.CultureInfo.InvariantCulture).Trim()
        End If
        ' Each optional column is read only if the grid has it, so the dialog still works with a
        ' reduced column set and gets empty drafts instead.
        If dgvDetalle.Columns.Contains("wps_batch") Then
            codWpsDraft = Convert.ToString(row.Cells("wps_batch").Value, Globalization.CultureInfo.InvariantCulture).Trim()
        End If
        Dim batchNoEpDraft = ""
        Dim codEndDraft = ""
        If dgvDetalle.Columns.Contains("batch_no_ep") Then
            batchNoEpDraft = Convert.ToString(row.Cells("batch_no_ep").Value, Globalization.CultureInfo.InvariantCulture).Trim()
        End If
        If dgvDetalle.Columns.Contains("cod_end") Then
            codEndDraft = Convert.ToString(row.Cells("cod_end").Value, Globalization.CultureInfo.InvariantCulture).Trim()
        End If
        ' Lookups are reloaded on the UI thread before the correction dialog uses them.
        Dim lk = CargarLookups(_asunto)

        ' The correction dialog is shown modally on the UI thread, so its answer is read once the
        ' user closes it. A Nothing result means no welder/WPS pair was chosen, and the method
        ' ends without a message.
        Dim draftSoldadorWps = MostrarDialogoCorregirProduccion(codIso, codUnion, codSoldadorDraft, codWpsDraft, idSoldador, idWps, nSoldadorProd, idWpsProd, batchNoEpDraft, codEndDraft, lk)
        If Not draftSoldadorWps.HasValue Then Return

        ' Item1 and Item2 of the dialog result are passed as the chosen welder and WPS, in that
        ' order.
        Dim msgProduccion As String = Await ActualizarProduccionSoldadorWpsAsync(_funciones, _auth_id, idUnion, draftSoldadorWps.Value.Item1, draftSoldadorWps.Value.Item2)
        ' On failure, the reload is skipped, so the grid keeps showing the old production data.
        If Not String.IsNullOrWhiteSpace(msgProduccion) Then
            MessageBox.Show(msgProduccion, "Corregir producción", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        MessageBox.Show("Producción actualizada: " & codIso & " / " & codUnion,
                        Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' Only the corrected union is reloaded, using the partial detail policy that allows a
        ' fallback.
        Await RecargarDatosTrasAccionAsync(New List(Of Integer) From {idUnion}, DetallePolicy.ParcialConFallback, False, False)
    End Function

    ''' <summary>
    ''' Applies a marking action to one union/END. It can first reassign the sampling carrier, then
    ''' confirm the global quota, pick a remittance if needed, run the matching write and refresh
    ''' every union touched.
    ''' </summary>
    Private Async Function EjecutarAccionMarcajeDetalleAsync(
        accion As AccionMarcajeDetalle,
        row As DataGridViewRow,
        idUnion As Integer,
        idEnd As Integer,
        codIso As String,
        codEnd As String,
        Optional pref As String = "",
        Optional omitirCambioPortador As Boolean = False,
        Optional tokenAccion As Integer = 0
    ) As Task

        ' A cancelled token or the Ninguna action ends the method before any dialog or write.
        If accion = AccionMarcajeDetalle.Ninguna OrElse OperacionAccionCancelada(tokenAccion) Then Return

        Dim uniones = New List(Of Integer) From {idUnion}
        Dim quedaCompleto As Boolean = False
        Dim esEnsayoAdicional As Boolean = False
        Dim ensayoNota As String = ""
        ' The carrier step runs only when a prefix is given and the caller has not asked to skip
        ' it.
        If Not omitirCambioPortador AndAlso Not String.IsNullOrWhiteSpace(pref) Then
            Dim asegurado = Await AsegurarPortadorMuestreoFilaAsync(row, idUnion, idEnd, pref, True, codIso, codEnd)
            If OperacionAccionCancelada(tokenAccion) Then Return
            ' A failed carrier step with a blank message returns silently. Item5 picks the warning
            ' title, so additional-test failures are labelled separately.
            If Not asegurado.Item1 Then
                If Not String.IsNullOrWhiteSpace(asegurado.Item2) Then
                    Dim titulo As String = If(asegurado.Item5, "Ensayo adicional", "Cambiar portadora del grupo")
                    MessageBox.Show(asegurado.Item2, titulo, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
                Return
            End If
            ' Unions affected by the carrier change join the reload list, and duplicates are
            ' removed before reloading.
            If asegurado.Item3 IsNot Nothing Then uniones.AddRange(asegurado.Item3)
            quedaCompleto = asegurado.Item4
            esEnsayoAdicional = asegurado.Item5
            ensayoNota = asegurado.Item6
        End If

        ' A False result from the quota confirmation abandons the action before any write.
        If Not ConfirmarMarcajeSiCupoGlobalCumplido(idUnion, idEnd) OrElse OperacionAccionCancelada(tokenAccion) Then Return

        Dim idRemesa = 0
        ' A remittance is requested only for MarcarYRemesa. A non-positive id, for example from a
        ' cancelled choice, abandons the action.
        If accion = AccionMarcajeDetalle.MarcarYRemesa Then
            idRemesa = ElegirRemesaParaMarcaje(row)
            If idRemesa <= 0 OrElse OperacionAccionCancelada(tokenAccion) Then Return
        End If

        Dim msg As String = ""
        Dim resumen As String = ""
        ' When the carrier step left the group complete, MarcarSolo makes no call, so msg stays
        ' empty and the summary is shown. MarcarYRemesa only adds the union/END to the remittance.
        ' Additional tests use the marking helper meant for remittance instead of
        ' MarcarUnionEndAsync.
        Select Case accion
            Case AccionMarcajeDetalle.MarcarSolo
                If quedaCompleto Then
                    resumen = "Portadora del grupo cambiada y END marcado: " & codIso & " / " & codEnd
                ElseIf esEnsayoAdicional Then
                    msg = Await AsegurarMarcadoUnionEndParaRemesaAsync(_funciones, _auth_id, idUnion, idEnd)
                    resumen = "Ensayo adicional marcado: " & codIso & " / " & codEnd
                Else
                    msg = Await MarcarUnionEndAsync(_funciones, _auth_id, idUnion, idEnd)
                    resumen = "END marcado: " & codIso & " / " & codEnd
                End If
            Case AccionMarcajeDetalle.MarcarYRemesa
                If quedaCompleto Then
                    msg = Await AnadirUnionEndRemesaAsync(_funciones, _auth_id, idUnion, idEnd, idRemesa)
                    resumen = "Portadora del grupo cambiada y enviada a remesa: " & codIso & " / " & codEnd
                ElseIf esEnsayoAdicional Then
                    msg = Await MarcarYRemesaAsync(_funciones, _auth_id, idUnion, idEnd, idRemesa)
                    resumen = "Ensayo adicional marcado y enviado a remesa: " & codIso & " / " & codEnd
                Else
                    msg = Await MarcarYRemesaAsync(_funciones, _auth_id, idUnion, idEnd, idRemesa)
                    resumen = "END marcado y enviado a remesa: " & codIso & " / " & codEnd
                End If
        End Select

        ' The token is checked again after the write, so a cancelled operation shows neither its
        ' warning nor its summary.
        If OperacionAccionCancelada(tokenAccion) Then Return
        If Not String.IsNullOrWhiteSpace(msg) Then
            MessageBox.Show(msg, "Marcar END", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' The additional-test note is saved only after a successful write. A failed save shows a
        ' warning but still lets the summary and reload happen.
        If esEnsayoAdicional AndAlso Not String.IsNullOrWhiteSpace(ensayoNota) Then
            Dim nota As String = Await GuardarNotaEnsayoAdicionalUnionEndAsync(idUnion, idEnd, ensayoNota)
            If OperacionAccionCancelada(tokenAccion) Then Return
            If Not String.IsNullOrWhiteSpace(nota) Then
                MessageBox.Show(nota, "Nota operativa", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End If

        If OperacionAccionCancelada(tokenAccion) Then Return
        MessageBox.Show(resumen,
                        Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' The partial policy without fallback is used here. quedaCompleto is forwarded so the
        ' reload knows whether the carrier group was completed.
        Await RecargarDatosTrasAccionAsync(uniones.Distinct().ToList(), DetallePolicy.ParcialSinFallback, True, quedaCompleto)
    End Function

End Class
