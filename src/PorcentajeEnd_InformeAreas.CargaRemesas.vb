' Loads the remesas tab of the form: one summary grid and one shared detail grid. Three async
' loaders build a filter, run a query from PorcentajeEndRemesasDashboardConsultas on a background
' thread, and bind the returned DataTable after the Await. All three share the _cargandoRemesas
' flag, so only one remesas load runs at a time. Each one disables the remesas buttons while it
' runs and re-enables them in Finally. Each also returns immediately unless _asunto is greater
' than zero. The detail and totals loaders take turns on dgvRemesasDetalle and record which view
' is showing in _remesasDetalleModo.
Imports System.Drawing
Imports System.Threading.Tasks

Partial Public Class PorcentajeEnd_InformeAreas
    Inherits Form

    ' ========================================================================
    ' TAB REMESAS: resumen + detalle
    ' ========================================================================
    Private Async Function CargarRemesasResumenAsync() As Task
        ' The guard is shared with the detail and totals loaders, so a request made while any
        ' remesas load is running is dropped, not queued.
        If _cargandoRemesas OrElse _asunto <= 0 Then Return
        _cargandoRemesas = True
        ' Copies _versionFiltrosVigentes to record the filter version this summary was built from;
        ' of the three loaders, only this one sets _versionFiltrosRemesas.
        _versionFiltrosRemesas = _versionFiltrosVigentes
        Me.SetBotonesRemesasHabilitados(False)
        Me.Cursor = Cursors.WaitCursor
        lblEstado.ForeColor = Color.DimGray
        lblEstado.Text = "Cargando resumen de remesas END..."
        ' The stopwatch spans the query, the binding and the label updates, and it is stopped in
        ' Finally, so failed loads are timed too; filasRemesasTab stays 0 unless rows come back.
        Dim medicionRemesasTab As Stopwatch = Stopwatch.StartNew()
        Dim filasRemesasTab As Integer = 0

        Try
            Dim filtro = ConstruirFiltroRemesas()
            ' The query runs on a thread-pool thread; after the Await, execution resumes on the
            ' form's UI context, so the grid and labels below are updated from the UI thread.
            Dim resumen As DataTable = Await Task.Run(Function() PorcentajeEndRemesasDashboardConsultas.CargarResumenRemesas(filtro))

            dgvRemesasResumen.DataSource = resumen
            ' Column setup runs after the new DataSource is assigned, so it acts on the columns of
            ' the table just bound.
            ConfigurarColumnasRemesasResumen()
            ActualizarQuesitoTotalRemesas()
            ' Calling the selection handler with a Nothing sender refreshes whatever depends on
            ' the current selection after the rebind.
            OnRemesasSeleccionChanged(Nothing, EventArgs.Empty)

            Dim totalRemesas As Integer = If(resumen Is Nothing, 0, resumen.Rows.Count)
            filasRemesasTab = totalRemesas
            Dim totalUniones As Long = 0
            Dim totalPorMarcadaGeneral As Long = 0
            Dim totalPorLaboratorio As Long = 0
            ' Example: rows "Marcadas general" 10, "Laboratorio" 5 and one with a null count give
            ' 15 uniones, 10 marcadas and 5 en laboratorio. Any tipo_remesa not starting with
            ' "Marcadas" (case-insensitive) counts as laboratorio, including a null type or a
            ' table without that column.
            If resumen IsNot Nothing AndAlso resumen.Columns.Contains("cuenta_uniones") Then
                For Each fila As DataRow In resumen.Rows
                    If Not fila.IsNull("cuenta_uniones") Then
                        ' A value that cannot convert to Int64 throws and lands in the Catch
                        ' below.
                        Dim n As Long = Convert.ToInt64(fila("cuenta_uniones"), Globalization.CultureInfo.InvariantCulture)
                        totalUniones += n
                        If resumen.Columns.Contains("tipo_remesa") AndAlso _
                           Convert.ToString(fila("tipo_remesa"), Globalization.CultureInfo.InvariantCulture).StartsWith("Marcadas", StringComparison.OrdinalIgnoreCase) Then
                            totalPorMarcadaGeneral += n
                        Else
                            totalPorLaboratorio += n
                        End If
                    End If
                Next
            End If
            ' The empty-state label and the grid are shown as opposites; BringToFront keeps the
            ' message above overlapping controls.
            lblRemesasResumenVacio.Visible = (totalRemesas = 0)
            dgvRemesasResumen.Visible = (totalRemesas > 0)
            If totalRemesas = 0 Then
                lblRemesasResumenVacio.Text = "Sin remesas END en el rango/alcance seleccionado."
                lblRemesasResumenVacio.BringToFront()
            End If

            ' The flag is set even when zero rows came back, because an empty result is still a
            ' completed load.
            _remesasResumenCargado = True
            ' The count appears only when it is non-zero; for example, 7 rows give "Remesas (7)".
            EstablecerTextoTab(_tabRemesas, If(totalRemesas > 0,
                "Remesas (" & totalRemesas.ToString(Globalization.CultureInfo.InvariantCulture) & ")",
                "Remesas"))

            If lblRemesasFiltros IsNot Nothing Then
                lblRemesasFiltros.ForeColor = Color.DimGray
                ' The two-argument If uses _filtroActual when it is not Nothing; otherwise it
                ' builds a fresh remesas filter just to describe its FiltroGeneral.
                lblRemesasFiltros.Text = PorcentajeEndRemesasDashboardConsultas.DescribirFiltrosAplicados(If(_filtroActual, ConstruirFiltroRemesas().FiltroGeneral))
            End If

            ' The date range is read from the two date pickers, not from the filter object, and is
            ' formatted as dd/MM/yyyy.
            lblEstado.Text = totalRemesas.ToString(Globalization.CultureInfo.InvariantCulture) & " remesas · " _
                & totalUniones.ToString(Globalization.CultureInfo.InvariantCulture) & " uniones (" _
                & totalPorMarcadaGeneral.ToString(Globalization.CultureInfo.InvariantCulture) & " marcadas general · " _
                & totalPorLaboratorio.ToString(Globalization.CultureInfo.InvariantCulture) & " en laboratorio) · rango " _
                & dtpRemesasDesde.Value.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " - " _
                & dtpRemesasHasta.Value.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            ' An error is shown in the status label, the empty-state label and a message box; the
            ' grid's visibility is left as it was.
            lblEstado.ForeColor = Color.DarkRed
            lblEstado.Text = ex.Message
            lblRemesasResumenVacio.Visible = True
            lblRemesasResumenVacio.Text = ex.Message
            lblRemesasResumenVacio.BringToFront()
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            _cargandoRemesas = False
            Me.SetBotonesRemesasHabilitados(True)
            ' The cursor is reset only when the form-wide _cargando flag is clear, so another
            ' running load keeps its wait cursor.
            If Not _cargando Then Me.Cursor = Cursors.Default
            medicionRemesasTab.Stop()
            ' Telemetry is written on both success and failure, with the elapsed milliseconds
            ' narrowed to Integer.
            TelemetriaUi.Registrar("dashboard.remesas", CInt(medicionRemesasTab.ElapsedMilliseconds), Nothing, Nothing, filasRemesasTab, _asunto, Nothing, Nothing)
        End Try
    End Function

    Private Async Function CargarRemesasDetalleAsync(ByVal idRemesa As Integer) As Task
        If _cargandoRemesas OrElse _asunto <= 0 Then Return
        _cargandoRemesas = True
        Me.SetBotonesRemesasHabilitados(False)
        Me.Cursor = Cursors.WaitCursor
        lblEstado.ForeColor = Color.DimGray
        lblEstado.Text = "Cargando detalle remesa x END..."

        Try
            Dim filtro = ConstruirFiltroRemesas()
            ' The title below treats an idRemesa of zero or less as meaning all remesas in the
            ' range.
            filtro.IdEndRemesa = idRemesa
            Dim detalle As DataTable = Await Task.Run(Function() PorcentajeEndRemesasDashboardConsultas.CargarDetalleRemesasPorEnd(filtro))

            ' The mode is set only after the query succeeds, so a failed load leaves the previous
            ' grid and mode in place.
            _remesasDetalleModo = "detalle"
            dgvRemesasDetalle.DataSource = detalle
            ConfigurarColumnasRemesasDetalle()

            Dim totalFilas As Integer = If(detalle Is Nothing, 0, detalle.Rows.Count)
            lblRemesasDetalleVacio.Visible = (totalFilas = 0)
            dgvRemesasDetalle.Visible = (totalFilas > 0)
            If totalFilas = 0 Then
                lblRemesasDetalleVacio.Text = "Sin uniones de remesa en el rango/alcance seleccionado."
                lblRemesasDetalleVacio.BringToFront()
            End If

            If lblRemesasDetalleTitulo IsNot Nothing Then
                lblRemesasDetalleTitulo.Text = If(idRemesa > 0, "DETALLE POR END — remesa seleccionada", "DETALLE POR END — todas las remesas del rango")
            End If

            ' Unlike the summary, this loader records no telemetry and does not update
            ' _versionFiltrosRemesas.
            lblEstado.Text = totalFilas.ToString(Globalization.CultureInfo.InvariantCulture) & " filas remesa x END"
        Catch ex As Exception
            ' Errors here leave lblRemesasDetalleVacio untouched and show only the status text and
            ' a message box.
            lblEstado.ForeColor = Color.DarkRed
            lblEstado.Text = ex.Message
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            _cargandoRemesas = False
            Me.SetBotonesRemesasHabilitados(True)
            If Not _cargando Then Me.Cursor = Cursors.Default
        End Try
    End Function

    Private Async Function CargarRemesasTotalesAsync() As Task
        If _cargandoRemesas OrElse _asunto <= 0 Then Return
        _cargandoRemesas = True
        Me.SetBotonesRemesasHabilitados(False)
        Me.Cursor = Cursors.WaitCursor
        lblEstado.ForeColor = Color.DimGray
        lblEstado.Text = "Cargando totales de remesas por END..."

        Try
            Dim filtro = ConstruirFiltroRemesas()
            ' No IdEndRemesa is set, so the totals cover every remesa that the filter selects.
            Dim totales As DataTable = Await Task.Run(Function() PorcentajeEndRemesasDashboardConsultas.CargarTotalesPorEnd(filtro))

            ' The mode value "totales" tells other code that dgvRemesasDetalle now holds per-END
            ' totals rather than per-union detail.
            _remesasDetalleModo = "totales"
            dgvRemesasDetalle.DataSource = totales
            ConfigurarColumnasRemesasTotales()

            Dim totalFilas As Integer = If(totales Is Nothing, 0, totales.Rows.Count)
            lblRemesasDetalleVacio.Visible = (totalFilas = 0)
            dgvRemesasDetalle.Visible = (totalFilas > 0)
            If totalFilas = 0 Then
                lblRemesasDetalleVacio.Text = "Sin uniones de remesa en el rango/alcance seleccionado."
                lblRemesasDetalleVacio.BringToFront()
            End If

            If lblRemesasDetalleTitulo IsNot Nothing Then
                lblRemesasDetalleTitulo.Text = "TOTALES POR END — remesas y uniones del rango"
            End If

            ' Each returned row is reported as one END type that has remesas in the range.
            lblEstado.Text = totalFilas.ToString(Globalization.CultureInfo.InvariantCulture) & " tipos END con remesa en el rango"
        Catch ex As Exception
            lblEstado.ForeColor = Color.DarkRed
            lblEstado.Text = ex.Message
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            _cargandoRemesas = False
            Me.SetBotonesRemesasHabilitados(True)
            If Not _cargando Then Me.Cursor = Cursors.Default
        End Try
    End Function

End Class
