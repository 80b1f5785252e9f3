' Fills the report panel's charts from a dashboard object and a filter. PintarGraficos is the
' entry point. It draws the cascade column chart and the period chart, which has flow series and
' cumulative lines, and then hands off to the per-END, proportion and Selrira/Dual/Wdump routines.
' Series are cleared before any drawing, so each redraw replaces the previous data. For the
' proportions chart, PrepararChartProporcionesCt rebuilds three side-by-side chart areas, and then
' one pie per category (Total/Taller/Campo) is added under a shared custom legend. The filter's
' metric mode decides whether counts or inch values (Pulgadas) feed the evolution and proportion
' charts.
Imports System.Windows.Forms.DataVisualization.Charting

Partial Public Class Panel_Informes_Consulta
    Inherits Form

    ' ========================================================================
    ' DIBUJADO DE GRÁFICOS
    ' ========================================================================

    Private Sub PintarGraficos(dash As InformesPorDiaConsultas.DashboardCascadaEnd,
                               filtro As InformesPorDiaConsultas.FiltroInformesConsulta)

        ' All four main charts must be alive to draw anything; chartDual and chartEvoWdump are
        ' optional and are checked one by one below.
        If Not ChartVivo(chartCascada) OrElse
           Not ChartVivo(chartPeriodo) OrElse
           Not ChartVivo(chartEnd) OrElse
           Not ChartVivo(chartJerarquia) Then Exit Sub

        ' Clearing and axis resetting happen before the null-dashboard check, so a missing
        ' dashboard leaves the charts empty instead of showing the previous data.
        chartCascada.Series.Clear()
        chartPeriodo.Series.Clear()
        chartEnd.Series.Clear()
        chartJerarquia.Series.Clear()
        If ChartVivo(chartDual) Then chartDual.Series.Clear()
        If ChartVivo(chartEvoWdump) Then chartEvoWdump.Series.Clear()
        RestablecerEjesPresentacion(chartCascada)
        RestablecerEjesPresentacion(chartPeriodo)
        RestablecerEjesPresentacion(chartEnd)
        RestablecerEjesPresentacion(chartDual)
        RestablecerEjesPresentacion(chartEvoWdump)

        If dash Is Nothing Then Exit Sub

        ' Only the period chart uses this table. In Pulgadas mode it is replaced by a projection
        ' from InformesPorDiaConsultas; in any other mode, or with no filter, the dashboard's own
        ' table is used unchanged.
        Dim serieEvolucionChart As DataTable = dash.SerieEvolucion
        If filtro IsNot Nothing AndAlso filtro.ModoMetrica = InformesPorDiaConsultas.ModoMetricaBacklog.Pulgadas Then
            serieEvolucionChart = InformesPorDiaConsultas.ProyectarSerieEvolucionModoMetrica(
                serieEvolucionChart,
                filtro.ModoMetrica)
        End If

        ' ---- Cascada ----
        If dash.SerieCascada IsNot Nothing Then
            ' One column is drawn per cascade row, and each point is coloured by that row's
            ' estado_marcaje rather than by a series colour.
            Dim sCas As New Series("Cascada") With {
                .ChartType = SeriesChartType.Column,
                .ChartArea = chartCascada.ChartAreas(0).Name,
                .Legend = chartCascada.Legends(0).Name,
                .IsValueShownAsLabel = True
            }
            For Each row As DataRow In dash.SerieCascada.Rows
                Dim paso = Convert.ToString(row("paso"), System.Globalization.CultureInfo.InvariantCulture)
                Dim valor = Convert.ToInt32(row("valor"), System.Globalization.CultureInfo.InvariantCulture)
                Dim estado = Convert.ToString(row("estado_marcaje"), System.Globalization.CultureInfo.InvariantCulture)
                ' AddXY returns the index of the new point, which is used to colour just that
                ' column.
                Dim pidx = sCas.Points.AddXY(paso, valor)
                sCas.Points(pidx).Color = ColorRellenoChartMarcaje(estado)
            Next
            chartCascada.Series.Add(sCas)
            AplicarPresentacionChart(chartCascada)
        End If

        ' ---- Periodo: flujo por periodo + acumulados ND ----
        Dim sPeriodoEnsayos As New Series("Ensayadas (semana)") With {
            .Color = ColorRellenoChartMarcaje("liberado"),
            .ChartArea = chartPeriodo.ChartAreas(0).Name,
            .Legend = chartPeriodo.Legends(0).Name
        }
        Dim sPeriodoRemesaSin As New Series("Remesa s/inf.") With {
            .Color = ColorRellenoChartMarcaje("remesa"),
            .ChartArea = chartPeriodo.ChartAreas(0).Name,
            .Legend = chartPeriodo.Legends(0).Name
        }
        Dim sPeriodoProducidas As New Series("Producidas") With {
            .Color = Color.FromArgb(40, 110, 210),
            .ChartArea = chartPeriodo.ChartAreas(0).Name,
            .Legend = chartPeriodo.Legends(0).Name
        }
        ' The three flow series are configured together by this helper; the cumulative lines below
        ' are configured inline instead.
        ConfigurarSeriesFlujoSelriraDual(sPeriodoEnsayos, sPeriodoRemesaSin, sPeriodoProducidas)

        ' Línea: requeribles acumulados
        Dim sPeriodoReqCumul As New Series("Req. acum.") With {
            .ChartType = SeriesChartType.Line,
            .Color = ColorLineaChartMarcaje("marcado"),
            .BorderWidth = 2,
            .MarkerStyle = MarkerStyle.Circle,
            .MarkerSize = 4,
            .ChartArea = chartPeriodo.ChartAreas(0).Name,
            .Legend = chartPeriodo.Legends(0).Name
        }
        ' Línea: ensayadas acumuladas
        Dim sPeriodoEjecAcum As New Series("Ensayadas acum.") With {
            .ChartType = SeriesChartType.Line,
            .Color = ColorLineaChartMarcaje("liberado"),
            .BorderWidth = 2,
            .MarkerStyle = MarkerStyle.Circle,
            .MarkerSize = 4,
            .ChartArea = chartPeriodo.ChartAreas(0).Name,
            .Legend = chartPeriodo.Legends(0).Name
        }
        ' Línea: pendientes acumulados = backlog
        Dim sPeriodoBacklogAcum As New Series("Pendientes acum. (backlog)") With {
            .ChartType = SeriesChartType.Line,
            .Color = ColorLineaChartMarcaje("sin_marcar"),
            .BorderWidth = 2,
            .ChartArea = chartPeriodo.ChartAreas(0).Name,
            .Legend = chartPeriodo.Legends(0).Name
        }

        ' Each row adds a point with the same period tag to every series, so all series line up on
        ' the X axis. The two cumulative columns are optional: if the table lacks them, those
        ' lines get no points.
        If serieEvolucionChart IsNot Nothing Then
            For Each row As DataRow In serieEvolucionChart.Rows
                Dim tag = Convert.ToString(row("periodo"), System.Globalization.CultureInfo.InvariantCulture)
                sPeriodoEnsayos.Points.AddXY(tag, Convert.ToInt32(row("n_ensayadas"), System.Globalization.CultureInfo.InvariantCulture))
                sPeriodoRemesaSin.Points.AddXY(tag, Convert.ToInt32(row("n_remesa_sin"), System.Globalization.CultureInfo.InvariantCulture))
                sPeriodoProducidas.Points.AddXY(tag, Convert.ToInt32(row("n_producidas"), System.Globalization.CultureInfo.InvariantCulture))
                sPeriodoBacklogAcum.Points.AddXY(tag, Convert.ToInt32(row("n_pendientes"), System.Globalization.CultureInfo.InvariantCulture))
                If row.Table.Columns.Contains("n_req_cumul") Then
                    sPeriodoReqCumul.Points.AddXY(tag, Convert.ToInt32(row("n_req_cumul"), System.Globalization.CultureInfo.InvariantCulture))
                End If
                If row.Table.Columns.Contains("n_ensayadas_cumul") Then
                    sPeriodoEjecAcum.Points.AddXY(tag, Convert.ToInt32(row("n_ensayadas_cumul"), System.Globalization.CultureInfo.InvariantCulture))
                End If
            Next
        End If

        ' All six series are added even when the evolution table is Nothing; in that case they
        ' simply have no points.
        chartPeriodo.Series.Add(sPeriodoEnsayos)
        chartPeriodo.Series.Add(sPeriodoRemesaSin)
        chartPeriodo.Series.Add(sPeriodoProducidas)
        chartPeriodo.Series.Add(sPeriodoReqCumul)
        chartPeriodo.Series.Add(sPeriodoEjecAcum)
        chartPeriodo.Series.Add(sPeriodoBacklogAcum)
        ' Encabezado: eje izquierdo = acumulados + backlog; eje derecho = flujo semanal
        chartPeriodo.ChartAreas(0).AxisY.Title = "Acumulado / backlog"
        ' No YAxisType is set in this method, so which series use this secondary axis depends on
        ' ConfigurarSeriesFlujoSelriraDual.
        chartPeriodo.ChartAreas(0).AxisY2.Enabled = AxisEnabled.True
        chartPeriodo.ChartAreas(0).AxisY2.Title = "Flujo semana"

        ' Título del gráfico: END filtrado y granularidad del periodo.
        Dim endTitCurva = If(filtro Is Nothing OrElse String.IsNullOrWhiteSpace(filtro.CodEnd),
                             "todos",
                             filtro.CodEnd.Trim())
        ' "día" stays when the filter is Nothing or the granularity is neither Semana nor Mes.
        Dim labelPeriodoCurva As String = "día"
        If filtro IsNot Nothing Then
            Select Case filtro.Granularidad
                Case InformesPorDiaConsultas.GranularidadPeriodo.Semana
                    labelPeriodoCurva = "semana"
                Case InformesPorDiaConsultas.GranularidadPeriodo.Mes
                    labelPeriodoCurva = "mes"
            End Select
        End If
        ' Titles are cleared first so repeated paints don't pile up titles. Example: CodEnd " A12
        ' " with Semana gives "END A12 · semana · ND (req/ensayo/backlog acum.)".
        chartPeriodo.Titles.Clear()
        chartPeriodo.Titles.Add(New Title(
            String.Format(
                System.Globalization.CultureInfo.InvariantCulture,
                "END {0} · {1} · ND (req/ensayo/backlog acum.)",
                endTitCurva,
                labelPeriodoCurva),
            Docking.Top,
            New Font("Tahoma", 7.5F, FontStyle.Italic),
            Color.FromArgb(80, 90, 110)))

        AplicarPresentacionChart(chartPeriodo)

        ' ---- Gráfico por END ----
        PintarGraficoPorEnd(dash, filtro)

        ' ---- Requeridas / Pendientes ----
        PintarGraficosProporcionesCt(dash, filtro)

        ' ---- Selrira/Dual/Wdump ----
        PintarGraficosDualWdump(dash, filtro)

    End Sub

    ' ========================================================================
    ' REQUERIDAS / PENDIENTES (sobre Req): Total/Taller/Campo
    ' ========================================================================

    Private Sub PintarGraficosProporcionesCt(dash As InformesPorDiaConsultas.DashboardCascadaEnd,
                                             filtro As InformesPorDiaConsultas.FiltroInformesConsulta)
        ' Draws three pies showing realised versus pending amounts against the requirement, one
        ' each for Total, Taller and Campo.
        If Not ChartVivo(chartJerarquia) Then Exit Sub
        ' The areas are rebuilt before any series is added, because each pie series refers to its
        ' area by one of these names.
        PrepararChartProporcionesCt(chartJerarquia)
        chartJerarquia.Series.Clear()
        chartJerarquia.Titles.Clear()
        ' PrepararChartProporcionesCt adds a legend when none exists, so this branch runs whenever
        ' the chart is alive. Clearing CustomItems keeps the two entries below from being
        ' duplicated on each redraw.
        If chartJerarquia.Legends.Count > 0 Then
            chartJerarquia.Legends(0).CustomItems.Clear()
            chartJerarquia.Legends(0).Enabled = True
            chartJerarquia.Legends(0).Docking = Docking.Bottom
            chartJerarquia.Legends(0).Alignment = StringAlignment.Center
            chartJerarquia.Legends(0).Font = New Font("Tahoma", 7.0F)
        End If
        Dim t As DataTable = If(dash Is Nothing, Nothing, dash.SerieProporcionesCt)
        ' With no table or no rows, only this title is drawn, and the three rebuilt areas stay
        ' empty.
        If t Is Nothing OrElse t.Rows.Count = 0 Then
            chartJerarquia.Titles.Add(New Title(
                "Sin datos Total/Taller/Campo",
                Docking.Top,
                New Font("Tahoma", 7.5F, FontStyle.Italic),
                Color.FromArgb(80, 90, 110)))
            Exit Sub
        End If

        ' Leyenda compartida entre los 3 pie
        Dim leg = chartJerarquia.Legends(0)
        ' The pie series and their points are hidden from the legend, so these two custom items
        ' form the only legend shared by all three pies.
        Dim leyReal As New LegendItem()
        leyReal.Name = "Realizados"
        leyReal.Color = ColorRellenoChartMarcaje("liberado")
        leyReal.BorderColor = Color.Transparent
        leyReal.ImageStyle = LegendImageStyle.Rectangle
        leg.CustomItems.Add(leyReal)
        Dim leyPend As New LegendItem()
        leyPend.Name = "Pendientes"
        leyPend.Color = ColorRellenoChartMarcaje("pendientes")
        leyPend.BorderColor = Color.Transparent
        leyPend.ImageStyle = LegendImageStyle.Rectangle
        leg.CustomItems.Add(leyPend)

        Dim usarPulg As Boolean = filtro IsNot Nothing AndAlso filtro.ModoMetrica = InformesPorDiaConsultas.ModoMetricaBacklog.Pulgadas
        Dim categorias = New String() {"Total", "Taller", "Campo"}
        Dim areas = New String() {"caJerTotal", "caJerTaller", "caJerCampo"}
        For i = 0 To categorias.Length - 1
            Dim cat = categorias(i)
            ' Looks up the first row whose categoria matches, ignoring case. If a category is
            ' missing, req and rea stay 0 and the pie falls to the grey "Sin datos" case.
            Dim dr = t.AsEnumerable().FirstOrDefault(Function(x) String.Equals(x.Field(Of String)("categoria"), cat, StringComparison.OrdinalIgnoreCase))
            Dim req = 0.0
            Dim rea = 0.0
            If dr IsNot Nothing Then
                If usarPulg Then
                    ' Null inch or count values are read as zero.
                    req = Convert.ToDouble(If(dr.IsNull("requeridas_pulg"), CObj(0D), dr("requeridas_pulg")), System.Globalization.CultureInfo.InvariantCulture)
                    rea = Convert.ToDouble(If(dr.IsNull("realizados_pulg"), CObj(0D), dr("realizados_pulg")), System.Globalization.CultureInfo.InvariantCulture)
                Else
                    req = Convert.ToDouble(If(dr.IsNull("requeridas"), CObj(0), dr("requeridas")), System.Globalization.CultureInfo.InvariantCulture)
                    rea = Convert.ToDouble(If(dr.IsNull("realizados"), CObj(0), dr("realizados")), System.Globalization.CultureInfo.InvariantCulture)
                End If
            End If
            ' Example: req 10, rea 7 gives pendientes 3, reales 7 and deMas 0. With req 10 and rea
            ' 12 it gives pendientes 0, reales 10 and deMas 2.
            Dim pendientes = Math.Max(req - rea, 0.0)
            ' Realised is capped at the requirement so the pie shows only the covered share. When
            ' there is no requirement, it falls back to the non-negative realised value.
            Dim reales = If(req > 0.0, Math.Min(rea, req), Math.Max(rea, 0.0))
            Dim deMas = Math.Max(rea - req, 0.0)

            Dim s As New Series("pie_" & cat) With {
                .ChartType = SeriesChartType.Pie,
                .ChartArea = areas(i),
                .Legend = leg.Name,
                .Font = New Font("Tahoma", 7.0F, FontStyle.Bold),
                .IsVisibleInLegend = False
            }
            s("PieLabelStyle") = "Inside"
            ' With neither value, one dummy slice of 1.0 draws a full grey circle. With realised
            ' work but no requirement, the whole pie is "Realizados" and all of it counts as
            ' extra.
            If req <= 0 AndAlso rea <= 0 Then
                AgregarPuntoProporcionCt(s, "Sin datos", 1.0, Color.FromArgb(200, 205, 215))
            ElseIf req <= 0 AndAlso rea > 0 Then
                AgregarPuntoProporcionCt(s, "Realizados", rea, ColorRellenoChartMarcaje("liberado"))
                deMas = rea
            Else
                AgregarPuntoProporcionCt(s, "Realizados", reales, ColorRellenoChartMarcaje("liberado"))
                AgregarPuntoProporcionCt(s, "Pendientes", pendientes, ColorRellenoChartMarcaje("pendientes"))
            End If
            chartJerarquia.Series.Add(s)

            ' The title shows the raw realised value, not the capped one. With req 10 and rea 12
            ' it reads "Total · Req 10 · Real 12 · Pend 0 · De más 2".
            Dim tit = String.Format(System.Globalization.CultureInfo.InvariantCulture,
                "{0} · Req {1:0.##} · Real {2:0.##} · Pend {3:0.##}", cat, req, rea, pendientes)
            If deMas > 0 Then tit &= String.Format(System.Globalization.CultureInfo.InvariantCulture, " · De más {0:0.##}", deMas)
            ' Docking to the area name puts each title above its own pie, outside the plot area.
            chartJerarquia.Titles.Add(New Title(
                tit,
                Docking.Top,
                New Font("Tahoma", 7.0F, FontStyle.Bold),
                Color.FromArgb(30, 50, 80)) With {
                .DockedToChartArea = areas(i),
                .IsDockedInsideChartArea = False})
        Next
        ' The panel heading text is stored in Tag and then passed on to
        ' ActualizarTituloPanelChart.
        chartJerarquia.Tag = "Realizados / Pendientes (sobre Req)"
        ActualizarTituloPanelChart(chartJerarquia, Convert.ToString(chartJerarquia.Tag, System.Globalization.CultureInfo.InvariantCulture))
    End Sub

    ''' <summary>
    ''' Adds one slice with a percentage label and a tooltip. Values of zero or less are skipped, so
    ''' no empty slice appears. For example, req 10 and rea 10 leaves only the Realizados slice, at
    ''' 100%.
    ''' </summary>
    Private Shared Sub AgregarPuntoProporcionCt(s As Series, nombre As String, valor As Double, colorPunto As Color)
        If s Is Nothing Then Return
        Dim v = Math.Max(valor, 0.0)
        If v <= 0.0 Then Return
        Dim idx = s.Points.AddY(v)
        Dim p = s.Points(idx)
        p.Color = colorPunto
        p.LegendText = nombre
        p.IsVisibleInLegend = False
        ' #PERCENT{P0} shows the slice's share of its pie rounded to a whole percent; the tooltip
        ' shows the value with up to two decimals.
        p.Label = "#PERCENT{P0}"
        p.LabelForeColor = Color.White
        p.ToolTip = nombre & ": #VALY{0.##} (#PERCENT{P0})"
    End Sub

    ''' <summary>
    ''' Replaces every chart area with three pie areas, positioned in percent of the chart. Each
    ''' area starts at x 1, 34 or 67, is 32 wide, and spans y 14 to 84. This leaves room at the top
    ''' for titles and at the bottom for the legend.
    ''' </summary>
    Private Shared Sub PrepararChartProporcionesCt(ch As Chart)
        If Not ChartVivo(ch) Then Exit Sub
        ch.ChartAreas.Clear()
        Dim defs As Tuple(Of String, Single, Single)() = {
            Tuple.Create("caJerTotal", 1.0F, 32.0F),
            Tuple.Create("caJerTaller", 34.0F, 32.0F),
            Tuple.Create("caJerCampo", 67.0F, 32.0F)}
        For Each d In defs
            Dim ca As New ChartArea(d.Item1)
            ca.Position = New ElementPosition(d.Item2, 14, d.Item3, 70)
            ca.InnerPlotPosition = New ElementPosition(4, 8, 92, 88)
            ' All axes are turned off because these areas hold only pies.
            ca.AxisX.Enabled = AxisEnabled.False
            ca.AxisY.Enabled = AxisEnabled.False
            ca.AxisX2.Enabled = AxisEnabled.False
            ca.AxisY2.Enabled = AxisEnabled.False
            ch.ChartAreas.Add(ca)
        Next
        ' A legend is created only when the chart has none, so an existing legend and its settings
        ' are reused.
        If ch.Legends.Count = 0 Then
            ch.Legends.Add(New Legend("legJer") With {
                .Docking = Docking.Bottom,
                .Font = New Font("Tahoma", 7.0F)
            })
        End If
    End Sub

End Class
