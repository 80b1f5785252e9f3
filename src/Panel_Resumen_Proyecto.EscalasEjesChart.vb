' Styles the production charts from the shared _opcionesGrafico settings and, when bar values on a
' Y axis differ widely in size, draws that axis with a split scale so small and large values both
' stay readable. Styling sets chart types, palette colors, legend, grid, 3D and which series go on
' the secondary axis; the scaling code reads each series' YAxisType and whether AxisY2 is enabled,
' so styling has to come first. ConfigurarEscalasChart collects each axis's real values, tests
' them for disparity and computes a (breakAt, maxReal) cut. It then either compresses point values
' through TransformarYEscalado or restores them. Each point's real Y is kept in its Tag, the state
' every pass shares: compression reads from Tag rather than the already mapped Y, value collection
' and restoring read it back, and the final point labels print it.
Imports System.Windows.Forms.DataVisualization.Charting

Partial Public Class Panel_Resumen_Proyecto
    Inherits System.Windows.Forms.Form

    ' =============================================================
    ' ===  OPCIONES VISUALES DE GRÁFICOS  =========================
    ' =============================================================

    Private Sub AplicarOpcionesVisualesChart(ch As Chart)
        ' Every later step uses only the first chart area, so a chart without areas is left
        ' untouched.
        If ch Is Nothing OrElse ch.ChartAreas.Count = 0 Then Return

        Dim areaName As String = ch.ChartAreas(0).Name
        ' "L_A" is only a fallback name; the legend block below runs only if a legend by that name
        ' exists.
        Dim legendName As String = If(ch.Legends.Count > 0, ch.Legends(0).Name, "L_A")
        Dim ca As ChartArea = ch.ChartAreas(areaName)

        ' Formato de etiquetas del eje X
        ca.AxisX.LabelStyle.Angle = _opcionesGrafico.AnguloEtiquetasX

        ' Cuadrícula
        ca.AxisX.MajorGrid.Enabled = _opcionesGrafico.MostrarCuadricula
        ca.AxisY.MajorGrid.Enabled = _opcionesGrafico.MostrarCuadricula
        ' The secondary axis never draws its own grid lines, whatever MostrarCuadricula says.
        ca.AxisY2.MajorGrid.Enabled = False

        ' Fondo del área del gráfico (blanco puro)
        ca.BackColor = Color.White

        ' Efecto 3D
        ca.Area3DStyle.Enable3D = _opcionesGrafico.Efecto3D
        ' Inclination and rotation are fixed angles, set only while 3D is on.
        If _opcionesGrafico.Efecto3D Then
            ca.Area3DStyle.Inclination = 15
            ca.Area3DStyle.Rotation = 10
        End If

        ' Leyenda
        If ch.Legends.IndexOf(legendName) >= 0 Then
            ch.Legends(legendName).Enabled = _opcionesGrafico.MostrarLeyenda
            ch.Legends(legendName).Docking = Docking.Top
            ch.Legends(legendName).Font = FuenteGridNormal
        End If

        ' Paleta de colores
        Dim colores = ObtenerPaletaColores(_opcionesGrafico.Paleta)

        ' Configuración de series
        Dim colorIdx As Integer = 0
        ' A chart counts as pie when the main type is Pie, or, in the production context, when the
        ' inches chart type is Pie; this flag sets outside pie labels and keeps the secondary axis
        ' off.
        Dim isPie As Boolean = _opcionesGrafico.TipoGrafico = SeriesChartType.Pie OrElse (EsContextoProduccion() AndAlso _opcionesGrafico.TipoGraficoPulgadas = SeriesChartType.Pie)
        ' Dual mode picks each series' type by its name through TipoGraficoParaSerie; otherwise
        ' every series gets the single effective type.
        Dim usarTiposDuales As Boolean = UsarTiposDualesProduccion(ch)

        For Each s As Series In ch.Series
            ' Set on every series while isPie holds, including ones whose own type in dual mode is
            ' not Pie.
            If isPie Then s("PieLabelStyle") = "Outside"
            If usarTiposDuales Then
                s.ChartType = TipoGraficoParaSerie(s.Name)
            Else
                s.ChartType = TipoGraficoEfectivo()
            End If
            s.IsValueShownAsLabel = _opcionesGrafico.MostrarEtiquetas
            s.Font = FuenteGridNormal

            ' Asignar color si no es Pie con muchas series
            If s.ChartType <> SeriesChartType.Pie OrElse ch.Series.Count = 1 Then
                ' colorIdx advances once per series, so with a 5-color palette the sixth series
                ' reuses the first color; a pie chart with several series keeps its series colors
                ' because its slices are colored below instead.
                s.Color = colores(colorIdx Mod colores.Length)
            End If

            ' Colores distintos por punto en Pie
            If s.Points.Count > 0 AndAlso s.ChartType = SeriesChartType.Pie Then
                ' Each pie series colors its slices from the start of the palette, so slice 0 of
                ' every series gets colores(0).
                For pi = 0 To s.Points.Count - 1
                    s.Points(pi).Color = colores(pi Mod colores.Length)
                Next
            End If

            ' Líneas más gruesas
            If usarTiposDuales AndAlso String.Equals(s.Name, "Kg soportes", StringComparison.OrdinalIgnoreCase) Then
                ' In dual mode the "Kg soportes" series gets a 2-pixel line whatever its type;
                ' other series get it only when they are Line or Spline.
                s.BorderWidth = 2
            ElseIf s.ChartType = SeriesChartType.Line OrElse s.ChartType = SeriesChartType.Spline Then
                s.BorderWidth = 2
            End If

            colorIdx += 1
        Next

        ' Eje secundario
        If EsContextoProduccion() AndAlso _opcionesGrafico.EjeSecundarioKg AndAlso Not isPie Then
            ' Only "Kg soportes" moves to the secondary axis; other series keep their current
            ' YAxisType. ConfigurarEscalasChart scales AxisY2 only while it is enabled here.
            ca.AxisY2.Enabled = AxisEnabled.True
            If ch.Series.IndexOf("Kg soportes") >= 0 Then
                ch.Series("Kg soportes").YAxisType = AxisType.Secondary
            End If
        Else
            ' Turning the secondary axis off moves every series back to Primary, so no series
            ' stays bound to a hidden axis.
            ca.AxisY2.Enabled = AxisEnabled.False
            For Each s In ch.Series
                s.YAxisType = AxisType.Primary
            Next
        End If

        AplicarTitulosEjes(ch, ca)

        ' Chart background and frame colors are fixed, not taken from the options.
        ch.BackColor = Color.FromArgb(252, 252, 255)
        ch.BorderlineColor = Color.FromArgb(200, 210, 225)
        ch.BorderlineDashStyle = ChartDashStyle.Solid
        ch.BorderlineWidth = 1
    End Sub

    ''' <summary>
    ''' chartProdB is styled only while its panel is visible.
    ''' </summary>
    Private Sub AplicarOpcionesVisualesAmbosCharts()
        AplicarOpcionesVisualesChart(chartProd)
        If panelChartB.Visible Then
            AplicarOpcionesVisualesChart(chartProdB)
        End If
    End Sub

    ''' <summary>
    ''' NaN on Minimum, Maximum and Interval hands those values back to the chart's automatic
    ''' scaling, and the split labels and break are removed. Point Y values and their Tag copies are
    ''' left as they are.
    ''' </summary>
    Private Shared Sub RestablecerEscalaAutomatica(ch As Chart)
        If ch Is Nothing OrElse ch.ChartAreas.Count = 0 Then Return
        Dim ca As ChartArea = ch.ChartAreas(0)
        ca.AxisY.Minimum = Double.NaN
        ca.AxisY.Maximum = Double.NaN
        ca.AxisY.Interval = Double.NaN
        ca.AxisY2.Minimum = Double.NaN
        ca.AxisY2.Maximum = Double.NaN
        ca.AxisY2.Interval = Double.NaN
        DesactivarRoturaEscala(ca.AxisY)
        DesactivarRoturaEscala(ca.AxisY2)
    End Sub

    ' =============================================================
    ' ===  Auto-escala para eje Y con datos muy dispares =========
    ' =============================================================

    Private Shared Sub DesactivarRoturaEscala(ax As Axis)
        ' Clearing CustomLabels and re-enabling LabelStyle undoes what AplicarEtiquetasEjePartido
        ' sets, so the axis returns to numeric labels.
        If ax Is Nothing Then Return
        ax.ScaleBreakStyle.Enabled = False
        ax.CustomLabels.Clear()
        ax.LabelStyle.Enabled = True
    End Sub

    ''' <summary>
    ''' Maps a real value to its display height: up to breakAt the range is stretched linearly onto
    ''' 0..FraccionEjeBajo*maxReal, and the span breakAt..maxReal is squeezed onto the next
    ''' 0.62*maxReal. With breakAt 100 and maxReal 1000, a value of 550 lands at
    ''' FraccionEjeBajo*1000 + 0.5*620 = FraccionEjeBajo*1000 + 310.
    ''' </summary>
    Private Shared Function TransformarYEscalado(valor As Double, breakAt As Double, maxReal As Double) As Double
        ' Zero and negative values collapse to 0 on the split axis.
        If valor <= 0 Then Return 0
        ' Without a usable cut (maximum not above it, or cut not positive) values pass through
        ' unchanged.
        If maxReal <= breakAt OrElse breakAt <= 0 Then Return valor

        If valor <= breakAt Then
            Return (valor / breakAt) * (FraccionEjeBajo * maxReal)
        End If

        Return FraccionEjeBajo * maxReal + ((valor - breakAt) / (maxReal - breakAt)) * (0.62 * maxReal)
    End Function

    ''' <summary>
    ''' Keeps only finite values above 0.0001, sorted ascending; duplicates stay, and a Nothing list
    ''' gives an empty result.
    ''' </summary>
    Private Shared Function ValoresPositivosOrdenados(vals As List(Of Double)) As List(Of Double)
        Dim resultado As New List(Of Double)
        If vals Is Nothing Then Return resultado

        For Each v In vals
            If v > 0.0001 AndAlso Not Double.IsNaN(v) AndAlso Not Double.IsInfinity(v) Then
                resultado.Add(v)
            End If
        Next
        resultado.Sort()
        Return resultado
    End Function

    ''' <summary>
    ''' Picks the largest value that is at most 55% of the maximum and below 98% of it; with {10,
    ''' 20, 500, 1000} that is 500. If none qualifies, as in {900, 1000}, it falls back to the lower
    ''' middle element, index (2-1)\2 = 0, giving 900. Expects an ascending list.
    ''' </summary>
    Private Shared Function ReferenciaTramoBajo(positivos As List(Of Double), maxReal As Double) As Double
        If positivos Is Nothing OrElse positivos.Count = 0 Then Return 0
        Dim limiteBajo = maxReal * 0.55
        Dim maxBajo As Double = 0
        For Each v In positivos
            If v < maxReal * 0.98 AndAlso v <= limiteBajo Then
                maxBajo = Math.Max(maxBajo, v)
            End If
        Next
        If maxBajo > 0 Then Return maxBajo
        Dim idxMedio As Integer = Math.Max(0, (positivos.Count - 1) \ 2)
        Return positivos(idxMedio)
    End Function

    ''' <summary>
    ''' Returns the largest ratio between neighboring distinct values, never below 1; {10, 20, 500}
    ''' gives 25, and a single distinct value gives 1.
    ''' </summary>
    Private Shared Function MayorSaltoEnCadena(positivos As List(Of Double)) As Double
        Dim unicos = positivos.Distinct().OrderBy(Function(x) x).ToList()
        Dim mayorRatio As Double = 1
        For i = 0 To unicos.Count - 2
            If unicos(i) <= 0 Then Continue For
            Dim ratio = unicos(i + 1) / unicos(i)
            mayorRatio = Math.Max(mayorRatio, ratio)
        Next
        Return mayorRatio
    End Function

    ''' <summary>
    ''' Returns (breakAt, maxReal): (0, 0) when there are no positive values and (v, v) for a single
    ''' one.
    ''' </summary>
    Private Shared Function CalcularCorteEscala(vals As List(Of Double)) As Tuple(Of Double, Double)
        Dim positivos = ValoresPositivosOrdenados(vals)
        If positivos.Count = 0 Then Return Tuple.Create(0.0, 0.0)
        If positivos.Count = 1 Then Return Tuple.Create(positivos(0), positivos(0))

        Dim maxReal As Double = positivos(positivos.Count - 1)
        ' The cut starts 8% above the low-range reference; for {5, 8, 1000} the reference is 8, so
        ' 8.64.
        Dim breakAt As Double = ReferenciaTramoBajo(positivos, maxReal) * 1.08

        Dim unicos = positivos.Distinct().OrderBy(Function(x) x).ToList()
        If unicos.Count >= 2 Then
            Dim mayorRatio As Double = 1
            Dim valorAntesSalto As Double = unicos(0)
            For i As Integer = 0 To unicos.Count - 2
                Dim a = unicos(i)
                Dim b = unicos(i + 1)
                If a <= 0 Then Continue For
                Dim ratio = b / a
                ' Using >= lets a later pair with an equal ratio win, so valorAntesSalto ends at
                ' the last of equally large jumps.
                If ratio >= mayorRatio Then
                    mayorRatio = ratio
                    valorAntesSalto = a
                End If
            Next
            ' When the biggest jump reaches the disparity threshold, the cut rises to at least 5%
            ' above the value just before the jump, keeping that value in the low range; for {5,
            ' 8, 1000} this gives max(8.64, 8.4) = 8.64.
            If mayorRatio >= UmbralDisparidadEje Then
                breakAt = Math.Max(breakAt, valorAntesSalto * 1.05)
            End If
        End If

        ' A cut at or above 90% of the maximum falls back to 40% of the maximum.
        If breakAt <= 0 OrElse breakAt >= maxReal * 0.9 Then
            breakAt = maxReal * 0.4
        End If

        Return Tuple.Create(breakAt, maxReal)
    End Function

    ''' <summary>
    ''' Values within 0.05 of a whole number print as a plain integer without grouping (1234.02
    ''' gives "1234"); others use "N0", which rounds and adds invariant thousands separators (1234.4
    ''' gives "1,234").
    ''' </summary>
    Private Shared Function FormatearNumeroEje(valor As Double) As String
        If Math.Abs(valor - Math.Round(valor)) < 0.05 Then
            Return Math.Round(valor).ToString(Globalization.CultureInfo.InvariantCulture)
        End If
        Return valor.ToString("N0", Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Sub AplicarEtiquetasEjePartido(ax As Axis, breakAt As Double, maxReal As Double)
        ax.CustomLabels.Clear()
        ' Ticks sit at real values: 0, quarter steps up to breakAt, 33% and 66% of the way from
        ' breakAt to maxReal, and maxReal itself.
        Dim reales As New List(Of Double) From {0.0}
        If breakAt > 0 Then
            reales.Add(breakAt * 0.25)
            reales.Add(breakAt * 0.5)
            reales.Add(breakAt * 0.75)
            reales.Add(breakAt)
        End If
        If maxReal > breakAt Then
            reales.Add(breakAt + (maxReal - breakAt) * 0.33)
            reales.Add(breakAt + (maxReal - breakAt) * 0.66)
        End If
        reales.Add(maxReal)

        Dim etiquetas As New HashSet(Of String)(StringComparer.Ordinal)
        For Each real In reales
            If real < 0 OrElse real > maxReal Then Continue For
            Dim txt = FormatearNumeroEje(real)
            ' Ticks that format to the same text are drawn once; the first one wins.
            If Not etiquetas.Add(txt) Then Continue For
            ' Each label is placed at the compressed height of its real value, with a range of
            ' ±1.2% of maxReal (at least 0.5) centered there and its lower edge clamped at 0.
            Dim c = TransformarYEscalado(real, breakAt, maxReal)
            Dim half = Math.Max(maxReal * 0.012, 0.5)
            ax.CustomLabels.Add(Math.Max(0, c - half), c + half, txt)
        Next

        ' Standard labels would show compressed numbers, so they are hidden and only the
        ' real-value custom labels remain.
        ax.LabelStyle.Enabled = False
    End Sub

    ''' <summary>
    ''' Rewrites the Y of every non-pie point on the given axis into its compressed height, keeping
    ''' the real value in the point's Tag.
    ''' </summary>
    Private Shared Sub TransformarSeriesEje(ch As Chart, axisType As AxisType, breakAt As Double, maxReal As Double)
        If ch Is Nothing Then Return
        ' Real running total per X index of the stacked series already mapped on this axis.
        Dim baseApilada As New Dictionary(Of Integer, Double)
        For Each s In ch.Series
            If s.ChartType = SeriesChartType.Pie OrElse s.YAxisType <> axisType Then Continue For
            For Each p In s.Points
                If p.YValues Is Nothing OrElse p.YValues.Length = 0 Then Continue For
                Dim realY As Double = p.YValues(0)
                Dim guardado As Double
                ' A numeric Tag means the point was compressed before, so the real value comes
                ' from Tag instead of the mapped Y; otherwise a second pass would compress twice.
                If p.Tag IsNot Nothing AndAlso Double.TryParse(
                        Convert.ToString(p.Tag, Globalization.CultureInfo.InvariantCulture),
                        Globalization.NumberStyles.Any,
                        Globalization.CultureInfo.InvariantCulture,
                        guardado) Then
                    realY = guardado
                End If
                ' Stored as a Double; the other methods read it back with CDbl.
                p.Tag = realY
                If EsTipoApilado(s.ChartType) Then
                    ' A segment gets the height between the mapped totals below and above it, so
                    ' the stack ends where its real total maps to.
                    Dim idx = s.Points.IndexOf(p)
                    Dim baseReal As Double = 0
                    ' baseApilada is keyed by point index across series in series order, so a
                    ' later stacked series at index 0 starts from the earlier ones' real total.
                    ' Real 200 then 300 give heights T(200) and T(500) - T(200).
                    baseApilada.TryGetValue(idx, baseReal)
                    baseApilada(idx) = baseReal + realY
                    p.YValues(0) = TransformarYEscalado(baseReal + realY, breakAt, maxReal) - TransformarYEscalado(baseReal, breakAt, maxReal)
                Else
                    p.YValues(0) = TransformarYEscalado(realY, breakAt, maxReal)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Points are compressed first, then the axis range and labels are set in compressed
    ''' coordinates; maxReal here is the cut's maximum.
    ''' </summary>
    Private Shared Sub AplicarEscalaPartida(ch As Chart, ax As Axis, axisType As AxisType, breakAt As Double, maxReal As Double)
        If ax Is Nothing OrElse ch Is Nothing Then Return
        TransformarSeriesEje(ch, axisType, breakAt, maxReal)
        Dim maxT = TransformarYEscalado(maxReal, breakAt, maxReal)
        ax.Minimum = 0
        ' The axis top is the compressed maximum plus 5%; with a cut, maxReal maps to
        ' FraccionEjeBajo*maxReal + 0.62*maxReal rather than to maxReal.
        ax.Maximum = maxT * 1.05
        ax.Interval = Double.NaN
        ax.IsMarginVisible = False
        AplicarEtiquetasEjePartido(ax, breakAt, maxReal)
        With ax.ScaleBreakStyle
            .Enabled = True
            .BreakLineStyle = BreakLineStyle.Wave
            .Spacing = 2
            .CollapsibleSpaceThreshold = 15
        End With
    End Sub

    Private Shared Sub ConfigurarEjeChart(ch As Chart,
                                         ax As Axis,
                                         axisType As AxisType,
                                         maxReal As Double,
                                         usarEscalaPartida As Boolean,
                                         breakAt As Double,
                                         maxGlobal As Double)
        If ax Is Nothing Then Return
        ' Any earlier split on this axis is removed first, so choosing the plain scale leaves no
        ' custom labels behind.
        DesactivarRoturaEscala(ax)
        ' An axis with no positive data goes back to automatic scaling.
        If maxReal <= 0 Then
            ax.Minimum = Double.NaN
            ax.Maximum = Double.NaN
            ax.Interval = Double.NaN
            Return
        End If

        If usarEscalaPartida Then
            ' The split uses maxGlobal from CalcularCorteEscala, while the plain range below uses
            ' maxReal from MaxValorDatosEnEje.
            AplicarEscalaPartida(ch, ax, axisType, breakAt, maxGlobal)
        Else
            ' Points compressed by a split in an earlier pass get back the real value kept in Tag.
            For Each s In ch.Series
                For Each p In s.Points
                    If s.YAxisType = axisType AndAlso p.Tag IsNot Nothing Then p.YValues(0) = CDbl(p.Tag)
                Next
            Next
            FijarRangoEje(ax, 0, maxReal)
        End If
    End Sub

    ''' <summary>
    ''' Reads Tag before Y so compressed points count with their real size. If any series on the
    ''' axis is stacked, it returns one total per X index summed across those series; otherwise it
    ''' returns each positive finite point value.
    ''' </summary>
    Private Shared Function ObtenerValoresBarraEje(ch As Chart, axisType As AxisType) As List(Of Double)
        Dim valores As New List(Of Double)
        If ch Is Nothing OrElse ch.Series.Count = 0 Then Return valores

        Dim seriesBarra As New List(Of Series)
        For Each s In ch.Series
            If s.ChartType = SeriesChartType.Pie OrElse s.YAxisType <> axisType Then Continue For
            seriesBarra.Add(s)
        Next
        If seriesBarra.Count = 0 Then Return valores

        If seriesBarra.Any(Function(s) EsTipoApilado(s.ChartType)) Then
            Dim maxPuntos = seriesBarra.Max(Function(s) s.Points.Count)
            For i = 0 To maxPuntos - 1
                Dim sumaX As Double = 0
                For Each s In seriesBarra
                    If i < s.Points.Count AndAlso s.Points(i).YValues IsNot Nothing AndAlso s.Points(i).YValues.Length > 0 Then
                        sumaX += If(s.Points(i).Tag IsNot Nothing, CDbl(s.Points(i).Tag), s.Points(i).YValues(0))
                    End If
                Next
                ' Indexes whose total is zero or negative are left out.
                If sumaX > 0 Then valores.Add(sumaX)
            Next
        Else
            For Each s In seriesBarra
                For Each p In s.Points
                    If p.YValues Is Nothing OrElse p.YValues.Length = 0 Then Continue For
                    Dim v As Double = If(p.Tag IsNot Nothing, CDbl(p.Tag), p.YValues(0))
                    If Double.IsNaN(v) OrElse Double.IsInfinity(v) OrElse v <= 0 Then Continue For
                    valores.Add(v)
                Next
            Next
        End If

        Return valores
    End Function

    ''' <summary>
    ''' True when positive values span the threshold in any of three ways: largest over smallest,
    ''' largest over the low-range reference, or the biggest jump between neighbors. Fewer than two
    ''' positive values never count as disparate.
    ''' </summary>
    Private Shared Function DetectarDisparidadValores(vals As List(Of Double)) As Boolean
        Dim positivos = ValoresPositivosOrdenados(vals)
        If positivos.Count < 2 Then Return False

        Dim maxv As Double = positivos(positivos.Count - 1)
        Dim minv As Double = positivos(0)
        If minv > 0 AndAlso maxv / minv >= UmbralDisparidadEje Then Return True

        Dim breakAt = ReferenciaTramoBajo(positivos, maxv)
        If breakAt > 0 AndAlso maxv / breakAt >= UmbralDisparidadEje Then Return True

        Return MayorSaltoEnCadena(positivos) >= UmbralDisparidadEje
    End Function

    ''' <summary>
    ''' Starts from the per-index totals and, on stacked axes, adds every single segment value as
    ''' well, so a small segment under similar totals can still trigger the split.
    ''' </summary>
    Private Shared Function ObtenerValoresDisparidadEje(ch As Chart, axisType As AxisType) As List(Of Double)
        Dim valores = ObtenerValoresBarraEje(ch, axisType)
        If ch Is Nothing OrElse ch.Series.Count = 0 Then Return valores

        Dim seriesBarra As New List(Of Series)
        For Each s In ch.Series
            If s.ChartType = SeriesChartType.Pie OrElse s.YAxisType <> axisType Then Continue For
            seriesBarra.Add(s)
        Next
        If seriesBarra.Count = 0 Then Return valores

        If seriesBarra.Any(Function(s) EsTipoApilado(s.ChartType)) Then
            Dim maxPuntos = seriesBarra.Max(Function(s) s.Points.Count)
            For i = 0 To maxPuntos - 1
                For Each s In seriesBarra
                    If i >= s.Points.Count OrElse s.Points(i).YValues Is Nothing OrElse s.Points(i).YValues.Length = 0 Then Continue For
                    Dim v As Double = If(s.Points(i).Tag IsNot Nothing, CDbl(s.Points(i).Tag), s.Points(i).YValues(0))
                    If v <= 0.0001 OrElse Double.IsNaN(v) OrElse Double.IsInfinity(v) Then Continue For
                    valores.Add(v)
                Next
            Next
        End If

        Return valores
    End Function

    ''' <summary>
    ''' Runs only for charts that have series and no pie. Each axis is measured, tested and
    ''' configured on its own, and after the axes are recalculated every point with a real value in
    ''' Tag gets it as its label.
    ''' </summary>
    Private Shared Sub ConfigurarEscalasChart(ch As Chart)
        If ch Is Nothing OrElse ch.ChartAreas.Count = 0 Then Return
        If Not UsaEscalaComparativa(ch) Then Return

        Dim ca As ChartArea = ch.ChartAreas(0)

        Dim valsYPrimary = ObtenerValoresDisparidadEje(ch, AxisType.Primary)
        Dim maxYPrimary = MaxValorDatosEnEje(ch, AxisType.Primary)
        Dim usarEscalaY2 = DetectarDisparidadValores(valsYPrimary)
        Dim breakAtY = CalcularCorteEscala(valsYPrimary)
        ConfigurarEjeChart(ch, ca.AxisY, AxisType.Primary, maxYPrimary, usarEscalaY2, breakAtY.Item1, breakAtY.Item2)

        ' The secondary axis is scaled only when AplicarOpcionesVisualesChart enabled it;
        ' otherwise it is reset to automatic with no break.
        If ca.AxisY2.Enabled = AxisEnabled.True Then
            Dim valsY2 = ObtenerValoresDisparidadEje(ch, AxisType.Secondary)
            Dim maxY2 = MaxValorDatosEnEje(ch, AxisType.Secondary)
            Dim usarEscalaY2Eje2 = DetectarDisparidadValores(valsY2)
            Dim breakAtY2 = CalcularCorteEscala(valsY2)
            ConfigurarEjeChart(ch, ca.AxisY2, AxisType.Secondary, maxY2, usarEscalaY2Eje2, breakAtY2.Item1, breakAtY2.Item2)
        Else
            DesactivarRoturaEscala(ca.AxisY2)
            ca.AxisY2.Minimum = Double.NaN
            ca.AxisY2.Maximum = Double.NaN
            ca.AxisY2.Interval = Double.NaN
        End If

        ca.RecalculateAxesScale()
        ActualizarEtiquetasValorReal(ch)
    End Sub

    ''' <summary>
    ''' Points whose Tag parses as a number get that real value as their label, so compressed points
    ''' still show their true number; other points keep their label.
    ''' </summary>
    Private Shared Sub ActualizarEtiquetasValorReal(ch As Chart)
        If ch Is Nothing Then Return
        For Each s In ch.Series
            For Each p In s.Points
                Dim valorReal As Double
                If p.Tag IsNot Nothing AndAlso Double.TryParse(
                        Convert.ToString(p.Tag, Globalization.CultureInfo.InvariantCulture),
                        Globalization.NumberStyles.Any,
                        Globalization.CultureInfo.InvariantCulture,
                        valorReal) Then
                    p.Label = FormatearNumeroEje(valorReal)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Any pie series, or no series at all, turns the split-scale logic off for the whole chart.
    ''' </summary>
    Private Shared Function UsaEscalaComparativa(ch As Chart) As Boolean
        If ch Is Nothing OrElse ch.Series.Count = 0 Then Return False
        For Each s In ch.Series
            If s.ChartType = SeriesChartType.Pie Then Return False
        Next
        Return True
    End Function

End Class
