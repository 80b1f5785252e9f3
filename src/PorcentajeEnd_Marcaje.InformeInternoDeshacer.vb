' Handles three actions on the rows selected in dgvDetalle: recording internal QA entries, adding
' the selection to a client report, and undoing the stored action held in _ultimaUndo. Both report
' handlers make the same checks first: no load in progress, an END chosen in the combo, at least
' one selected row, and a non-empty column prefix from the selected END code. They then filter
' rows by state, build MarcajeItemInforme items and hand them to a dialog. After a successful
' dialog they set _telAccionActual and reload only the distinct union ids involved. The
' add-to-report path passes its result to EstablecerUndoInformeSesion, and OnDeshacer clears
' _ultimaUndo only when the revert reports no error.
Imports System.Data
Imports System.Drawing
Imports System.Threading.Tasks

Partial Public Class PorcentajeEnd_Marcaje
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Thin wrapper that always passes False as the second argument, so report refreshes share one
    ''' setting.
    ''' </summary>
    Private Async Function RefrescarTrasInformeAsync(ByVal idsAfectadas As List(Of Integer)) As Task
        Await RefrescarTrasAccionMarcajeAsync(idsAfectadas, False)
    End Function

#Region "Informe interno y añadir/deshacer"

    Private Async Sub OnRegistrarInformeInterno(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Clicks made while _cargando is set are ignored silently.
        If _cargando Then Exit Sub
        Dim idEnd As Integer = IdEndPct100Seleccionado()
        If idEnd <= 0 Then
            MessageBox.Show("Seleccione un END en el combo.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        If dgvDetalle.SelectedRows.Count = 0 Then
            MessageBox.Show("Seleccione una o más uniones.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Dim pref As String = PrefEndDesdeCodEndSeleccionado()
        If pref = "" Then Exit Sub

        Dim items As New List(Of PorcentajeEndMarcajeAcciones.MarcajeItemInforme)()
        For Each dr As DataGridViewRow In dgvDetalle.SelectedRows
            ' State is read from the END-specific column, for example prefix "rx" gives
            ' "rx_estado_cod". A Nothing or DBNull cell converts to an empty string, which passes
            ' the filter below.
            Dim est As String = Convert.ToString(dr.Cells(pref & "_estado_cod").Value, Globalization.CultureInfo.InvariantCulture).Trim().ToLowerInvariant()
            ' Rows already released or already on a client report, whether accepted or rejected,
            ' cannot take an internal record.
            If est = "liberado" OrElse est = "informe" OrElse est = "informe_rechazado" OrElse est = "rechazado" Then Continue For
            Dim idU As Integer = EnteroCelda(dr, "id_union")
            ' When the generic id_union cell gives zero or less, the prefixed union column is
            ' tried. Rows with neither value are skipped.
            If idU <= 0 Then idU = EnteroCelda(dr, pref & "_id_union")
            If idU <= 0 Then Continue For
            ' The required-END id is not checked, so zero is passed on unchanged.
            Dim idRe As Integer = EnteroCelda(dr, pref & "_id_end_requerido")
            items.Add(New PorcentajeEndMarcajeAcciones.MarcajeItemInforme() With {
                .IdEndRequerido = idRe, .IdUnion = idU, .IdEnd = idEnd
            })
        Next
        If items.Count = 0 Then
            MessageBox.Show("Ninguna unión seleccionada puede recibir registro QA interno." & vbCrLf & vbCrLf &
                            "Use uniones en remesa o marcadas (sin informe cliente ni liberadas)." & vbCrLf &
                            "Para rechazo visible al cliente use «Añadir selección a informe» → RECHAZADO.",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' The button stays disabled through the dialog and the awaited reload. Finally re-enables
        ' it on Exit Sub or on an exception.
        btRegistrarInformeInterno.Enabled = False
        Try
            Dim res = PorcentajeEndDlgInformeInterno.Mostrar(Me, _asunto, _auth_id, _id_cliente, _funciones, items)
            ' Nothing is reloaded when the dialog was cancelled or saved no record.
            If res.Cancelado OrElse res.Registrados <= 0 Then Exit Sub

            ' Removes duplicates, so two registered items for union 7 reload union 7 only once.
            Dim ids = res.ItemsRegistrados.Select(Function(i) i.IdUnion).Where(Function(x) x > 0).Distinct().ToList()
            _telAccionActual = "marcaje_end.informe_interno"
            ' The tag is set before the reload so the reload runs under this action.
            Await RecargarDatosTrasAccionAsync(ids, PorcentajeEndMarcajeRefresh.DetallePolicy.ParcialConFallback, False, False)
            MessageBox.Show(res.Registrados.ToString(Globalization.CultureInfo.InvariantCulture) & " registro(s) QA guardados." & vbCrLf &
                            "La unión sigue en remesa; no aparece en trazabilidad cliente.",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            btRegistrarInformeInterno.Enabled = True
        End Try
    End Sub

    Private Async Sub OnAnadirSeleccionInforme(ByVal sender As Object, ByVal e As System.EventArgs)
        If _cargando Then Exit Sub
        Dim idEnd As Integer = IdEndPct100Seleccionado()
        If idEnd <= 0 Then
            MessageBox.Show("Seleccione un END en el combo.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        If dgvDetalle.SelectedRows.Count = 0 Then
            MessageBox.Show("Seleccione una o más uniones.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Dim pref As String = PrefEndDesdeCodEndSeleccionado()
        If pref = "" Then Exit Sub

        Dim items As New List(Of PorcentajeEndMarcajeAcciones.MarcajeItemInforme)()
        For Each dr As DataGridViewRow In dgvDetalle.SelectedRows
            Dim est As String = Convert.ToString(dr.Cells(pref & "_estado_cod").Value, Globalization.CultureInfo.InvariantCulture).Trim().ToLowerInvariant()
            ' Only "informe" and "liberado" are skipped here. Rejected rows stay eligible, so they
            ' can be reported again.
            If est = "informe" OrElse est = "liberado" Then Continue For
            Dim idU As Integer = EnteroCelda(dr, "id_union")
            If idU <= 0 Then idU = EnteroCelda(dr, pref & "_id_union")
            If idU <= 0 Then Continue For
            Dim idRe As Integer = EnteroCelda(dr, pref & "_id_end_requerido")
            items.Add(New PorcentajeEndMarcajeAcciones.MarcajeItemInforme() With {
                .IdEndRequerido = idRe, .IdUnion = idU, .IdEnd = idEnd
            })
        Next
        If items.Count = 0 Then
            MessageBox.Show("Ninguna unión seleccionada puede recibir informe para ese END." & vbCrLf & vbCrLf &
                            "Omitidas: ya liberadas o con informe aceptado." & vbCrLf &
                            "Si solo ve el nº de batch en Rx, el END aún no está marcado: use «Unión marcada» o seleccione filas en estado sin marcar.",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        btAnadirSeleccionInforme.Enabled = False
        Try
            ' The report currently selected on the form is passed as the starting report for the
            ' dialog.
            Dim res = PorcentajeEndDlgInforme.MostrarFlujoCompleto(Me, _asunto, _auth_id, _id_cliente, _funciones, items, IdInformeSeleccionado())
            ' A catalogue update forces a refresh even after a cancel. Otherwise the dialog must
            ' have completed or linked at least one union. Exit Try still runs Finally.
            If Not res.CatalogoActualizado AndAlso (res.Cancelado OrElse (Not res.OperacionCompletada AndAlso res.Vinculados <= 0)) Then Exit Try

            ' Refresh ids come from the resolved items, which may differ from the items sent to
            ' the dialog.
            Dim itemsRefresh = ResolverItemsRefreshInforme(res, items)
            Dim ids = itemsRefresh.Select(Function(i) i.IdUnion).Where(Function(x) x > 0).Distinct().ToList()
            ' The undo state is stored before the refresh, so a refresh failure below does not
            ' lose it.
            EstablecerUndoInformeSesion(res, items)
            EjecutarEnUi(Sub()
                             MostrarResultadoInforme(res)
                         End Sub)

            ' The result was already shown, so a refresh error is reported on its own without
            ' hiding that result.
            Try
                _telAccionActual = "marcaje_end.informe_anadir"
                Await RefrescarTrasInformeAsync(ids)
            Catch ex As Exception
                EjecutarEnUi(Sub()
                                 MostrarErrorOperacionInforme(ex)
                             End Sub)
            End Try
        Finally
            btAnadirSeleccionInforme.Enabled = True
        End Try
    End Sub

    Private Async Sub OnDeshacer(ByVal sender As Object, ByVal e As System.EventArgs)
        If _cargando Then Exit Sub
        If _ultimaUndo Is Nothing OrElse Not _ultimaUndo.TieneAccion Then
            MessageBox.Show("No hay ninguna acción que deshacer.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        ' Falls back to a generic phrase when the snapshot carries no description.
        Dim desc As String = If(String.IsNullOrWhiteSpace(_ultimaUndo.Descripcion), "la última acción", _ultimaUndo.Descripcion)
        If MessageBox.Show("¿Deshacer " & desc & "?" & vbCrLf & vbCrLf &
                           "Se restaurará el estado anterior usando el histórico de la BD (sin borrar filas).",
                           Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> System.Windows.Forms.DialogResult.Yes Then Exit Sub
        btDeshacer.Enabled = False
        Try
            ' The snapshot is kept locally because _ultimaUndo is cleared below, while its
            ' FilasInforme are still needed for the reload.
            Dim snap = _ultimaUndo
            Dim revert = Await PorcentajeEndMarcajeUndo.DeshacerAsync(snap, _funciones)
            ' A non-empty Item2 is shown as a warning. _ultimaUndo is left in place, so the undo
            ' can be tried again.
            If Not String.IsNullOrWhiteSpace(revert.Item2) Then
                MessageBox.Show(revert.Item2, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                ActualizarBotonDeshacer()
                Exit Sub
            End If
            _ultimaUndo = Nothing
            ActualizarBotonDeshacer()
            ' A null FilasInforme yields an empty id list through the null-conditional operator.
            ' Unlike the report paths, ids are not filtered for values greater than zero.
            Dim ids = snap.FilasInforme?.Select(Function(f) f.IdUnion).Distinct().ToList()
            If ids Is Nothing Then ids = New List(Of Integer)()
            _telAccionActual = "marcaje_end.deshacer"
            Await RecargarAmbitoYDetalleAsync(ids, PorcentajeEndMarcajeRefresh.DetallePolicy.ParcialConFallback)
            MessageBox.Show(revert.Item1.ToString(Globalization.CultureInfo.InvariantCulture) & " ensayo(s) deshecho(s).",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            ' Button state is recomputed on every exit path, including exceptions, rather than
            ' simply re-enabled.
            ActualizarBotonDeshacer()
        End Try
    End Sub

#End Region

End Class
