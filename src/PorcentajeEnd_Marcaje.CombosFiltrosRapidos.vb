' Fills and refreshes the form's filter selectors (remesa, informe, alcance, batch and the END
' combo), builds the quick-filter buttons and the notes panel, and keeps the related labels and
' button states in step. Each Poblar method reads the current selection before reloading its list,
' so a reload keeps the user's choice unless an explicit id is passed. Work that may start on a
' worker thread is routed back to the UI thread with Invoke or BeginInvoke. END abbreviations and
' the quick-filter counts are resolved on background tasks, and a generation counter discards
' count results that a newer request has superseded. Flags such as _suprimirEventoBatch and
' _suprimirEventoEndPct100 are raised around programmatic selection changes so the matching
' handlers skip them, and grid selection changes reach the notes UI only through a 200 ms debounce
' timer.
Imports System.Globalization

Partial Public Class PorcentajeEnd_Marcaje
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns False while the checkbox does not exist yet, so callers can ask before the UI is
    ''' built.
    ''' </summary>
    Private Function VerRemesasCerradas() As Boolean
        Return chkRemesasCerradas IsNot Nothing AndAlso chkRemesasCerradas.Checked
    End Function

    ''' <summary>
    ''' Ignored while _cargando is set; otherwise the remesa list is reloaded with the current
    ''' selection passed in, so the reload reselects the same remesa.
    ''' </summary>
    Private Sub OnRemesasCerradasChanged(sender As Object, e As EventArgs)
        If _cargando Then Return
        CargarComboRemesa(IdRemesaSeleccionada())
    End Sub

    ''' <summary>
    ''' An idSeleccionar of 0 means keep whatever report is selected now; PoblarComboInforme
    ''' resolves that.
    ''' </summary>
    Private Sub CargarComboInforme(Optional idSeleccionar As Integer = 0)
        PoblarComboInforme(PorcentajeEndMarcajeAcciones.CargarInformesAsunto(_asunto), idSeleccionar)
    End Sub

    Private Sub CargarComboAlcance(Optional idSeleccionar As Integer = 0)
        PoblarComboAlcance(PorcentajeEndAlcancePersistencia.CargarAlcancesAsunto(_asunto), idSeleccionar)
    End Sub

    ''' <summary>
    ''' Friend wrappers let other code in the assembly refresh these selectors and optionally pick a
    ''' newly created id.
    ''' </summary>
    Friend Sub RefrescarComboRemesaMarcaje(Optional idSeleccionar As Integer = 0)
        CargarComboRemesa(idSeleccionar)
    End Sub

    Friend Sub RefrescarComboInformeMarcaje(Optional idSeleccionar As Integer = 0)
        CargarComboInforme(idSeleccionar)
    End Sub

    Friend Sub RefrescarComboAlcanceMarcaje(Optional idSeleccionar As Integer = 0)
        CargarComboAlcance(idSeleccionar)
    End Sub

    Private Sub PoblarComboInforme(dt As DataTable, Optional idSeleccionar As Integer = 0)
        ' When called from a worker thread, this re-enters itself on the UI thread with the same
        ' arguments through a synchronous Invoke and then returns.
        If InvokeRequired Then
            Invoke(New Action(Of DataTable, Integer)(AddressOf PoblarComboInforme), dt, idSeleccionar)
            Return
        End If
        If busInforme Is Nothing Then Return

        ' The id is read before CargarDesdeTabla replaces the list. An explicit id wins; otherwise
        ' the previous choice is restored. For example, idSeleccionar 0 with report 12 selected
        ' reselects 12.
        Dim idA As Integer = If(idSeleccionar > 0, idSeleccionar, IdInformeSeleccionado())
        busInforme.CargarDesdeTabla(dt)
        If idA > 0 Then
            busInforme.SeleccionarPorId(idA)
        Else
            ' With no id to restore, the selector shows its placeholder instead of a real entry.
            busInforme.MostrarPlaceholder()
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 when the selector is missing; every caller here treats 0 as no selection.
    ''' </summary>
    Private Function IdInformeSeleccionado() As Integer
        If busInforme Is Nothing Then Return 0
        Return busInforme.IdSeleccionado()
    End Function

    Private Sub PoblarComboRemesa(dt As DataTable, Optional idSeleccionar As Integer = 0)
        ' The same UI-thread hop and keep-selection logic as PoblarComboInforme applies here.
        If InvokeRequired Then
            Invoke(New Action(Of DataTable, Integer)(AddressOf PoblarComboRemesa), dt, idSeleccionar)
            Return
        End If

        If busRemesa Is Nothing Then Return

        ' Si no se pide una remesa concreta, se conserva la que ya estaba elegida.
        Dim idA As Integer = If(idSeleccionar > 0, idSeleccionar, IdRemesaSeleccionada())
        busRemesa.CargarDesdeTabla(dt)
        If idA > 0 Then
            busRemesa.SeleccionarPorId(idA)
            ' Buttons that depend on the remesa/informe choice are refreshed only when a real id
            ' was reselected.
            ActualizarBotonesFiltroRemesaInforme()
        Else
            busRemesa.MostrarPlaceholder()
        End If
    End Sub

    Private Function IdRemesaSeleccionada() As Integer
        If busRemesa Is Nothing Then Return 0
        Return busRemesa.IdSeleccionado()
    End Function

    ''' <summary>
    ''' Both selection-changed handlers only re-evaluate the remesa/informe filter buttons.
    ''' </summary>
    Private Sub OnBusRemesaSeleccionCambiada(sender As Object, e As EventArgs)
        ActualizarBotonesFiltroRemesaInforme()
    End Sub

    Private Sub OnBusInformeSeleccionCambiada(sender As Object, e As EventArgs)
        ActualizarBotonesFiltroRemesaInforme()
    End Sub


    Private Sub PoblarComboAlcance(dt As DataTable, Optional idSeleccionar As Integer = 0)
        If InvokeRequired Then
            Invoke(New Action(Of DataTable, Integer)(AddressOf PoblarComboAlcance), dt, idSeleccionar)
            Return
        End If
        If busAlcance Is Nothing Then Return

        ' The current alcance is kept across reloads unless the caller passes a positive id.
        Dim idA As Integer = If(idSeleccionar > 0, idSeleccionar, IdAlcanceSeleccionado())
        busAlcance.CargarDesdeTabla(dt)
        If idA > 0 Then
            busAlcance.SeleccionarPorId(idA)
            ActualizarBotonesFiltroRemesaInforme()
        Else
            busAlcance.MostrarPlaceholder()
        End If
    End Sub

    Private Function IdAlcanceSeleccionado() As Integer
        If busAlcance Is Nothing Then Return 0
        Return busAlcance.IdSeleccionado()
    End Function

    Private Sub OnBusAlcanceSeleccionCambiada(sender As Object, e As EventArgs)
        ActualizarBotonesFiltroRemesaInforme()
    End Sub

    Private Sub CargarComboBatch()
        ' Batch numbers for the current _asunto go straight into PoblarComboBatch, which keeps the
        ' previous choice by id.
        PoblarComboBatch(PorcentajeEndLiberacionConsultas.CargarBatchNos(_asunto))
    End Sub

    Private Sub PoblarComboBatch(dt As DataTable)
        If InvokeRequired Then
            Invoke(New Action(Of DataTable)(AddressOf PoblarComboBatch), dt)
            Return
        End If
        If selBatch Is Nothing Then Return
        ' The previous batch id is captured before the list is replaced so it can be reselected; 0
        ' means nothing was chosen.
        Dim prevId As Integer = If(selBatch.Seleccion IsNot Nothing, selBatch.Seleccion.Id, 0)
        Dim items As New List(Of SelectorLista.Item)
        ' The text-to-id map is rebuilt from scratch on every load. Its key is the visible label
        ' "batch · cod".
        _idBatchPorClave.Clear()
        If dt IsNot Nothing Then
            For Each r As DataRow In dt.Rows
                Dim bno As String = Convert.ToString(r("batch_no_ep"), CultureInfo.InvariantCulture).Trim()
                Dim cod As String = Convert.ToString(r("cod_end"), CultureInfo.InvariantCulture).Trim()
                ' Rows with a blank batch number are skipped. A blank cod_end is kept, which gives
                ' a label such as "B1 · ".
                If String.IsNullOrWhiteSpace(bno) Then Continue For
                Dim texto As String = bno & " · " & cod
                Dim idBatch As Integer = Convert.ToInt32(r("id_batch"), CultureInfo.InvariantCulture)
                ' Duplicate labels keep the first row's id. For example, two rows "B7 · E1" with
                ' ids 3 and 9 list only id 3.
                If Not _idBatchPorClave.ContainsKey(texto) Then
                    _idBatchPorClave(texto) = idBatch
                    items.Add(New SelectorLista.Item(idBatch, texto))
                End If
            Next
        End If
        ' The flag stays raised for both Cargar and SeleccionarPorId so the batch selection
        ' handler ignores these programmatic changes; Finally lowers it even if loading throws.
        _suprimirEventoBatch = True
        Try
            selBatch.Cargar(items)
            If prevId > 0 Then selBatch.SeleccionarPorId(prevId)
        Finally
            _suprimirEventoBatch = False
        End Try
    End Sub

    Private Sub PoblarComboEndPct100(dt As DataTable)
        If InvokeRequired Then
            Invoke(New Action(Of DataTable)(AddressOf PoblarComboEndPct100), dt)
            Return
        End If
        ' The selected text is remembered (for example "E12") so it can be found again after the
        ' items are rebuilt.
        Dim seleccionPrev As String = If(cboEndPct100.SelectedItem Is Nothing, "", Convert.ToString(cboEndPct100.SelectedItem))

        _endPct100IdPorTexto.Clear()
        _endPct100AbrevPorTexto.Clear()
        cboEndPct100.Items.Clear()
        ' "(END)" always sits at index 0 as the no-selection entry; every reader here treats
        ' SelectedIndex <= 0 as no END chosen.
        cboEndPct100.Items.Add("(END)")

        ' With no table the combo keeps only "(END)". The label is still refreshed, because it can
        ' fall back to _filtroEndDetalle, but the abbreviation and counter work is skipped.
        If dt Is Nothing Then
            ' Aunque no haya datos nuevos, actualizar el label con el filtro actual
            ActualizarLabelEndSeleccionado()
            Return
        End If

        Dim items As New List(Of (cod As String, idEnd As Integer))
        For Each row As DataRow In dt.Rows
            Dim cod As String = Convert.ToString(row("cod_end"), CultureInfo.InvariantCulture).Trim()
            Dim idEnd As Integer = Convert.ToInt32(row("id_end"), CultureInfo.InvariantCulture)
            If Not String.IsNullOrWhiteSpace(cod) Then
                ' A repeated cod_end is added to the combo again, and the dictionary keeps the id
                ' of its last row.
                _endPct100IdPorTexto(cod) = idEnd
                items.Add((cod, idEnd))
                cboEndPct100.Items.Add(cod)
            End If
        Next

        If cboEndPct100.Items.Count > 0 Then
            ' IndexOf returns -1 when the old text has vanished, and Math.Max turns that into 0
            ' ("(END)"). For example, "E12" now at position 3 gives 3; if it is gone, the result
            ' is 0.
            Dim idxPrev As Integer = If(String.IsNullOrWhiteSpace(seleccionPrev), 0, Math.Max(0, cboEndPct100.Items.IndexOf(seleccionPrev)))
            ' Setting SelectedIndex would raise OnEndPct100SeleccionChanged; the flag stops that,
            ' because the label and counters are updated explicitly just below.
            _suprimirEventoEndPct100 = True
            Try
                cboEndPct100.SelectedIndex = idxPrev
            Finally
                _suprimirEventoEndPct100 = False
            End Try
        End If

        ActualizarLabelEndSeleccionado()

        ' Resolver ABREVS_END de cada COD_END en segundo plano
        ' Actualiza _endPct100AbrevPorTexto y refresca el label al llegar el dato
        CargarAbrevsEndPct100EnSegundoPlano(items)

        ' Contadores de filtros rápidos (A lab. / N/A prod.): se actualizan en
        ' segundo plano cuando el END ya está en el dropdown
        ProgramarActualizarContadoresFiltrosRapidos()
    End Sub

    ''' <summary>
    ''' Snapshots _funciones into a local so the task keeps using the reference it started with.
    ''' Each END with a code and a positive id gets its abbreviations; empty or failing lookups
    ''' leave no entry, so the label shows the plain code. The label is refreshed once after all
    ''' items are processed.
    ''' </summary>
    Private Sub CargarAbrevsEndPct100EnSegundoPlano(items As List(Of (cod As String, idEnd As Integer)))
        If items Is Nothing OrElse items.Count = 0 Then Return
        If _funciones Is Nothing Then Return
        Dim funcRef = _funciones
        Task.Run(Sub()
                     For Each ie In items
                         ' Entries without a code or with a non-positive id cannot be looked up,
                         ' so they are skipped.
                         If String.IsNullOrWhiteSpace(ie.cod) OrElse ie.idEnd <= 0 Then Continue For
                         Try
                             Dim dtAbrev = PorcentajeEndMarcajeAcciones.CargarAbrevsEnd(funcRef, ie.idEnd)
                             If dtAbrev Is Nothing OrElse dtAbrev.Rows.Count = 0 Then Continue For
                             Dim abrevs = PorcentajeEndMarcajeAcciones.ConstruirAbrevsEnd(dtAbrev)
                             If Not String.IsNullOrWhiteSpace(abrevs) Then
                                 _endPct100AbrevPorTexto(ie.cod) = abrevs
                             End If
                         Catch
                             ' Silenciar: el label caerá al COD_END como fallback
                         End Try
                     Next
                     ' Refrescar el label con las ABREVS_END ya resueltas
                     ActualizarLabelEndSeleccionado()
                 End Sub)
    End Sub

    ''' <summary>
    ''' Skipped while the combo is being repopulated; a user change refreshes the label and
    ''' schedules new counts.
    ''' </summary>
    Private Sub OnEndPct100SeleccionChanged(sender As Object, e As EventArgs)
        If _suprimirEventoEndPct100 Then Return
        ActualizarLabelEndSeleccionado()
        ProgramarActualizarContadoresFiltrosRapidos()
    End Sub

    ''' <summary>
    ''' Priority order: a real combo selection (index above 0), then _filtroEndDetalle, then an
    ''' empty string.
    ''' </summary>
    Private Function ResolverCodEndActivoParaLabel() As String
        ' Si el combo tiene un END seleccionado, usamos ese.
        If cboEndPct100 IsNot Nothing AndAlso cboEndPct100.SelectedIndex > 0 AndAlso
           cboEndPct100.SelectedItem IsNot Nothing Then
            Return Convert.ToString(cboEndPct100.SelectedItem, CultureInfo.InvariantCulture).Trim()
        End If
        ' Si no, el END del filtro global de detalle si existe
        Return If(_filtroEndDetalle, "").Trim()
    End Function

    ''' <summary>
    ''' A blank code shows "-". Abbreviations are preferred, and either value is shown in upper
    ''' case; for example, "e12" without abbreviations shows "E12".
    ''' </summary>
    Private Function ResolverTextoLabelEnd(codEnd As String) As String
        If String.IsNullOrWhiteSpace(codEnd) Then Return "-"
        Dim abrevs As String = Nothing
        If _endPct100AbrevPorTexto.TryGetValue(codEnd, abrevs) AndAlso
           Not String.IsNullOrWhiteSpace(abrevs) Then
            Return abrevs.Trim().ToUpperInvariant()
        End If
        Return codEnd.Trim().ToUpperInvariant()
    End Function

    Private Sub ActualizarLabelEndSeleccionado()
        ' The null check runs before the thread check, so a form without the label never marshals.
        If lblEndSeleccionado Is Nothing Then Return
        If InvokeRequired Then
            Invoke(New Action(AddressOf ActualizarLabelEndSeleccionado))
            Return
        End If
        Dim codEnd As String = ResolverCodEndActivoParaLabel()
        lblEndSeleccionado.Text = ResolverTextoLabelEnd(codEnd)
        ' «Marcar todas 100%» se crea deshabilitado: se habilita con un END elegido en el combo.
        If btMarcarTodasPct100 IsNot Nothing Then btMarcarTodasPct100.Enabled = IdEndPct100Seleccionado() > 0
    End Sub

    ''' <summary>
    ''' From a worker thread, this runs again on the UI thread and unboxes the Invoke result. It
    ''' returns 0 for "(END)", for no selection, or for a code missing from _endPct100IdPorTexto.
    ''' </summary>
    Private Function IdEndPct100Seleccionado() As Integer
        If InvokeRequired Then Return Convert.ToInt32(Invoke(New Func(Of Integer)(AddressOf IdEndPct100Seleccionado)), CultureInfo.InvariantCulture)
        If cboEndPct100.SelectedIndex <= 0 OrElse cboEndPct100.SelectedItem Is Nothing Then Return 0
        Dim cod As String = Convert.ToString(cboEndPct100.SelectedItem, CultureInfo.InvariantCulture)
        Dim idEnd As Integer = 0
        If _endPct100IdPorTexto.TryGetValue(cod, idEnd) Then Return idEnd
        Return 0
    End Function

    ''' <summary>
    ''' 0 means no row limit; otherwise grids load at most 1000 rows.
    ''' </summary>
    Private Function LimiteFilasActivo() As Integer
        If _sinLimiteGrids Then Return 0
        Return 1000
    End Function

    Private Sub ActualizarUiLimiteGrids(dtAmbito As DataTable, dtDetalle As DataTable)
        If InvokeRequired Then
            Invoke(New Action(Of DataTable, DataTable)(AddressOf ActualizarUiLimiteGrids), dtAmbito, dtDetalle)
            Return
        End If
        ' The 1000 here matches LimiteFilasActivo; with the unlimited flag set, the button and
        ' label are cleared.
        Dim limite As Integer = 1000
        If _sinLimiteGrids OrElse limite <= 0 Then
            btCargarTodoGrids.Enabled = False
            lblLimiteGrids.Text = ""
            Return
        End If

        Dim nAmbito As Integer = If(dtAmbito IsNot Nothing, dtAmbito.Rows.Count, 0)
        Dim nDetalle As Integer = If(dtDetalle IsNot Nothing, dtDetalle.Rows.Count, 0)

        ' A count equal to the limit counts as truncated, since a capped load cannot be told apart
        ' from an exact one.
        Dim ambitoTruncado As Boolean = nAmbito >= limite
        Dim detalleTruncado As Boolean = nDetalle >= limite

        If ambitoTruncado OrElse detalleTruncado Then
            btCargarTodoGrids.Enabled = True
            Dim partes As New List(Of String)
            If ambitoTruncado Then partes.Add("ámbito " & nAmbito.ToString(CultureInfo.InvariantCulture))
            If detalleTruncado Then partes.Add("detalle " & nDetalle.ToString(CultureInfo.InvariantCulture))
            ' For example, ámbito 1000 and detalle 250 give "Mostrando máx. 1000 filas (ámbito
            ' 1000)."
            lblLimiteGrids.Text = "Mostrando máx. " & limite.ToString(CultureInfo.InvariantCulture) &
                                  " filas (" & String.Join(", ", partes) & ")."
        Else
            btCargarTodoGrids.Enabled = False
            lblLimiteGrids.Text = ""
        End If
    End Sub

    Private Sub OnCargarTodoGrids(sender As Object, e As EventArgs)
        ' The unlimited flag is set first so the next load uses no limit; the filter timer is
        ' stopped so a pending filter application does not fire a separate reload.
        _sinLimiteGrids = True
        If _timerFiltros IsNot Nothing Then _timerFiltros.Stop()
        btCargarTodoGrids.Enabled = False
        ' During an active load the request is recorded in _pendienteCargarTodo instead of
        ' starting a second reload.
        If _cargando Then
            _pendienteCargarTodo = True
            lblEstado.Text = "Carga en curso; «Cargar todo» se aplicará al terminar…"
            ActualizarBotonDetener()
            Return
        End If
        RecargarTodoAsync()
    End Sub

    Private Sub AplicarFiltrosSinResetLimite()
        ' Applies the filters at once and leaves _sinLimiteGrids as it is.
        AplicarFiltrosInmediato()
    End Sub

    Private Sub ProgramarActualizarContadoresFiltrosRapidos()
        If btFiltroRapidoA Is Nothing OrElse btFiltroRapidoNa Is Nothing Then Return
        If InvokeRequired Then
            ' BeginInvoke queues the call without blocking the worker that asked for it.
            BeginInvoke(New Action(AddressOf ProgramarActualizarContadoresFiltrosRapidos))
            Return
        End If

        Dim codSel As String = CodEndPct100SeleccionadoTexto()
        ' With no END chosen or no context, the generation is still incremented so any count task
        ' in flight drops its result, and the buttons are reset.
        If String.IsNullOrWhiteSpace(codSel) OrElse _funciones Is Nothing OrElse _asunto <= 0 Then
            System.Threading.Interlocked.Increment(_contadoresFiltrosRapidosGen)
            AplicarContadoresFiltrosRapidosEnUi(0, 0, False)
            Return
        End If

        ' Each request takes a new generation, and asunto, funciones and the filter are captured
        ' on the UI thread before the task starts. For example, picking E1 (generation 5) and then
        ' E2 (generation 6) makes the E1 task see 6 ≠ 5 and discard its counts.
        Dim myGen As Integer = System.Threading.Interlocked.Increment(_contadoresFiltrosRapidosGen)
        Dim asuntoLocal As Integer = _asunto
        Dim funcionesLocal As Funciones = _funciones
        Dim filtro As PorcentajeEndLiberacionConsultas.FiltroMarcajeEnd =
            ConstruirFiltroMarcajeDesdeUi(_filtroIsoDetalle, codSel, "", _filtroCircuitoDetalle)

        Task.Run(Sub()
                     ' Both counts run on the pool thread; the state keys select OK-without-report
                     ' and N/A-without-report joints.
                     Dim a As Integer = PorcentajeEndFiltrosRapidosConsultas.ContarUnionesEstado(funcionesLocal, asuntoLocal, filtro, codSel, "ok_sin_informe")
                     Dim na As Integer = PorcentajeEndFiltrosRapidosConsultas.ContarUnionesEstado(funcionesLocal, asuntoLocal, filtro, codSel, "n_a_sin_informe")
                     If myGen <> _contadoresFiltrosRapidosGen Then Return
                     ' Only the latest request reaches the UI, through a non-blocking BeginInvoke.
                     BeginInvoke(New Action(Sub() AplicarContadoresFiltrosRapidosEnUi(a, na, True)))
                 End Sub)
    End Sub

    ''' <summary>
    ''' With habilitar True, the counts are stored in _filtroRapidoContadores and shown as captions
    ''' such as "A (4)" and "N/A (0)". With False, a and na are ignored, the default captions return
    ''' and both buttons are disabled.
    ''' </summary>
    Private Sub AplicarContadoresFiltrosRapidosEnUi(a As Integer, na As Integer, habilitar As Boolean)
        If btFiltroRapidoA Is Nothing OrElse btFiltroRapidoNa Is Nothing Then Return

        If habilitar Then
            _filtroRapidoContadores = (a, na)
            btFiltroRapidoA.Enabled = True
            btFiltroRapidoNa.Enabled = True
            btFiltroRapidoA.Text = "A (" & a.ToString(CultureInfo.InvariantCulture) & ")"
            btFiltroRapidoNa.Text = "N/A (" & na.ToString(CultureInfo.InvariantCulture) & ")"
            Return
        End If

        btFiltroRapidoA.Text = "A lab."
        btFiltroRapidoNa.Text = "N/A prod."
        btFiltroRapidoA.Enabled = False
        btFiltroRapidoNa.Enabled = False
    End Sub

    ''' <summary>
    ''' Synchronous variant: after the UI-thread hop it runs both count queries on the UI thread and
    ''' does not touch the generation counter.
    ''' </summary>
    Private Sub ActualizarContadoresFiltrosRapidos()
        If btFiltroRapidoA Is Nothing OrElse btFiltroRapidoNa Is Nothing Then Return

        If InvokeRequired Then
            Invoke(New Action(AddressOf ActualizarContadoresFiltrosRapidos))
            Return
        End If

        Dim codSel As String = CodEndPct100SeleccionadoTexto()
        If String.IsNullOrWhiteSpace(codSel) OrElse _funciones Is Nothing OrElse _asunto <= 0 Then
            AplicarContadoresFiltrosRapidosEnUi(0, 0, False)
            Return
        End If

        ' The buttons are enabled before the queries run, so they stay usable even while the
        ' counts are computed.
        btFiltroRapidoA.Enabled = True
        btFiltroRapidoNa.Enabled = True

        ' Filtro SIN _filtroEstadoDetalle: los filtros rápidos lo sobrescriben
        ' y los contadores deben reflejar la situación real del END.
        Dim filtro As PorcentajeEndLiberacionConsultas.FiltroMarcajeEnd =
            ConstruirFiltroMarcajeDesdeUi(_filtroIsoDetalle, codSel, "", _filtroCircuitoDetalle)
        Dim a As Integer = PorcentajeEndFiltrosRapidosConsultas.ContarUnionesEstado(_funciones, _asunto, filtro, codSel, "ok_sin_informe")
        Dim na As Integer = PorcentajeEndFiltrosRapidosConsultas.ContarUnionesEstado(_funciones, _asunto, filtro, codSel, "n_a_sin_informe")
        AplicarContadoresFiltrosRapidosEnUi(a, na, True)
    End Sub

    Private Sub ConstruirUiFiltrosRapidos(pnlCentro As FlowLayoutPanel)
        ' These default captions are the same ones AplicarContadoresFiltrosRapidosEnUi restores
        ' when counts are unavailable.
        btFiltroRapidoA = New Button() With {.Text = "A lab.", .Width = 58, .Height = 24,
            .Margin = New Padding(2, 1, 4, 0)}
        btFiltroRapidoNa = New Button() With {.Text = "N/A prod.", .Width = 72, .Height = 24,
            .Margin = New Padding(2, 1, 0, 0)}
        AddHandler btFiltroRapidoA.Click, AddressOf OnFiltroRapidoA
        AddHandler btFiltroRapidoNa.Click, AddressOf OnFiltroRapidoNa
        Dim tip As New ToolTip()
        tip.SetToolTip(btFiltroRapidoA, "Uniones con OK sin informe (A): reclamar informe al laboratorio")
        tip.SetToolTip(btFiltroRapidoNa, "Uniones con N/A sin informe: pendientes de reclamar a producción")
        pnlCentro.Controls.Add(btFiltroRapidoA)
        pnlCentro.Controls.Add(btFiltroRapidoNa)
    End Sub


    ' Controles "Notas filtro" en la toolbar de notas debajo del grid
    Private Sub ConstruirUiFiltrosRapidosNotas(pnlToolbar As FlowLayoutPanel)
        ' Index 0 "—" is the initial entry; the letters are the note-filter choices.
        cboFiltroNotaTexto = New ComboBox() With {
            .DropDownStyle = ComboBoxStyle.DropDownList, .Width = 52, .Margin = New Padding(8, 4, 2, 0)}
        cboFiltroNotaTexto.Items.AddRange(New Object() {"—", "C", "W", "F", "P", "R"})
        cboFiltroNotaTexto.SelectedIndex = 0

        btFiltroNotasRapido = New Button() With {
            .Text = "Notas filtro", .Width = 84, .Height = 26, .Margin = New Padding(2, 3, 2, 0)}
        AddHandler btFiltroNotasRapido.Click, AddressOf OnFiltroNotasRapido

        pnlToolbar.Controls.Add(cboFiltroNotaTexto)
        pnlToolbar.Controls.Add(btFiltroNotasRapido)
    End Sub

    Private Function CodEndPct100SeleccionadoTexto() As String
        ' Follows the same rule as IdEndPct100Seleccionado: "(END)" or no selection gives an empty
        ' string.
        If cboEndPct100 Is Nothing OrElse cboEndPct100.SelectedIndex <= 0 OrElse cboEndPct100.SelectedItem Is Nothing Then Return ""
        Return Convert.ToString(cboEndPct100.SelectedItem, CultureInfo.InvariantCulture).Trim()
    End Function

    ' Abre el diálogo compartido para que el usuario escoja o cree una remesa.
    ' Delega en PorcentajeEndDlgRemesa.
    ' Devuelve el id seleccionado (0 si cancela).
    Private Function ElegirRemesaFiltroRapido(Optional tecnicaRx As String = Nothing) As Integer
        ' The dialog context is gathered from the current UI state; a Nothing tecnicaRx becomes
        ' "".
        Dim ctx As New PorcentajeEndDlgRemesa.ContextoRemesa() With {
            .ZonaCfg = ResolverConfigZonaTecnico(Nothing),
            .UbicacionFs = ResolverUbicacionFsFiltro(),
            .NombreTecnico = _nombreTecnicoFiltro,
            .CodEnd = CodEndPct100SeleccionadoTexto(),
            .IdEnd = IdEndPct100Seleccionado(),
            .TecnicaRx = If(tecnicaRx, "")
        }
        Dim res = PorcentajeEndDlgRemesa.Mostrar(Me, _asunto, _funciones, ctx, IdRemesaSeleccionada())
        ' Cancel or a non-positive id returns 0. Otherwise the remesa combo is reloaded and set to
        ' the returned id, which also covers a remesa just created in the dialog.
        If res.Cancelado OrElse res.IdRemesa <= 0 Then Return 0
        RefrescarComboRemesaMarcaje(res.IdRemesa)
        Return res.IdRemesa
    End Function

    ' ===== Panel de notas (inline en tlp row 3, col 0) =====
    Private Sub ConstruirUiNotas(tlp As TableLayoutPanel)
        ' Row 0 is the fixed-height toolbar. Row 1 holds the capture panel and starts at zero
        ' height; OnNuevaNota and OnCancelarNota call ActualizarAlturaPanelNotas after showing or
        ' hiding it.
        pnlNotasMarcaje = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1, .RowCount = 2,
            .Padding = New Padding(0), .Margin = New Padding(0)}
        pnlNotasMarcaje.RowStyles.Add(New RowStyle(SizeType.Absolute, AltNotasToolbar))
        pnlNotasMarcaje.RowStyles.Add(New RowStyle(SizeType.Absolute, 0))

        btVerNotas = New Button() With {.Text = "Ver notas", .Width = 76, .Height = 26, .Margin = New Padding(4, 3, 2, 0)}
        btNuevaNota = New Button() With {.Text = "+ Nueva nota", .Width = 96, .Height = 26, .Margin = New Padding(2, 3, 2, 0)}

        lblNotasBadge = New Label() With {.AutoSize = True, .Margin = New Padding(8, 8, 0, 0),
            .ForeColor = Color.DarkOrange, .Font = New Font("Tahoma", 8.25!, FontStyle.Bold), .Text = ""}
        lblNotasContexto = New Label() With {.AutoSize = True, .Margin = New Padding(8, 4, 4, 0),
            .ForeColor = Color.DarkOrange, .Font = New Font("Tahoma", 10.25!, FontStyle.Bold), .Text = ""}
        AddHandler btVerNotas.Click, AddressOf OnVerNotas
        AddHandler btNuevaNota.Click, AddressOf OnNuevaNota

        pnlNotasToolbar = New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill, .WrapContents = False,
            .FlowDirection = FlowDirection.LeftToRight,
            .Padding = New Padding(2, 2, 2, 0)}
        pnlNotasToolbar.Controls.Add(btVerNotas)
        pnlNotasToolbar.Controls.Add(btNuevaNota)
        ConstruirUiFiltrosRapidosNotas(pnlNotasToolbar)
        pnlNotasToolbar.Controls.Add(lblNotasBadge)
        pnlNotasToolbar.Controls.Add(lblNotasContexto)

        cboNotaAmbito = New ComboBox() With {
            .DropDownStyle = ComboBoxStyle.DropDownList, .Width = 108, .Margin = New Padding(0, 4, 4, 0)}
        cboNotaAmbito.Items.AddRange(New Object() {"Unión", "Remesa", "Informe", "Isométrico", "Circuito"})
        cboNotaAmbito.SelectedIndex = 0

        cboNotaPrioridad = New ComboBox() With {
            .DropDownStyle = ComboBoxStyle.DropDownList, .Width = 72, .Margin = New Padding(0, 4, 4, 0)}
        cboNotaPrioridad.Items.AddRange(New Object() {"Alta", "Media", "Baja"})
        ' Priority defaults to "Media".
        cboNotaPrioridad.SelectedIndex = 1

        chkNotaFechaLimite = New CheckBox() With {
            .Text = "Límite", .AutoSize = True, .Margin = New Padding(0, 7, 2, 0)}
        ' The deadline picker stays disabled until "Límite" is checked and defaults to one week
        ' from today.
        dtpNotaFechaLimite = New DateTimePicker() With {
            .Width = 96, .Format = DateTimePickerFormat.Short, .Enabled = False,
            .Margin = New Padding(0, 4, 4, 0), .Value = DateTime.Today.AddDays(7)}
        AddHandler chkNotaFechaLimite.CheckedChanged,
            Sub(s, ev) dtpNotaFechaLimite.Enabled = chkNotaFechaLimite.Checked

        ' The 200-character cap matches the "0/200" counter that OnNotaTextoChanged keeps current.
        txtNotaTexto = New TextBox() With {.Width = 360, .MaxLength = 200, .Margin = New Padding(0, 4, 4, 0)}
        AddHandler txtNotaTexto.TextChanged, AddressOf OnNotaTextoChanged

        lblNotaChars = New Label() With {.AutoSize = True, .Margin = New Padding(0, 8, 4, 0),
            .ForeColor = Color.Gray, .Text = "0/" & 200.ToString(CultureInfo.InvariantCulture)}

        btGuardarNota = New Button() With {.Text = "Guardar", .Width = 72, .Height = 26, .Margin = New Padding(0, 3, 2, 0)}
        btCancelarNota = New Button() With {.Text = "Cancelar", .Width = 72, .Height = 26, .Margin = New Padding(0, 3, 0, 0)}
        AddHandler btGuardarNota.Click, AddressOf OnGuardarNota
        AddHandler btCancelarNota.Click, AddressOf OnCancelarNota

        pnlNotasCaptura = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 1,
            .Visible = False, .Padding = New Padding(4, 0, 4, 2)}
        Dim flpForm As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .WrapContents = False, .FlowDirection = FlowDirection.LeftToRight}
        flpForm.Controls.Add(New Label() With {.Text = "Ámbito:", .AutoSize = True, .Margin = New Padding(0, 8, 2, 0)})
        flpForm.Controls.Add(cboNotaAmbito)
        flpForm.Controls.Add(New Label() With {.Text = "Prior.:", .AutoSize = True, .Margin = New Padding(4, 8, 2, 0)})
        flpForm.Controls.Add(cboNotaPrioridad)
        flpForm.Controls.Add(chkNotaFechaLimite)
        flpForm.Controls.Add(dtpNotaFechaLimite)
        flpForm.Controls.Add(txtNotaTexto)
        flpForm.Controls.Add(lblNotaChars)
        flpForm.Controls.Add(btGuardarNota)
        flpForm.Controls.Add(btCancelarNota)
        pnlNotasCaptura.Controls.Add(flpForm, 0, 0)

        pnlNotasMarcaje.Controls.Add(pnlNotasToolbar, 0, 0)
        pnlNotasMarcaje.Controls.Add(pnlNotasCaptura, 0, 1)
        tlp.Controls.Add(pnlNotasMarcaje, 0, 3)
        ' Notes are refreshed each time the form is activated, so changes made elsewhere show up
        ' on return.
        AddHandler Me.Activated, AddressOf OnMarcajeActivated
        ' El SelectionChanged solo refresca la UI del bloque de notas
        ' (badge/contexto) con debounce para no congelar la UI al cambiar de fila.
        AddHandler dgvDetalle.SelectionChanged, AddressOf OnDetalleSelectionChangedNotas

        ' WinForms timer ticking on the UI thread; 200 ms is the debounce window for grid
        ' selection changes.
        _timerNotasSeleccion = New Timer() With {.Interval = 200}
        AddHandler _timerNotasSeleccion.Tick, AddressOf OnTimerNotasSeleccionTick
    End Sub

    Private Sub OnDetalleSelectionChangedNotas(sender As Object, e As EventArgs)
        ' Ignored during loads and while detail-selection events are suppressed. Without a timer,
        ' the refresh runs immediately.
        If _cargando OrElse _suprimirEventosSeleccionDetalle Then Return
        If _timerNotasSeleccion Is Nothing Then
            RefrescarUiNotas()
            Return
        End If
        ' Restarting the timer means only the last change in a burst refreshes the notes; stepping
        ' through five rows 50 ms apart gives one refresh 200 ms after the last step.
        _timerNotasSeleccion.Stop()
        _timerNotasSeleccion.Start()
    End Sub

    Private Sub OnTimerNotasSeleccionTick(sender As Object, e As EventArgs)
        ' The timer is stopped first so each burst fires once; a load that began meanwhile cancels
        ' the refresh.
        _timerNotasSeleccion.Stop()
        If _cargando Then Return
        RefrescarUiNotas()
    End Sub

    Private Sub OnMarcajeActivated(sender As Object, e As EventArgs)
        RefrescarUiNotas()
    End Sub

    Private Sub OnNuevaNota(sender As Object, e As EventArgs)
        ' Edit id 0 marks a new note, and the saved pairs are cleared before the defaults are
        ' applied and the capture row is shown.
        _notaEditandoId = 0
        _paresNotaGuardados.Clear()
        _notasCapturaAbierta = True
        cboNotaAmbito.Enabled = True
        PrepararCapturaNotaPorDefecto()
        pnlNotasCaptura.Visible = True
        ActualizarAlturaPanelNotas()
        txtNotaTexto.Focus()
    End Sub

    Private Sub OnCancelarNota(sender As Object, e As EventArgs)
        ' Hides the capture row and leaves edit mode; the typed text is not cleared here.
        _notasCapturaAbierta = False
        _notaEditandoId = 0
        cboNotaAmbito.Enabled = True
        pnlNotasCaptura.Visible = False
        ActualizarAlturaPanelNotas()
    End Sub

    Private Sub OnNotaTextoChanged(sender As Object, e As EventArgs)
        ' Skipped while _suprimirNotaTextoChanged is set. Otherwise it shows the length against
        ' the cap; for example, 37 characters gives "37/200".
        If _suprimirNotaTextoChanged OrElse lblNotaChars Is Nothing Then Return
        lblNotaChars.Text = txtNotaTexto.Text.Length.ToString(CultureInfo.InvariantCulture) & "/" &
                            200.ToString(CultureInfo.InvariantCulture)
    End Sub

    Private Sub OnAnadirNotaContextual(sender As Object, e As EventArgs)
        ' Forwards to OnNuevaNota with the same sender and arguments.
        OnNuevaNota(sender, e)
    End Sub
End Class
