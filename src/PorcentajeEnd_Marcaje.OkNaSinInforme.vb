' Handles three bulk actions on the unions selected in the detail grid: marking them in the field,
' and recording OK or N/A without a report for the END chosen in the combo. Each handler returns
' early while _cargando is set and checks the selection. It then builds a list of ids or items and
' passes it, with FechaAccionMarcaje(), to a PorcentajeEndMarcajeAcciones call that returns a
' count and an optional warning text. The result is shown in a message box and the affected unions
' are reloaded; the OK and N/A actions also log the processed items through
' PorcentajeEndActividadMarcajeRegistro. Each action's button stays disabled from the call until
' its Finally block, and _telAccionActual is set to a tag naming the action before the reload.
Partial Public Class PorcentajeEnd_Marcaje
    Inherits System.Windows.Forms.Form

    Private Async Sub OnUnionMarcada(ByVal sender As Object, ByVal e As EventArgs)
        If _cargando Then Return
        If dgvDetalle.SelectedRows.Count = 0 Then
            MessageBox.Show("Seleccione una o más uniones.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Builds the union ids from the selected rows and drops values of 0 or less and
        ' duplicates; rows with ids 7, 7 and 0 give the list [7].
        Dim idsSel = dgvDetalle.SelectedRows.Cast(Of DataGridViewRow)().Select(Function(r) EnteroCelda(r, "id_union")).Where(Function(i) i > 0).Distinct().ToList()
        ' If no selected row has a positive id, the handler ends here without showing a message.
        If idsSel.Count = 0 Then Return

        btUnionMarcada.Enabled = False
        Try
            ' Item1 is the number of unions marked and Item2 is an optional warning text. A
            ' non-blank Item2 is appended on a new line and switches the icon to Warning.
            Dim marcUi = Await PorcentajeEndMarcajeAcciones.MarcarUnionesEnCampoAsync(_funciones, _auth_id, idsSel, FechaAccionMarcaje())
            Dim res As Integer = marcUi.Item1
            Dim txtI As String = res.ToString(Globalization.CultureInfo.InvariantCulture) & " unión(es) marcada(s) en campo."
            If Not String.IsNullOrWhiteSpace(marcUi.Item2) Then txtI &= vbCrLf & marcUi.Item2
            Dim icI As MessageBoxIcon = MessageBoxIcon.Information
            If String.IsNullOrWhiteSpace(marcUi.Item2) Then icI = MessageBoxIcon.Information Else icI = MessageBoxIcon.Warning
            MessageBox.Show(txtI, Me.Text, MessageBoxButtons.OK, icI)
            _telAccionActual = "marcaje_end.union_marcada"
            ' The reload runs even when the count is 0, whereas the OK and N/A paths reload only
            ' when something was registered.
            Await RecargarDatosTrasAccionAsync(idsSel, PorcentajeEndMarcajeRefresh.DetallePolicy.ParcialConFallback, False, False)
        Finally
            btUnionMarcada.Enabled = True
        End Try
    End Sub
    Private Async Sub OnOkSinInforme(ByVal sender As Object, ByVal e As EventArgs)
        If _cargando Then Return
        If IdEndPct100Seleccionado() <= 0 Then
            MessageBox.Show("Seleccione un END en el combo.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If dgvDetalle.SelectedRows.Count = 0 Then
            MessageBox.Show("Seleccione una o más uniones.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' An empty prefix ends the handler without a message. The prefix is used both to select
        ' the confirmation items and, through CodEndDesdePref, to give the END code for logging.
        Dim prefX As String = PrefEndDesdeCodEndSeleccionado()
        If prefX = "" Then Return

        ' Only the items that RecogerItemsConfirmadoMarcaje returns for this prefix are sent. The
        ' message below names an accepted report or a released union as reasons for getting none.
        Dim pendX = RecogerItemsConfirmadoMarcaje(prefX)
        If pendX.Count = 0 Then
            MessageBox.Show("Ninguna unión seleccionada puede registrar OK sin informe para ese END (informe aceptado o liberada).", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        _telAccionActual = "marcaje_end.marcar_ok"
        Await EjecutarOkSinInformeAsync(pendX, "", CodEndDesdePref(prefX))
    End Sub

    Private Async Function EjecutarOkSinInformeAsync(items As List(Of PorcentajeEndMarcajeAcciones.MarcajeItemInforme),
                                                     codIso As String,
                                                     codEnd As String,
                                                     Optional canalUi As String = "") As Task
        If items Is Nothing OrElse items.Count = 0 Then Return
        ' Sets the channel written to the activity log; callers that pass nothing or only blanks
        ' get "BOTON".
        Dim ch As String = If(String.IsNullOrWhiteSpace(canalUi), "BOTON", canalUi)
        btOkSinInforme.Enabled = False
        Try
            Dim upd = Await PorcentajeEndMarcajeAcciones.OkSinInformeEndAsync(_funciones, _auth_id, items, FechaAccionMarcaje())
            Dim res As Integer = upd.Item1
            Dim txtD As String = res.ToString(Globalization.CultureInfo.InvariantCulture) & " OK verbal registrado(s)."
            If Not String.IsNullOrWhiteSpace(upd.Item2) Then txtD &= vbCrLf & upd.Item2
            Dim icD As MessageBoxIcon = MessageBoxIcon.Information
            If String.IsNullOrWhiteSpace(upd.Item2) Then icD = MessageBoxIcon.Information Else icD = MessageBoxIcon.Warning
            MessageBox.Show(txtD, Me.Text, MessageBoxButtons.OK, icD)
            If res > 0 Then
                ' Logs only the first res items in list order. If 5 items were sent and 3 were
                ' reported, items 1 to 3 are recorded. When res is 0, nothing is logged or
                ' reloaded.
                PorcentajeEndActividadMarcajeRegistro.RegistrarAccionesBulk(_funciones, _auth_id, _asunto,
                    "ok_sin_informe", ch, "ok_sin_informe", "gstpr_wm_end_requeridos",
                    items.Take(res), "OK sin informe", codEnd, 0, "", 0, "")
                ' The reload covers every distinct union in items, not just the ones that were
                ' logged.
                Await RecargarAmbitoYDetalleAsync(items.Select(Function(i) i.IdUnion).Distinct().ToList(), PorcentajeEndMarcajeRefresh.DetallePolicy.ParcialConFallback)
            End If
        Finally
            btOkSinInforme.Enabled = True
        End Try
    End Function

    Private Async Sub OnNaSinInforme(ByVal sender As Object, ByVal e As EventArgs)
        If _cargando Then Return
        If IdEndPct100Seleccionado() <= 0 Then
            MessageBox.Show("Seleccione un END en el combo.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If dgvDetalle.SelectedRows.Count = 0 Then
            MessageBox.Show("Seleccione una o más uniones.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim prefX As String = PrefEndDesdeCodEndSeleccionado()
        If prefX = "" Then Return

        Dim items = RecogerItemsConfirmadoMarcaje(prefX)
        If items.Count = 0 Then
            MessageBox.Show("Ninguna unión seleccionada puede registrar N/A sin informe para ese END (informe aceptado o liberada).", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        btNaSinInforme.Enabled = False
        Try
            ' Works like the OK call: Item1 is the count and Item2 is an optional warning, shown
            ' with a Warning icon.
            Dim upd = Await PorcentajeEndMarcajeAcciones.NaSinInformeEndAsync(_funciones, _auth_id, items, FechaAccionMarcaje())

            Dim res As Integer = upd.Item1
            Dim txt As String = res.ToString(Globalization.CultureInfo.InvariantCulture) & " N/A sin informe registrado(s)."
            If Not String.IsNullOrWhiteSpace(upd.Item2) Then txt &= vbCrLf & upd.Item2
            Dim ic As MessageBoxIcon = MessageBoxIcon.Information
            If String.IsNullOrWhiteSpace(upd.Item2) Then ic = MessageBoxIcon.Information Else ic = MessageBoxIcon.Warning
            MessageBox.Show(txt, Me.Text, MessageBoxButtons.OK, ic)

            If res > 0 Then
                PorcentajeEndActividadMarcajeRegistro.RegistrarAccionesBulk(_funciones, _auth_id, _asunto,
                    "na_sin_informe", "BOTON", "na_sin_informe", "gstpr_wm_end_requeridos",
                    items.Take(res), "N/A sin informe", CodEndDesdePref(prefX), 0, "", 0, "")

                Dim idsTs = items.Select(Function(i) i.IdUnion).Distinct().ToList()
                ' The tag is set only when something was registered, just before the reload.
                _telAccionActual = "marcaje_end.marcar_na"
                Await RecargarAmbitoYDetalleAsync(idsTs, PorcentajeEndMarcajeRefresh.DetallePolicy.ParcialConFallback)
            End If
        Finally
            btNaSinInforme.Enabled = True
        End Try
    End Sub

    Private Async Function RefrescarTrasAccionMarcajeAsync(idsAfectadas As List(Of Integer),
                                                          Optional expandirBloqueMuestreo As Boolean = False) As Task
        ' Zeroes the informe, remesa and alcance detail filters and refreshes their buttons before
        ' reloading.
        _cargaDetalleExplicita = True
        _idInformeFiltroDetalle = 0
        _idRemesaFiltroDetalle = 0
        _idAlcanceFiltroDetalle = 0
        ActualizarBotonesFiltroRemesaInforme()
        Dim expandPar As Boolean = expandirBloqueMuestreo
        ' Unless the caller forces expansion, expandPar becomes True only when there are between 1
        ' and MaxUnionesRefreshParcialDetalle affected ids. A null or empty list leaves it False.
        ' For example, with 3 ids and a limit above 3 it is True.
        If Not expandPar AndAlso idsAfectadas IsNot Nothing AndAlso idsAfectadas.Count > 0 Then
            If idsAfectadas.Count > MaxUnionesRefreshParcialDetalle Then
                expandPar = False
            Else
                expandPar = True
            End If
        End If
        ' Passes ParcialSinFallback and True as the third argument, where the action handlers pass
        ' ParcialConFallback and False.
        Await RecargarDatosTrasAccionAsync(idsAfectadas, PorcentajeEndMarcajeRefresh.DetallePolicy.ParcialSinFallback, True, expandPar)
        ' FinalizarRefrescoTrasAccion is handed to EjecutarEnUi only after the reload has
        ' completed.
        EjecutarEnUi(AddressOf FinalizarRefrescoTrasAccion)
    End Function

End Class
