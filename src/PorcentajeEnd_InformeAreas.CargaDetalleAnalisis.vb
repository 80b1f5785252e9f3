' Loads the data behind three tabs of the areas report form, always from the current filter
' `_filtroActual`: the unions of a double-clicked combination rule, the union-by-END detail, the
' END analysis summary, and the unions with no rule. Each loader sets a wait cursor and status
' text, runs its query or build through `Task.Run`, then binds the result and shows either the
' grid or its empty label. Before querying, each loader copies `_versionFiltrosVigentes` into its
' own version field, recording which filter state the tab was loaded with. `_cargando` and
' `_cargandoAnalisis` guard against re-entry. Errors turn the status dark red and open a warning
' box, except in silent analysis runs.
Partial Public Class PorcentajeEnd_InformeAreas
    Inherits Form

#Region "Pestaña 1 — Combinaciones (reglas)"

    ''' <summary>
    ''' Returns quietly on header clicks (`RowIndex` &lt; 0), the new row, a missing id column, a
    ''' null or `DBNull` id, or before any filter exists. The id is converted with the invariant
    ''' culture.
    ''' </summary>
    Private Async Sub OnCombinacionesCellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 OrElse _filtroActual Is Nothing Then Return
        Dim row = dgvCombinaciones.Rows(e.RowIndex)
        If row Is Nothing OrElse row.IsNewRow Then Return
        Dim idCol = "id_especificacion_porc_end"
        If Not dgvCombinaciones.Columns.Contains(idCol) Then Return
        Dim idVal = row.Cells(idCol).Value
        If idVal Is Nothing OrElse idVal Is DBNull.Value Then Return
        Dim idEsp = Convert.ToInt32(idVal, Globalization.CultureInfo.InvariantCulture)

        Cursor = Cursors.WaitCursor
        lblEstado.Text = "Cargando uniones de la regla..."
        Try
            ' The filter is copied to a local so the worker lambda keeps this value even if
            ' `_filtroActual` is replaced during the await.
            Dim filtro = _filtroActual
            Dim dt As DataTable = Await Task.Run(
                Function() PorcentajeEndLiberacionConsultas.CargarUnionesReglaInformeEnd(filtro, idEsp))
            dgvUnionesRegla.DataSource = dt
            PorcentajeEndGridEstilo.ConfigurarGridInformeAreas(dgvUnionesRegla)
            Dim n = If(dt Is Nothing, 0, dt.Rows.Count)
            lblUnionesReglaVacio.Visible = n = 0
            dgvUnionesRegla.Visible = n > 0
            ' Only when rules were found and the splitter sits beyond 380 is it moved to 280. For
            ' example, 500 becomes 280, while 350 is left alone.
            If splitReglas IsNot Nothing AndAlso n > 0 AndAlso splitReglas.SplitterDistance > 380 Then
                splitReglas.SplitterDistance = 280
            End If
            lblEstado.Text = n.ToString(Globalization.CultureInfo.InvariantCulture) & " uniones para la regla seleccionada"
        Catch ex As Exception
            lblEstado.ForeColor = Color.DarkRed
            lblEstado.Text = ex.Message
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' While a main load holds `_cargando`, the wait cursor is kept so that load still
            ' shows as busy.
            If Not _cargando Then Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Runs at most once per filter state. It skips while a main load runs, without a filter, or
    ''' once `_detalleCargado` is set; nothing in this method clears that flag.
    ''' </summary>
    Private Async Function CargarDetalleTabAsync() As Task
        If _cargando OrElse _filtroActual Is Nothing OrElse _detalleCargado Then
            Return
        End If

        ' The version is stamped before the query, so it is recorded even if the query then fails
        ' and `_detalleCargado` stays False.
        _versionFiltrosDetalle = _versionFiltrosVigentes
        Cursor = Cursors.WaitCursor
        lblEstado.Text = "Cargando detalle union x END..."
        Try
            Dim filtro As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas = _filtroActual
            Dim dt As DataTable = Await Task.Run(
                Function() PorcentajeEndLiberacionConsultas.ConsultarDetalleUnionXEnd(filtro))
            bsDetalle.DataSource = dt
            ' Mono no crea las filas del grid al cambiar el origen del BindingSource: se vuelve a enlazar.
            dgvDetalle.DataSource = Nothing : dgvDetalle.DataSource = bsDetalle
            ' Set only after a successful bind. An exception skips it, so the next call queries
            ' again.
            _detalleCargado = True
            Dim n = If(dt Is Nothing, 0, dt.Rows.Count)
            lblDetalleVacio.Visible = n = 0
            dgvDetalle.Visible = n > 0
            ConfigurarColumnasDetalle()
            lblEstado.Text = n.ToString(Globalization.CultureInfo.InvariantCulture) & " filas detalle"
        Catch ex As Exception
            lblEstado.ForeColor = Color.DarkRed
            lblEstado.Text = ex.Message
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            If Not _cargando Then Cursor = Cursors.Default
        End Try
    End Function

#End Region

#Region "Pestaña 2 — Analisis"

    ''' <summary>
    ''' `forzarSql` skips the snapshot step. `silencioso` suppresses the cursor, status text and
    ''' error display. `_cargandoAnalisis` makes an overlapping call return at once.
    ''' </summary>
    Private Async Function AplicarAnalisisDesdeMemoriaAsync(Optional forzarSql As Boolean = False, Optional silencioso As Boolean = False) As Task
        If _cargandoAnalisis OrElse _filtroActual Is Nothing Then Return
        _cargandoAnalisis = True
        _versionFiltrosAnalisis = _versionFiltrosVigentes
        If Not silencioso Then Cursor = Cursors.WaitCursor
        If Not silencioso Then
            lblEstado.Text = If(forzarSql, "Recargando analisis END (consulta ligera)...", "Preparando analisis END...")
            lblAnalisisVacio.Visible = True
            lblAnalisisVacio.Text = "Cargando analisis END..."
        End If
        Try
            Dim filtro = _filtroActual
            Dim modoAnalisis = _modoAnalisis
            ' A snapshot is ensured only when not forced, when `NecesitaSnapshotUnionEndUtRx` asks
            ' for one, and when the session is ready. If that fails, the error is shown unless
            ' silent, and the summary is still built below.
            If Not forzarSql AndAlso PorcentajeEndLiberacionConsultas.NecesitaSnapshotUnionEndUtRx(filtro, modoAnalisis, False) _
               AndAlso _sesion IsNot Nothing AndAlso _sesion.EstaListo Then
                If Not Await AsegurarSnapshotAnalisisSesionAsync(modoAnalisis, silencioso) AndAlso Not silencioso Then
                    lblEstado.ForeColor = Color.DarkRed
                    lblEstado.Text = If(String.IsNullOrWhiteSpace(_sesion.ErrorCarga),
                        "No se pudo cargar el snapshot de analisis.",
                        _sesion.ErrorCarga)
                End If
            End If

            If Not silencioso Then ReportarProgresoAnalisisUi("Construyendo cuadro resumen y dimensiones...")
            ' Times only the `ConstruirCuadro` call; the elapsed milliseconds appear in the status
            ' text.
            Dim swDatos As Stopwatch = Stopwatch.StartNew()
            Dim cuadro As PorcentajeEndLiberacionAnalisis.CuadroAnalisisEnd =
                Await Task.Run(Function() PorcentajeEndLiberacionAnalisis.ConstruirCuadro(filtro, modoAnalisis))
            swDatos.Stop()

            _analisisFilasAgregado = cuadro.FilasAgregado
            _analisisUnionesPorArea = cuadro.UnionesPorArea
            _analisisCodEnds = cuadro.CodEnds
            _analisisPcts = cuadro.PorcentajesPorEnd
            ' The focus list is created only when no analysis was loaded before, so existing
            ' focuses survive a reload. `_analisisCargado` then follows `TieneDatos`.
            If Not _analisisCargado Then _analisisFocos = New List(Of PorcentajeEndLiberacionAnalisis.FocoAnalisisEnd)()
            _analisisCargado = cuadro.TieneDatos

            ' With no data, both pivots are cleared and the empty view shows the build's error
            ' message, or the default text. The `Return` still runs `Finally`, which releases the
            ' guard.
            If Not cuadro.TieneDatos Then
                _analisisActual = Nothing
                _analisisComplemento = Nothing
                AplicarDatosAnalisisVacio(If(cuadro.MensajeError, "Sin datos en el alcance."))
                If Not silencioso Then
                    lblEstado.ForeColor = Color.DarkRed
                    lblEstado.Text = If(cuadro.MensajeError, "Sin analisis END.")
                End If
                Return
            End If

            ReconstruirAnalisisNavegacion()
            If Not silencioso Then
                lblEstado.ForeColor = Color.DimGray
                Dim modo = If(modoAnalisis = PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd.PrevisionObra, "Prevision obra", "Ejecucion")
                ' A blank origin is shown as "memoria". Example status: "Analisis END (Ejecucion,
                ' memoria 120 ms): 45 uniones en foco · 12 en complemento".
                Dim origen = If(String.IsNullOrWhiteSpace(_analisisActual.OrigenDatos), "memoria", _analisisActual.OrigenDatos)
                lblEstado.Text = "Analisis END (" & modo & ", " & origen & " " & swDatos.ElapsedMilliseconds.ToString(Globalization.CultureInfo.InvariantCulture) & " ms): " &
                    _analisisActual.UnionesPivot.ToString(Globalization.CultureInfo.InvariantCulture) & " uniones en foco" &
                    If(_analisisComplemento IsNot Nothing,
                       " · " & _analisisComplemento.UnionesPivot.ToString(Globalization.CultureInfo.InvariantCulture) & " en complemento",
                       "")
            End If
        Catch ex As Exception
            ' A silent run swallows the exception without touching the UI. Fields already assigned
            ' from the summary keep their new values.
            If Not silencioso Then
                lblEstado.ForeColor = Color.DarkRed
                lblEstado.Text = ex.Message
                AplicarDatosAnalisisVacio(ex.Message)
                MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        Finally
            _cargandoAnalisis = False
            If Not silencioso AndAlso Not _cargando Then Cursor = Cursors.Default
        End Try
    End Function

    ''' <summary>
    ''' Runs the analysis with the defaults: the snapshot path allowed, and progress and errors
    ''' shown.
    ''' </summary>
    Private Async Function CargarAnalisisAsync() As Task
        Await AplicarAnalisisDesdeMemoriaAsync()
    End Function

#End Region

#Region "Pestaña 3 — Filtros (sin regla)"

    ''' <summary>
    ''' Uses `_cargando` itself as the guard and sets it. While it runs, `CargarDetalleTabAsync`
    ''' returns early, and the other loaders keep the wait cursor.
    ''' </summary>
    Private Async Function CargarDetalleSinReglaAsync() As Task
        If _cargando OrElse _filtroActual Is Nothing Then
            Return
        End If

        _versionFiltrosSinRegla = _versionFiltrosVigentes
        _cargando = True
        Cursor = Cursors.WaitCursor
        lblEstado.Text = "Cargando uniones sin combinacion..."
        Try
            ' False when the checkbox is absent.
            Dim idTrab As Boolean = chkSinReglaDetalle IsNot Nothing AndAlso chkSinReglaDetalle.Checked
            Dim dt As DataTable = Await Task.Run(
                Function() PorcentajeEndLiberacionConsultas.ConsultarDetalleUnionesSinCriterioCriticidad(_filtroActual, True, idTrab, _modoAnalisis))
            dgvSinRegla.DataSource = dt
            PorcentajeEndInformeConsultas.AplicarColumnasCriteriosActivos(dgvSinRegla, _criteriosActivos)
            PorcentajeEndGridEstilo.ConfigurarGridInformeSinRegla(dgvSinRegla)
            Dim nDet = If(dt Is Nothing, 0, dt.Rows.Count)
            ' Counted separately. The grid's visibility follows the row count `nDet`, while the
            ' status text and the summary use this total.
            Dim nTotal = PorcentajeEndInformeConsultas.ContarUnionesSinRegla(_filtroActual, _modoAnalisis)
            lblSinReglaVacio.Visible = nDet = 0
            dgvSinRegla.Visible = nDet > 0
            ' The empty text names catalogue unions in forecast mode and welded unions otherwise;
            ' it is cleared when rows exist.
            lblSinReglaVacio.Text = If(nDet = 0,
                If(_modoAnalisis = PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd.PrevisionObra,
                    "No hay uniones del catalogo sin regla de % END.",
                    "No hay uniones soldadas sin regla de % END."), "")
            _sinReglaDetalleCargado = True
            ' Only when a summary exists does the total replace its no-rule count, after which the
            ' KPIs and the no-rule warning are refreshed.
            If _resumenActual IsNot Nothing Then
                _resumenActual.UnionesSinRegla = nTotal
                ActualizarKpis(_resumenActual, Nothing)
                ActualizarAvisoSinRegla(_resumenActual)
            End If
            lblEstado.Text = "Sin combinacion: " & nTotal.ToString(Globalization.CultureInfo.InvariantCulture) & " uniones."
        Catch ex As Exception
            lblEstado.ForeColor = Color.DarkRed
            lblEstado.Text = ex.Message
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' Always clears the guard and restores the cursor, since this loader owns `_cargando`.
            _cargando = False
            Cursor = Cursors.Default
        End Try
    End Function

#End Region

End Class
