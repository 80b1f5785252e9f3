' Pushes loaded END report data into the form's grids, labels and tab titles, and builds the
' controls of the Actividad tab. AplicarDatosCuadro fills the summary, rule catalogue, detail and
' no-rule grids and sets the *Cargado flags that record which sections already hold data.
' AplicarDatosAnalisis binds an analysis result and its optional complement. Both refresh the KPI
' labels through ActualizarKpis, and AplicarDatosAnalisis reads the _resumenActual stored by the
' last AplicarDatosCuadro. ObtenerDatosPivotSpool keeps a project-wide pivot in three cache fields
' and narrows it to the filter on every call. PrepararGridActividad must run before
' CrearTabActividad, because CrearContenidoActividad docks the grid and label it creates.
Imports System.Globalization

Partial Public Class PorcentajeEnd_InformeAreas
    Inherits Form

    ''' <summary>
    ''' Shows a plain message in place of the analysis: it hides the summary split, the dimension
    ''' tabs and the navigation panel, and resets the tab title. Unlike the empty branch of
    ''' AplicarDatosAnalisis, it leaves whatever data sources the grids already hold.
    ''' </summary>
    Private Sub AplicarDatosAnalisisVacio(mensaje As String)
        lblAnalisisVacio.Visible = True
        lblAnalisisVacio.Text = mensaje
        If splitAnalisisResumen IsNot Nothing Then splitAnalisisResumen.Visible = False
        If tabAnalisisDim IsNot Nothing Then tabAnalisisDim.Visible = False
        If pnlNavVisible() Then SetAnalisisNavVisible(False)
        EstablecerTextoTab(_tabAnalisis, "Analisis END")
    End Sub

    ''' <summary>
    ''' True whenever the route label has been created, whatever its current visibility; it only
    ''' guards SetAnalisisNavVisible, which repeats the same check.
    ''' </summary>
    Private Function pnlNavVisible() As Boolean
        Return lblAnalisisRuta IsNot Nothing
    End Function

    ''' <summary>
    ''' The navigation panel is taken to be the route label's parent container, so every control
    ''' sharing that parent is shown or hidden with it. Nothing happens if the label or its parent
    ''' is missing.
    ''' </summary>
    Private Sub SetAnalisisNavVisible(visible As Boolean)
        If lblAnalisisRuta Is Nothing Then Return
        Dim ctrl = lblAnalisisRuta.Parent
        If ctrl IsNot Nothing Then ctrl.Visible = visible
    End Sub

    Private Sub OnSinReglaDetalleChanged(sender As Object, e As EventArgs)
        ' Ignored before any filter has been applied and while _cargando is set, so option changes
        ' made during a load do not start a second load.
        If _filtroActual Is Nothing OrElse _cargando Then Return
        ' The loaded detail is marked stale; it is reloaded at once only when the Sin combinacion
        ' tab is the active one, otherwise only the flag is cleared.
        _sinReglaDetalleCargado = False
        If EsTabActiva(_tabSinRegla) Then CargarDetalleSinReglaAsync()
    End Sub

    ''' <summary>
    ''' Passing Nothing for datos treats every section as empty. A msCarga of 0 or less leaves the
    ''' timing out of the status text.
    ''' </summary>
    Private Sub AplicarDatosCuadro(datos As PorcentajeEndLiberacionConsultas.CuadroLiberacionEndDatos, detalleSinReglaIncluido As Boolean, Optional msCarga As Long = 0)
        Dim r = If(datos IsNot Nothing, datos.Resumen, Nothing)
        ' Always a non-null list, so code that later reads _codEndsActual can iterate it without a
        ' null check.
        Dim codEnds = If(datos IsNot Nothing AndAlso datos.CodEnds IsNot Nothing, datos.CodEnds, New List(Of String)())
        _resumenActual = r
        _codEndsActual = codEnds

        Dim dtResumen = If(datos IsNot Nothing, datos.ResumenEnd, Nothing)
        Dim filasResumen = If(dtResumen IsNot Nothing, dtResumen.Rows.Count, 0)
        ' The summary grid is bound even when the table is Nothing, which clears old rows. Styling
        ' is reapplied after every bind because the bound columns can change.
        dgvPorEnd.DataSource = dtResumen
        PorcentajeEndGridEstilo.ConfigurarGridResumenEndLiberacion(dgvPorEnd)
        lblPorEndVacio.Visible = (filasResumen = 0)
        dgvPorEnd.Visible = (filasResumen > 0)

        Dim dtCombinaciones = If(datos IsNot Nothing, datos.Combinaciones, Nothing)
        Dim filasComb = If(dtCombinaciones IsNot Nothing, dtCombinaciones.Rows.Count, 0)
        ' The rule catalogue is bound only when it has rows; otherwise it is flagged as not loaded
        ' and the label invites a click on the tab. The metrics flag is cleared in both branches,
        ' so metrics are always recomputed for the new rows.
        If filasComb > 0 Then
            dgvCombinaciones.DataSource = dtCombinaciones
            ' Styling, active-criteria columns and hiding of internal rule columns run after
            ' binding, because DataGridView creates the bound columns only once DataSource is set.
            PorcentajeEndGridEstilo.ConfigurarGridInformeAreas(dgvCombinaciones)
            PorcentajeEndInformeConsultas.AplicarColumnasCriteriosActivos(dgvCombinaciones, _criteriosActivos)
            OcultarColumnasReglasInternas(dgvCombinaciones)
            _combinacionesCargado = True
            _combinacionesMetricasCargadas = False
            lblCombinacionesVacio.Visible = False
            dgvCombinaciones.Visible = True
        Else
            dgvCombinaciones.DataSource = Nothing
            _combinacionesCargado = False
            _combinacionesMetricasCargadas = False
            lblCombinacionesVacio.Text = "Pulse esta pestana para cargar el catalogo de reglas % END."
            lblCombinacionesVacio.Visible = True
            dgvCombinaciones.Visible = False
        End If

        Dim dtDetalle = If(datos IsNot Nothing, datos.Detalle, Nothing)
        Dim filasDetalle = If(dtDetalle IsNot Nothing, dtDetalle.Rows.Count, 0)
        If filasDetalle > 0 Then
            ' The detail goes through the bsDetalle binding source rather than straight into the
            ' grid; OnDetalleDataBindingComplete also reapplies the column setup after each bind.
            bsDetalle.DataSource = dtDetalle
            _detalleCargado = True
            lblDetalleVacio.Visible = False
            dgvDetalle.Visible = True
            ConfigurarColumnasDetalle()
        Else
            bsDetalle.DataSource = Nothing
            _detalleCargado = False
            lblDetalleVacio.Text = "Pulse esta pestana para cargar el detalle union x END."
            lblDetalleVacio.Visible = True
            dgvDetalle.Visible = False
        End If

        ' detalleSinReglaIncluido says whether this load already fetched the no-rule rows. When it
        ' is False, the grid is cleared and the flag reset so the tab has to load them separately.
        If detalleSinReglaIncluido Then
            dgvSinRegla.DataSource = If(datos IsNot Nothing, datos.SinRegla, Nothing)
            PorcentajeEndInformeConsultas.AplicarColumnasCriteriosActivos(dgvSinRegla, _criteriosActivos)
            _sinReglaDetalleCargado = True
        Else
            dgvSinRegla.DataSource = Nothing
            _sinReglaDetalleCargado = False
            lblSinReglaVacio.Text = "Pulse esta pestana para cargar uniones sin regla de % END."
            lblSinReglaVacio.Visible = True
        End If

        ' KPIs combine the new summary with the analysis already held, and the warning also
        ' retitles the Sin combinacion tab.
        ActualizarKpis(r, _analisisActual)
        ActualizarAvisoSinRegla(r)
        If _filtroActual IsNot Nothing Then
            lblRuta.Text = PorcentajeEndLiberacionPivot.TextoRutaDrill(_filtroActual)
        End If
        ' The row count goes in the tab title, for example 12 rules gives "Reglas % (12)" and none
        ' gives "Reglas %".
        EstablecerTextoTab(_tabCombinaciones, If(filasComb > 0, "Reglas % (" & filasComb.ToString(CultureInfo.InvariantCulture) & ")", "Reglas %"))
        ' Status text is built from optional pieces. For example, 350 ms, no origin, 120 detail
        ' rows and 40 required tests give "350 ms - 120 filas detalle - req 40".
        Dim msTxt = If(msCarga > 0, msCarga.ToString(CultureInfo.InvariantCulture) & " ms - ", "")
        Dim origenTxt = If(datos IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(datos.OrigenCarga), datos.OrigenCarga & " - ", "")
        lblEstado.Text = msTxt & origenTxt & If(filasDetalle > 0, filasDetalle.ToString(CultureInfo.InvariantCulture) & " filas detalle - ", "detalle bajo demanda - ") &
                         If(r IsNot Nothing, "req " & r.EnsayosRequeridos.ToString(CultureInfo.InvariantCulture), "")
    End Sub

    ''' <summary>
    ''' The analysis counts as empty when an is Nothing or its TieneDatos is False. Visibility is
    ''' set first so both branches share it. complemento is an optional second analysis shown in the
    ''' split's Panel2.
    ''' </summary>
    Private Sub AplicarDatosAnalisis(an As PorcentajeEndLiberacionAnalisis.CuadroAnalisisEnd, Optional complemento As PorcentajeEndLiberacionAnalisis.CuadroAnalisisEnd = Nothing)
        Dim vacio = an Is Nothing OrElse Not an.TieneDatos
        lblAnalisisVacio.Visible = vacio
        If splitAnalisisResumen IsNot Nothing Then splitAnalisisResumen.Visible = Not vacio
        If tabAnalisisDim IsNot Nothing Then tabAnalisisDim.Visible = Not vacio
        SetAnalisisNavVisible(Not vacio)

        If vacio Then
            ' Every grid is unbound so an old analysis is not left attached behind the hidden
            ' panels. The message falls back to a default when an is Nothing or has no
            ' MensajeError.
            If dgvAnalisisResumen IsNot Nothing Then dgvAnalisisResumen.DataSource = Nothing
            If dgvAnalisisComplemento IsNot Nothing Then dgvAnalisisComplemento.DataSource = Nothing
            EnlazarGridAnalisisDimension(dgvAnalisisUnidad, Nothing)
            EnlazarGridAnalisisDimension(dgvAnalisisTecnico, Nothing)
            EnlazarGridAnalisisDimension(dgvAnalisisZona, Nothing)
            EnlazarGridAnalisisDimension(dgvAnalisisCircuito, Nothing)
            EnlazarGridAnalisisDimension(dgvAnalisisEsp, Nothing)
            EnlazarGridAnalisisDimension(dgvAnalisisTu, Nothing)
            EnlazarGridAnalisisDimension(dgvAnalisisEnd, Nothing)
            EnlazarGridAnalisisDimension(dgvAnalisisCt, Nothing)
            lblAnalisisVacio.Text = If(an Is Nothing OrElse String.IsNullOrWhiteSpace(an.MensajeError),
                                         "Sin uniones aplicables en el alcance seleccionado.",
                                         an.MensajeError)
            EstablecerTextoTab(_tabAnalisis, "Analisis END")
            Return
        End If

        ' The second argument is passed as Nothing; the grid is built from the global summary, END
        ' codes and per-END percentages of the analysis.
        PorcentajeEndMarcajeResumen.EnlazarGridResumenAmbito(dgvAnalisisResumen, Nothing, an.ResumenGlobal, an.CodEnds, an.PorcentajesPorEnd)
        ' The complement is shown only when it has data, and Panel2 then stays collapsed unless
        ' chkAnalisisComplemento is checked. Without complement data its grid is cleared and
        ' Panel2 collapsed.
        If complemento IsNot Nothing AndAlso complemento.TieneDatos Then
            PorcentajeEndMarcajeResumen.EnlazarGridResumenAmbito(dgvAnalisisComplemento, Nothing, complemento.ResumenGlobal, complemento.CodEnds, complemento.PorcentajesPorEnd)
            If splitAnalisisResumen IsNot Nothing AndAlso chkAnalisisComplemento IsNot Nothing Then
                splitAnalisisResumen.Panel2Collapsed = Not chkAnalisisComplemento.Checked
            End If
        ElseIf dgvAnalisisComplemento IsNot Nothing Then
            dgvAnalisisComplemento.DataSource = Nothing
            If splitAnalisisResumen IsNot Nothing Then splitAnalisisResumen.Panel2Collapsed = True
        End If
        EnlazarGridAnalisisDimension(dgvAnalisisUnidad, an.PorUnidad)
        EnlazarGridAnalisisDimension(dgvAnalisisTecnico, an.PorTecnico)
        EnlazarGridAnalisisDimension(dgvAnalisisZona, an.PorZona)
        EnlazarGridAnalisisDimension(dgvAnalisisCircuito, an.PorCircuito)
        EnlazarGridAnalisisDimension(dgvAnalisisEsp, an.PorEspecificacion)
        EnlazarGridAnalisisDimension(dgvAnalisisTu, an.PorTipoUnion)
        EnlazarGridAnalisisDimension(dgvAnalisisEnd, an.PorEnd)
        EnlazarGridAnalisisDimension(dgvAnalisisCt, an.PorCampoTaller)
        ' PrevisionObra gives a "prevision" title and any other mode gives "ejecucion"; for
        ' example, 85 pivot unions in execution mode give "Analisis END ejecucion (85 uni.)".
        EstablecerTextoTab(_tabAnalisis, If(an.Modo = PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd.PrevisionObra,
                                          "Analisis END prevision (" & an.UnionesPivot.ToString(CultureInfo.InvariantCulture) & " uni.)",
                                          "Analisis END ejecucion (" & an.UnionesPivot.ToString(CultureInfo.InvariantCulture) & " uni.)"))

        ' Page titles assume the first eight pages follow the same order as the bindings above.
        ' With fewer than eight pages the titles are left unchanged.
        If tabAnalisisDim IsNot Nothing AndAlso tabAnalisisDim.TabPages.Count >= 8 Then
            tabAnalisisDim.TabPages(0).Text = TituloTabRanking("Unidad", an.PorUnidad)
            tabAnalisisDim.TabPages(1).Text = TituloTabRanking("Tecnico", an.PorTecnico)
            tabAnalisisDim.TabPages(2).Text = TituloTabRanking("Zona", an.PorZona)
            tabAnalisisDim.TabPages(3).Text = TituloTabRanking("Circuito", an.PorCircuito)
            tabAnalisisDim.TabPages(4).Text = TituloTabRanking("Esp.", an.PorEspecificacion)
            tabAnalisisDim.TabPages(5).Text = TituloTabRanking("TU", an.PorTipoUnion)
            tabAnalisisDim.TabPages(6).Text = TituloTabRanking("END", an.PorEnd)
            tabAnalisisDim.TabPages(7).Text = TituloTabRanking("C/T", an.PorCampoTaller)
        End If

        ' Uses the summary stored by the last AplicarDatosCuadro; if there is none yet,
        ' ActualizarKpis returns without touching the labels.
        ActualizarKpis(_resumenActual, an)
    End Sub

    ''' <summary>
    ''' Clearing the table alone is enough to force a reload in ObtenerDatosPivotSpool. The empty
    ''' key can never equal a generated key, because every generated key contains "|spool_sinprod".
    ''' </summary>
    Private Sub InvalidarCachePivotSpool()
        _dtPivotSpoolProyecto = Nothing
        _codEndsPivotSpool = Nothing
        _pivotSpoolCacheKey = ""
    End Sub

    ''' <summary>
    ''' For example, asunto 42 with a mode whose integer value is 1 gives "42|1|spool_sinprod".
    ''' AmbitoCampoTaller is not part of the key, so filters of the same asunto and mode share one
    ''' cached pivot.
    ''' </summary>
    Private Function ClaveCachePivotSpool(idAsunto As Integer,
                                          modo As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd) As String
        Return idAsunto.ToString(CultureInfo.InvariantCulture) & "|" &
               CInt(modo).ToString(CultureInfo.InvariantCulture) & "|spool_sinprod"
    End Function

    ''' <summary>
    ''' Loads the project-wide pivot only when the cache cannot be used, then narrows it to the
    ''' filter on every call. It never returns Nothing; failures come back as a result carrying
    ''' MensajeError.
    ''' </summary>
    Private Function ObtenerDatosPivotSpool(filtro As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas,
                                                modo As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd,
                                                forzarRecarga As Boolean) _
        As PorcentajeEndLiberacionAnalisis.DatosPivotAnalisisEnd
        ' This single object is both the failure result and, once filled below, the success
        ' result. The percentage dictionary matches END codes case-insensitively.
        Dim vacio As New PorcentajeEndLiberacionAnalisis.DatosPivotAnalisisEnd With {
            .Modo = modo,
            .CodEnds = New List(Of String)(),
            .PorcentajesPorEnd = New Dictionary(Of String, List(Of Decimal))(StringComparer.OrdinalIgnoreCase)
        }

        ' An asunto id of zero or less is rejected before any cache lookup or query.
        If filtro Is Nothing OrElse filtro.IdAsunto <= 0 Then
            vacio.MensajeError = "Asunto no valido."
            Return vacio
        End If

        Dim cacheKey = ClaveCachePivotSpool(filtro.IdAsunto, modo)
        ' Reloads when forced, when the key differs, when nothing is cached, or when the cached
        ' table has no rows, so an empty project pivot is queried again on each call.
        If forzarRecarga OrElse _pivotSpoolCacheKey <> cacheKey OrElse
           _dtPivotSpoolProyecto Is Nothing OrElse _dtPivotSpoolProyecto.Rows.Count = 0 Then

            ' A blank ambito becomes "SEPARADO" for the project-wide load.
            Dim ambitoCache = If(String.IsNullOrWhiteSpace(filtro.AmbitoCampoTaller), "SEPARADO",
                                   filtro.AmbitoCampoTaller)
            Dim cacheProyecto = PorcentajeEndLiberacionAnalisis.CargarPivotAnalisisEnd(
                    PorcentajeEndLiberacionAnalisis.FiltroInformeProyectoCompleto(filtro.IdAsunto, ambitoCache),
                    modo, True)
            ' On failure the cache fields keep their previous values. The message falls back to a
            ' default when the loader gives none.
            If Not cacheProyecto.TienePivot Then
                vacio.MensajeError = If(cacheProyecto.MensajeError, "Sin pivot Marcaje para liberacion spool.")
                Return vacio
            End If

            _dtPivotSpoolProyecto = cacheProyecto.Pivot
            _codEndsPivotSpool = If(cacheProyecto.CodEnds, New List(Of String)())
            _pivotSpoolCacheKey = cacheKey
        End If

        ' The session's UnidadesPorTecnico is passed to the filter when a session exists, and
        ' Nothing otherwise.
        Dim ud = If(_sesion IsNot Nothing, _sesion.UnidadesPorTecnico, Nothing)
        Dim dtPivot = PorcentajeEndLiberacionAnalisis.FiltrarPivotPorFiltroInforme(filtro, _dtPivotSpoolProyecto, ud)

        vacio.Pivot = dtPivot
        vacio.CodEnds = If(_codEndsPivotSpool, New List(Of String)())
        ' The per-END percentages are queried again on every call; only the pivot and its END
        ' codes are cached.
        vacio.PorcentajesPorEnd = PorcentajeEndLiberacionConsultas.CargarPorcentajesEndPorCodEndAsunto(filtro.IdAsunto)
        ' The message reports the size of the whole project so an empty scope can be told apart
        ' from an empty project; for example, "(250 uniones en proyecto)".
        If Not vacio.TienePivot Then
            Dim filasProyecto = If(_dtPivotSpoolProyecto IsNot Nothing, _dtPivotSpoolProyecto.Rows.Count, 0)
            vacio.MensajeError = "Sin uniones pivot en el alcance actual (" & filasProyecto.ToString(CultureInfo.InvariantCulture) & " uniones en proyecto)."
        End If
        Return vacio
    End Function

    ''' <summary>
    ''' Binds the spool table, styles its columns for the given END codes and recomputes totals. The
    ''' grid is always left visible, and the empty-label overlay shows only when filas is 0. With
    ''' actualizarEstadoBarra False the status bar is left alone.
    ''' </summary>
    Private Sub PintarSpoolAnalisis(dtGrid As DataTable, codEnds As IList(Of String), mensajeVacio As String,
                                      filas As Integer, msCarga As Long,
                                      Optional actualizarEstadoBarra As Boolean = True)
        If dgvAnalisisSpool Is Nothing Then Return
        dgvAnalisisSpool.DataSource = dtGrid
        PorcentajeEndGridEstilo.ConfigurarGridAnalisisSpool(dgvAnalisisSpool, codEnds)
        ActualizarTotalesSpool(dtGrid, codEnds)
        dgvAnalisisSpool.BringToFront()
        If lblAnalisisSpoolVacio IsNot Nothing Then
            lblAnalisisSpoolVacio.Visible = (filas = 0)
            If filas = 0 Then
                ' A Nothing message falls back to the default text.
                lblAnalisisSpoolVacio.Text = If(mensajeVacio, "Sin spools en el alcance actual.")
            End If
            If filas > 0 Then lblAnalisisSpoolVacio.SendToBack()
        End If
        dgvAnalisisSpool.Visible = True
        ' For example, 37 rows loaded in 120 ms give the tab "Spool (37)" and the status
        ' "Liberacion spool: 37 segmentos (120 ms)".
        EstablecerTextoTab(_tabSpool, If(filas > 0, "Spool (" & filas.ToString(CultureInfo.InvariantCulture) & ")", "Spool"))
        If actualizarEstadoBarra AndAlso filas > 0 Then
            lblEstado.ForeColor = Color.DimGray
            lblEstado.Text = "Liberacion spool: " & filas.ToString(CultureInfo.InvariantCulture) & " segmentos (" &
                             msCarga.ToString(CultureInfo.InvariantCulture) & " ms)"
        End If
    End Sub

    Private Function EstaEnTabSpool() As Boolean
        Return EsTabActiva(_tabSpool)
    End Function

    ''' <summary>
    ''' From a worker thread the action is queued with BeginInvoke and the caller does not wait; on
    ''' the UI thread it runs synchronously before returning.
    ''' </summary>
    Private Sub EjecutarSpoolEnUiSiNecesario(accion As Action)
        If accion Is Nothing Then Return
        If Me.InvokeRequired Then
            BeginInvoke(accion)
        Else
            accion()
        End If
    End Sub

    ''' <summary>
    ''' Binding Nothing clears the grid. Styling is reapplied after every bind, including the
    ''' clearing ones.
    ''' </summary>
    Private Shared Sub EnlazarGridAnalisisDimension(dgv As DataGridView, dt As DataTable)
        If dgv Is Nothing Then Return
        dgv.DataSource = dt
        PorcentajeEndGridEstilo.ConfigurarGridAnalisisDimension(dgv)
    End Sub

    ''' <summary>
    ''' The first row is taken as the top entry, so the order of the incoming table decides what is
    ''' shown. For example, "Zona" with 5 rows whose first dimension is "Norte" gives "Zona (5, top
    ''' Norte)". With no rows only the prefix is returned.
    ''' </summary>
    Private Shared Function TituloTabRanking(prefijo As String, dt As DataTable) As String
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return prefijo
        Dim top = Convert.ToString(dt.Rows(0)("dimension"), CultureInfo.InvariantCulture)
        ' Names longer than EmpleadosEnGrafico characters are cut to that length and an ellipsis
        ' is added.
        If top.Length > EmpleadosEnGrafico Then top = top.Substring(0, EmpleadosEnGrafico) & "…"
        Return prefijo & " (" & dt.Rows.Count.ToString(CultureInfo.InvariantCulture) & ", top " & top & ")"
    End Function

    ''' <summary>
    ''' Called after binding and on every DataBindingComplete, so the column setup survives rebinds
    ''' of bsDetalle.
    ''' </summary>
    Private Sub ConfigurarColumnasDetalle()
        If dgvDetalle Is Nothing Then Return
        PorcentajeEndGridEstilo.ConfigurarGridDetalleLiberacion(dgvDetalle)
        PorcentajeEndInformeConsultas.AplicarColumnasCriteriosActivos(dgvDetalle, _criteriosActivos)
    End Sub

    Private Sub OnDetalleDataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs)
        ConfigurarColumnasDetalle()

        ' The auto-filter conversion happens once per form, guarded by _autoFilterDetalle. While
        ' _funciones is Nothing it is skipped and tried again on the next binding.
        If Not _autoFilterDetalle AndAlso _funciones IsNot Nothing Then
            _funciones.ConvertColumnsToAutoFilter(dgvDetalle)
            Funciones.ConfigurarResaltadoCabecerasFiltroAutoFilter(dgvDetalle, bsDetalle)
            _autoFilterDetalle = True
        End If
    End Sub

    ''' <summary>
    ''' Returns without changing any label when res is Nothing; an only feeds the unions KPI.
    ''' </summary>
    Private Sub ActualizarKpis(res As PorcentajeEndLiberacionConsultas.ResumenCuadroLiberacionEnd, Optional an As PorcentajeEndLiberacionAnalisis.CuadroAnalisisEnd = Nothing)
        If res Is Nothing Then Return
        lblKpiReq.Text = "Ensayos req." & vbCrLf & res.EnsayosRequeridos.ToString(CultureInfo.InvariantCulture)
        lblKpiOk.Text = "Ensayos ok" & vbCrLf & res.EnsayosRealizados.ToString(CultureInfo.InvariantCulture)
        lblKpiPte.Text = "Ensayos pend." & vbCrLf & res.EnsayosPendientes.ToString(CultureInfo.InvariantCulture)
        ' The progress percentage is rounded to one decimal: 30 of 40 gives 75, 1 of 3 gives 33.3,
        ' and 0 required gives 0 instead of dividing by zero.
        Dim pct = If(res.EnsayosRequeridos > 0, Math.Round(res.EnsayosRealizados * 100.0 / res.EnsayosRequeridos, 1), 0.0)
        lblKpiAvance.Text = "% avance" & vbCrLf & pct.ToString("0.#", CultureInfo.InvariantCulture) & " %"
        If an IsNot Nothing AndAlso an.TieneDatos Then
            Dim nReq As Integer = 0
            ' Finds the first global-summary row whose metrica_cod is "req" (ignoring case) and
            ' reads its "general" value. If that value is null, or no such row exists, the count
            ' stays 0.
            For Each rowRes As DataRow In an.ResumenGlobal.Rows
                If String.Equals(Convert.ToString(rowRes("metrica_cod"), CultureInfo.InvariantCulture), "req", StringComparison.OrdinalIgnoreCase) Then
                    If rowRes.IsNull("general") Then Exit For
                    nReq = Convert.ToInt32(rowRes("general"), CultureInfo.InvariantCulture)
                    Exit For
                End If
            Next
            lblKpiUniones.Text = "Uniones alcance" & vbCrLf &
                                   an.UnionesPivot.ToString(CultureInfo.InvariantCulture) & " uni." & vbCrLf &
                                   nReq.ToString(CultureInfo.InvariantCulture) & " ens. req."
        Else
            lblKpiUniones.Text = "Uniones alcance" & vbCrLf & "—"
        End If
        ' A negative count means the number is unknown and is shown as "?".
        Dim sr = If(res.UnionesSinRegla < 0, "?", res.UnionesSinRegla.ToString(CultureInfo.InvariantCulture))
        lblKpiSinRegla.Text = "Sin combinacion" & vbCrLf & sr
    End Sub

    Private Sub ActualizarAvisoSinRegla(res As PorcentajeEndLiberacionConsultas.ResumenCuadroLiberacionEnd)
        If res Is Nothing Then
            lblAvisoSinRegla.Visible = False
            Return
        End If
        ' Only a positive count shows the warning and puts the count in the tab title; zero or
        ' unknown shows the plain title.
        If res.UnionesSinRegla > 0 Then
            lblAvisoSinRegla.Visible = True
            lblAvisoSinRegla.Text = "AVISO: " & res.UnionesSinRegla.ToString(CultureInfo.InvariantCulture) &
                                    " uniones soldadas sin regla de % END - ver pestana Sin combinacion."
            EstablecerTextoTab(_tabSinRegla, "Sin combinacion (" & res.UnionesSinRegla.ToString(CultureInfo.InvariantCulture) & ")")
        ElseIf res.UnionesSinRegla < 0 Then
            lblAvisoSinRegla.Visible = False
            EstablecerTextoTab(_tabSinRegla, "Sin combinacion")
        Else
            lblAvisoSinRegla.Visible = False
            EstablecerTextoTab(_tabSinRegla, "Sin combinacion")
        End If
    End Sub

    Private Sub PrepararGridActividad()
        ' Creates the grid and its empty label only once. This must run before CrearTabActividad,
        ' which docks both.
        If dgvActividad IsNot Nothing Then Return

        dgvActividad = New DataGridView()
        PorcentajeEndGridEstilo.PrepararGrid(dgvActividad, "pe_actividad_marcaje")
        dgvActividad.MultiSelect = False
        AddHandler dgvActividad.CellDoubleClick, AddressOf OnActividadCelda
        AddHandler dgvActividad.CellMouseUp, AddressOf OnActividadCeldaClicSimple
        AddHandler dgvActividad.CellFormatting, AddressOf OnActividadFormato
        lblActividadVacio = CrearLabelVacio("Cargando actividad...")
    End Sub

    ''' <summary>
    ''' Four stacked rows: filters (34 px), group buttons (32 px), route and summary (26 px), and
    ''' the content, which takes the rest.
    ''' </summary>
    Private Function CrearTabActividad() As TabPage
        Dim tab As New TabPage("Actividad")
        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 4,
            .Padding = New Padding(4)
        }
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 32.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 26.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        layout.Controls.Add(CrearFiltrosActividad(), 0, 0)
        layout.Controls.Add(CrearGruposActividad(), 0, 1)
        layout.Controls.Add(CrearRutaActividad(), 0, 2)
        layout.Controls.Add(CrearContenidoActividad(), 0, 3)
        tab.Controls.Add(layout)
        Return tab
    End Function

    Private Function CrearFiltrosActividad() As Control
        Dim pnl As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .WrapContents = False,
            .AutoScroll = True
        }

        dtpActDesde = New DateTimePicker() With {
            .Format = DateTimePickerFormat.Short,
            .Width = 100,
            .Margin = New Padding(0, 4, 4, 0),
            .Value = Date.Today.AddDays(-6)
        }

        dtpActHasta = New DateTimePicker() With {
            .Format = DateTimePickerFormat.Short,
            .Width = 100,
            .Margin = New Padding(0, 4, 8, 0),
            .Value = Date.Today
        }

        cmbActEmpleado = New ComboBox() With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Width = AnchoMinGraficosActividad,
            .Margin = New Padding(0, 4, 8, 0)
        }
        AddHandler cmbActEmpleado.SelectedIndexChanged, AddressOf OnActividadEmpleadoCambiado

        btActCargar = New Button() With {
            .Text = "Actualizar",
            .Width = 90,
            .Height = 26,
            .Margin = New Padding(0, 3, 8, 0)
        }
        ' Reloads using the current date pickers and the selected employee.
        AddHandler btActCargar.Click, Sub() CargarActividadAsync()

        pnl.Controls.Add(New Label() With {.Text = "Desde:", .AutoSize = True, .Margin = New Padding(0, 8, 4, 0)})
        pnl.Controls.Add(dtpActDesde)
        pnl.Controls.Add(New Label() With {.Text = "Hasta:", .AutoSize = True, .Margin = New Padding(4, 8, 4, 0)})
        pnl.Controls.Add(dtpActHasta)
        pnl.Controls.Add(CrearBotonActividad("Hoy", 46, Sub() FijarRangoActividad(0)))
        pnl.Controls.Add(CrearBotonActividad("7 días", 56, Sub() FijarRangoActividad(6)))
        pnl.Controls.Add(CrearBotonActividad("30 días", 62, Sub() FijarRangoActividad(29)))
        pnl.Controls.Add(New Label() With {.Text = "Empleado:", .AutoSize = True, .Margin = New Padding(EmpleadosEnGrafico, 8, 4, 0)})
        pnl.Controls.Add(cmbActEmpleado)
        pnl.Controls.Add(btActCargar)
        Return pnl
    End Function

    Private Function CrearGruposActividad() As Control
        Dim pnl As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .WrapContents = False,
            .AutoScroll = True
        }
        botonesGrupoAct = New List(Of Button)()
        AgregarGrupoActividad(pnl, "", "Todo")
        AgregarGrupoActividad(pnl, "ALCANCES", "Alcances")
        AgregarGrupoActividad(pnl, "REMESAS", "Remesas")
        AgregarGrupoActividad(pnl, "INFORMES", "Informes")
        AgregarGrupoActividad(pnl, "LORNEREL", "Informes LorneRel")
        Return pnl
    End Function

    Private Sub AgregarGrupoActividad(pnl As FlowLayoutPanel, grupo As String, texto As String)
        ' The lambda captures this call's grupo parameter, so each button passes its own code to
        ' CambiarGrupoActividad.
        Dim boton = CrearBotonActividad(texto, 0, Sub() CambiarGrupoActividad(grupo))
        boton.Tag = grupo
        botonesGrupoAct.Add(boton)
        pnl.Controls.Add(boton)
    End Sub

    Private Function CrearRutaActividad() As Control
        Dim pnl As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .WrapContents = False,
            .AutoScroll = True
        }
        ' The back button starts hidden.
        btActVolver = CrearBotonActividad("‹ Volver", 76, Sub() RetrocederActividad())
        btActVolver.Visible = False
        pnl.Controls.Add(btActVolver)

        lblActRuta = New Label() With {
            .AutoSize = True,
            .Margin = New Padding(6, 6, EmpleadosEnGrafico, 0),
            .ForeColor = Color.FromArgb(40, 70, 120)
        }
        pnl.Controls.Add(lblActRuta)

        lblActResumen = New Label() With {
            .AutoSize = True,
            .Margin = New Padding(EmpleadosEnGrafico, 6, 0, 0),
            .ForeColor = Color.DimGray
        }
        pnl.Controls.Add(lblActResumen)
        Return pnl
    End Function

    Private Function CrearContenidoActividad() As Control
        ' The grid with its overlay label goes in the left panel and the three charts in the right
        ' one; each resize reruns AjustarSplitActividadGraficos.
        splitActContenido = New SplitContainer() With {
            .Dock = DockStyle.Fill,
            .Orientation = Orientation.Vertical
        }
        AddHandler splitActContenido.Resize, Sub() AjustarSplitActividadGraficos()

        Dim panelGrid As New Panel() With {.Dock = DockStyle.Fill}
        ' Depends on PrepararGridActividad having created dgvActividad and lblActividadVacio. The
        ' label is added after the grid and brought to front, so it covers the grid until it is
        ' hidden.
        dgvActividad.Dock = DockStyle.Fill
        lblActividadVacio.Dock = DockStyle.Fill
        panelGrid.Controls.Add(dgvActividad)
        panelGrid.Controls.Add(lblActividadVacio)
        lblActividadVacio.BringToFront()

        pnlActGraficos = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3
        }
        pnlActGraficos.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ' Three rows of equal share, each a third (about 33.3 %) of the chart panel.
        For i = 1 To 3
            pnlActGraficos.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F / 3.0F))
        Next

        chartActEvolucion = CrearChartActividad("Movimientos por día")
        chartActEmpleados = CrearChartActividad("Reparto por empleado")
        chartActEmbudo = CrearChartActividad("De alcance a LorneRel")
        pnlActGraficos.Controls.Add(chartActEvolucion, 0, 0)
        pnlActGraficos.Controls.Add(chartActEmpleados, 0, 1)
        pnlActGraficos.Controls.Add(chartActEmbudo, 0, 2)

        splitActContenido.Panel1.Controls.Add(panelGrid)
        splitActContenido.Panel2.Controls.Add(pnlActGraficos)
        Return splitActContenido
    End Function

End Class
