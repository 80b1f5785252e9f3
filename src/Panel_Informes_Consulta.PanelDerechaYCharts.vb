' Builds the right-hand half of the report form: a group box with a wrapping strip of period
' filters and a 3×2 grid of six charts, above a tab control holding three detail grids.
' Double-clicking a chart moves it into a shared overlay panel inside the same group box and hides
' the grid. Double-clicking again moves it back to the parent and dock saved in the
' _chartAmpliado* fields. Other helpers build labels, metric blocks and progress bars, show or
' hide the period filters by mode, reload the END combo while keeping its selection, and map
' week-start days to combo indexes.
Imports System.Windows.Forms.DataVisualization.Charting

Partial Public Class Panel_Informes_Consulta
    Inherits Form

    ' Filtros

    ' Grids

    Private Function CrearPanelDerecha() As Control
        ' Two equal rows: the top one holds the chart group box and the bottom one the detail
        ' tabs. MinimumSize keeps both usable when the form is shrunk.
        Dim tlpDer As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2, .MinimumSize = New Size(200, 280)}
        tlpDer.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))
        tlpDer.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))

        ' Kept in a field because the enlarge and restore code adds the overlay to it and rewrites
        ' its Text. The caption here must match the one RestaurarChartAmpliado writes back.
        gbCharts = New GroupBox With {
            .Text = "Análisis (cascada · evolución ND · dual WDUMP · jerarquía)",
            .Dock = DockStyle.Fill,
            .Font = New Font("Tahoma", 8.25!, FontStyle.Bold),
            .Padding = New Padding(4)
        }

        Dim tlpCh As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
        ' A fixed 56 px row holds the filter strip, which wraps its controls inside that height.
        ' The remaining height goes to the chart grid.
        tlpCh.RowStyles.Add(New RowStyle(SizeType.Absolute, 56.0F))
        tlpCh.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        flFiltrosCharts = New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = True, .Padding = New Padding(0, 0, 0, 2)}
        ' The filter controls are fields that must already exist before this method runs; adding
        ' them here only parents them. Which of them is visible is decided later by
        ' ActualizarVisibilidadPeriodo.
        flFiltrosCharts.Controls.Add(NuevaEtiqueta("Filtros gráficos · Periodo"))
        flFiltrosCharts.Controls.Add(cbModoPeriodo)
        flFiltrosCharts.Controls.Add(dtpDia)
        flFiltrosCharts.Controls.Add(cbSemana)
        flFiltrosCharts.Controls.Add(cbInicioSemana)
        flFiltrosCharts.Controls.Add(cbMes)
        flFiltrosCharts.Controls.Add(cbAnio)
        flFiltrosCharts.Controls.Add(chkRangoLibre)
        flFiltrosCharts.Controls.Add(NuevaEtiqueta("Desde"))
        flFiltrosCharts.Controls.Add(dtpDesde)
        flFiltrosCharts.Controls.Add(NuevaEtiqueta("Hasta"))
        flFiltrosCharts.Controls.Add(dtpHasta)
        flFiltrosCharts.Controls.Add(lblSemanas)
        flFiltrosCharts.Controls.Add(nudSemanas)
        flFiltrosCharts.Controls.Add(NuevaEtiqueta("Nivel"))
        flFiltrosCharts.Controls.Add(cbNivel)
        tlpCh.Controls.Add(flFiltrosCharts, 0, 0)

        Dim tlpChartsGrid As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 2}
        ' Saved so ToggleAmpliarChart and RestaurarChartAmpliado can hide and show the whole grid
        ' at once.
        Me.tlpChartsHost = tlpChartsGrid
        ' The three column percentages (33.3 + 33.3 + 33.4) add up to exactly 100.
        tlpChartsGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.3F))
        tlpChartsGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.3F))
        tlpChartsGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.4F))
        tlpChartsGrid.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))
        tlpChartsGrid.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))

        ' Each chart gets its own area and legend names.
        chartCascada = CrearChart("caCascada", "legCascada")
        chartPeriodo = CrearChart("caPeriodo", "legPeriodo")
        chartEnd = CrearChart("caEnd", "legEnd")
        chartJerarquia = CrearChart("caJer", "legJer")
        chartDual = CrearChart("caDual", "legDual")
        chartEvoWdump = CrearChart("caEvoW", "legEvoW")

        ' Cells are (column, row). CrearPanelChart also stores each title in the chart's Tag, and
        ' the enlarged view reuses it as its caption.
        tlpChartsGrid.Controls.Add(CrearPanelChart("Cascada ND", chartCascada), 0, 0)
        tlpChartsGrid.Controls.Add(CrearPanelChart("Evolución ND (SELRIRA)", chartPeriodo), 1, 0)
        tlpChartsGrid.Controls.Add(CrearPanelChart("ND vs EP (END_realizados / Report)", chartDual), 2, 0)
        tlpChartsGrid.Controls.Add(CrearPanelChart("Por END (req · liberadas · backlog acum.)", chartEnd), 0, 1)
        tlpChartsGrid.Controls.Add(CrearPanelChart("Realizados / Pendientes (sobre Req)", chartJerarquia), 1, 1)
        tlpChartsGrid.Controls.Add(CrearPanelChart("Evolución EP (SELRIRA)", chartEvoWdump), 2, 1)
        tlpCh.Controls.Add(tlpChartsGrid, 0, 1)
        gbCharts.Controls.Add(tlpCh)
        tlpDer.Controls.Add(gbCharts, 0, 0)

        ' Fixed-size 168×26 tabs keep the three captions the same width whatever their text
        ' length.
        tabsDetalle = New TabControl With {
            .Dock = DockStyle.Fill,
            .Font = New Font("Tahoma", 8.25!),
            .Padding = New Point(12, 4),
            .SizeMode = TabSizeMode.Fixed,
            .ItemSize = New Size(168, 26),
            .Alignment = TabAlignment.Top
        }

        Dim tabJerarquia As New TabPage("Jerarquia ND") With {.UseVisualStyleBackColor = True, .Padding = New Padding(4)}
        Dim tabComparativa As New TabPage("Comparativa ND-WDUMP") With {.UseVisualStyleBackColor = True, .Padding = New Padding(4)}
        Dim tabGaps As New TabPage("Gaps / DISTINTO") With {.UseVisualStyleBackColor = True, .Padding = New Padding(4)}

        gbDetalle = New GroupBox With {.Text = "Detalle jerárquico", .Dock = DockStyle.Fill, .Font = New Font("Tahoma", 8.25!, FontStyle.Bold), .Padding = New Padding(6)}
        ' All three grids are prepared with the same "pe_clasif" style. Only this one gets the
        ' custom CellFormatting handler.
        dgvDetalle = New DataGridView() : PorcentajeEndGridEstilo.PrepararGrid(dgvDetalle, "pe_clasif") : dgvDetalle.Dock = DockStyle.Fill
        AddHandler dgvDetalle.CellFormatting, AddressOf DgvCascada_CellFormatting
        gbDetalle.Controls.Add(dgvDetalle)
        tabJerarquia.Controls.Add(gbDetalle)

        Dim tlpCruce As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
        tlpCruce.RowStyles.Add(New RowStyle(SizeType.Absolute, 24.0F))
        tlpCruce.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        lblCruzado = New Label With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Tahoma", 7.5!, FontStyle.Italic),
            .ForeColor = Color.FromArgb(60, 70, 90),
            .Text = "Cruce WDUMP…"
        }
        dgvComparativa = New DataGridView() : PorcentajeEndGridEstilo.PrepararGrid(dgvComparativa, "pe_clasif") : dgvComparativa.Dock = DockStyle.Fill
        tlpCruce.Controls.Add(lblCruzado, 0, 0)
        tlpCruce.Controls.Add(dgvComparativa, 0, 1)
        tabComparativa.Controls.Add(tlpCruce)

        dgvGaps = New DataGridView() : PorcentajeEndGridEstilo.PrepararGrid(dgvGaps, "pe_clasif") : dgvGaps.Dock = DockStyle.Fill
        tabGaps.Controls.Add(dgvGaps)

        tabsDetalle.TabPages.Add(tabJerarquia)
        tabsDetalle.TabPages.Add(tabComparativa)
        tabsDetalle.TabPages.Add(tabGaps)
        ' Switching tabs forces the newly shown page and its grid to lay out and repaint.
        AddHandler tabsDetalle.SelectedIndexChanged, AddressOf OnTabsDetalleSelectedChanged

        tlpDer.Controls.Add(tabsDetalle, 0, 1)
        Return tlpDer
    End Function

    ''' <summary>
    ''' Runs on every tab switch and does nothing if there is no tab control or no selected page.
    ''' Each direct child of the page is made visible, brought to front, laid out and invalidated.
    ''' Contains also matches nested controls, so dgvComparativa, which sits inside tlpCruce, is
    ''' refreshed when its tab is active.
    ''' </summary>
    Private Sub OnTabsDetalleSelectedChanged(sender As Object, e As EventArgs)
        If tabsDetalle Is Nothing OrElse tabsDetalle.SelectedTab Is Nothing Then Return
        Dim tabActivo As TabPage = tabsDetalle.SelectedTab
        ' Suspending layout lets the per-child changes below be applied in one pass.
        ' ResumeLayout(True) then runs the pending layout.
        tabActivo.SuspendLayout()
        For Each c As Control In tabActivo.Controls
            c.Visible = True
            c.BringToFront()
            c.PerformLayout()
            c.Invalidate()
        Next c
        tabActivo.ResumeLayout(True)
        tabActivo.PerformLayout()
        tabActivo.Refresh()
        If dgvComparativa IsNot Nothing AndAlso tabActivo.Contains(dgvComparativa) Then dgvComparativa.Refresh()
        If dgvGaps IsNot Nothing AndAlso tabActivo.Contains(dgvGaps) Then dgvGaps.Refresh()
        If dgvDetalle IsNot Nothing AndAlso tabActivo.Contains(dgvDetalle) Then dgvDetalle.Refresh()
    End Sub

    ''' <summary>
    ''' Creates a white, fill-docked chart with a light grid, labels rotated -35°, one label per
    ''' category point, and a legend docked at the top.
    ''' </summary>
    Private Function CrearChart(idArea As String, idLegend As String) As Chart
        Dim ch As New Chart With {.Dock = DockStyle.Fill, .BackColor = Color.White}
        Dim a As New ChartArea(idArea)
        ' Si la librería de gráficos falla (Mono: ChartArea.AxisX es Nothing), el gráfico queda vacío, sin área.
        Try
            a.AxisX.MajorGrid.LineColor = Color.FromArgb(220, 228, 238)
            a.AxisY.MajorGrid.LineColor = Color.FromArgb(220, 228, 238)
            a.AxisX.LabelStyle.Angle = -35
            ' No descartar semanas en el eje (1 = cada punto categoría)
            a.AxisX.Interval = 1
            a.AxisX.IntervalAutoMode = IntervalAutoMode.VariableCount
            ' The area and legend are added only after every axis setting above has succeeded. A
            ' failure at any earlier step therefore leaves the chart with neither.
            ch.ChartAreas.Add(a)
            ch.Legends.Add(New Legend(idLegend) With {.Docking = Docking.Top, .Font = New Font("Tahoma", 7.5!)})
        Catch
        End Try
        ' Hooked outside the Try, so a chart left without an area can still be enlarged.
        AddHandler ch.MouseDoubleClick, AddressOf OnChartMouseDoubleClick
        Return ch
    End Function

    ''' <summary>
    ''' Wraps the chart in a padded panel with a 20 px bold title row above it. The chart's direct
    ''' parent becomes the inner TableLayoutPanel, and that is the parent ToggleAmpliarChart saves
    ''' and restores.
    ''' </summary>
    Private Function CrearPanelChart(titulo As String, ch As Chart) As Control
        Dim pnl As New Panel With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(2),
            .Margin = New Padding(2)
        }
        Dim tlp As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 20.0F))
        tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        Dim lb As New Label With {
            .Text = titulo,
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Tahoma", 7.5!, FontStyle.Bold),
            .ForeColor = Color.FromArgb(30, 50, 80)
        }
        tlp.Controls.Add(lb, 0, 0)
        tlp.Controls.Add(ch, 0, 1)
        pnl.Controls.Add(tlp)
        ' ToggleAmpliarChart reads this Tag to build the hint and the group box caption.
        ch.Tag = titulo
        Return pnl
    End Function

    Private Sub OnChartMouseDoubleClick(sender As Object, e As MouseEventArgs)
        ' Only a left-button double-click counts, and the sender must be a Chart. Any other sender
        ' is ignored.
        If e Is Nothing OrElse e.Button <> MouseButtons.Left Then Return
        Dim ch As Chart = TryCast(sender, Chart)
        If ch Is Nothing Then Return
        ToggleAmpliarChart(ch)
    End Sub

    Private Sub ToggleAmpliarChart(ch As Chart)
        If ch Is Nothing OrElse gbCharts Is Nothing Then Return
        ' A double-click on the chart that is already enlarged closes it. A double-click on a
        ' different chart first restores the current one, then enlarges the new one.
        If Object.ReferenceEquals(_chartAmpliado, ch) Then
            RestaurarChartAmpliado()
            Return
        End If
        RestaurarChartAmpliado()
        _chartAmpliado = ch
        ' Parent and dock are saved so RestaurarChartAmpliado can put the chart back where it was.
        _chartAmpliadoParent = ch.Parent
        _chartAmpliadoDock = ch.Dock
        _chartAmpliadoTitle = Convert.ToString(ch.Tag)
        ' The overlay panel is created once and reused. Its hint label is kept in Tag, because the
        ' text set in the initializer only reflects the first chart that was enlarged.
        If pnlChartAmpliado Is Nothing Then
            pnlChartAmpliado = New Panel With {
                .Dock = DockStyle.Fill,
                .BackColor = Color.White,
                .Padding = New Padding(6)
            }
            Dim lblHint As New Label With {
                .Dock = DockStyle.Top,
                .Height = 22,
                .TextAlign = ContentAlignment.MiddleLeft,
                .Font = New Font("Tahoma", 8.0!, FontStyle.Italic),
                .ForeColor = Color.FromArgb(80, 90, 110),
                .Text = "Doble clic para cerrar · " & If(_chartAmpliadoTitle, "gráfico")
            }
            pnlChartAmpliado.Tag = lblHint
            pnlChartAmpliado.Controls.Add(lblHint)
            ' This handler fires only for double-clicks on the panel's own surface, such as its
            ' padding. Double-clicks on the chart go through OnChartMouseDoubleClick, and that
            ' path also ends in a restore.
            AddHandler pnlChartAmpliado.MouseDoubleClick, Sub(s, ev) RestaurarChartAmpliado()
        End If
        Dim hint2 = TryCast(pnlChartAmpliado.Tag, Label)
        If hint2 IsNot Nothing Then hint2.Text = "Doble clic para cerrar · " & If(_chartAmpliadoTitle, "gráfico")
        ' The chart grid is hidden so that the overlay is the only visible content of the group
        ' box.
        If tlpChartsHost IsNot Nothing Then tlpChartsHost.Visible = False
        ' The overlay is added to the group box only the first time; later calls just show it
        ' again.
        If Not gbCharts.Controls.Contains(pnlChartAmpliado) Then gbCharts.Controls.Add(pnlChartAmpliado)
        pnlChartAmpliado.Visible = True
        pnlChartAmpliado.BringToFront()
        ' Setting Parent removes the chart from its grid cell and places it in the overlay.
        ch.Parent = pnlChartAmpliado
        ch.Dock = DockStyle.Fill
        ' Bringing the chart to the front makes it dock last, so its Fill takes only the space
        ' left below the top-docked hint label.
        ch.BringToFront()
        gbCharts.Text = "Análisis ampliado · " & If(_chartAmpliadoTitle, "gráfico") & " (doble clic cierra)"
    End Sub

    ''' <summary>
    ''' Does nothing when no chart is enlarged, which is why ToggleAmpliarChart can call it
    ''' unconditionally. If no parent was saved, the chart stays in the overlay, but the overlay is
    ''' hidden.
    ''' </summary>
    Private Sub RestaurarChartAmpliado()
        If _chartAmpliado Is Nothing Then Return
        Dim ch As Chart = _chartAmpliado
        If _chartAmpliadoParent IsNot Nothing Then
            ch.Parent = _chartAmpliadoParent
            ch.Dock = _chartAmpliadoDock
        End If
        If pnlChartAmpliado IsNot Nothing Then
            pnlChartAmpliado.Visible = False
            pnlChartAmpliado.SendToBack()
        End If
        If tlpChartsHost IsNot Nothing Then
            tlpChartsHost.Visible = True
            tlpChartsHost.BringToFront()
        End If
        ' This must stay identical to the caption set in CrearPanelDerecha.
        If gbCharts IsNot Nothing Then gbCharts.Text = "Análisis (cascada · evolución ND · dual WDUMP · jerarquía)"
        _chartAmpliado = Nothing
        _chartAmpliadoParent = Nothing
        _chartAmpliadoTitle = Nothing
    End Sub

    ''' <summary>
    ''' The 8 px top padding pushes the text down so it lines up with the inputs next to it in a
    ''' flow panel.
    ''' </summary>
    Private Shared Function NuevaEtiqueta(texto As String) As Label
        Return New Label With {
            .Text = texto,
            .AutoSize = True,
            .Padding = New Padding(8, 8, 2, 0),
            .Font = New Font("Tahoma", 8.25!)
        }
    End Function

    ''' <summary>
    ''' Same as NuevaEtiqueta, but with a tighter padding and margin for denser rows.
    ''' </summary>
    Private Shared Function NuevaEtiquetaCompacta(texto As String) As Label
        Return New Label With {
            .Text = texto,
            .AutoSize = True,
            .Padding = New Padding(2, 6, 2, 0),
            .Margin = New Padding(0, 0, 2, 0),
            .Font = New Font("Tahoma", 8.25!)
        }
    End Function

    ' Métricas: valor por etiqueta (bloque de tarjeta)
    Private Shared Function CrearMetricaValor() As Label
        ' Starts at "0" until the caller writes a value. AutoEllipsis cuts long values with "…"
        ' instead of letting them wrap.
        Return New Label With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Tahoma", 9.0!, FontStyle.Bold),
            .ForeColor = Color.FromArgb(20, 50, 90),
            .Text = "0",
            .AutoEllipsis = True
        }
    End Function

    ' Cada elemento: (ítem de etiqueta, Label de valor) → tabla 2 columnas
    Private Shared Function CrearBloqueMetricas(pares As Tuple(Of String, Label)()) As TableLayoutPanel
        ' Rows share the height equally; for example, 4 pairs give four rows of 25% each. The
        ' labels take 52% of the width and the values 48%.
        Dim n As Integer = Math.Max(1, CInt(pares.Length))
        Dim tlp As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = n,
            .Padding = New Padding(0, 0, 4, 0)
        }
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 52.0F))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 48.0F))
        For i As Integer = 0 To n - 1
            tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F / CSng(n)))
            Dim lblItem As New Label With {
                .Text = pares(i).Item1,
                .Dock = DockStyle.Fill,
                .TextAlign = ContentAlignment.MiddleLeft,
                .Font = New Font("Tahoma", 8.25!),
                .ForeColor = Color.FromArgb(60, 60, 60)
            }
            tlp.Controls.Add(lblItem, 0, i)
            ' The value Label is the caller's own instance, so the caller can keep updating its
            ' Text after the block is built.
            tlp.Controls.Add(pares(i).Item2, 1, i)
        Next
        Return tlp
    End Function

    ''' <summary>
    ''' Clears the container and draws a single child panel as the bar. The percentage is clamped to
    ''' 0–100 and the bar inset by 1 px on each side. For example, a container 202 px wide with pct
    ''' 37 gives a bar width of 200 × 37 / 100 = 74 px. At 0% the bar is still 1 px wide.
    ''' </summary>
    Private Shared Sub PintarBarraProgreso(contenedor As Panel, pct As Integer, color As Color)
        Funciones.LimpiarYLiberarControles(contenedor)
        pct = Math.Max(0, Math.Min(100, pct))
        Dim barra As New Panel With {
            .Height = Math.Max(1, contenedor.ClientSize.Height - 2),
            .Width = Math.Max(1, CInt((contenedor.ClientSize.Width - 2) * pct / 100.0)),
            .BackColor = color,
            .Location = New Point(1, 1)
        }
        contenedor.Controls.Add(barra)
    End Sub

    ''' <summary>
    ''' With the free range checked, only Desde/Hasta and the weeks control are shown, and the mode
    ''' combo is disabled. Otherwise the mode picks the controls: "Día" shows dtpDia, "Semana" shows
    ''' the week, week-start and year combos, and "Mes" shows the month and year combos. Modes are
    ''' matched as exact strings, and "Día" is assumed when nothing is selected.
    ''' </summary>
    Private Sub ActualizarVisibilidadPeriodo()
        Dim rango As Boolean = (chkRangoLibre IsNot Nothing AndAlso chkRangoLibre.Checked)
        Dim modo As String = If(cbModoPeriodo Is Nothing OrElse cbModoPeriodo.SelectedItem Is Nothing, "Día", Convert.ToString(cbModoPeriodo.SelectedItem, System.Globalization.CultureInfo.InvariantCulture))
        If dtpDia IsNot Nothing Then dtpDia.Visible = (Not rango AndAlso modo = "Día")
        If cbSemana IsNot Nothing Then cbSemana.Visible = (Not rango AndAlso modo = "Semana")
        If cbInicioSemana IsNot Nothing Then cbInicioSemana.Visible = (Not rango AndAlso modo = "Semana")
        If cbMes IsNot Nothing Then cbMes.Visible = (Not rango AndAlso modo = "Mes")
        If cbAnio IsNot Nothing Then cbAnio.Visible = (Not rango AndAlso (modo = "Semana" OrElse modo = "Mes"))
        ' Despite its name, this value is the visibility of the weeks controls. It is True in
        ' "Semana", "Mes" or range mode and False in "Día" mode.
        Dim ocultarSemanas As Boolean = (Not rango AndAlso (modo = "Semana" OrElse modo = "Mes")) OrElse rango
        If lblSemanas IsNot Nothing Then lblSemanas.Visible = ocultarSemanas
        If nudSemanas IsNot Nothing Then nudSemanas.Visible = ocultarSemanas
        If dtpDesde IsNot Nothing Then dtpDesde.Visible = rango
        If dtpHasta IsNot Nothing Then dtpHasta.Visible = rango
        If cbModoPeriodo IsNot Nothing Then cbModoPeriodo.Enabled = Not rango
    End Sub

    Private Sub CargarComboEnds()
        Dim selPrev As ItemEnd = TryCast(cbEnd?.SelectedItem, ItemEnd)
        Dim codPrev As String = ""
        If selPrev IsNot Nothing Then
            codPrev = selPrev.CodEnd
        End If
        cbEnd.Items.Clear()
        cbEnd.Items.Add(New ItemEnd(0, "", "(todos)"))
        Dim incluirVisual As Boolean = (chkIncluirVisual IsNot Nothing AndAlso chkIncluirVisual.Checked)
        Dim incluirRxAtt As Boolean = (chkIncluirRxAtt IsNot Nothing AndAlso chkIncluirRxAtt.Checked)
        Try
            Dim dt As DataTable = InformesPorDiaConsultas.CargarCatalogoEnds(Me._asunto, incluirVisual, incluirRxAtt)
            For Each r As DataRow In dt.Rows
                Dim ide = Convert.ToInt32(r("id_end"), System.Globalization.CultureInfo.InvariantCulture)
                Dim cod = Convert.ToString(r("cod_end"), System.Globalization.CultureInfo.InvariantCulture)
                ' The code is used both as the stored code and as the display text.
                cbEnd.Items.Add(New ItemEnd(ide, cod, cod))
            Next
        Catch ex As Exception
            ' If loading fails, the previous concrete END is put back so it can still be selected,
            ' and a warning is shown.
            If selPrev IsNot Nothing AndAlso selPrev.IdEnd > 0 Then cbEnd.Items.Add(selPrev)
            MessageBox.Show(Me, "No se pudo cargar el catálogo de END: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        Dim idxToSel As Integer = 0
        If Not String.IsNullOrWhiteSpace(codPrev) Then
            Dim clavePrev As String = InformesPorDiaConsultas.ClaveCodEndPresentacion(codPrev)
            For j As Integer = 0 To cbEnd.Items.Count - 1
                Dim itPrev As ItemEnd = TryCast(cbEnd.Items(j), ItemEnd)
                If itPrev Is Nothing Then Continue For
                Dim cp As String = InformesPorDiaConsultas.ClaveCodEndPresentacion(itPrev.CodEnd)
                If String.Equals(itPrev.CodEnd, codPrev, StringComparison.OrdinalIgnoreCase) OrElse
                    (clavePrev <> "" AndAlso String.Equals(cp, clavePrev, StringComparison.OrdinalIgnoreCase)) Then
                    idxToSel = j
                    Exit For
                End If
            Next
        End If
        cbEnd.SelectedIndex = idxToSel
    End Sub

    ''' <summary>
    ''' Falls back to the stored _diaInicioSemana when the combo does not exist or has nothing
    ''' selected.
    ''' </summary>
    Private Function DiaInicioDesdeCombo() As DayOfWeek
        If cbInicioSemana Is Nothing OrElse cbInicioSemana.SelectedIndex < 0 Then Return Me._diaInicioSemana
        Return DiaDesdeIndiceInicioSemana(cbInicioSemana.SelectedIndex)
    End Function

    ''' <summary>
    ''' Indexes 0–5 map to Monday–Saturday; 6 and any other value, including negatives, map to
    ''' Sunday. This is the inverse of IndiceInicioSemana, so Sunday goes to 6 and back to Sunday.
    ''' </summary>
    Private Shared Function DiaDesdeIndiceInicioSemana(indice As Integer) As DayOfWeek
        Select Case indice
            Case 0 : Return DayOfWeek.Monday
            Case 1 : Return DayOfWeek.Tuesday
            Case 2 : Return DayOfWeek.Wednesday
            Case 3 : Return DayOfWeek.Thursday
            Case 4 : Return DayOfWeek.Friday
            Case 5 : Return DayOfWeek.Saturday
        End Select
        Return DayOfWeek.Sunday
    End Function

    Private Shared Function IndiceInicioSemana(d As DayOfWeek) As Integer
        Select Case d
            Case DayOfWeek.Monday : Return 0
            Case DayOfWeek.Tuesday : Return 1
            Case DayOfWeek.Wednesday : Return 2
            Case DayOfWeek.Thursday : Return 3
            Case DayOfWeek.Friday : Return 4
            Case DayOfWeek.Saturday : Return 5
        End Select
        Return 6
    End Function

    ''' <summary>
    ''' Clamps the week lookback to 4–52 and returns 12 when the control does not exist. For
    ''' example, 3 becomes 4 and 60 becomes 52.
    ''' </summary>
    Private Function ResolverNumSemanasLookback() As Integer
        If nudSemanas Is Nothing Then Return 12
        Dim v As Integer = CInt(nudSemanas.Value)
        If v < 4 Then Return 4
        If v > 52 Then Return 52
        Return v
    End Function

End Class
