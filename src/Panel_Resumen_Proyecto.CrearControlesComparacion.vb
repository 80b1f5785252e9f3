' Builds and styles the project summary panel's grids, charts, combo boxes and group boxes, and
' puts two comparison charts on one shared Y scale. Grids made by CrearGrid get two shared
' handlers: DataBindingComplete sets column formats and marks the TOTAL row, and CellFormatting
' reapplies banding and TOTAL styles to each cell as it is painted. IgualarEscalasComparativas
' pools the data of both charts per axis, with MaxValorDatosEnEje giving the ceiling, and hands
' one common setting to ConfigurarEjeChart for each chart, or resets both to automatic scaling
' when there is no positive data. The filter handlers share the _suprimirEventosGrafico flag: code
' that changes combos sets it so that the handlers skip saving and refreshing. Filter changes save
' the user configuration and, when raw detail is loaded, refresh the production summaries.
Imports MySqlConnector
Imports JalnoVio.ResumenProyectoConsultas
Imports JalnoVio.Panel_Resumen_Proyecto
Partial Public Class Panel_Resumen_Proyecto
    Inherits System.Windows.Forms.Form

#Region "Colores / estilos grid"

    ''' <summary>
    ''' Runs for each cell as it is painted; header cells (RowIndex -1) are skipped. A row whose
    ''' first cell reads "TOTAL", in any case, gets the total style; other rows are banded by index,
    ''' so odd rows use ColorFilaImpar and even rows ColorFilaPar, with column 0 always bold.
    ''' </summary>
    Private Shared Sub OnGridCellFormatting(sender As Object, e As System.Windows.Forms.DataGridViewCellFormattingEventArgs)
        Dim grid = TryCast(sender, DataGridView)
        If grid Is Nothing OrElse e.RowIndex < 0 Then Return

        ' A null first cell converts to an empty string, so it never matches TOTAL.
        Dim esTotal = String.Equals(Convert.ToString(grid.Rows(e.RowIndex).Cells(0).Value, Globalization.CultureInfo.InvariantCulture), "TOTAL", StringComparison.OrdinalIgnoreCase)

        If esTotal Then
            e.CellStyle.BackColor = ColorFilaTotal
            e.CellStyle.ForeColor = Color.FromArgb(20, 45, 80)
            e.CellStyle.Font = FuenteGridNegrita
        Else
            If e.RowIndex Mod 2 = 1 Then
                e.CellStyle.BackColor = ColorFilaImpar
                e.CellStyle.Font = If(e.ColumnIndex = 0, FuenteGridNegrita, FuenteGridNormal)
            Else
                e.CellStyle.BackColor = ColorFilaPar
                e.CellStyle.Font = If(e.ColumnIndex = 0, FuenteGridNegrita, FuenteGridNormal)
            End If
        End If

        ' Column 0 is left-aligned here, overriding the MiddleRight alignment that CrearGrid sets
        ' for every cell.
        If e.ColumnIndex = 0 Then
            e.CellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        End If
    End Sub

    ''' <summary>
    ''' After each binding, numeric formats are set for every column except the first. Decimal
    ''' columns use "N1", so 1234.56 shows as 1,234.6 in an English culture; all other types use
    ''' "N0", a grouped integer.
    ''' </summary>
    Private Shared Sub OnGridDataBindingComplete(sender As Object, e As System.Windows.Forms.DataGridViewBindingCompleteEventArgs)
        Dim grid = TryCast(sender, DataGridView)
        If grid Is Nothing OrElse grid.Columns.Count = 0D Then Return

        grid.Columns(0).DefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        ' With a single column the range 1 to 0 is empty and no column gets a format.
        For col As Integer = 1D To grid.Columns.Count - 1D
            grid.Columns(col).DefaultCellStyle.Format = If(grid.Columns(col).ValueType Is GetType(Decimal), "N1", "N0")
        Next

        grid.Columns(0).DefaultCellStyle.Font = FuenteGridNegrita
        grid.Columns(0).DefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft

        ' Sets row-level defaults for TOTAL rows as well, alongside the per-cell styling in
        ' OnGridCellFormatting.
        AplicarEstiloFilaTotal(grid)
    End Sub

    ''' <summary>
    ''' Only rows whose first cell reads TOTAL are changed; the new-row placeholder and all other
    ''' rows keep their current style.
    ''' </summary>
    Private Shared Sub AplicarEstiloFilaTotal(dgv As DataGridView)
        For Each row As DataGridViewRow In dgv.Rows
            If row.IsNewRow Then Continue For

            Dim esTotal = String.Equals(Convert.ToString(row.Cells(0).Value, Globalization.CultureInfo.InvariantCulture), "TOTAL", StringComparison.OrdinalIgnoreCase)

            If esTotal Then
                row.DefaultCellStyle.BackColor = ColorFilaTotal
                row.DefaultCellStyle.ForeColor = Color.FromArgb(20, 45, 80)
                row.DefaultCellStyle.Font = FuenteGridNegrita
            End If
        Next
    End Sub

#End Region

#Region "Factory controles"

    ''' <summary>
    ''' Returns a fill-docked chart with one area named idArea and a top legend named idLegend, both
    ''' set up for anti-aliased drawing.
    ''' </summary>
    Private Shared Function CrearChart(idArea As String, idLegend As String) As DataVisualization.Charting.Chart
        Dim ch As New DataVisualization.Charting.Chart With {
            .Dock = DockStyle.Fill,
            .AntiAliasing = DataVisualization.Charting.AntiAliasingStyles.All,
            .TextAntiAliasingQuality = DataVisualization.Charting.TextAntiAliasingQuality.High
        }

        Dim area As New DataVisualization.Charting.ChartArea(idArea) With {
            .BackColor = Color.White
        }

        ' Si la librería de gráficos falla (Mono: ChartArea.AxisX es Nothing), el gráfico queda vacío, sin área.
        Try
            ' An interval of 1 gives one X label per unit step, and the labels are rotated -35
            ' degrees to fit.
            area.AxisX.Interval = 1D
            area.AxisX.LabelStyle.Angle = -35
            area.AxisX.MajorGrid.LineColor = Color.FromArgb(220, 225, 235)
            area.AxisY.MajorGrid.LineColor = Color.FromArgb(220, 225, 235)
            ' The area and the legend are added only after all axis setup succeeds. If an earlier
            ' line throws, the chart comes back with no area and no legend, so callers must check
            ' ChartAreas.Count before indexing; IgualarEscalasComparativas does this.
            ch.ChartAreas.Add(area)

            ch.Legends.Add(New DataVisualization.Charting.Legend(idLegend) With {
                .Docking = DataVisualization.Charting.Docking.Top,
                .Font = FuenteGridNormal
            })
        Catch
        End Try

        Return ch
    End Function

    ''' <summary>
    ''' Returns a read-only grid with full-row selection, no row headers and no user row editing.
    ''' Both handlers are Shared, so the grid keeps no reference to the form instance.
    ''' </summary>
    Private Shared Function CrearGrid() As DataGridView
        Dim grid As New DataGridView With {
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AllowUserToResizeRows = False,
            .RowHeadersVisible = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .BackgroundColor = ColorFilaPar,
            .BorderStyle = BorderStyle.FixedSingle,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize,
            .EnableHeadersVisualStyles = False,
            .Font = FuenteGridNormal,
            .GridColor = Color.FromArgb(210, 218, 230)
        }

        grid.RowTemplate = New DataGridViewRow With {.Height = 22}
        grid.ColumnHeadersDefaultCellStyle = New DataGridViewCellStyle With {
            .Font = FuenteCabecera,
            .ForeColor = Color.FromArgb(30, 50, 80),
            .BackColor = Color.FromArgb(218, 228, 242),
            .WrapMode = DataGridViewTriState.True,
            .Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter,
            .Padding = New Padding(2)
        }
        grid.ColumnHeadersHeight = 32
        grid.DefaultCellStyle = New DataGridViewCellStyle With {
            .Font = FuenteGridNormal,
            .ForeColor = Color.Black,
            .Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight,
            .SelectionBackColor = Color.FromArgb(170, 200, 235),
            .SelectionForeColor = Color.Black
        }
        ' OnGridCellFormatting sets BackColor on every non-header cell each time it is painted, so
        ' the banding actually seen comes from that handler.
        grid.AlternatingRowsDefaultCellStyle = New DataGridViewCellStyle With {
            .BackColor = ColorFilaImpar,
            .Font = FuenteGridNormal,
            .Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        }

        AddHandler grid.DataBindingComplete, AddressOf OnGridDataBindingComplete
        AddHandler grid.CellFormatting, AddressOf OnGridCellFormatting
        Return grid
    End Function

    ''' <summary>
    ''' Docks the given grid to fill a titled group box and makes it that box's child control.
    ''' </summary>
    Private Shared Function CrearGroupBoxResumen(titulo As String, dgv As DataGridView) As GroupBox
        Dim gb As New GroupBox With {
            .Text = titulo,
            .Dock = DockStyle.Fill,
            .Padding = New Padding(6, 4, 6, 6),
            .Margin = New Padding(4),
            .FlatStyle = FlatStyle.System
        }

        dgv.Dock = DockStyle.Fill
        gb.Controls.Add(dgv)
        Return gb
    End Function

    Private Shared Function Etiqueta(texto As String) As Label
        Return New Label() With {
            .Text = texto,
            .AutoSize = True,
            .Margin = New Padding(8, 8, 2, 0)
        }
    End Function

    ''' <summary>
    ''' The items array must have at least one element, because the first entry is selected right
    ''' away and setting SelectedIndex 0 on an empty combo throws ArgumentOutOfRangeException.
    ''' </summary>
    Private Shared Function CrearCombo(items As String(), ancho As Integer) As ComboBox
        Dim cb As New ComboBox() With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Width = ancho
        }

        cb.Items.AddRange(items.Cast(Of Object)().ToArray())
        cb.SelectedIndex = 0

        Return cb
    End Function

#End Region

#Region "Grupos y helpers visuales"

    ''' <summary>
    ''' Stacks the label in a fixed 22-pixel top row and gives the chart the rest of the height.
    ''' </summary>
    Private Shared Function CrearPanelChart(lbl As Label, ch As DataVisualization.Charting.Chart) As System.Windows.Forms.Panel
        Dim p As New System.Windows.Forms.Panel() With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(0)
        }

        Dim tlp As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2
        }

        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 22))
        tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        lbl.Dock = DockStyle.Fill
        ch.Dock = DockStyle.Fill

        tlp.Controls.Add(lbl, 0, 0)
        tlp.Controls.Add(ch, 0, 1)
        p.Controls.Add(tlp)
        Return p
    End Function

    Private Shared Function CrearEtiquetaChart(texto As String) As Label
        Return New Label() With {
            .Text = texto,
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = FuenteGridNegrita,
            .BackColor = Color.FromArgb(235, 242, 252),
            .Padding = New Padding(4, 0, 0, 0)
        }
    End Function

    ''' <summary>
    ''' Does nothing until tlpChartsDual exists. When active, the two chart rows split the height
    ''' 50/50. When inactive, row 1 collapses to zero height and chartProdB's series are cleared, so
    ''' no old data remains in the hidden chart.
    ''' </summary>
    Private Sub MostrarComparacionDual(activa As Boolean)
        If tlpChartsDual Is Nothing Then Return
        panelChartB.Visible = activa
        If activa Then
            tlpChartsDual.RowStyles(0) = New RowStyle(SizeType.Percent, 50)
            tlpChartsDual.RowStyles(1) = New RowStyle(SizeType.Percent, 50)
        Else
            tlpChartsDual.RowStyles(0) = New RowStyle(SizeType.Percent, 100)
            tlpChartsDual.RowStyles(1) = New RowStyle(SizeType.Absolute, 0)
            chartProdB.Series.Clear()
        End If
    End Sub

#End Region

#Region "Comparativa períodos (escalas y selección)"

    ''' <summary>
    ''' Returns the highest Y value among non-pie series on the given axis, or 0 when there are
    ''' none. If any of those series is stacked, the values are summed per point index and the
    ''' largest sum is returned: stacked A=[3,5] and B=[4,1] give sums 7 and 6, so the result is 7.
    ''' A shorter series adds nothing at indexes it lacks.
    ''' </summary>
    Private Shared Function MaxValorDatosEnEje(ch As DataVisualization.Charting.Chart, axisType As DataVisualization.Charting.AxisType) As Double
        If ch Is Nothing OrElse ch.Series.Count = 0 Then Return 0

        Dim seriesEje As New List(Of DataVisualization.Charting.Series)()
        For Each serie As DataVisualization.Charting.Series In ch.Series
            If serie.ChartType <> DataVisualization.Charting.SeriesChartType.Pie AndAlso serie.YAxisType = axisType Then
                seriesEje.Add(serie)
            End If
        Next

        If seriesEje.Count = 0 Then Return 0

        If seriesEje.Any(Function(s) EsTipoApilado(s.ChartType)) Then
            Dim maxPuntos As Integer = 0
            For Each serie In seriesEje
                maxPuntos = Math.Max(maxPuntos, serie.Points.Count)
            Next

            Dim maxSuma As Double = 0
            For idx As Integer = 0 To maxPuntos - 1
                Dim suma As Double = 0
                For Each serie In seriesEje
                    If idx < serie.Points.Count AndAlso serie.Points(idx).YValues IsNot Nothing AndAlso serie.Points(idx).YValues.Length > 0 Then
                        suma += serie.Points(idx).YValues(0)
                    End If
                Next
                maxSuma = Math.Max(maxSuma, suma)
            Next
            Return maxSuma
        End If

        ' Only the first Y value of each point counts, and NaN and infinite values are skipped.
        ' The result starts at 0, so all-negative data returns 0.
        Dim maxValor As Double = 0
        For Each serie In seriesEje
            For Each punto As DataVisualization.Charting.DataPoint In serie.Points
                If punto.YValues IsNot Nothing AndAlso punto.YValues.Length <> 0 Then
                    Dim v = punto.YValues(0)
                    If Not Double.IsNaN(v) AndAlso Not Double.IsInfinity(v) Then
                        maxValor = Math.Max(maxValor, v)
                    End If
                End If
            Next
        Next
        Return maxValor
    End Function

    ''' <summary>
    ''' Recognises the three stacked types and their 100% variants, six in all.
    ''' </summary>
    Private Shared Function EsTipoApilado(t As DataVisualization.Charting.SeriesChartType) As Boolean
        Select Case t
            Case DataVisualization.Charting.SeriesChartType.StackedBar,
                 DataVisualization.Charting.SeriesChartType.StackedBar100,
                 DataVisualization.Charting.SeriesChartType.StackedColumn,
                 DataVisualization.Charting.SeriesChartType.StackedColumn100,
                 DataVisualization.Charting.SeriesChartType.StackedArea,
                 DataVisualization.Charting.SeriesChartType.StackedArea100
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' A maxVal of 0 or less sets NaN, which the charting library reads as automatic scaling.
    ''' Otherwise the axis is forced to include zero and the range is padded by 8%: min 0 and max
    ''' 250 give a maximum of 270 and an interval of 100 from CalcularIntervaloEje.
    ''' </summary>
    Private Shared Sub FijarRangoEje(ax As DataVisualization.Charting.Axis, minVal As Double, maxVal As Double)
        If ax Is Nothing Then Return

        If maxVal <= 0 Then
            ax.Minimum = Double.NaN
            ax.Maximum = Double.NaN
            ax.Interval = Double.NaN
            Return
        End If

        If minVal > 0 Then minVal = 0

        Dim rango = maxVal - minVal
        If rango <= 0 Then rango = maxVal

        maxVal = minVal + rango * 1.08
        ax.Minimum = minVal
        ax.Maximum = maxVal
        ax.Interval = CalcularIntervaloEje(maxVal - minVal)
        ax.IsMarginVisible = False
    End Sub

    ''' <summary>
    ''' Picks a round step by dividing the range into about five parts and rounding the part up to
    ''' 1, 2, 5 or 10 times a power of ten. For 270: 54 gives a magnitude of 10 and a normalised
    ''' value of 5.4, so the step is 10×10=100. For 37: 7.4 rounds up to 10.
    ''' </summary>
    Private Shared Function CalcularIntervaloEje(rango As Double) As Double
        If rango <= 0 Then Return 1

        Dim bruto = rango / 5
        Dim magnitud = Math.Pow(10, Math.Floor(Math.Log10(bruto)))
        Dim normalizado = bruto / magnitud
        Dim paso As Double
        If normalizado <= 1 Then
            paso = 1
        ElseIf normalizado <= 2 Then
            paso = 2
        ElseIf normalizado <= 5 Then
            paso = 5
        Else
            paso = 10
        End If
        Return paso * magnitud
    End Function

    ''' <summary>
    ''' Requires both charts to have an area and UsaEscalaComparativa to be true for each. Values
    ''' from both charts are pooled, so each chart gets the same maximum, disparity flag and
    ''' scale-cut pair, and bars stay comparable between the two periods.
    ''' </summary>
    Private Shared Sub IgualarEscalasComparativas(chA As DataVisualization.Charting.Chart, chB As DataVisualization.Charting.Chart)
        If chA Is Nothing OrElse chB Is Nothing Then Return
        If chA.ChartAreas.Count = 0 OrElse chB.ChartAreas.Count = 0 Then Return
        If Not UsaEscalaComparativa(chA) OrElse Not UsaEscalaComparativa(chB) Then Return

        Dim areaA = chA.ChartAreas(0)
        Dim areaB = chB.ChartAreas(0)

        Dim valoresPrimario As New List(Of Double)()
        valoresPrimario.AddRange(ObtenerValoresDisparidadEje(chA, DataVisualization.Charting.AxisType.Primary))
        valoresPrimario.AddRange(ObtenerValoresDisparidadEje(chB, DataVisualization.Charting.AxisType.Primary))
        Dim maxPrimario = Math.Max(MaxValorDatosEnEje(chA, DataVisualization.Charting.AxisType.Primary), MaxValorDatosEnEje(chB, DataVisualization.Charting.AxisType.Primary))
        Dim disparidadPrimario = DetectarDisparidadValores(valoresPrimario)
        Dim cortePrimario = CalcularCorteEscala(valoresPrimario)

        If maxPrimario > 0 Then
            ConfigurarEjeChart(chA, areaA.AxisY, DataVisualization.Charting.AxisType.Primary, maxPrimario, disparidadPrimario, cortePrimario.Item1, cortePrimario.Item2)
            ConfigurarEjeChart(chB, areaB.AxisY, DataVisualization.Charting.AxisType.Primary, maxPrimario, disparidadPrimario, cortePrimario.Item1, cortePrimario.Item2)
        Else
            RestablecerEscalaAutomatica(chA)
            RestablecerEscalaAutomatica(chB)
            chA.ChartAreas(0).RecalculateAxesScale()
            chB.ChartAreas(0).RecalculateAxesScale()
            Return
        End If

        ' The secondary axis is shared only when both charts have AxisY2 enabled; otherwise
        ' neither chart's Y2 is changed.
        If areaA.AxisY2.Enabled = DataVisualization.Charting.AxisEnabled.True AndAlso areaB.AxisY2.Enabled = DataVisualization.Charting.AxisEnabled.True Then
            Dim valoresSecundario As New List(Of Double)()
            valoresSecundario.AddRange(ObtenerValoresDisparidadEje(chA, DataVisualization.Charting.AxisType.Secondary))
            valoresSecundario.AddRange(ObtenerValoresDisparidadEje(chB, DataVisualization.Charting.AxisType.Secondary))
            Dim maxSecundario = Math.Max(MaxValorDatosEnEje(chA, DataVisualization.Charting.AxisType.Secondary), MaxValorDatosEnEje(chB, DataVisualization.Charting.AxisType.Secondary))
            Dim disparidadSecundario = DetectarDisparidadValores(valoresSecundario)
            Dim corteSecundario = CalcularCorteEscala(valoresSecundario)

            If maxSecundario > 0 Then
                ConfigurarEjeChart(chA, areaA.AxisY2, DataVisualization.Charting.AxisType.Secondary, maxSecundario, disparidadSecundario, corteSecundario.Item1, corteSecundario.Item2)
                ConfigurarEjeChart(chB, areaB.AxisY2, DataVisualization.Charting.AxisType.Secondary, maxSecundario, disparidadSecundario, corteSecundario.Item1, corteSecundario.Item2)
            Else
                ' NaN limits restore automatic Y2 scaling, and any scale break is turned off so no
                ' cut remains from an earlier comparison.
                areaA.AxisY2.Minimum = Double.NaN
                areaA.AxisY2.Maximum = Double.NaN
                areaA.AxisY2.Interval = Double.NaN
                areaB.AxisY2.Minimum = Double.NaN
                areaB.AxisY2.Maximum = Double.NaN
                areaB.AxisY2.Interval = Double.NaN
                DesactivarRoturaEscala(areaA.AxisY2)
                DesactivarRoturaEscala(areaB.AxisY2)
            End If
        End If

        ' The scales are recalculated only after both axes are configured, and only then are the
        ' real-value labels refreshed, so the labels see the final scales.
        areaA.RecalculateAxesScale()
        areaB.RecalculateAxesScale()
        ActualizarEtiquetasValorReal(chA)
        ActualizarEtiquetasValorReal(chB)
    End Sub

    ''' <summary>
    ''' Skipped while suppressed. The order matters: UI values are first read into _filtros, the
    ''' desglose state is then synced (which can reset cbDesglose while suppressed), the
    ''' configuration is saved, and only then is the raw detail filtered again and the summaries
    ''' refreshed.
    ''' </summary>
    Private Sub OnFiltrosAreaODesgloseChanged(sender As Object, e As EventArgs)
        If _suprimirEventosGrafico Then Return
        LeerFiltrosUi()
        SincronizarEstadoDesgloseUi()
        GuardarConfiguracionUsuario()
        If _detalleCrudo IsNot Nothing Then
            _detalleBase = ResumenProyectoConsultas.FiltrarDetalleProduccion(_detalleCrudo, _filtros, True)
            RefrescarResumenesProduccion()
        End If
    End Sub

    ''' <summary>
    ''' The combo index is cast straight to the enum, so the item order must match the enum order;
    ''' no selection gives Ninguno.
    ''' </summary>
    Private Function DesgloseProduccionActual() As DesgloseProduccionResumen
        If cbDesglose Is Nothing OrElse cbDesglose.SelectedIndex < 0D Then Return DesgloseProduccionResumen.Ninguno
        Return CType(cbDesglose.SelectedIndex, DesgloseProduccionResumen)
    End Function

    ''' <summary>
    ''' A breakdown is allowed only when an area is chosen. Without one, cbDesglose is disabled and
    ''' reset to its first item while suppressed, so the change handler does not run again. The
    ''' material or union-type filter is then disabled when it is itself the breakdown dimension.
    ''' </summary>
    Private Sub SincronizarEstadoDesgloseUi()
        Dim hayArea = Not String.IsNullOrWhiteSpace(_filtros.CodArea)
        If cbDesglose IsNot Nothing Then
            cbDesglose.Enabled = hayArea
            If Not hayArea AndAlso cbDesglose.SelectedIndex <> 0 Then
                _suprimirEventosGrafico = True
                Try
                    cbDesglose.SelectedIndex = 0
                Finally
                    _suprimirEventosGrafico = False
                End Try
            End If
        End If

        Dim desglose = DesgloseProduccionActual()
        If cbMaterial IsNot Nothing Then
            cbMaterial.Enabled = desglose <> DesgloseProduccionResumen.Material
        End If
        If cbTipoUnion IsNot Nothing Then
            cbTipoUnion.Enabled = desglose <> DesgloseProduccionResumen.TipoUnion
        End If
    End Sub

    ''' <summary>
    ''' With CodArea " A1 " and a Material breakdown the result is " · A1 · por material"; a blank
    ''' area gives "".
    ''' </summary>
    Private Function SufijoTituloProduccion() As String
        If String.IsNullOrWhiteSpace(_filtros.CodArea) Then Return ""

        Dim sufijo = " · " & _filtros.CodArea.Trim()
        Select Case DesgloseProduccionActual()
            Case DesgloseProduccionResumen.Material
                sufijo &= " · por material"
            Case DesgloseProduccionResumen.TipoUnion
                sufijo &= " · por tipo unión"
        End Select
        Return sufijo
    End Function

    ''' <summary>
    ''' When raw detail is loaded, it is filtered for the current breakdown; otherwise the already
    ''' summarised _detalleResumen is returned as it is.
    ''' </summary>
    Private Function ObtenerDetalleTablaProduccion() As Data.DataTable
        Dim desglose = DesgloseProduccionActual()
        If _detalleCrudo IsNot Nothing Then
            Return FiltrarDetalleParaTablaProduccion(_detalleCrudo, _filtros, desglose)
        End If
        Return _detalleResumen
    End Function

    ''' <summary>
    ''' Period comparison is offered only in the production context or the Soportes context.
    ''' </summary>
    Private Function ComparacionDisponibleParaContexto() As Boolean
        Return EsContextoProduccion() OrElse _contextoGrafico = ContextoGraficoResumen.Soportes
    End Function

    ''' <summary>
    ''' UI options are read first, so the pair reflects the combos as they are now and not stale
    ''' _opcionesGrafico values.
    ''' </summary>
    Private Function ObtenerParejaComparacionActiva() As ParejaPeriodoComparacion
        LeerOpcionesGraficoDesdeUi()
        Return CalcularParejaComparacion(_opcionesGrafico.ModoComparacion, _filtros.FechaReferencia, _diaInicioSemana, _contextoGrafico)
    End Function

#End Region

#Region "Filtros y grid de datos"

    ''' <summary>
    ''' Only saves the configuration; no data is refreshed.
    ''' </summary>
    Private Sub OnFiltrosDatosChanged(sender As Object, e As EventArgs)
        If _suprimirEventosGrafico Then Return
        GuardarConfiguracionUsuario()
    End Sub

    ''' <summary>
    ''' Refreshes the summaries for the new date without filtering _detalleBase again, unlike the
    ''' area and breakdown handler.
    ''' </summary>
    Private Sub OnFechaReferenciaChanged(sender As Object, e As EventArgs)
        If _suprimirEventosGrafico Then Return
        GuardarConfiguracionUsuario()
        If _detalleCrudo IsNot Nothing Then
            RefrescarResumenesProduccion()
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when there is no selection, the index is out of range, or the item is not a
    ''' ComboItem.
    ''' </summary>
    Private Shared Function ObtenerComboItemSeleccionado(cb As ComboBox) As ComboItem
        If cb Is Nothing OrElse cb.SelectedIndex < 0 OrElse cb.SelectedIndex >= cb.Items.Count Then Return Nothing
        Return TryCast(cb.Items(cb.SelectedIndex), ComboItem)
    End Function

    Private Shared Sub AsegurarSeleccionCombo(cb As ComboBox)
        If cb Is Nothing OrElse cb.Items.Count = 0 Then Return
        If cb.SelectedIndex < 0 OrElse cb.SelectedIndex >= cb.Items.Count Then
            cb.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Selects the first item whose Id matches, or the first item when none does; an empty combo is
    ''' left unchanged.
    ''' </summary>
    Private Sub SeleccionarComboPorId(cb As ComboBox, id As Integer)
        If cb Is Nothing Then Return
        For i As Integer = 0 To cb.Items.Count - 1
            Dim item = TryCast(cb.Items(i), ComboItem)
            If item IsNot Nothing AndAlso item.Id = id Then
                cb.SelectedIndex = i
                Return
            End If
        Next
        If cb.Items.Count > 0 Then
            cb.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Matches the area code against each item's TextoExtra, ignoring case, and falls back to the
    ''' first item as SeleccionarComboPorId does.
    ''' </summary>
    Private Sub SeleccionarComboArea(cb As ComboBox, codArea As String)
        If cb Is Nothing Then Return
        For i As Integer = 0 To cb.Items.Count - 1
            Dim item = TryCast(cb.Items(i), ComboItem)
            If item IsNot Nothing AndAlso String.Equals(Convert.ToString(item.TextoExtra, Globalization.CultureInfo.InvariantCulture), codArea, StringComparison.OrdinalIgnoreCase) Then
                cb.SelectedIndex = i
                Return
            End If
        Next
        If cb.Items.Count > 0 Then
            cb.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Every assignment runs while suppressed, so the selection handlers neither save the
    ''' configuration nor refresh partway through; Finally clears the flag even if an assignment
    ''' throws. A missing date keeps the picker's current value, and a null CodArea is passed on as
    ''' an empty code.
    ''' </summary>
    Private Sub AplicarFiltrosDesdeConfig(cfg As ConfigGraficoUsuarioPersist)
        If cfg Is Nothing Then Return
        _suprimirEventosGrafico = True
        Try
            If cfg.FechaReferencia.HasValue Then
                dtpRef.Value = cfg.FechaReferencia.Value
            End If
            SeleccionarComboPorId(cbTipoUnion, cfg.IdTipoUnion)
            SeleccionarComboPorId(cbMaterial, cfg.IdMaterial)
            SeleccionarComboArea(cbArea, If(cfg.CodArea, ""))
        Finally
            _suprimirEventosGrafico = False
        End Try
    End Sub

#End Region

#Region "Gráfico"

#End Region

End Class
