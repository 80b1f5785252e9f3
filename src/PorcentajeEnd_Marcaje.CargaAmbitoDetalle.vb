' Loads the scope pivot and refreshes the detail grid for the current subject, moving every query
' onto the thread pool and every grid change back onto the UI thread. A circuit search clears the
' detail filters and reloads only the pivot. Marking actions refresh changed unions row by row and
' fall back to a full detail reload when that fails. The shared _bloqueDetalleFallido flag carries
' that outcome from each chunk back to the chunking call. Report generation runs the summary and
' detail queries at the same time.
Imports System.Data
Imports System.Data.OleDb
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml.Wordprocessing
Imports MySqlConnector
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports System.Collections.Concurrent
Imports System.Threading.Tasks


Partial Public Class PorcentajeEnd_Marcaje
    Inherits System.Windows.Forms.Form

    Private Async Sub OnBuscarCircuito(sender As Object, e As EventArgs)
        ' While _cargando is set the click is ignored, so filters are not reset during a load.
        If _cargando Then Return
        LimpiarFiltrosExclusivosDetalle()
        _filtroCircuitoDetalle = ""
        _filtroEndDetalle = ""
        _cargaDetalleExplicita = False
        Await CargarSoloAmbitoAsync(False)
    End Sub

    Private Async Function CargarSoloAmbitoAsync(Optional limpiarDetalle As Boolean = True,
                                                 Optional snap As PorcentajeEndMarcajeRefresh.EstadoRecargaSnap? = Nothing) As Task
        ' A snapshot passed in by the caller wins; otherwise the current form state is captured,
        ' so the whole query uses one set of filters.
        Dim estado = If(snap, CapturarEstadoRecarga())
        MostrarCargaPanel("ambito", True)
        Try
            Dim filtroCabecera = estado.FiltroMarcaje
            Dim limiteFilas = LimiteFilasActivo()
            ' The filter and row limit are read into locals before Task.Run, so the background
            ' query does not read form state.
            Dim dtPivot = Await Task.Run(Function() ConsultasSharedMarcajeEnd.CargarPivotAmbito(_asunto, filtroCabecera, limiteFilas))
            Dim codEnds As List(Of String) = Nothing
            ' End codes are needed only when circuits or isometrics are shown. If the pivot yields
            ' none, every marking end code of _asunto is loaded instead.
            If filtroCabecera IsNot Nothing AndAlso (filtroCabecera.VerCircuitos OrElse filtroCabecera.VerIsometricos) Then
                codEnds = ExtraerCodEndsDesdePivotAmbito(dtPivot)
                If codEnds.Count = 0 Then
                    codEnds = PorcentajeEndLiberacionConsultas.CargarCodEndsMarcajeAsunto(_asunto)
                End If
            End If
            ' The grid is changed only on the UI thread.
            EjecutarEnUi(Sub()
                             AplicarPivotAmbito(dtPivot, codEnds)
                         End Sub)
        Finally
            ' Runs even when the query throws, so the loading panel is always hidden.
            MostrarCargaPanel("ambito", False)
        End Try
    End Function

    ''' <summary>Recorre las filas visibles del detalle.</summary>
    Private Iterator Function EnumerarFilasDetalleVisibles() As IEnumerable(Of DataGridViewRow)
        If dgvDetalle Is Nothing Then Exit Function
        For Each fila As DataGridViewRow In dgvDetalle.Rows
            If fila.IsNewRow OrElse Not fila.Visible Then Continue For
            Yield fila
        Next
    End Function

    ''' <summary>
    ''' Set by each single-chunk refresh to True when partial refresh failed; the chunking call
    ''' reads it after each await.
    ''' </summary>
    Private _bloqueDetalleFallido As Boolean

    Private Async Function ActualizarDetalleUnionesAsync(snap As PorcentajeEndMarcajeRefresh.EstadoRecargaSnap,
                                                         idsUniones As List(Of Integer),
                                                         idsSeleccion As List(Of Integer),
                                                         Optional evitarRecargaCompleta As Boolean = False,
                                                         Optional expandirBloqueMuestreo As Boolean = False) As Task
        ' A null or empty list refreshes nothing and leaves _bloqueDetalleFallido unchanged.
        If idsUniones Is Nothing OrElse idsUniones.Count = 0 Then Return

        Dim snapRecarga = PorcentajeEndMarcajeRefresh.SnapTrasAccionMarcaje(snap)

        ' For example, with a limit of 200 and 450 ids, the chunks hold 200, 200 and 50. Chunks
        ' run with full reload suppressed, and at most one full reload follows if any chunk
        ' failed.
        If idsUniones.Count > MaxUnionesRefreshParcialDetalle Then
            Dim bloques As New List(Of List(Of Integer))
            For i = 0 To idsUniones.Count - 1 Step MaxUnionesRefreshParcialDetalle
                Dim n = System.Math.Min(MaxUnionesRefreshParcialDetalle, idsUniones.Count - i)
                bloques.Add(idsUniones.GetRange(i, n))
            Next
            Dim falloBloque = False
            For Each bloque In bloques
                ' Reset before each chunk so an earlier chunk's failure is not read as this one's.
                _bloqueDetalleFallido = False
                Await ActualizarDetalleUnionesAsync(snap, bloque, idsSeleccion, True, False)
                If _bloqueDetalleFallido Then falloBloque = True
            Next
            If falloBloque AndAlso Not evitarRecargaCompleta Then
                Await RecargarDetalleConSnapAsync(snapRecarga, idsSeleccion, True, False)
            End If
            ' Leaves the combined result for any outer caller.
            _bloqueDetalleFallido = falloBloque
            Return
        End If

        Dim sw = Stopwatch.StartNew()
        Dim usoRecargaCompleta = False
        Try
            Dim asunto = _asunto
            ' Cached entries for these unions are dropped first, so the partial query reads
            ' current data.
            PorcentajeEndLiberacionConsultas.InvalidarCachePortadoresBatchesDeUniones(asunto, idsUniones)
            Dim dtParcial = Await Task.Run(Function()
                                               Return PorcentajeEndLiberacionConsultas.CargarDetalleMarcajeEndPorUniones(asunto, idsUniones, "", "", "", 0, False, False, Nothing, True)
                                           End Function)
            ' An empty result, zero rows added to the grid, or any exception counts as failure.
            If dtParcial Is Nothing OrElse dtParcial.Rows.Count = 0 Then
                usoRecargaCompleta = True
            Else
                Dim agregue = PorcentajeEndMarcajeRefresh.AgregarFilasDetalleEnGrid(
                    dgvDetalle, dtParcial, idsSeleccion, expandirBloqueMuestreo)
                If agregue = 0 Then usoRecargaCompleta = True
            End If
        Catch
            usoRecargaCompleta = True
        End Try
        sw.Stop()
        ' Telemetry is recorded only for a successful partial refresh.
        _bloqueDetalleFallido = usoRecargaCompleta
        If Not usoRecargaCompleta Then
            RegistrarTelemetriaDetalle("marcaje_end.refresh_parcial", sw.ElapsedMilliseconds, snapRecarga, "parcial")
        End If
        ' The full reload uses the post-marking snapshot and keeps the selected ids.
        If usoRecargaCompleta AndAlso Not evitarRecargaCompleta Then
            Await RecargarDetalleConSnapAsync(snapRecarga, idsSeleccion, True, False)
        End If
    End Function

    Public Async Function ObtenerDetalleParaResumenInformeAsync() As Task(Of (DataTable, DataTable))
        Dim estado = CapturarEstadoRecarga()
        Dim idArea = IdAreaResumen(estado)
        Dim filtroArea = FiltroMarcajeSoloAreaProyecto(_asunto, estado.FiltroMarcaje, idArea)
        ' Not awaited yet, so the detail query can run at the same time. The filter is narrowed to
        ' the project area.
        Dim tareaResumen = Task.Run(Function() ConsultasSharedMarcajeEnd.CargarPivotAmbito(_asunto, filtroArea, LimiteFilasActivo()))
        Dim tareaDetalle As Task(Of DataTable) = Nothing
        ' When no detail is needed, Nothing is returned as the first tuple item.
        If DebeCargarDetalle(estado) Then
            tareaDetalle = Task.Run(Function() CargarDetalleResumenInforme(estado, idArea))
        End If
        Await tareaResumen
        Dim dtResumen = tareaResumen.Result
        Dim dtDetalle As DataTable = Nothing
        If tareaDetalle IsNot Nothing Then
            Await tareaDetalle
            dtDetalle = tareaDetalle.Result
        End If
        ' The tuple holds detail first and summary second, the reverse of the order the queries
        ' start.
        Return (dtDetalle, dtResumen)
    End Function

End Class
