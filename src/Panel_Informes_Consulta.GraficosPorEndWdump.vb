' Fills three dashboard charts on the consultation reports panel from a DashboardCascadaEnd result
' and the active filter. PintarGraficoPorEnd draws chartEnd in one of two ways: as a
' period-by-period backlog evolution when the filter names one END code, or otherwise as a per-END
' stock view with a running backlog line. PintarGraficosDualWdump draws the ND-versus-EP
' comparison into chartDual and the EP/ND evolution into chartEvoWdump, using the cross-referenced
' Wdump result. Each path adds its series and sets its axis titles, and most paths copy the
' chart's Tag text into the label of the TableLayoutPanel that hosts the chart. Each path ends
' with AplicarPresentacionChart. Series are added here without removing any existing ones; only
' the Titles collections of chartEnd and chartEvoWdump are cleared.
Imports System.Data
Imports MySqlConnector
Imports System.Globalization
Imports System.Windows.Forms.DataVisualization.Charting
Imports DataGridViewAutoFilter
Imports System.Drawing

Partial Public Class Panel_Informes_Consulta
    Inherits Form

    ''' <summary>
    ''' Chooses between two views. If the filter has an END code and the evolution table has rows,
    ''' it plots per-period series on two Y axes; otherwise, if a per-END summary exists, it plots
    ''' one column pair per END plus a cumulative backlog line. If neither condition holds, chartEnd
    ''' is left with only its titles cleared.
    ''' </summary>
    Private Sub PintarGraficoPorEnd(dash As InformesPorDiaConsultas.DashboardCascadaEnd, filtro As InformesPorDiaConsultas.FiltroInformesConsulta)
        ' Returns before touching anything when the chart isn't live or no dashboard is given, so
        ' the existing titles survive in that case.
        If Not ChartVivo(chartEnd) OrElse dash Is Nothing Then Return
        chartEnd.Titles.Clear()

        ' A blank or whitespace-only CodEnd counts as no END filter, which sends drawing to the
        ' per-END summary branch.
        Dim seguimientoEnd As Boolean =
            filtro IsNot Nothing AndAlso
            Not String.IsNullOrWhiteSpace(filtro.CodEnd)

        Dim serieEvo As DataTable = dash.SerieEvolucion
        ' In inch mode the evolution table is replaced by its projection for that metric mode
        ' before plotting; any other mode plots the table as it comes.
        If filtro IsNot Nothing AndAlso filtro.ModoMetrica = InformesPorDiaConsultas.ModoMetricaBacklog.Pulgadas Then
            serieEvo = InformesPorDiaConsultas.ProyectarSerieEvolucionModoMetrica(serieEvo, filtro.ModoMetrica)
        End If

        ' END concreto => evolucion temporal con backlog
        If seguimientoEnd AndAlso serieEvo IsNot Nothing AndAlso serieEvo.Rows.Count > 0 Then

            ' The two per-period flow column series use the secondary axis, titled "Flujo periodo"
            ' below, while the carry-over and pending lines stay on the primary axis titled
            ' "Backlog / arrastre".
            Dim sMarcadas As New Series("Marcadas (req)") With {
                .ChartType = SeriesChartType.Column,
                .Color = ColorRellenoChartMarcaje("marcado"),
                .ChartArea = chartEnd.ChartAreas(0).Name,
                .Legend = chartEnd.Legends(0).Name,
                .YAxisType = AxisType.Secondary
            }
            Dim sEnsayadas As New Series("Ensayadas / liberadas") With {
                .ChartType = SeriesChartType.Column,
                .Color = ColorRellenoChartMarcaje("liberado"),
                .ChartArea = chartEnd.ChartAreas(0).Name,
                .Legend = chartEnd.Legends(0).Name,
                .YAxisType = AxisType.Secondary
            }
            ' The carry-over line only gets points when the table has an n_arrastre column;
            ' without it the series is still added to the chart, just empty.
            Dim sArrastre As New Series("Arrastre (backlog inicio)") With {
                .ChartType = SeriesChartType.Line,
                .Color = Color.FromArgb(200, 130, 30),
                .BorderWidth = 3,
                .BorderDashStyle = ChartDashStyle.Dash,
                .MarkerStyle = MarkerStyle.Diamond,
                .MarkerSize = 5,
                .ChartArea = chartEnd.ChartAreas(0).Name,
                .Legend = chartEnd.Legends(0).Name
            }
            Dim sPend As New Series("Pendientes (backlog cierre)") With {
                .ChartType = SeriesChartType.Line,
                .Color = ColorLineaChartMarcaje("sin_marcar"),
                .BorderWidth = 2,
                .ChartArea = chartEnd.ChartAreas(0).Name,
                .Legend = chartEnd.Legends(0).Name
            }

            ' Each row becomes one X category, keyed by its periodo text. n_marcadas, n_ensayadas
            ' and n_pendientes must hold numbers, because Convert.ToInt32 throws on DBNull.
            For Each r As DataRow In serieEvo.Rows
                Dim period As String = Convert.ToString(r("periodo"), CultureInfo.InvariantCulture)
                sMarcadas.Points.AddXY(period, Convert.ToInt32(r("n_marcadas"), CultureInfo.InvariantCulture))
                sEnsayadas.Points.AddXY(period, Convert.ToInt32(r("n_ensayadas"), CultureInfo.InvariantCulture))
                ' The column test depends only on the table, so it gives the same answer for every
                ' row: either every period has a carry-over point or none does.
                If r.Table.Columns.Contains("n_arrastre") Then
                    sArrastre.Points.AddXY(period, Convert.ToInt32(r("n_arrastre"), CultureInfo.InvariantCulture))
                End If
                sPend.Points.AddXY(period, Convert.ToInt32(r("n_pendientes"), CultureInfo.InvariantCulture))
            Next

            chartEnd.Series.Add(sMarcadas)
            chartEnd.Series.Add(sEnsayadas)
            chartEnd.Series.Add(sArrastre)
            chartEnd.Series.Add(sPend)

            chartEnd.ChartAreas(0).AxisY.Title = "Backlog / arrastre"
            chartEnd.ChartAreas(0).AxisY2.Enabled = AxisEnabled.True
            chartEnd.ChartAreas(0).AxisY2.Title = "Flujo periodo"

            ' The label defaults to "semana", and only Dia and Mes change it, so Semana or any
            ' other granularity reads as week.
            Dim etPeriodo As String = "semana"
            If filtro IsNot Nothing Then
                Select Case filtro.Granularidad
                    Case InformesPorDiaConsultas.GranularidadPeriodo.Dia : etPeriodo = "día"
                    Case InformesPorDiaConsultas.GranularidadPeriodo.Mes : etPeriodo = "mes"
                End Select
            End If

            ' filtro is non-null here because seguimientoEnd required it. For example, CodEnd " RX
            ' " with Mes granularity yields "END RX · evolución mes · backlog=arrastre".
            chartEnd.Titles.Add(New Title(String.Format(CultureInfo.InvariantCulture,
                                                        "END {0} · evolución {1} · backlog=arrastre",
                                                        filtro.CodEnd.Trim(), etPeriodo),
                                          Docking.Top,
                                          New Font("Tahoma", 7.5F, FontStyle.Italic),
                                          Color.FromArgb(80, 90, 110)))
            ' The Tag carries the panel title. ActualizarTituloPanelChart sets Tag again to the
            ' same text and copies it into the hosting panel's label.
            chartEnd.Tag = "Por END · " & filtro.CodEnd.Trim() & " · evolución · backlog"
            ActualizarTituloPanelChart(chartEnd, Convert.ToString(chartEnd.Tag, CultureInfo.InvariantCulture))
            ' Runs last, after all series and axis settings are in place, because it works on
            ' whatever series the chart holds at that moment.
            AplicarPresentacionChart(chartEnd)

        ElseIf dash.ResumenPorEnd IsNot Nothing Then

            ' None of the three series here sets YAxisType, so requirements, releases and the
            ' backlog line all share the primary axis.
            Dim sReq As New Series("Req.") With {
                .ChartType = SeriesChartType.Column,
                .Color = ColorRellenoChartMarcaje("marcado"),
                .ChartArea = chartEnd.ChartAreas(0).Name,
                .Legend = chartEnd.Legends(0).Name
            }
            Dim sLib As New Series("Liberadas") With {
                .ChartType = SeriesChartType.Column,
                .Color = ColorRellenoChartMarcaje("liberado"),
                .ChartArea = chartEnd.ChartAreas(0).Name,
                .Legend = chartEnd.Legends(0).Name
            }
            Dim sBacklog As New Series("Pendientes acum. (backlog)") With {
                .ChartType = SeriesChartType.Line,
                .Color = Color.FromArgb(200, 130, 30),
                .BorderWidth = 3,
                .BorderDashStyle = ChartDashStyle.Dash,
                .MarkerStyle = MarkerStyle.Diamond,
                .MarkerSize = 5,
                .ChartArea = chartEnd.ChartAreas(0).Name,
                .Legend = chartEnd.Legends(0).Name
            }

            ' This is a running total in the summary's row order, so the backlog line depends on
            ' how the rows are sorted. Negative pending values are clamped to zero before being
            ' added; for example, pending values 5, -2 and 3 give points 5, 5 and 8.
            Dim backlogAcum As Integer = 0
            For Each r As DataRow In dash.ResumenPorEnd.Rows
                ' Convert.ToString turns DBNull into an empty string, so a null cod_end, like a
                ' blank one, falls back to the dimension column for the X label.
                Dim codEnd As String = Convert.ToString(r("cod_end"), CultureInfo.InvariantCulture)
                If String.IsNullOrWhiteSpace(codEnd) Then
                    codEnd = Convert.ToString(r("dimension"), CultureInfo.InvariantCulture)
                End If

                Dim req As Integer = Convert.ToInt32(r("requeridas"), CultureInfo.InvariantCulture)
                Dim [lib] As Integer = Convert.ToInt32(r("liberadas"), CultureInfo.InvariantCulture)
                ' In inch mode each inch column, when present, replaces the count. A NULL is read
                ' as 0, and values are rounded half away from zero, so 12.5 becomes 13 and -2.5
                ' becomes -3. When the column is absent, the count is kept.
                If filtro IsNot Nothing AndAlso filtro.ModoMetrica = InformesPorDiaConsultas.ModoMetricaBacklog.Pulgadas Then
                    If r.Table.Columns.Contains("requeridas_pulg") Then _
                        req = Convert.ToInt32(Math.Round(Convert.ToDecimal(If(r.IsNull("requeridas_pulg"), 0, r("requeridas_pulg")), CultureInfo.InvariantCulture), MidpointRounding.AwayFromZero))
                    If r.Table.Columns.Contains("liberadas_pulg") Then _
                        [lib] = Convert.ToInt32(Math.Round(Convert.ToDecimal(If(r.IsNull("liberadas_pulg"), 0, r("liberadas_pulg")), CultureInfo.InvariantCulture), MidpointRounding.AwayFromZero))
                End If
                sReq.Points.AddXY(codEnd, req)
                sLib.Points.AddXY(codEnd, [lib])

                Dim pend As Integer = 0
                ' Pending uses pendientes_pulg only in inch mode when that column exists;
                ' otherwise it uses pendientes if present; if neither applies it stays 0, which
                ' adds nothing to the running backlog.
                If filtro IsNot Nothing AndAlso filtro.ModoMetrica = InformesPorDiaConsultas.ModoMetricaBacklog.Pulgadas AndAlso r.Table.Columns.Contains("pendientes_pulg") Then
                    pend = Convert.ToInt32(Math.Round(Convert.ToDecimal(If(r.IsNull("pendientes_pulg"), 0, r("pendientes_pulg")), CultureInfo.InvariantCulture), MidpointRounding.AwayFromZero))
                ElseIf r.Table.Columns.Contains("pendientes") Then
                    pend = Convert.ToInt32(r("pendientes"), CultureInfo.InvariantCulture)
                End If
                backlogAcum += Math.Max(pend, 0)
                sBacklog.Points.AddXY(codEnd, backlogAcum)
            Next

            chartEnd.Series.Add(sReq)
            chartEnd.Series.Add(sLib)
            chartEnd.Series.Add(sBacklog)
            chartEnd.Titles.Add(New Title("Por tipo END · stock · backlog=pendientes acumulados",
                                          Docking.Top,
                                          New Font("Tahoma", 7.5F, FontStyle.Italic),
                                          Color.FromArgb(80, 90, 110)))
            chartEnd.Tag = "Por END (req · liberadas · backlog acum.)"
            ActualizarTituloPanelChart(chartEnd, Convert.ToString(chartEnd.Tag, CultureInfo.InvariantCulture))
            AplicarPresentacionChart(chartEnd)
        End If
    End Sub

    ''' <summary>
    ''' Stores the title in Tag and writes it into the Label at cell (0,0) of the hosting
    ''' TableLayoutPanel. A null chart or a blank title leaves everything unchanged, Tag included.
    ''' </summary>
    Private Shared Sub ActualizarTituloPanelChart(ch As Chart, titulo As String)
        If ch Is Nothing OrElse String.IsNullOrWhiteSpace(titulo) Then Return
        ch.Tag = titulo

        ' Any parent other than a TableLayoutPanel, or an empty panel, means only Tag is updated.
        Dim tlp As TableLayoutPanel = TryCast(ch.Parent, TableLayoutPanel)
        If tlp Is Nothing OrElse tlp.Controls.Count = 0 Then Return

        ' GetControlFromPosition can return another control type or nothing, and in both cases
        ' TryCast gives Nothing, so the label text stays unchanged.
        Dim lbl As Label = TryCast(tlp.GetControlFromPosition(0, 0), Label)
        If lbl Is Nothing Then Return

        lbl.Text = titulo
    End Sub

    ''' <summary>
    ''' Both charts must be live or neither is drawn. After that, the comparison part and the
    ''' evolution part are each skipped on their own when their table is missing.
    ''' </summary>
    Private Sub PintarGraficosDualWdump(dash As InformesPorDiaConsultas.DashboardCascadaEnd, filtro As InformesPorDiaConsultas.FiltroInformesConsulta)
        If Not ChartVivo(chartDual) OrElse Not ChartVivo(chartEvoWdump) Then Return

        ' A null dashboard and a dashboard without CruzadoWdump both end drawing here.
        Dim cruz As InformesPorDiaWdumpCruzado.ResultadoCruzadoWdump =
            If(dash Is Nothing, Nothing, dash.CruzadoWdump)
        If cruz Is Nothing Then Return

        ' 1) Grafico ND vs EP por END (barras + linea de gap)
        If cruz.ComparativaPorEnd IsNot Nothing Then
            Dim sNdReal As New Series("END_realizados") With {
                .ChartType = SeriesChartType.Column,
                .Color = ColorRellenoChartMarcaje("liberado"),
                .ChartArea = chartDual.ChartAreas(0).Name,
                .Legend = chartDual.Legends(0).Name
            }
            Dim sEpReport As New Series("EP Report") With {
                .ChartType = SeriesChartType.Column,
                .Color = Color.FromArgb(50, 120, 220),
                .ChartArea = chartDual.ChartAreas(0).Name,
                .Legend = chartDual.Legends(0).Name
            }
            ' The gap line sits on the secondary axis, titled "Gap (ND−EP)", so a small or
            ' negative gap stays readable beside the large union counts.
            Dim sGap As New Series("Gap ND−EP") With {
                .ChartType = SeriesChartType.Line,
                .Color = Color.FromArgb(200, 50, 50),
                .BorderWidth = 3,
                .MarkerStyle = MarkerStyle.Diamond,
                .MarkerSize = 6,
                .ChartArea = chartDual.ChartAreas(0).Name,
                .Legend = chartDual.Legends(0).Name,
                .YAxisType = AxisType.Secondary
            }

            ' The ND total per END is tested plus remittance, and the gap is that total minus EP
            ' with report, which can go negative. For example, nd_ensayadas 40, nd_remesa 10 and
            ' ep_con_report 45 give an ND column of 50, an EP column of 45 and a gap of +5.
            For Each r As DataRow In cruz.ComparativaPorEnd.Rows
                Dim codEnd As String = Convert.ToString(r("cod_end"), CultureInfo.InvariantCulture)
                Dim nd_ens As Integer = Convert.ToInt32(r("nd_ensayadas"), CultureInfo.InvariantCulture)
                Dim nd_rem As Integer = Convert.ToInt32(r("nd_remesa"), CultureInfo.InvariantCulture)
                Dim ep As Integer = Convert.ToInt32(r("ep_con_report"), CultureInfo.InvariantCulture)

                Dim ndTotalPieza As Integer = nd_ens + nd_rem
                Dim gap As Integer = ndTotalPieza - ep

                sNdReal.Points.AddXY(codEnd, ndTotalPieza)
                sEpReport.Points.AddXY(codEnd, ep)
                ' AddXY returns the index of the point it just added, which lets the tooltip be
                ' set on exactly that point. N0 formats with the current culture's group
                ' separator, so 1234 shows as "1,234" under en-US.
                Dim ptGap As Integer = sGap.Points.AddXY(codEnd, gap)
                sGap.Points(ptGap).ToolTip = codEnd & ": Gap = " & gap.ToString("N0", CultureInfo.CurrentCulture)
            Next

            chartDual.Series.Add(sNdReal)
            chartDual.Series.Add(sEpReport)
            chartDual.Series.Add(sGap)

            chartDual.ChartAreas(0).AxisY.Title = "Uniones"
            chartDual.ChartAreas(0).AxisY2.Enabled = AxisEnabled.True
            chartDual.ChartAreas(0).AxisY2.Title = "Gap (ND−EP)"

            ' chartDual gets no Title object, only its panel label through Tag. chartEvoWdump,
            ' further down, gets a Title but no label update.
            chartDual.Tag = "ND vs EP (END_realizados / Report)"
            ActualizarTituloPanelChart(chartDual, Convert.ToString(chartDual.Tag, CultureInfo.InvariantCulture))
            AplicarPresentacionChart(chartDual)
        End If

        ' 2) Grafico evolucion EP/ND
        If cruz.SerieEvolucionWdump IsNot Nothing Then
            ' These three flow series get no chart type here; ConfigurarSeriesFlujoSelriraDual
            ' sets their type, axis and stacking groups just below.
            Dim sEnsaSem As New Series("Ensayadas (semana)") With {
                .Color = ColorRellenoChartMarcaje("liberado"),
                .ChartArea = chartEvoWdump.ChartAreas(0).Name,
                .Legend = chartEvoWdump.Legends(0).Name
            }
            Dim sRemSem As New Series("Remesa s/inf.") With {
                .Color = ColorRellenoChartMarcaje("remesa"),
                .ChartArea = chartEvoWdump.ChartAreas(0).Name,
                .Legend = chartEvoWdump.Legends(0).Name
            }
            Dim sProdSem As New Series("Producidas") With {
                .Color = Color.FromArgb(40, 110, 210),
                .ChartArea = chartEvoWdump.ChartAreas(0).Name,
                .Legend = chartEvoWdump.Legends(0).Name
            }

            ConfigurarSeriesFlujoSelriraDual(sEnsaSem, sRemSem, sProdSem)

            ' Acumulados / backlog de cola (eje izquierdo, lineas finas)
            Dim sReqAcum As New Series("Req. acum.") With {
                .ChartType = SeriesChartType.Line,
                .Color = ColorLineaChartMarcaje("marcado"),
                .BorderWidth = 2,
                .MarkerStyle = MarkerStyle.Circle,
                .MarkerSize = 4,
                .ChartArea = chartEvoWdump.ChartAreas(0).Name,
                .Legend = chartEvoWdump.Legends(0).Name
            }
            Dim sEnsaAcum As New Series("Ensayadas acum.") With {
                .ChartType = SeriesChartType.Line,
                .Color = ColorLineaChartMarcaje("liberado"),
                .BorderWidth = 2,
                .MarkerStyle = MarkerStyle.Circle,
                .MarkerSize = 4,
                .ChartArea = chartEvoWdump.ChartAreas(0).Name,
                .Legend = chartEvoWdump.Legends(0).Name
            }
            Dim sPend As New Series("Pendientes acum. (backlog)") With {
                .ChartType = SeriesChartType.Line,
                .Color = ColorLineaChartMarcaje("sin_marcar"),
                .BorderWidth = 2,
                .ChartArea = chartEvoWdump.ChartAreas(0).Name,
                .Legend = chartEvoWdump.Legends(0).Name
            }

            Dim sem As DataTable = cruz.SerieEvolucionWdump
            For Each r As DataRow In sem.Rows
                Dim semana As String = Convert.ToString(r("periodo"), CultureInfo.InvariantCulture)
                ' Either column naming is accepted: n_ensayadas if present, otherwise
                ' n_ensayadas_ep. The fallback column must exist, because the DataRow indexer
                ' throws for an unknown column name.
                Dim ensaSem As Integer = If(sem.Columns.Contains("n_ensayadas"),
                                               Convert.ToInt32(r("n_ensayadas"), CultureInfo.InvariantCulture),
                                               Convert.ToInt32(r("n_ensayadas_ep"), CultureInfo.InvariantCulture))
                sEnsaSem.Points.AddXY(semana, ensaSem)
                ' Remittance, produced, pending and cumulative-requirement points depend on
                ' optional columns. A missing column leaves its series empty, but the series is
                ' still added below.
                If sem.Columns.Contains("n_remesa_sin") Then
                    sRemSem.Points.AddXY(semana, Convert.ToInt32(r("n_remesa_sin"), CultureInfo.InvariantCulture))
                End If
                If sem.Columns.Contains("n_producidas") Then
                    sProdSem.Points.AddXY(semana, Convert.ToInt32(r("n_producidas"), CultureInfo.InvariantCulture))
                End If
                If sem.Columns.Contains("n_pendientes") Then
                    sPend.Points.AddXY(semana, Convert.ToInt32(r("n_pendientes"), CultureInfo.InvariantCulture))
                End If
                If sem.Columns.Contains("n_req_cumul") Then
                    sReqAcum.Points.AddXY(semana, Convert.ToInt32(r("n_req_cumul"), CultureInfo.InvariantCulture))
                End If
                ' Uses the same naming fallback as the weekly tested count: n_ensayadas_cumul
                ' first, then n_ensayadas_ep_cumul.
                Dim ensaCumHist As Integer = If(sem.Columns.Contains("n_ensayadas_cumul"),
                                                Convert.ToInt32(r("n_ensayadas_cumul"), CultureInfo.InvariantCulture),
                                                Convert.ToInt32(r("n_ensayadas_ep_cumul"), CultureInfo.InvariantCulture))
                sEnsaAcum.Points.AddXY(semana, ensaCumHist)
            Next

            ' The three flow columns are added first and the three lines after them, and
            ' AplicarPresentacionChart then works on this full set.
            chartEvoWdump.Series.Add(sEnsaSem)
            chartEvoWdump.Series.Add(sRemSem)
            chartEvoWdump.Series.Add(sProdSem)
            chartEvoWdump.Series.Add(sReqAcum)
            chartEvoWdump.Series.Add(sEnsaAcum)
            chartEvoWdump.Series.Add(sPend)

            chartEvoWdump.ChartAreas(0).AxisY.Title = "Acumulado / backlog"
            chartEvoWdump.ChartAreas(0).AxisY2.Enabled = AxisEnabled.True
            chartEvoWdump.ChartAreas(0).AxisY2.Title = "Flujo semana"

            Dim endLetra As String =
                If(filtro Is Nothing OrElse String.IsNullOrWhiteSpace(filtro.CodEnd), "todos", filtro.CodEnd.Trim())
            ' The default here is "día", with Semana and Mes overriding it; this is the reverse of
            ' PintarGraficoPorEnd, where the default is week.
            Dim etPeriodo As String = "día"
            If filtro IsNot Nothing Then
                Select Case filtro.Granularidad
                    Case InformesPorDiaConsultas.GranularidadPeriodo.Semana : etPeriodo = "semana"
                    Case InformesPorDiaConsultas.GranularidadPeriodo.Mes : etPeriodo = "mes"
                End Select
            End If

            ' Titles are cleared here, just before the new one is added, rather than at method
            ' entry, so chartDual's titles are never cleared by this method.
            chartEvoWdump.Titles.Clear()
            chartEvoWdump.Titles.Add(New Title(String.Format(CultureInfo.InvariantCulture,
                                                             "END {0} · {1} · EP (req/ensayo/backlog acum.)",
                                                             endLetra, etPeriodo),
                                               Docking.Top,
                                               New Font("Tahoma", 7.5F, FontStyle.Italic),
                                               Color.FromArgb(80, 90, 110)))

            AplicarPresentacionChart(chartEvoWdump)
        End If
    End Sub

    ''' <summary>
    ''' Each non-null series becomes a stacked column on the secondary axis, and a null argument is
    ''' simply skipped. StackedGroupName makes series with the same group stack together, while
    ''' different groups stand side by side. As a result, tested and remittance stack into one
    ''' column per period, and produced units form a separate column next to it.
    ''' </summary>
    Private Shared Sub ConfigurarSeriesFlujoSelriraDual(sEnsSem As Series, sRem As Series, sProd As Series)
        If sEnsSem IsNot Nothing Then
            sEnsSem.ChartType = SeriesChartType.StackedColumn
            sEnsSem.YAxisType = AxisType.Secondary
            sEnsSem("StackedGroupName") = "selrira_ens_rem"
            sEnsSem("DrawSideBySide") = "True"
        End If
        If sRem IsNot Nothing Then
            sRem.ChartType = SeriesChartType.StackedColumn
            sRem.YAxisType = AxisType.Secondary
            sRem("StackedGroupName") = "selrira_ens_rem"
            sRem("DrawSideBySide") = "True"
        End If
        If sProd IsNot Nothing Then
            sProd.ChartType = SeriesChartType.StackedColumn
            sProd.YAxisType = AxisType.Secondary
            sProd("StackedGroupName") = "selrira_producidas"
            sProd("DrawSideBySide") = "True"
        End If
    End Sub


    ' =========================
    '  AYUDA: PRESENTACION DE GRAFICOS
    ' =========================
    Private Shared Sub AplicarPresentacionChart(ch As Chart)
        ' Charts that aren't live or have no chart area are left as they are. Otherwise two passes
        ' run in order: first the layering of series, then axis fitting, so the axes are fitted to
        ' the final arrangement.
        If Not ChartVivo(ch) OrElse ch.ChartAreas.Count = 0 Then Return
        PonerLineasEncimaDeColumnas(ch)
        AjustarEjesASeries(ch)
    End Sub
End Class
