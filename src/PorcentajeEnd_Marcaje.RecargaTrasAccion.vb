' Refreshes the marking form after an action and toggles the exclusive remesa or informe filters
' on the detail grid. The reload method can recalculate the affected unions in the background. It
' then captures a snapshot and the selected union ids, reloads the scope, and reloads the detail
' either partially from the affected ids or fully from an adjusted snapshot. Last, it starts a
' background registration of those unions without awaiting it. A counter blocks overlapping
' reloads, and a token taken from _cargaToken is checked after each await. The filter handlers set
' one filter id and clear the other two, or clear it when the same id is chosen again; while
' _cargando is set they only mark the detail reload as pending.
Imports System.Globalization
Imports System.Threading

Partial Public Class PorcentajeEnd_Marcaje
    Inherits Form

    Private Async Function RecargarDatosTrasAccionAsync(Optional idsAfectadas As List(Of Integer) = Nothing,
                                                        Optional detallePolicy As PorcentajeEndMarcajeRefresh.DetallePolicy = PorcentajeEndMarcajeRefresh.DetallePolicy.ParcialConFallback,
                                                        Optional omitirAmbito As Boolean = False,
                                                        Optional expandirBloqueMuestreo As Boolean = False) As Task
        ' The pending action name is consumed before the overlap check, so even a skipped call
        ' clears it; an empty name falls back to the default telemetry label in both the Try and
        ' the Finally.
        Dim accionTel As String = _telAccionActual
        _telAccionActual = ""
        Dim sw As Stopwatch = Stopwatch.StartNew()
        ' Evita recargas solapadas tras acciones encadenadas
        If Interlocked.Increment(_recargaTrasAccionEnCurso) > 1 Then
            ' The losing call undoes its own increment and leaves before the Try, so
            ' FinalizarRecargaTrasAccionUi and the telemetry in the Finally do not run for it.
            Interlocked.Decrement(_recargaTrasAccionEnCurso)
            Return
        End If
        ' The token is handed to OperacionCargaCancelada after each await, so the method can stop
        ' between stages when that check reports the load as cancelled.
        Dim token As Integer = Interlocked.Increment(_cargaToken)
        ' Both filter timers are stopped so neither can fire and start another load while this
        ' reload is running.
        If _timerFiltros IsNot Nothing Then
            _timerFiltros.Stop()
        End If
        If _timerFiltroDetalle IsNot Nothing Then
            _timerFiltroDetalle.Stop()
        End If
        EjecutarEnUi(AddressOf IniciarRecargaTrasAccionUi)
        Try
            TelemetriaUi.AccionActual = If(String.IsNullOrEmpty(accionTel), "marcaje_end.recarga_tras_accion", accionTel)
            ' Recalculation needs a non-empty id list and a positive _asunto; Distinct drops
            ' repeats, e.g. {5, 5, 7} becomes {5, 7}, and the values are copied to locals for the
            ' background lambda.
            If idsAfectadas IsNot Nothing AndAlso idsAfectadas.Count > 0 AndAlso _asunto > 0 Then
                Dim ids As List(Of Integer) = idsAfectadas.Distinct().ToList()
                Dim asunto As Integer = _asunto
                Await Task.Run(Sub() RecalcularUnionesAfectadas(asunto, ids))
            End If

            ' The snapshot and the selection are taken after recalculation but before the scope
            ' reload, so the detail reload works from the state the user had.
            Dim snap As PorcentajeEndMarcajeRefresh.EstadoRecargaSnap = CapturarEstadoRecarga()
            Dim idsSeleccionados As List(Of Integer) = CapturarIdsUnionSeleccionados()

            ' When omitirAmbito is True the scope reload and its cancellation check are both
            ' skipped.
            If Not omitirAmbito Then
                Await CargarSoloAmbitoAsync(False, snap)
                If OperacionCargaCancelada(token) Then Return
            End If

            ' Returning here still runs the Finally, so the UI is finalized and the counter is
            ' released.
            If Not DebeCargarDetalle(snap) Then Return

            ' The policy decides two things: whether a full fallback is allowed, and whether the
            ' partial path by affected ids is used at all.
            Dim sinFallback As Boolean = Not PorcentajeEndMarcajeRefresh.PermiteFallbackCompleto(detallePolicy)
            If PorcentajeEndMarcajeRefresh.UsarIdsParciales(detallePolicy, idsAfectadas) Then
                Await ActualizarDetalleUnionesAsync(snap, idsAfectadas, idsSeleccionados, sinFallback, expandirBloqueMuestreo)
                If OperacionCargaCancelada(token) Then Return
            Else
                ' The full path reloads from a snapshot adjusted by SnapTrasAccionMarcaje rather
                ' than the raw capture, and both Boolean arguments are passed as True.
                Dim snapDetalle As PorcentajeEndMarcajeRefresh.EstadoRecargaSnap = PorcentajeEndMarcajeRefresh.SnapTrasAccionMarcaje(snap)
                Await RecargarDetalleConSnapAsync(snapDetalle, idsSeleccionados, True, True)
                If OperacionCargaCancelada(token) Then Return
            End If

            ' Registration runs only after the detail reload finished uncancelled; it is not
            ' awaited and, unlike recalculation, does not check that _asunto is positive.
            If idsAfectadas IsNot Nothing AndAlso idsAfectadas.Count > 0 Then
                Dim idsRegistro As List(Of Integer) = idsAfectadas.Distinct().ToList()
                Dim asuntoRegistro As Integer = _asunto
                Dim authId = _auth_id
                Task.Run(Sub() RegistrarUnionesAfectadas(asuntoRegistro, idsRegistro, authId))
            End If
        Finally
            TelemetriaUi.AccionActual = ""
            EjecutarEnUi(AddressOf FinalizarRecargaTrasAccionUi)
            Interlocked.Decrement(_recargaTrasAccionEnCurso)
            sw.Stop()
            ' The elapsed time is logged for every call that passed the overlap check, including
            ' early returns and exceptions.
            TelemetriaUi.Registrar(If(String.IsNullOrEmpty(accionTel), "marcaje_end.recarga_tras_accion", accionTel), CInt(sw.ElapsedMilliseconds), Nothing, Nothing, Nothing, _asunto, Nothing, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' A shorthand that always reloads the scope and never expands the sampling block.
    ''' </summary>
    Private Async Function RecargarAmbitoYDetalleAsync(Optional idsAfectadas As List(Of Integer) = Nothing,
                                                       Optional detallePolicy As PorcentajeEndMarcajeRefresh.DetallePolicy = PorcentajeEndMarcajeRefresh.DetallePolicy.ParcialConFallback) As Task
        Await RecargarDatosTrasAccionAsync(idsAfectadas, detallePolicy, False, False)
    End Function

    Private Async Sub OnRemesaInformeIgnorarFiltrosChanged(sender As Object, e As EventArgs)
        ' Reacts only when not loading and at least one of the remesa, informe or scope ids is
        ' positive.
        If _cargando OrElse (_idRemesaFiltroDetalle <= 0 AndAlso _idInformeFiltroDetalle <= 0 AndAlso _idAlcanceFiltroDetalle <= 0) Then Return
        _cargaDetalleExplicita = True
        Await RecargarDetalleAsync()
    End Sub

    Private Async Sub OnFiltrarDetalleRemesa(sender As Object, e As EventArgs)
        Dim idRemesa As Integer = IdRemesaSeleccionada()
        If idRemesa <= 0 Then
            MessageBox.Show("Seleccione una remesa válida en el combo.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' During a load the filter state is updated but the reload is deferred through
        ' _pendienteRecargaDetalle, and notes are not notified.
        If _cargando Then
            If _idRemesaFiltroDetalle = idRemesa Then
                _idRemesaFiltroDetalle = 0
                RestaurarFiltrosDetalleSuspendidos()
            Else
                SuspenderFiltrosDetalleParaExclusivo(2)
                _idRemesaFiltroDetalle = idRemesa
                _idInformeFiltroDetalle = 0
                _idAlcanceFiltroDetalle = 0
                If chkRemesaInformeIgnorarFiltros IsNot Nothing Then
                    chkRemesaInformeIgnorarFiltros.Checked = True
                End If
            End If
            ActualizarBotonesFiltroRemesaInforme()
            ' Explicit detail loading stays on only while an exclusive filter is still active, so
            ' toggling the filter off normally turns it off.
            _cargaDetalleExplicita = HayFiltroExclusivoDetalleActivo()
            _pendienteRecargaDetalle = True
            Return
        End If
        ' Choosing the remesa already in the filter clears it and restores the suspended filters;
        ' a different remesa replaces any informe or scope filter.
        If _idRemesaFiltroDetalle = idRemesa Then
            _idRemesaFiltroDetalle = 0
            RestaurarFiltrosDetalleSuspendidos()
        Else
            SuspenderFiltrosDetalleParaExclusivo(2)
            _idRemesaFiltroDetalle = idRemesa
            _idInformeFiltroDetalle = 0
            _idAlcanceFiltroDetalle = 0
            If chkRemesaInformeIgnorarFiltros IsNot Nothing Then
                chkRemesaInformeIgnorarFiltros.Checked = True
            End If
        End If
        ActualizarBotonesFiltroRemesaInforme()
        _cargaDetalleExplicita = HayFiltroExclusivoDetalleActivo()
        Await RecargarDetalleAsync()
        NotificarCambioContextoNotas()
    End Sub

    Private Async Sub OnFiltrarDetalleInforme(sender As Object, e As EventArgs)
        Dim idInforme As Integer = IdInformeSeleccionado()
        If idInforme <= 0 Then
            MessageBox.Show("Seleccione un informe válido en el combo.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If _cargando Then
            If _idInformeFiltroDetalle = idInforme Then
                _idInformeFiltroDetalle = 0
                RestaurarFiltrosDetalleSuspendidos()
            Else
                SuspenderFiltrosDetalleParaExclusivo(3)
                _idInformeFiltroDetalle = idInforme
                _idRemesaFiltroDetalle = 0
                _idAlcanceFiltroDetalle = 0
                If chkRemesaInformeIgnorarFiltros IsNot Nothing Then
                    chkRemesaInformeIgnorarFiltros.Checked = True
                End If
            End If
            ActualizarBotonesFiltroRemesaInforme()
            _cargaDetalleExplicita = HayFiltroExclusivoDetalleActivo()
            _pendienteRecargaDetalle = True
            Return
        End If
        If _idInformeFiltroDetalle = idInforme Then
            _idInformeFiltroDetalle = 0
            RestaurarFiltrosDetalleSuspendidos()
        Else
            ' The union count is checked in the background only on the non-loading path; a count
            ' of zero just warns, and the filter is still applied.
            Dim nUniones As Integer = Await Task.Run(Function() ContarUnionesInforme(idInforme))
            If nUniones <= 0 Then
                Dim homologo As PorcentajeEndLiberacionConsultas.InformeHomologoMarcaje = Await Task.Run(Function() BuscarInformeHomologo(idInforme))
                Dim msg As String = "El informe seleccionado no tiene uniones vinculadas (gstpr_wm_end_requeridos_r_i)." & vbCrLf & "El grid quedará vacío hasta marcar uniones y asociarlas al informe."
                ' A similar informe is mentioned only when it has linked unions; ids are formatted
                ' with the invariant culture.
                If homologo.NUniones > 0 Then
                    msg = msg & vbCrLf & vbCrLf & "Existe un informe muy parecido (" & homologo.IdInforme.ToString(CultureInfo.InvariantCulture) & ") " & homologo.CodInforme & " con " & homologo.NUniones.ToString(CultureInfo.InvariantCulture) & " unión(es) vinculada(s)."
                End If
                MessageBox.Show(msg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            SuspenderFiltrosDetalleParaExclusivo(3)
            _idInformeFiltroDetalle = idInforme
            _idRemesaFiltroDetalle = 0
            _idAlcanceFiltroDetalle = 0
            If chkRemesaInformeIgnorarFiltros IsNot Nothing Then
                chkRemesaInformeIgnorarFiltros.Checked = True
            End If
        End If
        ActualizarBotonesFiltroRemesaInforme()
        _cargaDetalleExplicita = HayFiltroExclusivoDetalleActivo()
        ' The notes context is notified only after the detail reload has been awaited.
        Await RecargarDetalleAsync()
        NotificarCambioContextoNotas()
    End Sub

End Class
