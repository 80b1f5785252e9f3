' Loads the area report's main grid and refreshes its secondary tabs, taking data either from the
' in-memory project snapshot held by _sesion or from a database query. RecargarPestanaActivaAsync
' picks a loader from the visible tab, after first reloading the snapshot when a reload is forced.
' CargarCuadroAsync is guarded by _cargando: it resets the loaded flags of the dependent tabs,
' stamps the filter versions, builds the grid data off the UI thread and can then start the
' analysis and spool work in the background. The rules tab binds its list first, and the button
' handler adds the per-rule counts later, on demand.
Imports System.Data.OleDb
Imports JalnoVio.PorcentajeEndProyectoDatos
Imports JalnoVio.PorcentajeEndLiberacionModelos
Imports JalnoVio.PorcentajeEndLiberacionConsultas
Imports JalnoVio.PorcentajeEndLiberacionAnalisis
Imports JalnoVio.PorcentajeEndExcelUtil
Imports JalnoVio.PorcentajeEndGridEstilo
Imports System.Globalization
Imports JalnoVio.PorcentajeEndInformeConsultas
Partial Public Class PorcentajeEnd_InformeAreas
    Inherits System.Windows.Forms.Form

    ''' <summary>Recarga snapshot desde BD si se fuerza y refresca la pestaña visible.</summary>
    Private Async Function RecargarPestanaActivaAsync(Optional forzarSql As Boolean = False) As Task
        ' A forced reload clears the spool pivot cache and refreshes the snapshot before any tab
        ' reads it, so every branch below works on the new data.
        If forzarSql Then
            InvalidarCachePivotSpool()
            lblEstado.ForeColor = Color.DimGray
            lblEstado.Text = "Recargando snapshot desde BD..."
            Await CargarSnapshotProyectoAsync(True)
        End If

        ' The activity tab loads nothing here, because it uses its own filters; only the status
        ' text changes.
        If EsTabActiva(_tabActividad) Then
            lblEstado.ForeColor = Color.DimGray
            lblEstado.Text = "Filtros generales aplicados: se usarán al entrar en cada pestaña (Actividad usa sus propios filtros)."
            Return
        End If

        ' Clearing _spoolAnalisisCargado first makes the loader rebuild the tab instead of keeping
        ' what it already shows.
        If EsTabActiva(_tabSpool) Then
            _spoolAnalisisCargado = False
            Await CargarSpoolAnalisisAsync(forzarSql)
            Return
        End If

        If EsTabActiva(_tabAnalisis) Then
            Await AplicarAnalisisDesdeMemoriaAsync(forzarSql, False)
            Return
        End If

        ' Each remaining tab has its loaded flag cleared before its loader runs, because loaders
        ' such as CargarCombinacionesTabAsync return early while the flag is set.
        If EsTabActiva(_tabDetalle) Then
            _detalleCargado = False
            Await CargarDetalleTabAsync()
        ElseIf EsTabActiva(_tabCombinaciones) Then
            _combinacionesCargado = False
            Await CargarCombinacionesTabAsync()
        ElseIf EsTabActiva(_tabSinRegla) Then
            _sinReglaDetalleCargado = False
            Await CargarDetalleSinReglaAsync()
        ElseIf EsTabActiva(_tabRemesas) Then
            InvalidarRemesasCargadas()
            Await CargarRemesasResumenAsync()
        Else
            ' Example: forzarSql True calls (True, False, False) and reloads from the database.
            ' forzarSql False calls (False, True, False), which rebuilds from memory with the
            ' analysis configuration refreshed.
            Await CargarCuadroAsync(forzarSql, Not forzarSql, False)
        End If
    End Function

    Private Async Function CargarCuadroAsync(Optional forzarSql As Boolean = False, Optional refrescarConfigAnalisis As Boolean = False,
                                             Optional precargarSecundarias As Boolean = False) As Task
        ' A call made while another load is running returns at once and is not queued. The Finally
        ' block always clears the flag.
        If _cargando Then Exit Function

        _cargando = True
        Dim swTab = Stopwatch.StartNew()
        _sinReglaDetalleCargado = False
        ' The configuration is refreshed only for a ready session that belongs to the current
        ' asunto. The precomputed analysis rows and per-area joins are dropped so they get
        ' rebuilt.
        If refrescarConfigAnalisis AndAlso _sesion IsNot Nothing AndAlso _sesion.EstaListo AndAlso _sesion.IdAsunto = _asunto Then
            _sesion.RefrescarConfigAnalisis(_asunto)
            _analisisPrecargado = False
            _analisisFilasAgregado = Nothing
            _analisisUnionesPorArea = Nothing
        End If
        ' Analysis results are discarded only when none of the three flags is set. Example:
        ' cargado False, precargado False and no refresh clears them; any one True keeps them.
        If Not (refrescarConfigAnalisis OrElse _analisisCargado OrElse _analisisPrecargado) Then
            _analisisCargado = False
            _analisisActual = Nothing
            _analisisComplemento = Nothing
            _analisisFocos = New List(Of PorcentajeEndLiberacionAnalisis.FocoAnalisisEnd)()
        End If
        _detalleCargado = False
        _combinacionesCargado = False
        _combinacionesMetricasCargadas = False
        ' Spool analysis depends on the snapshot and the configuration, so it is invalidated
        ' whenever either one changes.
        If forzarSql OrElse refrescarConfigAnalisis Then
            InvalidarCachePivotSpool()
            _spoolAnalisisCargado = False
        End If
        _autoFilterDetalle = False
        Cursor = Cursors.WaitCursor
        lblEstado.ForeColor = Color.DimGray

        Try
            ' The snapshot is reloaded when forced, or when the session is missing, not ready or
            ' for another asunto.
            If forzarSql OrElse _sesion Is Nothing OrElse Not _sesion.EstaListo OrElse
               _sesion.IdAsunto <> _asunto Then
                lblEstado.Text = "Recargando snapshot desde BD..."
                Await CargarSnapshotProyectoAsync(forzarSql)
            End If

            ' All four tabs receive the current filter version, which marks them as matching the
            ' filter now in force.
            Dim filtro = ResolverFiltroCarga()
            _filtroActual = filtro
            _versionFiltrosCuadro = _versionFiltrosVigentes
            _versionFiltrosDetalle = _versionFiltrosVigentes
            _versionFiltrosCombinaciones = _versionFiltrosVigentes
            _versionFiltrosSinRegla = _versionFiltrosVigentes
            ' Rows without a rule are built only when their tab is visible.
            Dim incluirSinRegla = EsTabActiva(_tabSinRegla)
            Dim cfgSesion = _config
            Dim swTabSnap = Stopwatch.StartNew()
            Dim desdeMemoria = Not forzarSql AndAlso _sesion IsNot Nothing AndAlso _sesion.EstaListo
            lblEstado.Text = If(desdeMemoria, "Filtrando en memoria...", "Consultando BD...")
            ' The worker repeats the memory check and uses the database query whenever the session
            ' cannot serve the filter.
            Dim datosCuadro = Await Task.Run(Function()
                                                 If Not forzarSql AndAlso _sesion IsNot Nothing AndAlso _sesion.EstaListo Then
                                                     Return _sesion.ConstruirDatosCuadro(filtro, incluirSinRegla, cfgSesion)
                                                 End If
                                                 Return ConsultarCuadroLiberacionBd(filtro, cfgSesion, incluirSinRegla)
                                             End Function)
            swTabSnap.Stop()
            ' The elapsed time passed here covers only the data build, not the snapshot reload.
            AplicarDatosCuadro(datosCuadro, incluirSinRegla, swTabSnap.ElapsedMilliseconds)
            If desdeMemoria AndAlso _sesion IsNot Nothing Then
                lblEstado.Text &= " · " & _sesion.TextoEstado()
            End If
            ' Background preloading starts only after the grid has been applied; an exception
            ' skips it.
            If precargarSecundarias Then
                LanzarAnalisisEnSegundoPlano(forzarSql)
                LanzarSpoolAnalisisEnSegundoPlano(forzarSql)
            End If
        Catch ex As Exception
            lblEstado.ForeColor = Color.DarkRed
            lblEstado.Text = ex.Message
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Finally
            ' The guard and cursor are reset, and telemetry records the total time, whether or not
            ' loading failed.
            _cargando = False
            Cursor = Cursors.Default
            swTab.Stop()
            TelemetriaUi.Registrar("dashboard.cuadro", CInt(swTab.ElapsedMilliseconds), Nothing, Nothing, Nothing, _asunto, Nothing, Nothing)
        End Try
    End Function

    Private Async Function CargarCombinacionesTabAsync() As Task
        ' Returns when the main load is running, when no filter exists yet (the main grid has
        ' never loaded), or when the list is already bound.
        If _cargando OrElse _filtroActual Is Nothing OrElse _combinacionesCargado Then Exit Function

        _versionFiltrosCombinaciones = _versionFiltrosVigentes
        Cursor = Cursors.WaitCursor
        lblEstado.Text = "Cargando catalogo reglas %..."

        Try
            Dim filtro = _filtroActual
            Dim tablaCombinaciones As DataTable = Await Task.Run(Function() ConsultarCombinacionesReglaPendientes(filtro))

            ' After each bind, grid styling, active-criteria columns and hidden internal columns
            ' are applied again, in that order.
            dgvCombinaciones.DataSource = tablaCombinaciones
            PorcentajeEndGridEstilo.ConfigurarGridInformeAreas(dgvCombinaciones)
            PorcentajeEndInformeConsultas.AplicarColumnasCriteriosActivos(dgvCombinaciones, _criteriosActivos)
            OcultarColumnasReglasInternas(dgvCombinaciones)
            _combinacionesCargado = True
            ' A newly bound rule list has no counts yet.
            _combinacionesMetricasCargadas = False

            ' A null table counts as zero rows. With zero rows the empty label shows, the grid
            ' hides and the counts button is disabled.
            Dim total = If(tablaCombinaciones IsNot Nothing, tablaCombinaciones.Rows.Count, 0)
            lblCombinacionesVacio.Visible = total = 0
            dgvCombinaciones.Visible = total > 0
            If btCalcularMetricasReglas IsNot Nothing Then btCalcularMetricasReglas.Enabled = total > 0
            EstablecerTextoTab(_tabCombinaciones, $"Reglas % ({total.ToString(CultureInfo.InvariantCulture)})")
            lblEstado.Text = $"{total.ToString(CultureInfo.InvariantCulture)} reglas — pulse «Calcular conteos» o doble clic para uniones"
            ' The joins panel is cleared because any joins shown there belonged to the previous
            ' rule list.
            dgvUnionesRegla.DataSource = Nothing
            lblUnionesReglaVacio.Visible = True
            dgvUnionesRegla.Visible = False
        Catch ex As Exception
            lblEstado.ForeColor = Color.DarkRed
            lblEstado.Text = ex.Message
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Finally
            ' The cursor is restored only when no main load is running, so that load keeps its
            ' wait cursor.
            If Not _cargando Then Cursor = Cursors.Default
        End Try
    End Function

    Private Async Sub OnCalcularMetricasReglasClick(sender As Object, e As EventArgs)
        ' The handler ignores clicks while counts are being calculated or before the rule list has
        ' been loaded.
        If _cargandoMetricasReglas OrElse _filtroActual Is Nothing OrElse Not _combinacionesCargado Then
            Return
        End If

        Dim filas = TryCast(dgvCombinaciones.DataSource, DataTable)
        If filas Is Nothing OrElse filas.Rows.Count = 0 Then
            Return
        End If

        _cargandoMetricasReglas = True
        btCalcularMetricasReglas.Enabled = False
        Cursor = Cursors.WaitCursor
        lblEstado.ForeColor = SystemColors.ControlText

        Try
            Dim filtro = _filtroActual
            ' The counts are written into a copy so the worker thread never changes the table
            ' bound to the grid.
            Dim copia = filas.Copy()
            Await Task.Run(Sub() PorcentajeEndInformeConsultas.EnriquecerFilasReglaConMetricas(filtro, copia))
            ' A reload during the calculation bound a newer rule list; these counts are not for it.
            If dgvCombinaciones.DataSource IsNot filas Then Return

            ' The counts are computed on a copy, so the grid is rebound to it here and its columns set up again.
            dgvCombinaciones.DataSource = copia
            PorcentajeEndGridEstilo.ConfigurarGridInformeAreas(dgvCombinaciones)
            PorcentajeEndInformeConsultas.AplicarColumnasCriteriosActivos(dgvCombinaciones, _criteriosActivos)
            OcultarColumnasReglasInternas(dgvCombinaciones)
            dgvCombinaciones.Refresh()
            _combinacionesMetricasCargadas = True
            ' The count shown comes from the original table, which has the same number of rows as
            ' the copy.
            lblEstado.Text = filas.Rows.Count.ToString(CultureInfo.InvariantCulture) & " reglas con conteos actualizados"
        Catch ex As Exception
            lblEstado.ForeColor = Color.DarkRed
            lblEstado.Text = ex.Message
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Finally
            _cargandoMetricasReglas = False
            ' This also runs on the early return for a stale result, and it enables the button
            ' again according to the original list's row count.
            If btCalcularMetricasReglas IsNot Nothing Then btCalcularMetricasReglas.Enabled = filas.Rows.Count > 0
            If Not _cargando Then Cursor = Cursors.Default
        End Try
    End Sub

End Class
