' Reloads the marking form's scope and detail grids in the background and applies the results on
' the UI thread, with a shared integer token, _cargaToken, that decides which load may still
' write. RecargarTodoAsync compares a snapshot of the current filters with the last fully applied
' one. A change of only the scope view reloads just the scope, and a change of only the
' field/workshop field reloads just the detail. Any other change runs the scope query, plus the
' detail query when allowed, in parallel. The detail paths end in RecargarDetalleConSnapAsync,
' except when the in-memory field/workshop refresh succeeds. Each load that starts work increments
' the token, so older loads drop their results.
Imports System.Threading

Partial Public Class PorcentajeEnd_Marcaje
    Inherits System.Windows.Forms.Form

    Private Async Function RecargarTodoAsync() As Task
        Dim estado As PorcentajeEndMarcajeRefresh.EstadoRecargaSnap
        ' This reload claims the token. For example, if it gets 4 and a detail reload then raises
        ' the token to 5, every later check sees 4 <> 5 and returns without touching the grids.
        Dim cargaActual As Integer = Interlocked.Increment(_cargaToken)
        estado = CapturarEstadoRecarga()

        ' Fast paths are only tried after one full reload has succeeded, and always against the
        ' last applied snapshot. Each fast path stores the new snapshot so the next comparison
        ' starts from it.
        If _snapUltimaRecargaValida AndAlso SoloCambioVistaAmbitoMarcaje(_snapUltimaRecarga, estado) Then
            Await CargarSoloAmbitoAsync(False, estado)
            _snapUltimaRecarga = estado
            ProgramarActualizarContadoresFiltrosRapidos()
            Return
        End If

        ' The snapshot still advances even when DebeCargarDetalle refuses the detail load. The
        ' field/workshop path takes its own token inside the called method.
        If _snapUltimaRecargaValida AndAlso SoloCambioCampoTallerMarcaje(_snapUltimaRecarga, estado) Then
            If DebeCargarDetalle(estado) Then
                Await RecargarDetalleCampoTallerAsync(estado)
            End If
            _snapUltimaRecarga = estado
            ProgramarActualizarContadoresFiltrosRapidos()
            Return
        End If

        ' Decided once from the snapshot so that launching the detail task and reading its result
        ' later agree.
        Dim precargarDetalle As Boolean = DebeCargarDetalle(estado)

        ' Stopping the detail filter timer keeps it from firing while this reload runs.
        If _timerFiltroDetalle IsNot Nothing Then
            _timerFiltroDetalle.Stop()
        End If
        EjecutarEnUi(Sub()
                          PrecargarDatosMarcajeDesdeFiltro()
                      End Sub)

        Try
            TelemetriaUi.AccionActual = "marcaje_end.recarga_todo"
            ActualizarEstado()

            ' Locals are captured by the Task.Run lambdas, so the background queries read these
            ' values, including _asunto copied into idrAsunto, rather than fields the UI can
            ' change meanwhile.
            Dim snapLocal As PorcentajeEndMarcajeRefresh.EstadoRecargaSnap = estado
            Dim ambito As System.Data.DataTable = Nothing
            Dim dtDetalleContadores As System.Data.DataTable = Nothing
            Dim idrAsunto As Integer = _asunto
            Dim limiteDetalleActivo As Integer = LimiteFilasActivo()
            Dim filtroMarcaje As PorcentajeEndLiberacionConsultas.FiltroMarcajeEnd = snapLocal.FiltroMarcaje
            Dim progresoDetalle As Action(Of Integer, Integer) = Nothing

            ' A progress callback exists only for a detail load with no row limit (limit zero or
            ' negative). With a positive limit it stays Nothing.
            If precargarDetalle AndAlso limiteDetalleActivo <= 0 Then
                progresoDetalle = CrearProgresoCargaDetalleSinLimite()
            End If

            ' The scope query and the optional detail query run concurrently on the thread pool.
            ' Each stopwatch starts when its task is launched.
            Dim taskAmbito As Task(Of System.Data.DataTable) = Task.Run(Function()
                                          Return PorcentajeEndMarcajeResumen.ObtenerAmbitoCruzadoMarcaje(
                                              snapLocal.Batch, idrAsunto, snapLocal.IdArea,
                                              snapLocal.IsoFiltro, snapLocal.CodEndDet, snapLocal.CodIsoDet,
                                              snapLocal.SoloSugeridas, snapLocal.SoloBatchPend, Nothing,
                                              filtroMarcaje)
                                      End Function)

            Dim swAmbito As Stopwatch = Stopwatch.StartNew()
            Dim taskDetalle As Task(Of System.Data.DataTable) = Nothing
            Dim swDetalle As Stopwatch = Nothing

            If precargarDetalle Then
                swDetalle = Stopwatch.StartNew()
                taskDetalle = Task.Run(Function()
                                           Return PorcentajeEndDetalleCarga.CargarPendProyecto(
                                               idrAsunto, snapLocal.Batch, snapLocal.IsoFiltro, movimiento:=Nothing,
                                               codEndDet:=snapLocal.CodEndDet, codIsoDet:=snapLocal.CodIsoDet,
                                               idArea:=snapLocal.IdArea, soloSugeridas:=snapLocal.SoloSugeridas,
                                               soloBatchPend:=snapLocal.SoloBatchPend,
                                               limiteFilas:=limiteDetalleActivo,
                                               progresoDetalle:=progresoDetalle,
                                               filtroMarcaje:=filtroMarcaje)
                                       End Function)
            End If

            ' Await rethrows a failure of the scope query into the Catch below. The token is
            ' checked before any telemetry or state is written.
            Await taskAmbito
            If cargaActual <> _cargaToken Then Return
            swAmbito.Stop()
            _ultimoMsAmbito = swAmbito.ElapsedMilliseconds
            TelemetriaUi.Registrar("marcaje_end.recarga_ambito", CInt(_ultimoMsAmbito), Nothing, Nothing, Nothing, idrAsunto, Nothing, Nothing)

            ambito = taskAmbito.Result

            ' Only when the filter shows circuits or isometrics are end codes needed. They come
            ' from the scope pivot, and if that yields none, from every marked end code of the
            ' asunto. Otherwise Nothing is passed on.
            Dim codEnds As List(Of String) = Nothing
            If filtroMarcaje IsNot Nothing AndAlso
               (filtroMarcaje.VerCircuitos OrElse filtroMarcaje.VerIsometricos) Then
                codEnds = ExtraerCodEndsDesdePivotAmbito(ambito)
                If codEnds.Count = 0 Then
                    codEnds = PorcentajeEndLiberacionConsultas.CargarCodEndsMarcajeAsunto(idrAsunto)
                End If
            End If

            Dim filtroAplicado As PorcentajeEndLiberacionConsultas.FiltroMarcajeEnd = filtroMarcaje
            Dim codEndsAplicados As List(Of String) = codEnds

            ' The scope and quick filter are applied before awaiting the detail, so they appear
            ' while the detail is still loading.
            EjecutarEnUi(Sub()
                             _ambitoCruzadoMarcaje = ambito
                             AplicarFiltroRapidoUnificadoMarcaje(filtroAplicado, _ambitoCruzadoMarcaje, codEndsAplicados)
                             AplicarCoincidenciaIsoPendProyectoAContadores()
                         End Sub)

            ' -1 in _ultimoMsDetalle marks a reload that ran no detail query.
            If Not precargarDetalle OrElse taskDetalle Is Nothing Then
                _ultimoMsDetalle = -1
            Else
                Await taskDetalle

                If swDetalle IsNot Nothing Then
                    swDetalle.Stop()
                End If
                _ultimoMsDetalle = If(swDetalle IsNot Nothing, swDetalle.ElapsedMilliseconds, 0L)
                ' The origin label is cargar_todo when _sinLimiteGrids is set, else explicito when
                ' _cargaDetalleExplicita is set, else filtros. Telemetry is logged before the
                ' token check, so superseded loads still report their time.
                Dim origenRecargaTodo As String = If(_sinLimiteGrids, "cargar_todo", If(_cargaDetalleExplicita, "explicito", "filtros"))
                RegistrarTelemetriaDetalle("marcaje_end.recarga_detalle", _ultimoMsDetalle, snapLocal, origenRecargaTodo)
                If cargaActual <> _cargaToken Then
                    Return
                End If
                dtDetalleContadores = taskDetalle.Result
            End If

            ' This check also covers the path with no detail task.
            If cargaActual <> _cargaToken Then
                Return
            End If

            Dim filtroMarcajeUi As PorcentajeEndLiberacionConsultas.FiltroMarcajeEnd = snapLocal.FiltroMarcaje
            Dim ambitoUsado As System.Data.DataTable = ambito

            ' Counters use a scope rebuilt from the detail pivot only when all of these hold:
            ' detail rows are loaded, the table is pivot-shaped, neither circuits nor isometrics
            ' are shown, and no batch is set. An empty rebuilt table keeps the original scope.
            If precargarDetalle AndAlso dtDetalleContadores IsNot Nothing AndAlso
                dtDetalleContadores.Rows.Count > 0 AndAlso
                PorcentajeEndGridEstilo.EsTablaDetallePivot(dtDetalleContadores) Then
                If filtroMarcajeUi Is Nothing OrElse
                    (Not filtroMarcajeUi.VerCircuitos AndAlso
                     Not filtroMarcajeUi.VerIsometricos) Then
                    If String.IsNullOrWhiteSpace(snapLocal.Batch) Then
                        Dim ambitoDetCont As System.Data.DataTable =
                            PorcentajeEndMarcajeResumen.ConstruirAmbitoPorEndDesdePivotDetalle(
                                dtDetalleContadores, idrAsunto)
                        If ambitoDetCont IsNot Nothing AndAlso ambitoDetCont.Rows.Count > 0 Then
                            ambitoUsado = ambitoDetCont
                        End If
                    End If
                End If
            End If

            ' The summary is rebuilt from the stored scope, not from ambitoUsado, which feeds only
            ' the counters. Errors while clearing dgvAmbito are ignored so the summary always gets
            ' rebuilt.
            EjecutarEnUi(Sub()
                             Dim ambitoApi As System.Data.DataTable = _ambitoCruzadoMarcaje
                             TelemetriaUi.MedirSeccion("marcaje_end.recarga.resumen", Sub()
                                                                                          OrigenPivot = "getBuckets"
                                                                                          Try
                                                                                              dgvAmbito.DataSource = Nothing
                                                                                              dgvAmbito.Rows.Clear()
                                                                                              dgvAmbito.Columns.Clear()
                                                                                              dgvAmbito.Refresh()
                                                                                          Catch
                                                                                          End Try
                                                                                          ActualizarResumenMarcaje()
                                                                                      End Sub,
                                                 filas:=If(ambitoApi Is Nothing, 0, ambitoApi.Rows.Count))
                             ActualizarEstado()
                             ActualizarContadoresVisiblesMarcaje(dtDetalleContadores, filtroMarcajeUi, ambitoUsado)
                             AplicarColoresUnaPasada()
                         End Sub)

            ' The snapshot is marked valid only after a full pass. An exception leaves the
            ' previous good snapshot as the base for the fast paths.
            _snapUltimaRecarga = estado
            _snapUltimaRecargaValida = True

        Catch ex As Exception
            ' Errors from a load that was already superseded are dropped without a message.
            If cargaActual <> _cargaToken Then Return
            EjecutarEnUi(Sub()
                             MessageBox.Show("Error de Recarga: " & ex.Message, "Error de Recarga", MessageBoxButtons.OK, MessageBoxIcon.Error)
                         End Sub)
        Finally
            TelemetriaUi.AccionActual = ""
            If cargaActual = _cargaToken Then
                ' A detail load this reload superseded no longer hides its loading panel, so it is hidden here.
                MostrarCargaPanel("detalle", False)
                ' Only the load still holding the token consumes the pending flags. A pending full
                ' reload wins over a pending detail reload, and both flags are cleared.
                Dim recargarTodo As Boolean = _pendienteCargarTodo
                Dim recargarDetalle As Boolean = _pendienteRecargaDetalle
                If recargarTodo Then _pendienteCargarTodo = False
                If recargarDetalle Then _pendienteRecargaDetalle = False
                EjecutarEnUi(Sub()
                                 ' Marked-circuit counts and worked quantities are refreshed only
                                 ' when the scope grid is bound to a DataTable.
                                 If TypeOf dgvAmbito.DataSource Is System.Data.DataTable Then
                                     CantidadCircuitosMarcados()
                                     PrecargarCantidadesTrabajadasEjecucionLocal()
                                 End If
                                 ' A reload asked for while this one ran is started now.
                                 If recargarTodo Then
                                     ' Started without Await. It takes a new token, so any later
                                     ' check in this call would already fail.
                                     RecargarTodoAsync()
                                 ElseIf recargarDetalle Then
                                     RecargarDetalleAsync()
                                 End If
                             End Sub)
            End If
        End Try
    End Function

    ''' <summary>
    ''' The union ids selected now are passed on so the selection can be restored after the grid is
    ''' refilled.
    ''' </summary>
    Private Async Function RecargarDetalleAsync() As Task
        Dim estado As PorcentajeEndMarcajeRefresh.EstadoRecargaSnap = CapturarEstadoRecarga()
        Await RecargarDetalleConSnapAsync(estado, CapturarIdsUnionSeleccionados())
    End Function

    Private Async Function RecargarDetalleCampoTallerAsync(ByVal snap As PorcentajeEndMarcajeRefresh.EstadoRecargaSnap) As Task
        ' When the snapshot does not allow a detail load, the grid is cleared with a reason
        ' message and no token is taken, so running loads are not cancelled.
        If Not DebeCargarDetalle(snap) Then
            EjecutarEnUi(Sub() LimpiarGridDetalleMarcaje("el detalle está vacío, cerrado o en proyecto"))
            Return
        End If
        Dim idsUnion As List(Of Integer) = CapturarIdsUnionSeleccionados()

        Dim limiteActivo As Integer = LimiteFilasActivo()
        ' The key combines the asunto, end and iso codes, batch, area, flags, row limit and
        ' filter. An in-memory refresh is used only when PuedeRefrescarDetalleCampoTallerEnMemoria
        ' accepts that key; otherwise the full query runs.
        Dim claveSnap As String = PorcentajeEndLiberacionConsultas.ClaveCargaDetalleMarcajeEnd(
            _asunto, snap.CodEndDet, snap.CodIsoDet, snap.Batch, snap.IdArea,
            snap.SoloSugeridas, snap.SoloBatchPend, limiteActivo, snap.FiltroMarcaje)
        If Not PorcentajeEndLiberacionConsultas.PuedeRefrescarDetalleCampoTallerEnMemoria(claveSnap) Then
            Await RecargarDetalleConSnapAsync(snap, idsUnion)
            Return
        End If

        ' The token is taken only after the decision, so the fallback above increments it once,
        ' inside RecargarDetalleConSnapAsync.
        Dim cargaToken As Integer = Interlocked.Increment(_cargaToken)
        Try
            Dim sw As Stopwatch = Stopwatch.StartNew()
            Dim taskDetalle As Task(Of System.Data.DataTable) =
                Task.Run(Function() CargarDetalleCampoTallerSinReconsulta(snap, idsUnion, limiteActivo))
            Await taskDetalle
            sw.Stop()
            If cargaToken <> _cargaToken Then Return
            _ultimoMsDetalle = sw.ElapsedMilliseconds
            RegistrarTelemetriaDetalle("marcaje_end.refresh_campo_taller", _ultimoMsDetalle, snap, "campo_taller")

            Dim dt As System.Data.DataTable = taskDetalle.Result
            ' A Nothing result from the in-memory path falls back to the full query, which takes a
            ' newer token than this one.
            If dt Is Nothing Then
                Await RecargarDetalleConSnapAsync(snap, idsUnion)
                Return
            End If

            EjecutarEnUi(Sub() AplicarGridDetalleMarcaje(dt, snap))
        Catch ex As Exception
            If cargaToken <> _cargaToken Then Return
            EjecutarEnUi(Sub()
                             ' The detail selection is saved before the error popup and restored
                             ' after it, so an error does not lose what the user had selected.
                             CapturarSeleccionDetalleGrid()
                             Dim mensaje As String = If(String.IsNullOrWhiteSpace(ex.Message), "Error al actualizar el detalle.", "Error al actualizar el detalle: " & ex.Message)
                             MarcajeEmergente.MostrarError(dgvDetalle, mensaje)
                             RestaurarSeleccionDetalleGrid()
                         End Sub)
        End Try
    End Function

    Private Async Function RecargarDetalleConSnapAsync(ByVal snap As PorcentajeEndMarcajeRefresh.EstadoRecargaSnap,
                                                      ByVal idsSeleccion As List(Of Integer),
                                                      Optional ByVal trasAccionMarcaje As Boolean = False,
                                                      Optional ByVal gestionarPanelCarga As Boolean = True) As Task
        ' After a marking action the snapshot is replaced by the adjusted one, and every later
        ' check, query and telemetry call in this method uses that adjusted snapshot.
        Dim snapDetalle As PorcentajeEndMarcajeRefresh.EstadoRecargaSnap =
            If(trasAccionMarcaje, PorcentajeEndMarcajeRefresh.SnapTrasAccionMarcaje(snap), snap)
        If Not DebeCargarDetalle(snapDetalle) Then
            EjecutarEnUi(Sub() LimpiarGridDetalleMarcaje("el detalle está vacío, cerrado o en proyecto"))
            Return
        End If
        ' The token is taken only past the guard, for the same reason as in the field/workshop
        ' path.
        Dim cargaToken As Integer = Interlocked.Increment(_cargaToken)
        ' Callers that manage the loading panel themselves pass gestionarPanelCarga False.
        If gestionarPanelCarga Then MostrarCargaPanel("detalle", True)

        Try
            Dim limiteDetalleActivo As Integer = LimiteFilasActivo()
            Dim sw As Stopwatch = Stopwatch.StartNew()
            Dim taskDetalle As Task(Of System.Data.DataTable) = Task.Run(Function()
                                                                           Return CargarDetallePivotAmbitoConSnapshot(snapDetalle, limiteDetalleActivo, trasAccionMarcaje)
                                                                       End Function)
            Await taskDetalle
            sw.Stop()
            If cargaToken <> _cargaToken Then Return
            ' _ultimoMsDetalle is updated only for after-action loads. Telemetry is labelled
            ' fallback_accion or filtros accordingly.
            If trasAccionMarcaje Then _ultimoMsDetalle = sw.ElapsedMilliseconds
            RegistrarTelemetriaDetalle("marcaje_end.recarga_detalle", sw.ElapsedMilliseconds, snapDetalle, If(trasAccionMarcaje, "fallback_accion", "filtros"))
            Dim dt As System.Data.DataTable = taskDetalle.Result
            ' The table and the saved selection are handed to CompletarRecargaDetalleMarcaje on
            ' the UI thread.
            EjecutarEnUi(Sub() CompletarRecargaDetalleMarcaje(dt, snapDetalle, idsSeleccion, trasAccionMarcaje))
        Catch ex As Exception
            If cargaToken <> _cargaToken Then Return
            EjecutarEnUi(Sub()
                             CapturarSeleccionDetalleGrid()
                             Dim mensaje As String = If(String.IsNullOrWhiteSpace(ex.Message), "Error al actualizar el detalle.", "Error al actualizar el detalle: " & ex.Message)
                             MarcajeEmergente.MostrarError(dgvDetalle, mensaje)
                             RestaurarSeleccionDetalleGrid()
                         End Sub)
        Finally
            ' The panel is hidden only by the load that still holds the token and that showed the
            ' panel itself.
            If cargaToken = _cargaToken AndAlso gestionarPanelCarga Then MostrarCargaPanel("detalle", False)
        End Try
    End Function

End Class
