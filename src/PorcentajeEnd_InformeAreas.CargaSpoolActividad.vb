' Runs three slow loads for the form: the spool release analysis, the operational activity
' summary, and the test breakdown opened from a remesas grid cell. Each load sets a busy flag or
' disables its button, shows status text, runs the query on the thread pool through Task.Run, and
' updates the controls when the await resumes. The flags `_cargandoSpoolAnalisis`,
' `_cargandoRemesas`, `_cargando` and `_cargandoAnalisis` are shared with other loads and decide
' when the wait cursor may go back to default. The spool load also uses a counter token, so a
' result from a load that was superseded is dropped.
#Region "Imports"

Imports System.Globalization
Imports System.Threading

#End Region


Partial Public Class PorcentajeEnd_InformeAreas
    Inherits System.Windows.Forms.Form

#Region "Spool - Analisis"

    ''' <summary>
    ''' Carga (o filtra en memoria) el pivot de liberacion spool y pinta el resultado
    ''' en la UI. Descarta el resultado si entretanto se lanzo otra carga.
    ''' </summary>
    Private Async Function CargarSpoolAnalisisAsync(Optional forzarRecargaPivot As Boolean = False) As Task
        ' Guards against re-entry: while a spool load is running, or when there is no current
        ' filter, the call does nothing.
        If _cargandoSpoolAnalisis OrElse _filtroActual Is Nothing Then Return

        _cargandoSpoolAnalisis = True
        _versionFiltrosSpool = _versionFiltrosVigentes
        ' Each load takes a new counter value. After every await, the token is compared with
        ' `_spoolCargaToken`. If this load got 5 and the counter is now 6, its result is dropped.
        Dim token As Integer = Interlocked.Increment(_spoolCargaToken)
        ' Read once, so the Finally block and the painting step both use the tab state from when
        ' the load started.
        Dim enTabSpool As Boolean = EstaEnTabSpool()
        If enTabSpool Then
            Cursor = Cursors.WaitCursor
            lblEstado.ForeColor = Color.DimGray
            ' The full pivot load is announced when a reload is forced or no pivot is cached in
            ' `_dtPivotSpoolProyecto`. Otherwise the message says the data is only being filtered
            ' in memory.
            lblEstado.Text = If(forzarRecargaPivot OrElse _dtPivotSpoolProyecto Is Nothing,
                                "Cargando pivot spool del proyecto (1ª vez, puede tardar)...",
                                "Filtrando liberacion spool en memoria...")
            If lblAnalisisSpoolVacio IsNot Nothing Then
                lblAnalisisSpoolVacio.Visible = True
                lblAnalisisSpoolVacio.BringToFront()
                lblAnalisisSpoolVacio.Text = lblEstado.Text
            End If
        End If

        Try
            ' The filter and mode are copied into locals so the background lambda does not read
            ' the fields while they may change.
            Dim filtro = _filtroActual
            Dim modo = _modoAnalisis
            Dim sw = Stopwatch.StartNew()
            Dim datos As PorcentajeEndLiberacionAnalisis.DatosPivotAnalisisEnd =
                Await Task.Run(Function() ObtenerDatosPivotSpool(filtro, modo, forzarRecargaPivot))
            If token <> _spoolCargaToken Then Return

            ' With no pivot, a separate empty state is shown and `_spoolAnalisisCargado` stays
            ' unchanged.
            If Not datos.TienePivot Then
                EjecutarSpoolEnUiSiNecesario(Sub() MostrarSpoolSinPivot(datos))
                Return
            End If

            Dim codEnds As List(Of String)
            ' Fallback order for the code list: the list from the pivot data, then
            ' `_codEndsActual`, then an empty list.
            If datos.CodEnds Is Nothing OrElse datos.CodEnds.Count <= 0 Then
                codEnds = If(_codEndsActual, New List(Of String)())
            Else
                codEnds = datos.CodEnds
            End If
            ' If the list is still empty and there is a positive asunto, the codes are queried
            ' here. This call is synchronous and runs on the calling thread.
            If codEnds.Count = 0 AndAlso filtro.IdAsunto > 0 Then
                codEnds = PorcentajeEndLiberacionConsultas.CargarCodEndsMarcajeAsunto(filtro.IdAsunto)
            End If

            Dim pivot = datos.Pivot
            Dim idAsunto As Integer = filtro.IdAsunto
            Dim dtSpool As DataTable = Await Task.Run(Function() ConstruirTablaSpool(pivot, codEnds, idAsunto))
            If token <> _spoolCargaToken Then Return

            sw.Stop()
            Dim totalSpools As Integer = If(dtSpool IsNot Nothing, dtSpool.Rows.Count, 0)
            ' A message is built only when no spools are found. For example, 0 spools over 120
            ' pivot rows gives "(120 uniones pivot)".
            Dim mensaje As String = If(totalSpools = 0,
                                       "Sin spools con codigo en el alcance (" & If(pivot IsNot Nothing, pivot.Rows.Count, 0).ToString(CultureInfo.InvariantCulture) & " uniones pivot).",
                                       "")
            Dim ms As Long = sw.ElapsedMilliseconds
            ' A dedicated local is captured by the painting lambda.
            Dim codEndsUi As List(Of String) = codEnds
            EjecutarSpoolEnUiSiNecesario(Sub() PintarSpoolAnalisis(dtSpool, codEndsUi, mensaje, totalSpools, ms, enTabSpool))
            ' Set only after painting is requested, so failures and no-pivot results leave it
            ' unchanged.
            _spoolAnalisisCargado = True
        Catch ex As Exception
            ' Errors from a superseded load are dropped like its results.
            If token <> _spoolCargaToken Then Return
            EjecutarSpoolEnUiSiNecesario(Sub() MostrarErrorSpoolAnalisis(ex, enTabSpool))
        Finally
            _cargandoSpoolAnalisis = False
            ' The cursor is restored only when no other load flag is active, so it does not cancel
            ' a wait cursor set by another load.
            If enTabSpool AndAlso Not _cargando AndAlso Not _cargandoAnalisis Then
                Cursor = Cursors.Default
            End If
        End Try
    End Function

#End Region

#Region "MainData - Actividad"

    ' ===== Actividad operativa (tab "Actividad") =====

    ''' <summary>
    ''' Carga el resumen de actividad del rango seleccionado y vuelve
    ''' a la vista de resumen.
    ''' </summary>
    Private Async Function CargarActividadAsync() As Task
        ' Needs `_funciones` and a positive asunto; otherwise nothing loads.
        If _funciones Is Nothing OrElse _asunto <= 0 Then Return

        ' Normaliza el rango: si Desde > Hasta, fuerza Desde = Hasta.
        If dtpActDesde.Value.Date > dtpActHasta.Value.Date Then
            ' For example, Desde = 10th and Hasta = 5th becomes 5th to 5th, a single day.
            dtpActDesde.Value = dtpActHasta.Value.Date
        End If

        Dim filtro As New ActividadOperativaConsultas.FiltroActividad With {
            .IdAsunto = _asunto,
            .Desde = dtpActDesde.Value.Date,
            .Hasta = dtpActHasta.Value.Date,
            .IncluirFicherosProduccion = False
        }

        ' Disabling the button is the only thing that stops overlapping activity loads.
        btActCargar.Enabled = False
        lblActResumen.ForeColor = Color.DimGray
        lblActResumen.Text = "Cargando actividad..."
        Dim swDashAct = Stopwatch.StartNew()
        Try
            ' If ObtenerResumen throws, `_actResumen` keeps its previous value.
            _actResumen = Await Task.Run(Function() ActividadOperativaConsultas.ObtenerResumen(filtro))

            ' The employee combo is refilled from the new summary before the summary view is shown
            ' again.
            RellenarComboEmpleadosActividad()

            VolverResumenActividad()
        Catch ex As Exception
            lblActResumen.ForeColor = Color.DarkRed
            lblActResumen.Text = "Error cargando actividad: " & ex.Message
        Finally
            btActCargar.Enabled = True
            ' Telemetría (fuera del happy path para registrar también errores).
            swDashAct.Stop()
            ' The total comes from whatever `_actResumen` holds, which after a failure is the
            ' earlier summary or Nothing.
            Dim totActividad As Integer? = Nothing
            If _actResumen IsNot Nothing Then totActividad = _actResumen.Total()
            TelemetriaUi.Registrar("dashboard.actividad",
                                   CInt(swDashAct.ElapsedMilliseconds),
                                   Nothing,
                                   Nothing,
                                   totActividad,
                                   _asunto,
                                   Nothing,
                                   Nothing)
        End Try
    End Function

#End Region

#Region "Remesas - Desglose"

    ''' <summary>
    ''' Al pulsar una celda de requeridos / con informe / pendientes, carga
    ''' el desglose de ensayos correspondiente y lo muestra.
    ''' </summary>
    Private Async Sub OnRemesasCellClick(sender As Object, e As DataGridViewCellEventArgs)
        ' Header clicks have index -1 and are ignored, as are clicks made while a breakdown is
        ' loading.
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 OrElse _cargandoRemesas Then Return
        Dim grid = TryCast(sender, DataGridView)
        If grid Is Nothing Then Return

        Dim columna As String = grid.Columns(e.ColumnIndex).Name
        Dim tipo As String
        Dim tituloTipo As String
        ' Maps the clicked column to a breakdown type code. Clicks on any other column do nothing.
        Select Case columna
            Case "cuenta_requeridos", "ensayos_requeridos"
                tipo = "req"
                tituloTipo = "Ensayos requeridos"
            Case "con_informe"
                tipo = "con"
                tituloTipo = "Con informe / OK sin informe"
            Case "pend_informe"
                tipo = "pend"
                tituloTipo = "Pendientes de informe"
            Case Else
                Return
        End Select

        Dim fila As DataGridViewRow = grid.Rows(e.RowIndex)
        If fila Is Nothing OrElse fila.IsNewRow Then Return

        Dim idRemesa As Integer = 0
        Dim codEnd As String = ""
        Dim descripcion As String = ""
        ' The summary grid gives a remesa id. The detail grid in "detalle" mode gives an id plus
        ' an END code. In "totales" mode it gives only the END code and leaves idRemesa at 0.
        If grid Is dgvRemesasResumen Then
            idRemesa = ValorCeldaEnteroRemesas(fila, "id_end_remesa")
            If idRemesa <= 0 Then Return
            descripcion = ValorCeldaTextoRemesas(fila, "cod_end_remesa")
        ElseIf String.Equals(_remesasDetalleModo, "detalle", StringComparison.Ordinal) Then
            idRemesa = ValorCeldaEnteroRemesas(fila, "id_end_remesa")
            codEnd = ValorCeldaTextoRemesas(fila, "cod_end")
            If idRemesa <= 0 Then Return
            descripcion = ValorCeldaTextoRemesas(fila, "cod_end_remesa") & " · " & codEnd
        ElseIf String.Equals(_remesasDetalleModo, "totales", StringComparison.Ordinal) Then
            codEnd = ValorCeldaTextoRemesas(fila, "cod_end")
            If codEnd = "" Then Return
            descripcion = "END " & codEnd & " (todas las remesas del rango)"
        Else
            Return
        End If

        ' This flag is what the check at the top of the handler reads to block further clicks.
        _cargandoRemesas = True
        SetBotonesRemesasHabilitados(False)
        Cursor = Cursors.WaitCursor
        lblEstado.ForeColor = Color.DimGray
        lblEstado.Text = "Cargando desglose de ensayos..."
        Try
            ' The filter is built on the UI thread, before the background task starts.
            Dim filtro = ConstruirFiltroRemesas()
            Dim dt As DataTable = Await Task.Run(Function() CargarDesgloseRemesas(filtro, tipo, idRemesa, codEnd))
            Dim total As Integer = If(dt IsNot Nothing, dt.Rows.Count, 0)
            lblEstado.Text = total.ToString(CultureInfo.InvariantCulture) & " ensayos en el desglose"
            ' An empty result shows a notice and returns, leaving the last stored breakdown and
            ' title untouched.
            If total = 0 Then
                MessageBox.Show("Sin ensayos en el desglose seleccionado.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            Dim titulo As String = "Desglose — " & tituloTipo & " — " & descripcion
            _dtRemesasDesgloseUltimo = dt
            _remesasDesgloseTitulo = titulo
            MostrarDesgloseRemesas(titulo, dt)
        Catch ex As Exception
            lblEstado.ForeColor = Color.DarkRed
            lblEstado.Text = ex.Message
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            _cargandoRemesas = False
            SetBotonesRemesasHabilitados(True)
            ' The default cursor is restored unless the main load `_cargando` is still running.
            If Not _cargando Then
                Cursor = Cursors.Default
            End If
        End Try
    End Sub

#End Region

End Class
