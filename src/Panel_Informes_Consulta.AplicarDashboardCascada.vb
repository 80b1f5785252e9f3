' Turns the form's period, END, level and option selections into a report filter, and paints a
' cascade dashboard result into labels, grids and charts. ResolverRangoFechas picks the date
' window and granularity, and ConstruirFiltro packs them with the other selections.
' AplicarDashboardEnUi records the dashboard in _ultimoDash and the metric mode in _modoMetrica,
' then drives PintarKpis, EnlazarCascada with its column-layout helpers, PintarCruzadoWdump and
' PintarGraficos. AsegurarResumenesCampoTaller keeps summary snapshots keyed by campo/taller and
' técnica: it reuses matching entries from _cachePorCampo and loads the rest in parallel.
' InvalidarCacheBacklog empties both caches.
Imports System.Globalization

Partial Public Class Panel_Informes_Consulta
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns (desde, hasta, granularity), both ends inclusive. A free range is taken as typed and
    ''' ignores the lookback count; otherwise the Semana, Mes or day branch builds a window that
    ''' ends at the chosen period.
    ''' </summary>
    Private Function ResolverRangoFechas() As Tuple(Of Date, Date, InformesPorDiaConsultas.GranularidadPeriodo)
        Dim semanas = ResolverNumSemanasLookback()
        Dim gran = InformesPorDiaConsultas.GranularidadPeriodo.Dia

        If chkRangoLibre.Checked Then
            Dim d0 = dtpDesde.Value.Date, d1 = dtpHasta.Value.Date
            ' Both dates are at midnight, so this is a whole day count: Jan 1 to Feb 15 gives 45,
            ' so Semana; exactly 90 still gives Semana, 91 gives Mes, and 14 or less keeps Dia.
            Dim diasLibre = (d1 - d0).TotalDays
            If diasLibre > 90 Then
                gran = InformesPorDiaConsultas.GranularidadPeriodo.Mes
            ElseIf diasLibre > 14 Then
                gran = InformesPorDiaConsultas.GranularidadPeriodo.Semana
            End If
            Return Tuple.Create(d0, d1, gran)
        End If

        ' Any text other than "Semana" or "Mes", including no selection, falls through to the day
        ' branch at the end.
        Dim modo = Convert.ToString(cbModoPeriodo.SelectedItem, CultureInfo.InvariantCulture)
        Dim anio = If(cbAnio.SelectedItem IsNot Nothing,
                      Convert.ToInt32(cbAnio.SelectedItem, CultureInfo.InvariantCulture),
                      Date.Today.Year)

        Dim diaInicio = DiaInicioDesdeCombo()

        If modo = "Semana" Then
            ' Semana elegida del año; se amplía hacia atrás `semanas` semanas.
            Dim semanaSeleccionada = If(cbSemana.SelectedItem Is Nothing, 1,
                                        Convert.ToInt32(cbSemana.SelectedItem, CultureInfo.InvariantCulture))
            Dim desde As Date, hasta As Date
            Dim rango = ResumenProyectoConsultas.CalcularRangoSemanaNumero(anio, semanaSeleccionada, diaInicio)
            ' When the week has no end date, tomorrow is used, so the inclusive end becomes today.
            Dim finSem = If(rango.Item2.HasValue, rango.Item2.Value, Date.Today.AddDays(1))
            hasta = finSem.Date.AddDays(-1) ' fin inclusivo de la semana
            ' Spans exactly `semanas` weeks: with semanas = 4 and hasta = Sunday Mar 10, desde =
            ' hasta − 27 days = Feb 12, which is 28 days inclusive. Unlike the other branches, the
            ' count is not clamped here.
            desde = hasta.AddDays(-(7 * semanas - 1))
            gran = InformesPorDiaConsultas.GranularidadPeriodo.Semana
            Return Tuple.Create(desde, hasta, gran)
        End If

        If modo = "Mes" Then
            ' Ventana de `semanas` meses hacia atrás (entre 1 y 36); si no hay mes elegido, el actual.
            Dim mesI = If(cbMes.SelectedIndex >= 0, cbMes.SelectedIndex + 1, Date.Today.Month)
            Dim primerDiaMes As New Date(anio, mesI, 1)
            ' Last day of the chosen month, so February 2024 ends on Feb 29.
            Dim finMes = primerDiaMes.AddMonths(1).AddDays(-1)
            Dim meses = Math.Max(1, Math.Min(36, semanas))
            ' With anio 2024, mesI 1 and meses 3, desde is Nov 1 2023, so the window is Nov 1 2023
            ' – Jan 31 2024. AddMonths carries the start across years.
            Dim desdeMes As Date = New Date(anio, mesI, 1).AddMonths(-(meses - 1))
            gran = InformesPorDiaConsultas.GranularidadPeriodo.Mes
            Return Tuple.Create(desdeMes, finMes, gran)
        End If

        ' Día: ventana de `semanas` días corridos (entre 7 y 90) hacia atrás desde el día elegido.
        Dim diaEjeAnio = dtpDia.Value.Date
        ' The lookback count is read as days here: semanas = 4 is raised to 7, so a chosen day of
        ' Mar 10 gives Mar 4 – Mar 10.
        Dim dias = Math.Max(7, Math.Min(90, semanas))
        Dim desdeDia As Date = diaEjeAnio.AddDays(-(dias - 1))
        gran = InformesPorDiaConsultas.GranularidadPeriodo.Dia
        Return Tuple.Create(desdeDia, diaEjeAnio, gran)
    End Function

    Private Function ConstruirFiltro() As InformesPorDiaConsultas.FiltroInformesConsulta
        ' With no ItemEnd selected, the filter carries IdEnd 0 and an empty code. The level
        ' defaults to Area the same way.
        Dim idEnd As Integer = 0, codEnd As String = ""
        Dim selEnd = TryCast(cbEnd.SelectedItem, ItemEnd)
        If selEnd IsNot Nothing Then
            idEnd = selEnd.IdEnd
            codEnd = selEnd.CodEnd
        End If

        Dim nivel = InformesPorDiaConsultas.NivelJerarquia.Area
        Dim selNivel = TryCast(cbNivel.SelectedItem, ItemNivel)
        If selNivel IsNot Nothing Then nivel = selNivel.Nivel

        ' ResolverRangoFechas also reads the lookback count, which is stored again below as
        ' NumPeriodosLookback.
        Dim rango = ResolverRangoFechas()
        Return New InformesPorDiaConsultas.FiltroInformesConsulta With {
            .IdAsunto = _asunto,
            .FechaDesde = rango.Item1, .FechaHasta = rango.Item2,
            .IdEnd = idEnd, .CodEnd = codEnd, .Nivel = nivel,
            .Granularidad = rango.Item3,
            .DiaInicioSemana = DiaInicioDesdeCombo(),
            .IncluirVisual = chkIncluirVisual IsNot Nothing AndAlso chkIncluirVisual.Checked,
            .IncluirRxAtt = chkIncluirRxAtt IsNot Nothing AndAlso chkIncluirRxAtt.Checked,
            .CampoTaller = ResolverCampoTallerFiltro(),
            .TecnicaRx = ResolverTecnicaRxFiltro(),
            .NumPeriodosLookback = ResolverNumSemanasLookback(),
            .ModoMetrica = ResolverModoMetrica()
        }
    End Function

    ''' <summary>Modo elegido en el combo «Métrica» (Uniones / Pulgadas).</summary>
    Private Function ResolverModoMetrica() As InformesPorDiaConsultas.ModoMetricaBacklog
        ' Falls back to _modoMetrica, the mode last applied by AplicarDashboardEnUi, when the
        ' combo is missing or its item is not an ItemModoMetrica.
        Dim it = TryCast(If(cbModoMetrica Is Nothing, Nothing, cbModoMetrica.SelectedItem), ItemModoMetrica)
        If it IsNot Nothing Then Return it.Modo
        Return _modoMetrica
    End Function

    Private Shared Function ClaveCacheCampo(campoTaller As String,
                                            Optional tecnicaRx As String = "") As String
        Dim k = (If(campoTaller, "")).Trim().ToUpperInvariant()
        If k.Length = 0 Then k = "TODO"
        Dim t = InformesPorDiaConsultas.NormalizarFiltroTecnicaRx(tecnicaRx)
        If t.Length = 0 Then t = "ALL"
        Return k & "|" & t
    End Function

    ''' <summary>
    ''' Asegura en caché los 3 resúmenes por END (Todo / T / C); los que faltan se cargan en paralelo.
    ''' </summary>
    Private Function AsegurarResumenesCampoTaller(idAsunto As Integer,
                                                  forzar As Boolean,
                                                  Optional tecnicaRx As String = "") As Dictionary(Of String, InformesPorDiaConsultas.SnapshotCacheBacklogEnd)
        ' Created lazily with case-insensitive keys, matching the keys built by ClaveCacheCampo.
        If _cacheResumenCt Is Nothing Then _cacheResumenCt = New Dictionary(Of String, InformesPorDiaConsultas.SnapshotCacheBacklogEnd)(StringComparer.OrdinalIgnoreCase)
        ' Clearing also drops keys for other técnicas. Entries that forzar marks for reload can
        ' still be refilled from _cachePorCampo below instead of being reloaded.
        If forzar Then _cacheResumenCt.Clear()
        ' Normalized once, so the cache keys and the loader below use the same técnica value.
        Dim ta = InformesPorDiaConsultas.NormalizarFiltroTecnicaRx(tecnicaRx)
        Dim campos = New String() {"", "T", "C"}
        Dim faltantes = New List(Of String)
        For Each cp In campos
            Dim k = ClaveCacheCampo(cp, ta)
            Dim s As InformesPorDiaConsultas.SnapshotCacheBacklogEnd = Nothing
            ' An entry is refreshed when forced, absent, Nothing, or built for another asunto.
            If forzar OrElse Not _cacheResumenCt.TryGetValue(k, s) OrElse s Is Nothing OrElse s.IdAsunto <> idAsunto Then
                Dim viejo As InformesPorDiaConsultas.SnapshotCacheBacklogEnd = Nothing
                ' A preloaded snapshot is reused only for the same asunto and only when it has
                ' ResumenPorEndAll; otherwise the campo is queued for loading.
                If _cachePorCampo IsNot Nothing AndAlso _cachePorCampo.TryGetValue(k, viejo) AndAlso
                   viejo IsNot Nothing AndAlso viejo.IdAsunto = idAsunto AndAlso viejo.ResumenPorEndAll IsNot Nothing Then
                    _cacheResumenCt(k) = viejo
                Else
                    faltantes.Add(cp)
                End If
            End If
        Next
        If faltantes.Count > 0 Then
            Dim caches As New Dictionary(Of String, InformesPorDiaConsultas.SnapshotCacheBacklogEnd)(StringComparer.OrdinalIgnoreCase)
            ' Workers write only to the local dictionary under its lock. _cacheResumenCt is merged
            ' afterwards on the calling thread, because Parallel.ForEach returns only after every
            ' load finishes. If a load throws, the resulting AggregateException skips the merge.
            Parallel.ForEach(faltantes, Sub(c)
                                            Dim s = InformesPorDiaConsultas.CargarResumenPorEndAlcance(idAsunto, c, ta)
                                            SyncLock caches
                                                caches(ClaveCacheCampo(c, ta)) = s
                                            End SyncLock
                                        End Sub)
            For Each kv In caches
                _cacheResumenCt(kv.Key) = kv.Value
            Next
        End If
        ' Returns the live cache, not a copy, and it may also hold entries for other técnicas.
        Return _cacheResumenCt
    End Function

    ''' <summary>Descarta los snapshots precargados (por proyecto y campo/taller).</summary>
    Private Sub InvalidarCacheBacklog()
        If _cachePorCampo IsNot Nothing Then _cachePorCampo.Clear()
        If _cacheResumenCt IsNot Nothing Then _cacheResumenCt.Clear()
    End Sub

    ''' <summary>
    ''' Area and any value not listed map to "área".
    ''' </summary>
    Private Shared Function TituloNivel(n As InformesPorDiaConsultas.NivelJerarquia) As String
        Select Case n
            Case InformesPorDiaConsultas.NivelJerarquia.Zona : Return "zona"
            Case InformesPorDiaConsultas.NivelJerarquia.Circuito : Return "circuito"
            Case InformesPorDiaConsultas.NivelJerarquia.Isometrico : Return "isométrico"
            Case InformesPorDiaConsultas.NivelJerarquia.Tramo : Return "tramo"
            Case Else : Return "área"
        End Select
    End Function

    Private Sub AplicarDashboardEnUi(dash As InformesPorDiaConsultas.DashboardCascadaEnd, filtro As InformesPorDiaConsultas.FiltroInformesConsulta)
        _ultimoDash = dash
        ' The filter's mode wins. Without a filter the combo is read, and the result is stored so
        ' that later fallbacks in ResolverModoMetrica agree with what is shown.
        Dim modo As InformesPorDiaConsultas.ModoMetricaBacklog =
            If(filtro Is Nothing, ResolverModoMetrica(), filtro.ModoMetrica)
        _modoMetrica = modo

        ' KPIs de cabecera según la métrica elegida.
        Dim cab = InformesPorDiaConsultas.KpiValorMostrar(If(dash Is Nothing, Nothing, dash.Kpis), modo)
        PintarKpis(cab, modo)

        ' Tablas proyectadas según el modo (Uniones / Pulgadas).
        Dim tResumen = InformesPorDiaConsultas.ProyectarCascadaModoMetrica(If(dash Is Nothing, Nothing, dash.ResumenPorEnd), modo)
        Dim tDetalle = InformesPorDiaConsultas.ProyectarCascadaModoMetrica(If(dash Is Nothing, Nothing, dash.DetalleJerarquia), modo)

        EnlazarCascada(dgvResumen, tResumen, "1 fila / END", modo)
        ' The detail title follows the filter's level, or Area when there is no filter.
        EnlazarCascada(dgvDetalle, tDetalle,
                       "Jerarquía " & TituloNivel(If(filtro Is Nothing, InformesPorDiaConsultas.NivelJerarquia.Area, filtro.Nivel)), modo)
        PintarCruzadoWdump(dash)
        PintarGraficos(dash, filtro)

    End Sub

    ''' <summary>
    ''' Pinta los KPIs en uniones o en pulgadas según el modo; la cobertura y el avance
    ''' son comunes a ambos modos.
    ''' </summary>
    Private Sub PintarKpis(k As InformesPorDiaConsultas.KpisCascadaEnd,
                           Optional modo As InformesPorDiaConsultas.ModoMetricaBacklog = InformesPorDiaConsultas.ModoMetricaBacklog.Uniones)
        ' A missing KPI object is replaced by a fresh one, so the labels still get values.
        If k Is Nothing Then k = New InformesPorDiaConsultas.KpisCascadaEnd()
        Dim pulg = (modo = InformesPorDiaConsultas.ModoMetricaBacklog.Pulgadas)
        ' Inches show one decimal and joints show none.
        Dim fmt = If(modo = InformesPorDiaConsultas.ModoMetricaBacklog.Pulgadas, "N1", "N0")
        If pulg Then
            lblMetTotal.Text = k.ProducidasPulg.ToString(fmt, CultureInfo.CurrentCulture)
            lblMetReq.Text = k.RequeridasPulg.ToString(fmt, CultureInfo.CurrentCulture)
            lblMetEnsayadas.Text = k.EnsayadasPulg.ToString(fmt, CultureInfo.CurrentCulture)
            lblMetRemesa.Text = k.RemesaSinEnsayoPulg.ToString(fmt, CultureInfo.CurrentCulture)
            lblMetPend.Text = k.PendientesPulg.ToString(fmt, CultureInfo.CurrentCulture)
            lblMetLib.Text = k.LiberadasPulg.ToString(fmt, CultureInfo.CurrentCulture)
            If lblMetEndDeMas IsNot Nothing Then lblMetEndDeMas.Text = k.EndDeMasPulg.ToString(fmt, CultureInfo.CurrentCulture)
        Else
            lblMetTotal.Text = k.Producidas.ToString(fmt, CultureInfo.CurrentCulture)
            lblMetReq.Text = k.Requeridas.ToString(fmt, CultureInfo.CurrentCulture)
            lblMetEnsayadas.Text = k.Ensayadas.ToString(fmt, CultureInfo.CurrentCulture)
            lblMetRemesa.Text = k.RemesaSinEnsayo.ToString(fmt, CultureInfo.CurrentCulture)
            lblMetPend.Text = k.Pendientes.ToString(fmt, CultureInfo.CurrentCulture)
            lblMetLib.Text = k.Liberadas.ToString(fmt, CultureInfo.CurrentCulture)
            If lblMetEndDeMas IsNot Nothing Then lblMetEndDeMas.Text = k.EndDeMas.ToString(fmt, CultureInfo.CurrentCulture)
        End If
        ' Coverage is the same ratio in both modes, shown with up to two decimals and a × suffix.
        lblMetCob.Text = k.CoberturaMedia.ToString("0.##", CultureInfo.CurrentCulture) & "×"
        Dim reqK = If(pulg, k.RequeridasPulg, CDec(k.Requeridas))
        Dim libK = If(pulg, k.LiberadasPulg, CDec(k.Liberadas))
        ' Decimal Math.Round rounds to even: req 250 and lib 180 give 72; 72.5 gives 72; req 0 or
        ' less gives 0. If liberadas exceed requeridas, the value goes above 100 and is passed on
        ' as is.
        Dim pct As Integer = If(reqK <= 0, 0, CInt(Math.Round(100D * libK / reqK)))
        lblAvance.Text = String.Format(CultureInfo.CurrentCulture, "Avance liberadas {0}% (vs req)", pct)
        PintarBarraProgreso(pnlAvance, pct, Color.MediumSeaGreen)

    End Sub

    ''' <summary>
    ''' Enlaza una tabla de cascada en un grid, rotula las columnas y oculta las auxiliares.
    ''' En modo Pulgadas se indica ″ en el encabezado.
    ''' </summary>
    Private Sub EnlazarCascada(dgv As DataGridView, dt As DataTable, tituloGb As String,
                               Optional modo As InformesPorDiaConsultas.ModoMetricaBacklog = InformesPorDiaConsultas.ModoMetricaBacklog.Uniones)
        ' Group titles are set before binding, so they update even when the table is Nothing.
        If dgv Is dgvDetalle Then gbDetalle.Text = tituloGb
        If dgv Is dgvResumen Then gbResumen.Text = "Cascada por END · " & tituloGb
        ' Unbinding first means a Nothing table leaves the grid empty, and the method stops before
        ' any column work.
        dgv.DataSource = Nothing
        If dt Is Nothing Then Return
        dgv.DataSource = dt
        Renombrar(dgv, "dimension", "Dimensión")
        Renombrar(dgv, "cod_end", "END")
        ' Every metric header gets the ″ suffix in Pulgadas mode; "Cubre ×" is a ratio and does
        ' not.
        Dim suf = If(modo = InformesPorDiaConsultas.ModoMetricaBacklog.Pulgadas, " (″)", "")
        If dgv Is dgvResumen Then
            ' Both grids get the same header; only the tooltip differs by grid.
            Renombrar(dgv, "total_uniones", "Producidas" & suf)
            If dgv.Columns.Contains("total_uniones") Then
                dgv.Columns("total_uniones").ToolTipText = "Producidas = uniones soldadas del alcance (Campo/Taller), sin filtrar por END; mismo valor en todas las filas."
            End If
        Else
            Renombrar(dgv, "total_uniones", "Producidas" & suf)
            If dgv.Columns.Contains("total_uniones") Then
                dgv.Columns("total_uniones").ToolTipText = "Producidas de la dimensión (área/zona/…) sin filtrar por END; mismo valor en todas las filas END de esa dimensión."
            End If
        End If
        Renombrar(dgv, "requeridas", "Req." & suf)
        Renombrar(dgv, "ensayadas", "Ensayadas" & suf)
        Renombrar(dgv, "remesa_sin_ensayo", "Remesa s/inf." & suf)
        Renombrar(dgv, "pendientes", "Pendientes" & suf)
        Renombrar(dgv, "liberadas", "Liberadas" & suf)
        Renombrar(dgv, "end_de_mas", "END de más" & suf)
        Renombrar(dgv, "cobertura", "Cubre ×")
        If dgv.Columns.Contains("cobertura") Then
            dgv.Columns("cobertura").DefaultCellStyle.Format = "0.##"
            dgv.Columns("cobertura").ToolTipText = "Ámbito END / Req (ratio de muestreo). No es Producidas globales ni serie del PDF SELRIRA."
        End If
        If dgv.Columns.Contains("end_de_mas") Then
            dgv.Columns("end_de_mas").ToolTipText = "Max(Hechos − Req, 0). Hechos = portadora batch ∪ con informe; Pendientes = Req sin informe."
        End If
        ' The id column and the *_pulg companion columns are hidden when present. Every rename and
        ' hide checks Contains, so any of these columns may be absent.
        For Each col In {"dim_id", "total_uniones_pulg", "requeridas_pulg", "ensayadas_pulg",
                          "remesa_sin_ensayo_pulg", "pendientes_pulg", "liberadas_pulg", "end_de_mas_pulg"}
            If dgv.Columns.Contains(col) Then dgv.Columns(col).Visible = False
        Next
        ' Only the summary grid gets the END-name layout and the compact row and font sizing.
        If dgv Is dgvResumen Then
            ConfigurarColumnasCascadaPorEnd(dgv)
            ConfigurarGridCascadaPorEndCompacto(dgv)
        End If
    End Sub

    ''' <summary>
    ''' Chooses one visible name column headed "END": cod_end when any row has text in it, otherwise
    ''' dimension, otherwise cod_end even if it is blank. The other name column is hidden.
    ''' </summary>
    Private Shared Sub ConfigurarColumnasCascadaPorEnd(dgv As DataGridView)
        If dgv Is Nothing OrElse dgv.Columns.Count = 0 Then Exit Sub
        Dim hayCodEnd = dgv.Columns.Contains("cod_end")
        Dim hayDim = dgv.Columns.Contains("dimension")
        Dim mostrarCodEnd = hayCodEnd AndAlso TablaTieneTextoColumna(dgv, "cod_end")

        ' Binds cod_end to its field by name.
        If hayCodEnd Then dgv.Columns("cod_end").DataPropertyName = "cod_end"
        If hayCodEnd AndAlso mostrarCodEnd Then
            dgv.Columns("cod_end").Visible = True
            dgv.Columns("cod_end").HeaderText = "END"
            If hayDim Then dgv.Columns("dimension").Visible = False
        ElseIf hayDim Then
            dgv.Columns("dimension").Visible = True
            dgv.Columns("dimension").HeaderText = "END"
            If hayCodEnd Then dgv.Columns("cod_end").Visible = False
        ElseIf hayCodEnd Then
            dgv.Columns("cod_end").Visible = True
            dgv.Columns("cod_end").HeaderText = "END"
        End If

        ' Orden: nombre agrupador primero (izq), luego métricas.
        Dim orden As New List(Of String)
        ' Display order is the visible name column, then the metrics in fixed order, then any
        ' hidden name columns last.
        If hayCodEnd AndAlso dgv.Columns("cod_end").Visible Then orden.Add("cod_end")
        If hayDim AndAlso dgv.Columns("dimension").Visible Then orden.Add("dimension")
        For Each col In {"total_uniones", "requeridas", "ensayadas", "remesa_sin_ensayo",
                         "pendientes", "liberadas", "end_de_mas", "cobertura"}
            If dgv.Columns.Contains(col) Then orden.Add(col)
        Next
        If hayDim AndAlso Not dgv.Columns("dimension").Visible Then orden.Add("dimension")
        If hayCodEnd AndAlso Not dgv.Columns("cod_end").Visible Then orden.Add("cod_end")
        Dim idx As Integer = 0
        For Each col In orden
            If dgv.Columns.Contains(col) Then
                Try
                    dgv.Columns(col).DisplayIndex = idx
                Catch

                End Try
                ' The index advances even when setting DisplayIndex fails, so later columns keep
                ' their intended positions.
                idx += 1
            End If
        Next
        ' Every visible column fits its cells with a 36-pixel floor; the name column is then
        ' switched to Fill so it takes the remaining width.
        For Each c As DataGridViewColumn In dgv.Columns
            If c.Visible Then
                c.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
                c.MinimumWidth = 36
            End If
        Next
        Dim colNombre As String = Nothing
        If hayCodEnd AndAlso dgv.Columns("cod_end").Visible Then
            colNombre = "cod_end"
        ElseIf hayDim AndAlso dgv.Columns("dimension").Visible Then
            colNombre = "dimension"
        End If
        If colNombre IsNot Nothing Then
            Dim cNom = dgv.Columns(colNombre)
            cNom.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            cNom.MinimumWidth = 56
            cNom.DefaultCellStyle.Font = New Font("Tahoma", 8.25F, FontStyle.Bold)
            Try
                ' Set again because the Fill and font changes come after the ordering loop.
                cNom.DisplayIndex = 0
            Catch

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reads the bound DataTable directly. DBNull converts to an empty string, so it counts as
    ''' blank, like whitespace.
    ''' </summary>
    Private Shared Function TablaTieneTextoColumna(dgv As DataGridView, colName As String) As Boolean
        Dim dt = TryCast(dgv.DataSource, DataTable)
        If dt Is Nothing OrElse Not dt.Columns.Contains(colName) Then Return False
        For Each fila As DataRow In dt.Rows
            If Not String.IsNullOrWhiteSpace(Convert.ToString(fila(colName), CultureInfo.InvariantCulture)) Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Sub DgvResumenCascada_DataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs)
        Dim dgv = TryCast(sender, DataGridView)
        ' Reapplies the name-column layout after each binding of the summary grid only; the
        ' compact sizing is not reapplied here.
        If dgv IsNot Nothing AndAlso dgv Is dgvResumen Then ConfigurarColumnasCascadaPorEnd(dgv)
    End Sub

    Private Shared Sub ConfigurarGridCascadaPorEndCompacto(dgv As DataGridView)
        If dgv Is Nothing Then Exit Sub
        dgv.AllowUserToResizeRows = False
        ' RowTemplate affects rows added later, so rows already bound are set to 18 pixels in the
        ' loop below.
        dgv.RowTemplate.Height = 18
        dgv.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        dgv.ColumnHeadersHeight = 22
        dgv.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
        dgv.ScrollBars = ScrollBars.Both
        dgv.DefaultCellStyle.Font = New Font("Tahoma", 7.5F)
        dgv.ColumnHeadersDefaultCellStyle.Font = New Font("Tahoma", 7.5F, FontStyle.Bold)
        For Each fila As DataGridViewRow In dgv.Rows
            If Not fila.IsNewRow Then fila.Height = 18
        Next
    End Sub

    Private Shared Sub Renombrar(dgv As DataGridView, col As String, titulo As String)
        ' A missing column is ignored, which lets callers rename columns that may not exist.
        If dgv.Columns.Contains(col) Then dgv.Columns(col).HeaderText = titulo
    End Sub

    Private Sub PintarCruzadoWdump(dash As InformesPorDiaConsultas.DashboardCascadaEnd)
        Dim res As InformesPorDiaWdumpCruzado.ResultadoCruzadoWdump =
            If(dash Is Nothing, Nothing, dash.CruzadoWdump)
        If lblCruzado IsNot Nothing Then
            ' A missing result or a blank message shows the fixed "Sin cruce WDUMP." text.
            lblCruzado.Text = If(res Is Nothing OrElse String.IsNullOrWhiteSpace(res.Mensaje),
                                 "Sin cruce WDUMP.", res.Mensaje)
        End If
        If dgvComparativa IsNot Nothing Then
            ' Both grids are unbound first, so a missing result or table leaves them empty instead
            ' of showing the previous cross-check.
            dgvComparativa.DataSource = Nothing
            If res IsNot Nothing AndAlso res.ComparativaPorEnd IsNot Nothing Then
                dgvComparativa.DataSource = res.ComparativaPorEnd
                Renombrar(dgvComparativa, "cod_end", "END")
                Renombrar(dgvComparativa, "nd_req", "ND Req")
                Renombrar(dgvComparativa, "nd_ensayadas", "ND Ensay.")
                Renombrar(dgvComparativa, "nd_liberadas", "ND Lib.")
                Renombrar(dgvComparativa, "nd_remesa", "ND Rem.")
                Renombrar(dgvComparativa, "nd_pendientes", "ND Pend.")
                Renombrar(dgvComparativa, "ep_req", "EP Req")
                Renombrar(dgvComparativa, "ep_con_report", "EP Report")
                Renombrar(dgvComparativa, "ep_backlog_aprox", "EP backlog≈")
                Renombrar(dgvComparativa, "delta_ensayo", "Δ ND−EP")
                Renombrar(dgvComparativa, "gap_nd_sin_ep", "Gap ND→EP")
                Renombrar(dgvComparativa, "gap_ep_sin_nd", "Gap EP→ND")
                Renombrar(dgvComparativa, "ambos_ok", "Ambos OK")
                Renombrar(dgvComparativa, "rq_sin_fila_wdump", "RQ sin WDUMP")
            End If
        End If
        If dgvGaps IsNot Nothing Then
            dgvGaps.DataSource = Nothing
            If res IsNot Nothing AndAlso res.GapsResumen IsNot Nothing Then
                dgvGaps.DataSource = res.GapsResumen
                Renombrar(dgvGaps, "tipo_gap", "Tipo gap")
                Renombrar(dgvGaps, "cod_end", "END")
                Renombrar(dgvGaps, "n_uniones", "Uniones")
            End If
        End If
    End Sub

    ''' <summary>
    ''' True only when the chart exists, has not been disposed and has its area (none where the chart library failed).
    ''' </summary>
    Private Shared Function ChartVivo(ch As DataVisualization.Charting.Chart) As Boolean
        ' AndAlso short-circuits, so ChartAreas is read only on a live, undisposed chart.
        Return ch IsNot Nothing AndAlso Not ch.IsDisposed AndAlso ch.ChartAreas.Count > 0
    End Function

End Class
