' Builds and drives the Remesas tab: a one-line filter header, a summary grid above a detail grid
' in a horizontal splitter, and two pie charts on the right comparing done and pending tests. Both
' pies read the con_informe and pend_informe columns of the summary grid's DataTable. The total
' pie sums every loaded row, and the selection pie sums only the selected rows on each selection
' change, without a new query. ConstruirFiltroRemesas merges the general dashboard filter with the
' tab's dates and type. Export copies the on-screen grids and the last breakdown into one DataSet,
' one sheet per table.
Imports System.Globalization

Partial Public Class PorcentajeEnd_InformeAreas
    Inherits System.Windows.Forms.Form

    ' Filtros del dashboard.

#Region "Remesas END"

    ' Controles del sub-árbol 'Remesas END'.
    Private Function CrearTabRemesas() As TabPage
        ' Declared up front because the Resize lambda below captures it to resize the pie column.
        Dim pvb As TableLayoutPanel
        Dim tpRemesas As New TabPage("Remesas")
        ' Three rows: a fixed 34 px filter strip, a 22 px hint line, and the remaining height for
        ' the grids and pies.
        Dim root As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .Padding = New Padding(4)}
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 22))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        ' Toda la cabecera (fechas, tipo y los 4 botones) en UNA sola línea dentro de un
        ' FlowLayoutPanel: si no cabe, hay scroll horizontal en vez de descolocarse/romperse.
        Dim flRemesasFiltro As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill, .WrapContents = False, .AutoScroll = True}
        ' Both pickers start at today, so the default range is one day; ConstruirFiltroRemesas
        ' keeps only the date part of each.
        dtpRemesasDesde = New DateTimePicker() With {.Format = DateTimePickerFormat.Short, .Width = 100, .Margin = New Padding(0, 4, 4, 0), .Value = Date.Today}
        dtpRemesasHasta = New DateTimePicker() With {.Format = DateTimePickerFormat.Short, .Width = 100, .Margin = New Padding(0, 4, 8, 0), .Value = Date.Today}
        cmbRemesasTipo = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 165, .Margin = New Padding(0, 4, 8, 0)}
        ' Item order is part of the filter: ConstruirFiltroRemesas maps index 1 to ModoGeneral
        ' "1", index 2 to "0", and index 0 leaves it empty, so inserting or reordering items
        ' changes the query.
        cmbRemesasTipo.Items.Add("Todas")
        cmbRemesasTipo.Items.Add("Solo marcadas (general)")
        cmbRemesasTipo.Items.Add("Solo laboratorio")
        cmbRemesasTipo.SelectedIndex = 0
        btRemesasResumen = New Button() With {.Text = "Resumen remesas", .Width = 118, .Height = 26, .Margin = New Padding(0, 3, 4, 0)}
        btRemesasDetalleEnd = New Button() With {.Text = "Detalle por END", .Width = 110, .Height = 26, .Margin = New Padding(0, 3, 4, 0)}
        btRemesasTotalesEnd = New Button() With {.Text = "Totales por END", .Width = 110, .Height = 26, .Margin = New Padding(0, 3, 8, 0)}
        btRemesasExcel = New Button() With {.Text = "Exportar Excel", .Width = 100, .Height = 26, .Margin = New Padding(0, 3, 0, 0)}
        Dim ttRem As New ToolTip()
        ttRem.SetToolTip(btRemesasResumen, "Una fila por remesa: tipo END, fecha remesa (caract. 87, si falta f_crear), laboratorio y nº uniones.")
        ttRem.SetToolTip(btRemesasDetalleEnd, "Una fila por remesa y tipo END del rango (remesas MIXTO desglosadas).")
        ttRem.SetToolTip(btRemesasTotalesEnd, "Agregado por tipo END: remesas y uniones del rango, con desglose marcadas (general) / en laboratorio.")
        ttRem.SetToolTip(cmbRemesasTipo, "Marcadas (general) = remesas de ENDs pendientes de realizar. En laboratorio = remesas reales que se ejecutan.")
        ttRem.SetToolTip(btRemesasExcel, "Exporta los grids en pantalla a un mismo libro Excel (hojas Resumen / Detalle o Totales / Desglose).")
        ' Each button has its own handler; the summary grid's double-click below is the other way
        ' into the detail load.
        AddHandler btRemesasResumen.Click, AddressOf OnRemesasCargarResumen
        AddHandler btRemesasDetalleEnd.Click, AddressOf OnRemesasCargarDetalleEnd
        AddHandler btRemesasTotalesEnd.Click, AddressOf OnRemesasCargarTotalesEnd
        AddHandler btRemesasExcel.Click, AddressOf OnRemesasExportarExcel
        flRemesasFiltro.Controls.Add(New Label() With {.Text = "Fecha remesa desde:", .AutoSize = True, .Margin = New Padding(0, 8, 4, 0)})
        flRemesasFiltro.Controls.Add(dtpRemesasDesde)
        flRemesasFiltro.Controls.Add(New Label() With {.Text = "hasta:", .AutoSize = True, .Margin = New Padding(0, 8, 4, 0)})
        flRemesasFiltro.Controls.Add(dtpRemesasHasta)
        flRemesasFiltro.Controls.Add(New Label() With {.Text = "Tipo:", .AutoSize = True, .Margin = New Padding(0, 8, 4, 0)})
        flRemesasFiltro.Controls.Add(cmbRemesasTipo)
        flRemesasFiltro.Controls.Add(btRemesasResumen)
        flRemesasFiltro.Controls.Add(btRemesasDetalleEnd)
        flRemesasFiltro.Controls.Add(btRemesasTotalesEnd)
        flRemesasFiltro.Controls.Add(btRemesasExcel)

        lblRemesasFiltros = New Label() With {.Dock = DockStyle.Fill, .ForeColor = Color.DimGray,
            .Padding = New Padding(4, 2, 0, 0),
            .Text = "Los filtros generales del dashboard (unidad, circuito, línea, isométrico, técnico, C/T, END...) acotan las remesas vía sus uniones. Tipo: marcadas (general) = pendientes de ensayar; en laboratorio = ensayos reales. Doble clic en una remesa = detalle por END."}

        ' Panel1MinSize of 80 keeps at least part of the summary grid visible however far the
        ' splitter is dragged.
        splitRemesas = New SplitContainer() With {.Dock = DockStyle.Fill, .Orientation = Orientation.Horizontal, .SplitterDistance = AnchoMinTablaActividad, .Panel1MinSize = 80}
        dgvRemesasResumen = New DataGridView()
        PorcentajeEndGridEstilo.PrepararGrid(dgvRemesasResumen, "pe_actividad_marcaje")
        AddHandler dgvRemesasResumen.CellDoubleClick, AddressOf OnRemesasResumenDoubleClick
        ' CellClick is shared by both grids, and SelectionChanged drives the selection pie.
        AddHandler dgvRemesasResumen.CellClick, AddressOf OnRemesasCellClick
        AddHandler dgvRemesasResumen.SelectionChanged, AddressOf OnRemesasSeleccionChanged
        ' The placeholder and the grid are both Fill-docked in the same panel; BringToFront on the
        ' next lines puts the placeholder on top of the grid.
        lblRemesasResumenVacio = CrearLabelVacio("Pulse «Resumen remesas» para cargar las remesas END del rango.")
        Dim pnlResumen As New Panel() With {.Dock = DockStyle.Fill}
        dgvRemesasResumen.Dock = DockStyle.Fill
        lblRemesasResumenVacio.Dock = DockStyle.Fill
        pnlResumen.Controls.Add(dgvRemesasResumen)
        pnlResumen.Controls.Add(lblRemesasResumenVacio)
        lblRemesasResumenVacio.BringToFront()
        splitRemesas.Panel1.Controls.Add(pnlResumen)

        dgvRemesasDetalle = New DataGridView()
        PorcentajeEndGridEstilo.PrepararGrid(dgvRemesasDetalle, "pe_actividad_marcaje")
        AddHandler dgvRemesasDetalle.CellClick, AddressOf OnRemesasCellClick
        lblRemesasDetalleVacio = CrearLabelVacio("Doble clic en una remesa, o botones «Detalle por END» / «Totales por END».")
        ' Docked Top and added last, so it is docked first and the Fill-docked grid and
        ' placeholder only take the space below it.
        lblRemesasDetalleTitulo = New Label() With {.Dock = DockStyle.Top, .Height = 18, .ForeColor = Color.SteelBlue, .Text = "DETALLE"}
        Dim pnlDetalle As New Panel() With {.Dock = DockStyle.Fill}
        dgvRemesasDetalle.Dock = DockStyle.Fill
        lblRemesasDetalleVacio.Dock = DockStyle.Fill
        pnlDetalle.Controls.Add(dgvRemesasDetalle)
        pnlDetalle.Controls.Add(lblRemesasDetalleVacio)
        pnlDetalle.Controls.Add(lblRemesasDetalleTitulo)
        lblRemesasDetalleVacio.BringToFront()
        splitRemesas.Panel2.Controls.Add(pnlDetalle)

        ' CARACTERIZACIÓN: quesitos apilados a la derecha de la pestaña.
        ' 'chartRemesasTotal' = total del filtro general; 'chartRemesasSeleccion' =
        ' selección del resumen (recalculo al cambiar la selección, sin consulta).
        chartRemesasTotal = CrearQuesitoRemesas("Total remesas filtradas")
        ' Same text that OnRemesasSeleccionChanged writes when nothing is selected, so the initial
        ' state matches an empty selection.
        chartRemesasSeleccion = CrearQuesitoRemesas("Selección — sin remesas")
        pvb = New TableLayoutPanel() With {.Dock = DockStyle.Right, .Width = 360, .ColumnCount = 1, .RowCount = 2, .Padding = New Padding(2, 0, 2, 0)}
        pvb.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
        pvb.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
        pvb.Controls.Add(chartRemesasTotal, 0, 0)
        pvb.Controls.Add(chartRemesasSeleccion, 0, 1)
        Dim pnlRem As New Panel() With {.Dock = DockStyle.Fill}
        ' pvb is added after the splitter, so it docks to the right first; the splitter, kept in
        ' front, fills what is left.
        pnlRem.Controls.Add(splitRemesas)
        pnlRem.Controls.Add(pvb)
        splitRemesas.BringToFront()
        ' Keeps the pie column at a third of the width, never under 260 px: 1200 px gives 400, 600
        ' px gives 200 and is raised to 260. A zero width is skipped.
        AddHandler pnlRem.Resize, Sub()
                                      Dim w = pnlRem.ClientSize.Width
                                      If w > 0 Then pvb.Width = Math.Max(260, CInt(w / 3))
                                  End Sub

        root.Controls.Add(flRemesasFiltro, 0, 0)
        root.Controls.Add(lblRemesasFiltros, 0, 1)
        root.Controls.Add(pnlRem, 0, 2)
        tpRemesas.Controls.Add(root)
        Return tpRemesas
    End Function

    ''' <summary>Quesito (2D) con el reparto realizado / pendiente de ensayar
    ''' para una selección de remesas.</summary>
    Private Function CrearQuesitoRemesas(titulo As String) As DataVisualization.Charting.Chart
        ' The chart is returned even if building its parts fails; ActualizarQuesitoRemesas checks
        ' ChartAreas.Count to skip such a chart.
        Dim ch As New DataVisualization.Charting.Chart() With {.Dock = DockStyle.Fill}
        Dim area As New DataVisualization.Charting.ChartArea("area")
        ' Deja sitio para título y leyenda, así el quesito nunca queda comprimido.
        area.Position = New DataVisualization.Charting.ElementPosition(0.0F, 8.0F, 100.0F, 78.0F)
        ' Área interior generosa: el quesito ocupa casi todo el área.
        area.InnerPlotPosition = New DataVisualization.Charting.ElementPosition(2.0F, 2.0F, 96.0F, 96.0F)
        ' Mono no implementa las colecciones del gráfico (NotImplementedException): el quesito queda
        ' sin área y no se pinta; la pestaña se abre igual.
        Try
        ' If this Add throws, the title and legend are not added either, and the chart stays
        ' without area, title or legend.
        ch.ChartAreas.Add(area)
        Dim t As New DataVisualization.Charting.Title(titulo, DataVisualization.Charting.Docking.Top,
                                                      New Font("Tahoma", 8.5!, FontStyle.Bold), Color.FromArgb(40, 70, 120))
        ch.Titles.Add(t)
        Dim lg As New DataVisualization.Charting.Legend("leyenda") With {
            .Docking = DataVisualization.Charting.Docking.Bottom, .Alignment = StringAlignment.Center, .Font = New Font("Tahoma", 8.0!)}
        ch.Legends.Add(lg)
        Catch ex As NotImplementedException
        End Try
        Return ch
    End Function

    ''' <summary>Pinta uno de los quesitos: dos porciones (realizado / pendiente)
    ''' con valor y porcentaje visibles; el mismo detalle va también en el tooltip.</summary>
    Private Sub ActualizarQuesitoRemesas(ch As DataVisualization.Charting.Chart, titulo As String,
                                         realizado As Long, pendiente As Long)
        ' Skips a missing chart and one that never got its area.
        If ch Is Nothing OrElse ch.ChartAreas.Count = 0 Then Return
        ' Series are cleared before the empty check, so a zero total leaves a blank chart with
        ' only the "(sin datos)" title.
        ch.Series.Clear()
        Dim total As Long = realizado + pendiente
        If ch.Titles.Count > 0 Then
            ' Titles(0) is the title added in CrearQuesitoRemesas; the Count check covers a chart
            ' whose title was never added.
            ch.Titles(0).Text = titulo & If(total > 0, "", " (sin datos)")
        End If
        ' Both counts zero (or a negative sum) means no pie is drawn.
        If total <= 0 Then Return
        Dim s As New DataVisualization.Charting.Series("ensayos") With {
            .ChartType = DataVisualization.Charting.SeriesChartType.Pie,
            .Font = New Font("Tahoma", 8.0!, FontStyle.Bold)
        }
        ' Porcentaje y número dentro de cada porción.
        s("PieLabelStyle") = "Inside"
        ' AddY returns the index of the new point; the same index is used to style it.
        Dim idxR As Integer = s.Points.AddY(CDbl(realizado))
        s.Points(idxR).Color = Color.MediumSeaGreen
        s.Points(idxR).LegendText = "Realizado"
        ' Chart keywords: #VALY is the value and #PERCENT{P0} its share as a whole-number
        ' percentage.
        s.Points(idxR).Label = "#VALY (#PERCENT{P0})"
        s.Points(idxR).LabelForeColor = Color.White
        Dim idxP As Integer = s.Points.AddY(CDbl(pendiente))
        s.Points(idxP).Color = Color.DarkOrange
        s.Points(idxP).LegendText = "Pendiente"
        s.Points(idxP).Label = "#VALY (#PERCENT{P0})"
        s.Points(idxP).LabelForeColor = Color.White
        ' Porción < 2% (1/50 del total): no cabe el texto, se oculta.
        If realizado > 0 AndAlso pendiente > 0 Then
            ' Example: realizado 3, pendiente 197, total 200: 3*50 = 150 < 200, so the label is
            ' hidden; with realizado 4, 200 is not < 200 and the 2% label stays.
            If realizado * 50 < total Then s.Points(idxR).Label = ""
            If pendiente * 50 < total Then s.Points(idxP).Label = ""
        End If
        ' El tooltip del quesito muestra el detalle numérico (valor + porcentaje).
        s.Points(idxR).ToolTip = "Realizado: #VALY (#PERCENT{P0})"
        s.Points(idxP).ToolTip = "Pendiente: #VALY (#PERCENT{P0})"
        ch.Series.Add(s)
    End Sub

    ''' <summary>Redibuja el quesito total a partir del resumen cargado.</summary>
    Private Sub ActualizarQuesitoTotalRemesas()
        ' Only a DataSource that is a DataTable counts; any other binding gives Nothing, zero
        ' totals and a count of 0 in the title.
        Dim dtR As DataTable = TryCast(If(dgvRemesasResumen IsNot Nothing, dgvRemesasResumen.DataSource, Nothing), DataTable)
        Dim tReal As Long = 0
        Dim tPend As Long = 0
        ' If either column is missing, both totals stay zero and the pie shows "(sin datos)"; null
        ' cells are skipped, not counted as errors.
        If dtR IsNot Nothing AndAlso dtR.Columns.Contains("con_informe") AndAlso dtR.Columns.Contains("pend_informe") Then
            For Each r As DataRow In dtR.Rows
                If Not r.IsNull("con_informe") Then tReal += Convert.ToInt64(r("con_informe"), CultureInfo.InvariantCulture)
                If Not r.IsNull("pend_informe") Then tPend += Convert.ToInt64(r("pend_informe"), CultureInfo.InvariantCulture)
            Next
        End If
        ' The count in the title is every row of the table, e.g. 12 rows give "Total remesas
        ' filtradas (12)".
        ActualizarQuesitoRemesas(chartRemesasTotal,
            "Total remesas filtradas (" & If(dtR IsNot Nothing, dtR.Rows.Count, 0).ToString(CultureInfo.InvariantCulture) & ")",
            tReal, tPend)
    End Sub

    ''' <summary>Al cambiar la selección del resumen suma solo las remesas marcadas y
    ''' actualiza el quesito de la selección, sin volver a consultar la BD.</summary>
    Private Sub OnRemesasSeleccionChanged(sender As Object, e As EventArgs)
        If dgvRemesasResumen Is Nothing OrElse chartRemesasSeleccion Is Nothing Then Return
        Dim sReal As Long = 0
        Dim sPend As Long = 0
        Dim nSel As Integer = 0
        ' Only SelectedRows are summed, so cells selected without whole rows selected do not
        ' count.
        For Each row As DataGridViewRow In dgvRemesasResumen.SelectedRows
            ' The grid's new-row placeholder has no data and is skipped.
            If row.IsNewRow Then Continue For
            Dim drv = TryCast(row.DataBoundItem, DataRowView)
            If drv Is Nothing Then Continue For
            ' A bound row counts as selected even if both of its counts are null.
            nSel += 1
            If drv.Row.Table.Columns.Contains("con_informe") AndAlso Not drv.Row.IsNull("con_informe") Then
                sReal += Convert.ToInt64(drv.Row("con_informe"), CultureInfo.InvariantCulture)
            End If
            If drv.Row.Table.Columns.Contains("pend_informe") AndAlso Not drv.Row.IsNull("pend_informe") Then
                sPend += Convert.ToInt64(drv.Row("pend_informe"), CultureInfo.InvariantCulture)
            End If
        Next
        Dim txt As String
        If nSel > 0 Then
            ' e.g. one row gives "Selección (1 remesa)", three give "Selección (3 remesas)".
            txt = "Selección (" & nSel.ToString(CultureInfo.InvariantCulture) & " remesa" & If(nSel = 1, "", "s") & ")"
        Else
            txt = "Selección — sin remesas"
        End If
        ActualizarQuesitoRemesas(chartRemesasSeleccion, txt, sReal, sPend)
    End Sub

    Private Function ConstruirFiltroRemesas() As PorcentajeEndRemesasDashboardConsultas.FiltroRemesasDashboard
        ' Uses the current dashboard filter when set; otherwise ResolverFiltroCarga supplies one.
        Dim fGeneral = If(_filtroActual, ResolverFiltroCarga())
        Dim mon As String = ""
        If cmbRemesasTipo IsNot Nothing Then
            Select Case cmbRemesasTipo.SelectedIndex
                Case 1 : mon = "1"
                Case 2 : mon = "0"
            End Select
        End If
        ' Time parts are dropped, so the range is whole days from FechaDesde to FechaHasta.
        Return New PorcentajeEndRemesasDashboardConsultas.FiltroRemesasDashboard() With {
            .FiltroGeneral = fGeneral,
            .FechaDesde = dtpRemesasDesde.Value.Date,
            .FechaHasta = dtpRemesasHasta.Value.Date,
            .ModoGeneral = mon
        }
    End Function

    Private Sub InvalidarRemesasCargadas()
        ' Only clears the flag; the next CargarRemesasSiTabActiva then reloads.
        _remesasResumenCargado = False
    End Sub

    Private Sub CargarRemesasSiTabActiva()
        ' Loads only when the tab exists, is the active one and no load is running, which avoids
        ' starting a second concurrent load.
        If _tabRemesas IsNot Nothing AndAlso EsTabActiva(_tabRemesas) AndAlso Not _cargandoRemesas Then
            ' Reloads when nothing is loaded yet or VersionDesfasada reports the filter version as
            ' changed.
            If Not _remesasResumenCargado OrElse VersionDesfasada(_versionFiltrosRemesas) Then
                CargarRemesasResumenAsync()
            End If
        End If
    End Sub

    Private Sub OnRemesasCargarResumen(sender As Object, e As EventArgs)
        CargarRemesasResumenAsync()
    End Sub

    Private Sub OnRemesasCargarDetalleEnd(sender As Object, e As EventArgs)
        ' Passes 0 instead of a remesa id; the double-click path only ever passes a positive id.
        CargarRemesasDetalleAsync(0)
    End Sub

    Private Sub OnRemesasCargarTotalesEnd(sender As Object, e As EventArgs)
        CargarRemesasTotalesAsync()
    End Sub

    Private Sub OnRemesasResumenDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        ' A RowIndex of -1 is the header row.
        If e.RowIndex < 0 OrElse dgvRemesasResumen Is Nothing Then Exit Sub
        Dim row As DataGridViewRow = dgvRemesasResumen.Rows(e.RowIndex)
        ' Needs the id_end_remesa column in the grid; without it the double-click does nothing.
        If row Is Nothing OrElse row.IsNewRow OrElse Not dgvRemesasResumen.Columns.Contains("id_end_remesa") Then Exit Sub
        Dim raw = row.Cells("id_end_remesa").Value
        If raw Is Nothing OrElse raw Is DBNull.Value Then Exit Sub
        ' Only positive ids start the detail load.
        Dim idRemesa As Integer = Convert.ToInt32(raw, CultureInfo.InvariantCulture)
        If idRemesa > 0 Then CargarRemesasDetalleAsync(idRemesa)
    End Sub

    ''' <summary>
    ''' Each button is null-checked, so this can run before the tab has been built.
    ''' </summary>
    Private Sub SetBotonesRemesasHabilitados(habilitado As Boolean)
        If btRemesasResumen IsNot Nothing Then btRemesasResumen.Enabled = habilitado
        If btRemesasDetalleEnd IsNot Nothing Then btRemesasDetalleEnd.Enabled = habilitado
        If btRemesasTotalesEnd IsNot Nothing Then btRemesasTotalesEnd.Enabled = habilitado
        If btRemesasExcel IsNot Nothing Then btRemesasExcel.Enabled = habilitado
    End Sub

    Private Sub MostrarDesgloseRemesas(titulo As String, dt As DataTable)
        ' Using disposes the dialog once ShowDialog returns.
        Using dlg As New Form()
            dlg.Text = titulo
            dlg.FormBorderStyle = FormBorderStyle.Sizable
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.MinimizeBox = False
            dlg.Width = 980
            dlg.Height = 480
            dlg.MinimumSize = New Size(640, 300)
            dlg.Owner = Me

            Dim lbl As New Label() With {
                .Dock = DockStyle.Top,
                .Height = 30,
                .Padding = New Padding(8, 8, 8, 4),
                .ForeColor = Color.DimGray,
                .Text = dt.Rows.Count.ToString(CultureInfo.InvariantCulture) & " ensayos requeridos."
            }
            Dim dg As New DataGridView()
            PorcentajeEndGridEstilo.PrepararGrid(dg, "pe_actividad_marcaje")
            Dim pnl As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 40, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(8, 6, 8, 6), .WrapContents = False}
            Dim btn As New Button() With {.Text = "Cerrar", .Width = 80, .Height = 28, .DialogResult = DialogResult.Cancel}
            pnl.Controls.Add(btn)
            ' The grid is added first and the Top/Bottom strips after it, so the strips dock first
            ' and the grid fills the space between them.
            dlg.Controls.Add(dg)
            dlg.Controls.Add(pnl)
            dlg.Controls.Add(lbl)
            ' Escape closes the dialog through the Cancel button.
            dlg.CancelButton = btn
            dg.DataSource = dt
            ' Runs after binding because the grid's columns only exist once DataSource is set.
            ConfigurarColumnasRemesasDesglose(dg)
            dlg.ShowDialog(Me)
        End Using
    End Sub

    Private Sub ConfigurarColumnasRemesasDesglose(dgv As DataGridView)
        If dgv Is Nothing Then Exit Sub
        ' The id columns are kept in the data but hidden from view.
        OcultarColumnaRemesas(dgv, "id_end_remesa")
        OcultarColumnaRemesas(dgv, "id_union")
        RenombrarColumnaRemesas(dgv, "cod_end_remesa", "Remesa")
        RenombrarColumnaRemesas(dgv, "tipo_remesa", "Tipo")
        RenombrarColumnaRemesas(dgv, "fecha_remesa", "Fecha remesa")
        RenombrarColumnaRemesas(dgv, "cod_isometrico", "Isométrico")
        RenombrarColumnaRemesas(dgv, "cod_union", "Unión")
        RenombrarColumnaRemesas(dgv, "cod_end", "END")
        RenombrarColumnaRemesas(dgv, "estado_informe", "Estado")
        RenombrarColumnaRemesas(dgv, "cod_informe", "Informe")
        RenombrarColumnaRemesas(dgv, "fecha_informe", "F. informe")
        RenombrarColumnaRemesas(dgv, "fecha_ok", "F. OK/N-A")
        ' Date format is fixed rather than culture dependent.
        FormatearColumnaFechaRemesas(dgv, "fecha_remesa", "dd/MM/yyyy")
        FormatearColumnaFechaRemesas(dgv, "fecha_informe", "dd/MM/yyyy")
        FormatearColumnaFechaRemesas(dgv, "fecha_ok", "dd/MM/yyyy")
        AutoAjustarAnchoColumnasRemesas(dgv)
    End Sub

    ''' <summary>
    ''' Returns 0 for a null row, a missing column or a null/DBNull cell; the row must belong to a
    ''' grid for the column check.
    ''' </summary>
    Private Shared Function ValorCeldaEnteroRemesas(row As DataGridViewRow, nombre As String) As Integer
        If row Is Nothing OrElse Not row.DataGridView.Columns.Contains(nombre) Then Return 0
        Dim raw = row.Cells(nombre).Value
        If raw Is Nothing OrElse raw Is DBNull.Value Then Return 0
        Return Convert.ToInt32(raw, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Same rules as the integer helper, returning "" instead of 0 and trimming the text.
    ''' </summary>
    Private Shared Function ValorCeldaTextoRemesas(row As DataGridViewRow, nombre As String) As String
        If row Is Nothing OrElse Not row.DataGridView.Columns.Contains(nombre) Then Return ""
        Dim raw = row.Cells(nombre).Value
        If raw Is Nothing OrElse raw Is DBNull.Value Then Return ""
        Return Convert.ToString(raw, CultureInfo.InvariantCulture).Trim()
    End Function

    Private Sub OnRemesasExportarExcel(sender As Object, e As EventArgs)
        Try
            ' Each non-empty source adds one table, and each table becomes one sheet named by its
            ' TableName.
            Dim ds As New DataSet()
            Dim dtRes = CopiaExportGridRemesas(dgvRemesasResumen, "Resumen")
            If dtRes IsNot Nothing Then ds.Tables.Add(dtRes)
            ' The detail sheet name follows _remesasDetalleModo: exactly "totales" (ordinal,
            ' case-sensitive) gives "Totales por END", anything else "Detalle por END".
            Dim nomDet = If(String.Equals(_remesasDetalleModo, "totales", StringComparison.Ordinal), "Totales por END", "Detalle por END")
            Dim dtDet = CopiaExportGridRemesas(dgvRemesasDetalle, nomDet)
            If dtDet IsNot Nothing Then ds.Tables.Add(dtDet)
            ' The breakdown sheet is added only when the last breakdown has rows.
            If _dtRemesasDesgloseUltimo IsNot Nothing AndAlso _dtRemesasDesgloseUltimo.Rows.Count > 0 Then
                Dim dtDes = CopiaExportDataTableRemesas(_dtRemesasDesgloseUltimo, "Desglose")
                If dtDes IsNot Nothing Then ds.Tables.Add(dtDes)
            End If
            ' Empty grids give no tables, so there is nothing to write and the user is told to
            ' load the summary first.
            If ds.Tables.Count = 0 Then
                MessageBox.Show("No hay datos que exportar: cargue primero el resumen de remesas.",
                                Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            Using dlg As New SaveFileDialog()
                dlg.Filter = "Excel (*.xlsx)|*.xlsx"
                ' Suggested name is remesas_end_, the asunto value, and the current timestamp, so
                ' repeated exports do not collide.
                dlg.FileName = "remesas_end_" & _asunto.ToString(CultureInfo.InvariantCulture) & "_" &
                               Date.Now.ToString("yyyyMMdd_HHmmss", CultureInfo.InvariantCulture) & ".xlsx"
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
                ' The wait cursor is reset in Finally even if the export throws.
                Me.Cursor = Cursors.WaitCursor
                Try
                    Dim xls As New Formatos_Excel(_asunto.ToString(CultureInfo.InvariantCulture), _auth_id,
                                                  _id_cliente.ToString(CultureInfo.InvariantCulture))
                    ' Only a True result is reported; a False result shows no message.
                    If xls.ExportarDataSetAExcel(ds, dlg.FileName) Then
                        lblEstado.ForeColor = Color.DimGray
                        lblEstado.Text = "Excel exportado: " & dlg.FileName
                        MessageBox.Show("Exportado: " & dlg.FileName & vbCrLf & "Hojas: " &
                                        String.Join(", ", ds.Tables.Cast(Of DataTable)().Select(Function(t) t.TableName)),
                                        Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                Finally
                    Me.Cursor = Cursors.Default
                End Try
            End Using
        Catch ex As Exception
            MessageBox.Show("Error exportando a Excel: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Works on a copy, so the grid's own table keeps its columns and names.
    ''' </summary>
    Private Shared Function CopiaExportGridRemesas(dgv As DataGridView, nombreHoja As String) As DataTable
        Dim dt = TryCast(If(dgv IsNot Nothing, dgv.DataSource, Nothing), DataTable)
        ' An empty or unbound grid gives Nothing, and the caller then leaves that sheet out.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return Nothing
        Dim copia As DataTable = dt.Copy()
        copia.TableName = nombreHoja
        For Each col As DataGridViewColumn In dgv.Columns
            If copia.Columns.Contains(col.Name) Then
                ' Hidden columns, such as the id columns, are removed from the copy.
                If Not col.Visible Then
                    copia.Columns.Remove(col.Name)
                ElseIf Not String.IsNullOrWhiteSpace(col.HeaderText) AndAlso Not copia.Columns.Contains(col.HeaderText) Then
                    copia.Columns(col.Name).ColumnName = col.HeaderText
                End If
            End If
        Next
        Return copia
    End Function

    ''' <summary>
    ''' Same rules as the grid copy, but the source is a bare table, so the two id columns are
    ''' removed by name.
    ''' </summary>
    Private Shared Function CopiaExportDataTableRemesas(dt As DataTable, nombreHoja As String) As DataTable
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return Nothing
        Dim copia As DataTable = dt.Copy()
        copia.TableName = nombreHoja
        Dim ids() As String = {"id_end_remesa", "id_union"}
        For Each id As String In ids
            If copia.Columns.Contains(id) Then copia.Columns.Remove(id)
        Next
        Return copia
    End Function

#End Region

End Class
