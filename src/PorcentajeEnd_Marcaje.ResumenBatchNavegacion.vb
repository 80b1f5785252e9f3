' Drives the batch summary drill-down, which moves from a total of groups by service to a listing
' of one group's batches and then to one batch's detail. The current view is tracked in
' _resumenBatchVista, along with the active group, batch and end values. Before a detail is
' opened, _pilaResumenBatch saves the current state so the back handler can return to it. Tables
' are loaded on a worker thread with Task.Run and bound to the grids through EjecutarEnUi. Showing
' the total view resets the stack and every active value, so any view whose key is blank falls
' back to it.
Imports System.Globalization

Partial Public Class PorcentajeEnd_Marcaje
    Inherits System.Windows.Forms.Form

#Region "ResumenBatch - Carga"

    ''' <summary>
    ''' Rebuilds whichever view _resumenBatchVista names. A detail view with no batch number, or a
    ''' listing with no group, cannot be rebuilt, so both fall back to the total view. Errors are
    ''' only written to debug output and are not rethrown to callers.
    ''' </summary>
    Private Async Function CargarPanelResumenBatchAsync() As Task
        Try
            Select Case _resumenBatchVista

                Case "detalle"
                    If String.IsNullOrWhiteSpace(_resumenBatchNoActivo) Then
                        Await MostrarResumenBatchTotalAsync()
                        Return
                    End If

                    ' The loader runs on a worker thread, while binding and column setup run back
                    ' on the UI thread through EjecutarEnUi, since the grid belongs to that
                    ' thread.
                    Dim dt As DataTable = Await Task.Run(AddressOf CargarResumenBatchDetalleInterno)
                    EjecutarEnUi(
                        Sub()
                            dgvResumenBatch.AutoGenerateColumns = True
                            dgvResumenBatch.DataSource = dt
                            ConfigurarColumnasResumenBatchDetalle()
                        End Sub)

                Case "listado"
                    If String.IsNullOrWhiteSpace(_resumenBatchGrupoActivo) Then
                        Await MostrarResumenBatchTotalAsync()
                        Return
                    End If

                    Dim dt As DataTable = Await Task.Run(AddressOf CargarResumenBatchListadoInterno)
                    EjecutarEnUi(
                        Sub()
                            dgvResumenBatch.AutoGenerateColumns = True
                            dgvResumenBatch.DataSource = dt
                            ConfigurarColumnasResumenBatchEnd()
                        End Sub)

                Case Else
                    Await MostrarResumenBatchTotalAsync()

            End Select
        Catch ex As Exception
            EjecutarEnUi(Sub()
                             dgvResumenBatch.AutoGenerateColumns = True
             
                             System.Diagnostics.Debug.WriteLine("CargarPanelResumenBatchAsync Error: " & ex.Message)
                         End Sub)
        End Try
    End Function

    ''' <summary>
    ''' Clears the stack and all active keys before loading, so afterwards the back handler has
    ''' nothing to pop and simply shows this view again.
    ''' </summary>
    Private Async Function MostrarResumenBatchTotalAsync() As Task
        _pilaResumenBatch.Clear()
        _resumenBatchVista = "total"
        _resumenBatchGrupoActivo = ""
        _resumenBatchNoActivo = ""
        _resumenBatchEndActivo = ""

        Dim dt As DataTable = Await Task.Run(AddressOf CargarResumenBatchTotalInterno)
        EjecutarEnUi(
            Sub()
                ' Auto-generation is off here, so the grid shows only the columns it already
                ' defines, and AplicarFormatoGridAmbitoConGrupoTotal is applied after binding.
                dgvResumenBatchAmbito.AutoGenerateColumns = False
                dgvResumenBatchAmbito.DataSource = dt
                AplicarFormatoGridAmbitoConGrupoTotal(dgvResumenBatchAmbito)

            End Sub)
    End Function

#End Region

#Region "ResumenBatch - Navegacion"

    ''' <summary>
    ''' Back navigation. With an empty stack it redisplays the total view; otherwise it restores the
    ''' popped state. Only a saved listing is rebuilt, together with its group and end values, and
    ''' any other saved view reloads the total view.
    ''' </summary>
    Private Async Sub OnVolverResumenBatch(sender As Object, e As EventArgs)
        Try
            If _pilaResumenBatch.Count = 0 Then
                Await MostrarResumenBatchTotalAsync()
                Return
            End If
            Dim item = _pilaResumenBatch.Pop()
            Me.Cursor = Cursors.WaitCursor
            Try
                Select Case item.Vista

                    Case "listado"
                        Dim grupo = item.Grupo
                        _resumenBatchVista = "listado"
                        _resumenBatchGrupoActivo = grupo
                        _resumenBatchEndActivo = item.CodEnd
                        Dim dt As DataTable = Await Task.Run(Function() CargarResumenBatchListadoInterno(grupo))
                        EjecutarEnUi(
                            Sub()
                                dgvResumenBatch.AutoGenerateColumns = True
                                dgvResumenBatch.DataSource = dt
                                ConfigurarColumnasResumenBatchEnd()
                            End Sub)

                    Case Else
                        Await MostrarResumenBatchTotalAsync()

                End Select
            Finally
                ' Runs in Finally so the wait cursor is cleared even when the load throws.
                EjecutarEnUi(AddressOf RestaurarCursor)
            End Try
        Catch ex As Exception
            System.Diagnostics.Debug.WriteLine("OnVolverResumenBatch Error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The ambito grid's Tag names the view on display, and that decides whether a click drills
    ''' from the total into a listing or from a listing into a batch detail.
    ''' </summary>
    Private Async Sub OnResumenBatchCellClick(sender As Object, e As DataGridViewCellEventArgs)
        ' Clicks on the header row, whose index is -1, and clicks made while loading are ignored.
        If _cargando OrElse e.RowIndex < 0 Then Return

        Dim gridOrigen As String = Convert.ToString(dgvResumenBatchAmbito.Tag, System.Globalization.CultureInfo.InvariantCulture)
        Dim fila As DataGridViewRow = dgvResumenBatchAmbito.Rows(e.RowIndex)

        If String.Equals(gridOrigen, "pe_resumen_batch_total", StringComparison.Ordinal) Then
            If e.ColumnIndex < 0 Then Return
            Dim colName As String = dgvResumenBatchAmbito.Columns(e.ColumnIndex).Name
            ' The group and order columns are labels rather than counts, so clicking them opens
            ' nothing.
            If String.Equals(colName, "grupo", StringComparison.Ordinal) OrElse
               String.Equals(colName, "orden", StringComparison.Ordinal) Then Return

            Dim grupo As String = Convert.ToString(fila.Cells("grupo").Value, CultureInfo.InvariantCulture).Trim()
            ' The Total summary row has no single group to list.
            If String.Equals(grupo, "Total", StringComparison.OrdinalIgnoreCase) Then Return

            Dim nombreServicio As String = ""
            ' The Total column passes an empty service name, and any other column name is used as
            ' the service. For example, clicking a column named X in group A lists A's batches
            ' with X as the service.
            If Not String.Equals(colName, "Total", StringComparison.Ordinal) Then
                nombreServicio = colName
            End If

            ' Only a cell with a positive count opens a listing.
            If EnteroCelda(fila, colName) <= 0 Then Return

            EjecutarEnUi(AddressOf MostrarResumenBatchExpandir)
            Try
                ' This path pushes nothing onto the stack.
                _resumenBatchVista = "listado"
                _resumenBatchGrupoActivo = grupo
                Dim dt As DataTable = Await Task.Run(Function() CargarResumenBatchListadoInterno(grupo, nombreServicio))
                EjecutarEnUi(
                    Sub()
                        dgvResumenBatch.AutoGenerateColumns = True
                        dgvResumenBatch.DataSource = dt
                        ConfigurarColumnasResumenBatchEnd()
                    End Sub)
            Finally
                EjecutarEnUi(AddressOf RestaurarCursor)
            End Try

        ElseIf String.Equals(gridOrigen, "pe_listado_batch", StringComparison.Ordinal) Then
            Dim batchNo As String = Convert.ToString(fila.Cells("batch_no_ep").Value, CultureInfo.InvariantCulture).Trim()
            Dim codEnd As String = Convert.ToString(fila.Cells("cod_end").Value, CultureInfo.InvariantCulture).Trim()
            ' A row with a blank batch number has no detail to show.
            If String.IsNullOrWhiteSpace(batchNo) Then Return

            EjecutarEnUi(AddressOf MostrarResumenBatchExpandir)
            Try
                ' The current view is saved before loading, so OnVolverResumenBatch can return to
                ' this listing with its group and end values.
                _pilaResumenBatch.Push(New ResumenBatchPilaItem With {
                    .Vista = _resumenBatchVista,
                    .Grupo = _resumenBatchGrupoActivo,
                    .BatchNo = _resumenBatchNoActivo,
                    .CodEnd = _resumenBatchEndActivo
                })

                Dim dtDet As DataTable = Await Task.Run(Function() CargarResumenBatchDetalleInterno(batchNo))
                EjecutarEnUi(
                    Sub()
        
                        ' Columns are defined by AplicarColumnasExplode before the table is bound,
                        ' because auto-generation is off and binding fills only the columns
                        ' already present.
                        dgvResumenBatchAmbito.AutoGenerateColumns = False
                        AplicarColumnasExplode(dgvResumenBatchAmbito, batchNo, codEnd)
                        dgvResumenBatchAmbito.DataSource = dtDet
                    End Sub)
            Finally
                EjecutarEnUi(AddressOf RestaurarCursor)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Clears the exclusive, ISO and End detail filters and their text boxes, turns explicit detail
    ''' loading off, and then reloads only the ambito grid.
    ''' </summary>
    Private Async Sub OnBuscarIso(sender As Object, e As EventArgs)
        If _cargando Then Return
        LimpiarFiltrosExclusivosDetalle()
        _filtroIsoDetalle = ""
        _filtroEndDetalle = ""
        _cargaDetalleExplicita = False
        LimpiarFiltrosTextBoxDetalle(True)
        Await CargarSoloAmbitoAsync(False, Nothing)
    End Sub

#End Region

End Class
