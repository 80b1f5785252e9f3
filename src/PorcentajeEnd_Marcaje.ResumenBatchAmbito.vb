Imports System.Globalization

''' <summary>
''' Piezas de la recarga del marcaje END: resumen de batches (total / listado / detalle), carga
''' del ámbito cruzado y del detalle con snapshot, y guardado/restauración de la selección.
''' </summary>
Partial Public Class PorcentajeEnd_Marcaje
    Inherits System.Windows.Forms.Form

    ''' <summary>Ámbito cruzado (pivot por END) de la última recarga completa.</summary>
    Private _ambitoCruzadoMarcaje As DataTable
    ''' <summary>Origen del pivot de ámbito mostrado (telemetría de la recarga).</summary>
    Private Property OrigenPivot As String = ""
    ''' <summary>Selección del detalle (id_union) guardada antes de un aviso emergente.</summary>
    Private _seleccionDetalleGuardada As List(Of Integer)

#Region "Resumen de batches"

    ''' <summary>El resumen de batches se muestra en un único grid: total, listado y detalle
    ''' se distinguen por su Tag.</summary>
    Private ReadOnly Property dgvResumenBatch As DataGridView
        Get
            Return dgvResumenBatchAmbito
        End Get
    End Property

    Private Function CargarResumenBatchTotalInterno() As DataTable
        Return PorcentajeEndLiberacionConsultas.CargarResumenTotalesBatchGlobal(_asunto)
    End Function

    Private Function CargarResumenBatchListadoInterno() As DataTable
        Return CargarResumenBatchListadoInterno(_resumenBatchGrupoActivo, _resumenBatchEndActivo)
    End Function

    ''' <summary>Listado de batches de un grupo de estado, opcionalmente de un END.</summary>
    Private Function CargarResumenBatchListadoInterno(grupo As String, Optional codEnd As String = "") As DataTable
        Return PorcentajeEndLiberacionConsultas.CargarListadoBatchesGlobal(_asunto, If(grupo, ""), If(codEnd, ""))
    End Function

    Private Function CargarResumenBatchDetalleInterno() As DataTable
        Return CargarResumenBatchDetalleInterno(_resumenBatchNoActivo)
    End Function

    ''' <summary>Uniones del batch (END activo del resumen, si lo hay).</summary>
    Private Function CargarResumenBatchDetalleInterno(batchNo As String) As DataTable
        If String.IsNullOrWhiteSpace(batchNo) Then Return New DataTable()
        Return PorcentajeEndLiberacionConsultas.CargarDetalleUnionesBatchGlobal(_asunto, batchNo.Trim(), If(_resumenBatchEndActivo, ""))
    End Function

    Private Sub ConfigurarColumnasResumenBatchEnd()
        _resumenBatchVista = "listado"
        gbResumenBatchAmbito.Text = "Batches · " & _resumenBatchGrupoActivo &
            If(String.IsNullOrWhiteSpace(_resumenBatchEndActivo), "", " · " & _resumenBatchEndActivo)
        dgvResumenBatchAmbito.Tag = PorcentajeEndGridEstilo.ModoListadoBatch
        PorcentajeEndGridEstilo.ConfigurarGridListadoBatch(dgvResumenBatchAmbito)
        ActualizarBotonVolverResumenBatch()
    End Sub

    Private Sub ConfigurarColumnasResumenBatchDetalle()
        _resumenBatchVista = "detalle"
        gbResumenBatchAmbito.Text = "Uniones batch " & _resumenBatchNoActivo &
            If(String.IsNullOrWhiteSpace(_resumenBatchEndActivo), "", " · " & _resumenBatchEndActivo)
        dgvResumenBatchAmbito.Tag = PorcentajeEndGridEstilo.ModoBatchDetallePanel
        PorcentajeEndGridEstilo.ConfigurarGridBatchDetallePanel(dgvResumenBatchAmbito)
        ActualizarBotonVolverResumenBatch()
    End Sub

    ''' <summary>Resumen total de batches (grupo × END + Total).</summary>
    Private Sub AplicarFormatoGridAmbitoConGrupoTotal(dgv As DataGridView)
        If dgv Is Nothing Then Return
        If dgv.Columns.Count = 0 AndAlso dgv.DataSource IsNot Nothing Then
            Dim ds = dgv.DataSource
            dgv.AutoGenerateColumns = True
            dgv.DataSource = Nothing
            dgv.DataSource = ds
        End If
        gbResumenBatchAmbito.Text = "Resumen batches (clic en celda · desglosa por tipo END)"
        dgv.Tag = PorcentajeEndGridEstilo.ModoResumenBatchTotal
        PorcentajeEndGridEstilo.ConfigurarGridResumenBatchTotal(dgv)
        ActualizarBotonVolverResumenBatch()
    End Sub

    ''' <summary>Columnas fijas del desglose de un batch (el grid no autogenera columnas).</summary>
    Private Sub AplicarColumnasExplode(dgv As DataGridView, batchNo As String, codEnd As String)
        If dgv Is Nothing Then Return
        _resumenBatchVista = "detalle"
        _resumenBatchNoActivo = If(batchNo, "")
        _resumenBatchEndActivo = If(codEnd, "")
        dgv.DataSource = Nothing
        dgv.Columns.Clear()
        For Each c In {("cod_isometrico", "Isométrico"), ("cod_union", "Unión"), ("cod_end", "END"),
                       ("soldador_prod", "Soldador"), ("wps_produccion", "WPS"), ("fecha_soldado", "F. soldadura"),
                       ("posicion_en_batch", "Pos."), ("estado_end", "Estado"), ("sugerencia", "Sug."),
                       ("remesa", "Remesa"), ("informe", "Informe")}
            dgv.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = c.Item1, .DataPropertyName = c.Item1, .HeaderText = c.Item2})
        Next
        dgv.Columns("fecha_soldado").DefaultCellStyle.Format = "dd/MM/yyyy"
        dgv.Tag = PorcentajeEndGridEstilo.ModoBatchDetallePanel
        gbResumenBatchAmbito.Text = "Uniones batch " & _resumenBatchNoActivo &
            If(String.IsNullOrWhiteSpace(_resumenBatchEndActivo), "", " · " & _resumenBatchEndActivo)
        ActualizarBotonVolverResumenBatch()
    End Sub

    Private Sub MostrarResumenBatchExpandir()
        If gbResumenBatchAmbito IsNot Nothing Then gbResumenBatchAmbito.Visible = True
        Me.Cursor = Cursors.WaitCursor
    End Sub

    Private Sub RestaurarCursor()
        Me.Cursor = Cursors.Default
    End Sub

#End Region

#Region "Ámbito y detalle"

    ''' <summary>Pinta en el grid de ámbito el ámbito cruzado de la última recarga.</summary>
    Private Sub ActualizarResumenMarcaje()
        If dgvAmbito Is Nothing OrElse dgvAmbito.IsDisposed Then Return
        Dim codEnds As List(Of String) = Nothing
        Dim fm = CapturarEstadoRecarga().FiltroMarcaje
        If fm IsNot Nothing AndAlso (fm.VerCircuitos OrElse fm.VerIsometricos) Then codEnds = ExtraerCodEndsDesdePivotAmbito(_ambitoCruzadoMarcaje)
        AplicarPivotAmbito(_ambitoCruzadoMarcaje, codEnds)
    End Sub

    ''' <summary>Enlaza el pivot de ámbito: por END, o por circuito/isométrico con su lista de END.</summary>
    Private Sub AplicarPivotAmbito(dtPivot As DataTable, codEnds As List(Of String))
        If dgvAmbito Is Nothing OrElse dgvAmbito.IsDisposed Then Return
        EnlazarGridAmbito(CapturarEstadoRecarga().FiltroMarcaje, dtPivot, codEnds)
        ActualizarEstado()
    End Sub

    ''' <summary>Detalle del snapshot de filtros (pivot por unión). Tras una acción de marcaje se
    ''' descartan antes las cachés de numeración, batches ensayados y portadores del asunto, que la
    ''' acción ha dejado desfasadas.</summary>
    Private Function CargarDetallePivotAmbitoConSnapshot(snap As PorcentajeEndMarcajeRefresh.EstadoRecargaSnap,
                                                         limiteFilas As Integer, trasAccionMarcaje As Boolean) As DataTable
        If trasAccionMarcaje Then PorcentajeEndLiberacionConsultas.InvalidarCacheEnriquecimientoMarcajeAsunto(_asunto)
        Return PorcentajeEndLiberacionConsultas.CargarDetalleMarcajeEnd(_asunto, If(snap.CodEndDet, ""), If(snap.CodIsoDet, ""),
                                                                        If(snap.Batch, ""), snap.IdArea, snap.SoloSugeridas,
                                                                        snap.SoloBatchPend, 0, limiteFilas, snap.FiltroMarcaje)
    End Function

    Private Sub CompletarRecargaDetalleMarcaje(dt As DataTable, snap As PorcentajeEndMarcajeRefresh.EstadoRecargaSnap,
                                               idsSeleccion As List(Of Integer), trasAccionMarcaje As Boolean)
        If _cerrando OrElse dgvDetalle Is Nothing OrElse dgvDetalle.IsDisposed Then Return
        EnlazarGridDetalle(If(dt, New DataTable()), idsSeleccion)
        ActualizarVistaDetalleSinScope(True, False)
        ActualizarConteoDetalleVisible()
        ActualizarEstado()
    End Sub

    Private Sub AplicarGridDetalleMarcaje(dt As DataTable, snap As PorcentajeEndMarcajeRefresh.EstadoRecargaSnap)
        CompletarRecargaDetalleMarcaje(dt, snap, CapturarIdsUnionSeleccionados(), False)
    End Sub

    ''' <summary>Vacía el detalle y muestra el motivo en el aviso "sin scope".</summary>
    Private Sub LimpiarGridDetalleMarcaje(motivo As String)
        If dgvDetalle Is Nothing OrElse dgvDetalle.IsDisposed Then Return
        PorcentajeEndGridEstilo.EjecutarSinFormatoDetalleBindingComplete(Sub() _bsDetalle.DataSource = Nothing)
        If lblDetalleSinScope IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(motivo) Then
            lblDetalleSinScope.Text = "Sin detalle: " & motivo
        End If
        ActualizarVistaDetalleSinScope(False, False)
        ActualizarConteoDetalleVisible()
    End Sub

    Private Sub CapturarSeleccionDetalleGrid()
        _seleccionDetalleGuardada = CapturarIdsUnionSeleccionados()
    End Sub

    Private Sub RestaurarSeleccionDetalleGrid()
        If _seleccionDetalleGuardada Is Nothing OrElse _seleccionDetalleGuardada.Count = 0 Then Return
        RestaurarSeleccionDetallePorUnion(_seleccionDetalleGuardada)
        _seleccionDetalleGuardada = Nothing
    End Sub

#End Region

End Class
