' Keeps this marcaje form's loading and cancellation state, decides which END column blocks the
' pivot detail grid shows, and runs the two type-ahead searchers (unit and quality technician)
' along with the quality filter controls. Long operations capture _cargaToken or _accionToken when
' they start and compare it later; any newer increment marks them as cancelled. In a searcher,
' typing filters a catalog into a list box, and choosing an item puts the text in a read-only box
' and reapplies the filters. ConstruirFiltroMarcajeDesdeUi reads every control into a
' FiltroMarcajeEnd. It also caches the area id and technician name, which the TextChanged handlers
' compare against so they skip reapplying an unchanged value.
Imports System.Threading

Partial Public Class PorcentajeEnd_Marcaje
    Inherits Form

#Region "Estado de carga"

    ''' <summary>
    ''' Puts the idle UI back after a cancel. The IsDisposed guard lets it run late, after the form
    ''' has closed, without touching disposed controls.
    ''' </summary>
    Private Sub AplicarUiTrasCancelarOperacionesMarcaje()
        If IsDisposed Then Return
        _cargando = False
        Cursor = Cursors.Default
        MostrarCargaPanel("ambito", False)
        MostrarCargaPanel("detalle", False)
        If btRecargar IsNot Nothing Then btRecargar.Enabled = True
        If btRecalcular IsNot Nothing Then btRecalcular.Enabled = True
        If btUnionMarcada IsNot Nothing Then btUnionMarcada.Enabled = True
        If btOkSinInforme IsNot Nothing Then btOkSinInforme.Enabled = True
        If btNaSinInforme IsNot Nothing Then btNaSinInforme.Enabled = True
        If btAnadirSeleccionRemesa IsNot Nothing Then btAnadirSeleccionRemesa.Enabled = True
        If btCambiarRemesaSeleccion IsNot Nothing Then btCambiarRemesaSeleccion.Enabled = True
        If btSacarDeRemesa IsNot Nothing Then btSacarDeRemesa.Enabled = True
        If btAnadirSeleccionInforme IsNot Nothing Then btAnadirSeleccionInforme.Enabled = True
        If btCambiarInformeSeleccion IsNot Nothing Then btCambiarInformeSeleccion.Enabled = True
        If btSacarDeInforme IsNot Nothing Then btSacarDeInforme.Enabled = True
        If btRegistrarInformeInterno IsNot Nothing Then btRegistrarInformeInterno.Enabled = True
        If lblEstado IsNot Nothing Then
            ' A background export writes this counter, so it is read with Volatile. A nonzero
            ' value means the Excel export has not finished yet, so the status warns that
            ' cancelling is still under way instead of reporting ready.
            If System.Threading.Volatile.Read(_excelDetalleProyectoEnCurso) <> 0 Then
                lblEstado.Text = "Cancelando exportación Excel detalle… (puede tardar un momento)."
                lblEstado.ForeColor = Color.DarkOrange
            Else
                lblEstado.Text = "Operaciones canceladas. Listo."
                lblEstado.ForeColor = Color.DarkGreen
            End If
        End If
        ' Runs last because HayOperacionesMarcajeEnCurso checks _cargando, the loading labels and
        ' the cursor, which were only reset above.
        ActualizarBotonDetener()
    End Sub

    ''' <summary>
    ''' The stop button is visible exactly while HayOperacionesMarcajeEnCurso reports work in
    ''' progress.
    ''' </summary>
    Private Sub ActualizarBotonDetener()
        If btDetener IsNot Nothing Then
            btDetener.Visible = HayOperacionesMarcajeEnCurso()
        End If
    End Sub

    ''' <summary>
    ''' Any one signal counts as running. The signals are the loading flag, the post-action reload
    ''' counter, the Excel counter, the pending load flags, and the UI itself (a visible loading
    ''' label or a wait cursor), which also catches operations that only show indicators.
    ''' </summary>
    Private Function HayOperacionesMarcajeEnCurso() As Boolean
        If _cargando Then Return True
        If Volatile.Read(_recargaTrasAccionEnCurso) > 0 Then Return True
        If Volatile.Read(_excelDetalleProyectoEnCurso) <> 0 Then Return True
        If _pendienteCargarTodo OrElse _pendienteRecargaDetalle Then Return True
        If lblCargaAmbito IsNot Nothing AndAlso lblCargaAmbito.Visible Then Return True
        If lblCargaDetalle IsNot Nothing AndAlso lblCargaDetalle.Visible Then Return True
        If Cursor Is Cursors.WaitCursor Then Return True
        Return False
    End Function

    ''' <summary>
    ''' A load is cancelled once the shared token has moved past the value it captured. For example,
    ''' a load that captured 5 sees true after a cancel or a new load bumps the token to 6.
    ''' </summary>
    Private Function OperacionCargaCancelada(tokenCarga As Integer) As Boolean
        Return tokenCarga <> Volatile.Read(_cargaToken)
    End Function

    ''' <summary>
    ''' A token of zero or less means the caller never started an action token, so it is never
    ''' treated as cancelled.
    ''' </summary>
    Private Function OperacionAccionCancelada(tokenAccion As Integer) As Boolean
        Return tokenAccion > 0 AndAlso tokenAccion <> Volatile.Read(_accionToken)
    End Function

    ''' <summary>
    ''' Interlocked.Increment returns the new value. The caller keeps it and passes it to
    ''' OperacionAccionCancelada later, so starting a new action makes every earlier action token
    ''' stale.
    ''' </summary>
    Private Function IniciarTokenAccionMarcaje() As Integer
        ActualizarBotonDetener()
        Return Interlocked.Increment(_accionToken)
    End Function


#End Region

#Region "Columnas END visibles del detalle"

    ''' <summary>
    ''' Loads the persisted set of hidden END codes that the grid and the dialog both use.
    ''' </summary>
    Private Sub CargarPreferenciasEndsDetalle()
        _detalleEndsOcultos = PorcentajeEndMarcajeDetalleEndsVisibles.CargarEndsOcultos()
    End Sub

    ''' <summary>
    ''' Prefers the END list stored as the second element of the grid's Tag array when it is present
    ''' and non-empty. Otherwise it queries the subject's ENDs and puts them in canonical order.
    ''' </summary>
    Private Function CodEndsDetalleActuales() As IList(Of String)
        Dim tag = dgvDetalle.Tag
        If TypeOf tag Is Object() Then
            Dim partes = DirectCast(tag, Object())
            If partes.Length > 1 Then
                Dim cods = TryCast(partes(1), IList(Of String))
                If cods IsNot Nothing AndAlso cods.Count > 0 Then Return cods
            End If
        End If
        Return PorcentajeEndLiberacionConsultas.OrdenarCodEndsCanonicamente(
            PorcentajeEndLiberacionConsultas.CargarCodEndsMarcajeAsunto(_asunto))
    End Function

    ''' <summary>
    ''' Builds one dialog item per non-blank code. The abbreviation comes from the cached text map
    ''' first, and otherwise is looked up by id when a positive id is known. An abbreviation A for
    ''' code C gives the label "A  (C)", and a code with no abbreviation shows only the trimmed
    ''' code.
    ''' </summary>
    Private Function ConstruirItemsDialogoEndsDetalle(codEnds As IList(Of String)) As List(Of PorcentajeEndDlgEndsVisibles.ItemEnd)
        Dim items As New List(Of PorcentajeEndDlgEndsVisibles.ItemEnd)()
        If codEnds Is Nothing Then Return items

        For Each cod In codEnds
            If String.IsNullOrWhiteSpace(cod) Then Continue For
            Dim abrev As String = Nothing
            ' The lookups use the code untrimmed, while the item stores it trimmed, so a code with
            ' surrounding spaces may miss the cache.
            If Not _endPct100AbrevPorTexto.TryGetValue(cod, abrev) OrElse String.IsNullOrWhiteSpace(abrev) Then
                Dim idEnd As Integer = 0
                If _endPct100IdPorTexto.TryGetValue(cod, idEnd) AndAlso idEnd > 0 AndAlso _funciones IsNot Nothing Then
                    abrev = PorcentajeEndMarcajeAcciones.ObtenerAbreviaturaEnd(_funciones, idEnd)
                End If
            End If
            Dim etiqueta = If(
                String.IsNullOrWhiteSpace(abrev),
                cod.Trim(),
                abrev.Trim() & "  (" & cod.Trim() & ")")
            items.Add(New PorcentajeEndDlgEndsVisibles.ItemEnd With {
                .CodEnd = cod.Trim(),
                .Etiqueta = etiqueta,
                .MostrarBloque = PorcentajeEndMarcajeDetalleEndsVisibles.BloqueEndEsVisible(cod, _detalleEndsOcultos)
            })
        Next

        Return items
    End Function

    ''' <summary>
    ''' Collects the codes for which at least one visible row has a requirement. That means either a
    ''' non-null value in the code's _id_end_requerido column or a numeric value above zero in its
    ''' _req column. The comparison ignores case, and the result is passed to the dialog alongside
    ''' the items.
    ''' </summary>
    Private Function CodEndsConRequeridoDetalleVisible(codEnds As IList(Of String)) As HashSet(Of String)
        Dim resultado As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If dgvDetalle Is Nothing OrElse codEnds Is Nothing OrElse dgvDetalle.Rows.Count = 0 Then
            Return resultado
        End If

        For Each codEnd In codEnds
            If String.IsNullOrWhiteSpace(codEnd) Then Continue For
            Dim cod = codEnd.Trim()
            Dim baseCol = PorcentajeEndLiberacionConsultas.SafeCodEndCol(cod)
            Dim reqCol = baseCol & "_req"
            Dim idReqCol = baseCol & "_id_end_requerido"
            Dim tieneColumnaReq As Boolean = dgvDetalle.Columns.Contains(reqCol)
            Dim tieneColumnaIdReq As Boolean = dgvDetalle.Columns.Contains(idReqCol)
            ' Codes whose pivot block has neither requirement column cannot qualify, so their rows
            ' are not scanned.
            If Not tieneColumnaReq AndAlso Not tieneColumnaIdReq Then Continue For

            For Each row As DataGridViewRow In dgvDetalle.Rows
                ' Skips the new-row placeholder and rows hidden by filters, so only rows the user
                ' can see count.
                If row.IsNewRow OrElse Not row.Visible Then Continue For

                If tieneColumnaIdReq Then
                    Dim valorIdReq = row.Cells(idReqCol).Value
                    If valorIdReq IsNot Nothing AndAlso Not IsDBNull(valorIdReq) Then
                        resultado.Add(cod)
                        ' One matching row is enough. Exit For leaves the row loop and moves on to
                        ' the next code.
                        Exit For
                    End If
                End If

                If tieneColumnaReq Then
                    Dim valorReq = row.Cells(reqCol).Value
                    ' IsNumeric is checked before CDbl so text values are skipped rather than
                    ' throwing. Zero or negative values do not count as required.
                    If valorReq IsNot Nothing AndAlso Not IsDBNull(valorReq) AndAlso IsNumeric(valorReq) AndAlso CDbl(valorReq) > 0 Then
                        resultado.Add(cod)
                        Exit For
                    End If
                End If
            Next
        Next

        Return resultado
    End Function

    ''' <summary>
    ''' END blocks exist only in the pivot layout. For any other table the columns button is hidden
    ''' and nothing else changes.
    ''' </summary>
    Private Sub AplicarVisibilidadEndsDetalleGrid(Optional codEnds As IList(Of String) = Nothing)
        If dgvDetalle Is Nothing Then Return
        Dim esPivot = PorcentajeEndGridEstilo.EsTablaDetallePivot(ObtenerDataTableDetalleEnlazado())
        If Not esPivot Then
            If btColumnasEndDetalle IsNot Nothing Then btColumnasEndDetalle.Visible = False
            Return
        End If
        If btColumnasEndDetalle IsNot Nothing Then btColumnasEndDetalle.Visible = True

        ' A caller that already holds the code list passes it in to avoid resolving it again from
        ' the Tag or the database.
        Dim cods As IList(Of String) = If(codEnds IsNot Nothing, codEnds, CodEndsDetalleActuales())
        ' Suspending layout makes the many column visibility changes relayout once. Finally
        ' resumes it even if applying the visibility throws.
        dgvDetalle.SuspendLayout()
        Try
            PorcentajeEndGridEstilo.AplicarVisibilidadBloquesEndDetallePivot(dgvDetalle, cods, _detalleEndsOcultos)
        Finally
            dgvDetalle.ResumeLayout(True)
        End Try
        ' Showing or hiding columns changes widths, so the filter row is realigned afterwards.
        PosicionarFilaFiltrosDetalle()
    End Sub

    Private Sub OnColumnasEndDetalle(sender As Object, e As EventArgs)
        Dim cods = CodEndsDetalleActuales()
        If cods Is Nothing OrElse cods.Count = 0 Then
            MessageBox.Show("No hay ENDs configurados en el asunto.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim items = ConstruirItemsDialogoEndsDetalle(cods)
        Dim seleccion = PorcentajeEndDlgEndsVisibles.Mostrar(Me, items, CodEndsConRequeridoDetalleVisible(cods))
        ' Nothing means the dialog was cancelled, so the saved preferences and the grid stay as
        ' they were.
        If seleccion Is Nothing Then Return

        Dim visibles = seleccion.Where(Function(x) x.MostrarBloque).Select(Function(x) x.CodEnd).ToList()
        ' The hidden set is derived from the visible selection against the same code list. Codes
        ' left unticked become hidden, and the result is saved and then applied.
        _detalleEndsOcultos = PorcentajeEndMarcajeDetalleEndsVisibles.ConstruirOcultosDesdeVisibles(cods, visibles)
        PorcentajeEndMarcajeDetalleEndsVisibles.GuardarEndsOcultos(_detalleEndsOcultos)
        AplicarVisibilidadEndsDetalleGrid(cods)
    End Sub

#End Region

#Region "Buscadores y filtros de calidad"

    ''' <summary>
    ''' Clearing both group boxes first keeps repeated calls from stacking duplicate search panels.
    ''' The two catalogs loaded here are the lists FiltrarListadoBuscadorMarcaje searches.
    ''' </summary>
    Private Sub CargarBuscadoresCalidad()
        gbSeleccionarUnidad.Controls.Clear()
        gbSeleccionarTecnico.Controls.Clear()
        _catalogoUnidades = _funciones.consulta_lista_string(_funciones.texto_consulta_unidad(_asunto, 0))
        _catalogoTecnicos = _funciones.consulta_lista_string(_funciones.texto_consulta_tecnico_calidad(_asunto, 0))

        Dim tlpUnidad = CrearTlpBuscadorMarcaje("tb_unidad", _catalogoUnidades, tbUnidad, lbxUnidad,
            AddressOf OnBuscadorUnidadTextChanged, AddressOf OnBuscadorUnidadClick, AddressOf OnBuscadorUnidadKeyUp, AddressOf OnBuscadorUnidadSeleccion)
        gbSeleccionarUnidad.Controls.Add(tlpUnidad)
        Dim tlpTecnico = CrearTlpBuscadorMarcaje("tb_tecnico_calidad", _catalogoTecnicos, tbTecnico, lbxTecnico,
            AddressOf OnBuscadorTecnicoTextChanged, AddressOf OnBuscadorTecnicoClick, AddressOf OnBuscadorTecnicoKeyUp, AddressOf OnBuscadorTecnicoSeleccion)
        gbSeleccionarTecnico.Controls.Add(tlpTecnico)
    End Sub

    ''' <summary>
    ''' Builds a two-row panel with the text box in a fixed 30-pixel row and the suggestion list
    ''' filling the rest. tb and lbx are ByRef so the form's own fields receive the created controls
    ''' that the handlers later use.
    ''' </summary>
    Private Function CrearTlpBuscadorMarcaje(nombreTb As String, catalogo As List(Of String),
                                                 ByRef tb As TextBox, ByRef lbx As ListBox,
                                                 handlerTextChanged As EventHandler, handlerTbClick As EventHandler,
                                                 handlerLbxKeyUp As KeyEventHandler, handlerLbxSeleccion As EventHandler) As TableLayoutPanel
        Dim tlp As New TableLayoutPanel With {
            .Name = "tlp_buscador_" & nombreTb,
            .ColumnCount = 1,
            .RowCount = 2,
            .Dock = DockStyle.Fill,
            .AutoSize = False
        }
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
        tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        tb = CType(_funciones.crear_cuadro_herramienta(2, nombreTb, "", "", 1), TextBox)
        tb.Dock = DockStyle.Fill
        AddHandler tb.TextChanged, handlerTextChanged
        AddHandler tb.Click, handlerTbClick
        ' Every searcher text box shares one KeyDown handler, which works out from the sender
        ' which searcher pressed Enter.
        AddHandler tb.KeyDown, AddressOf OnBuscadorMarcajeTbKeyDown

        lbx = CType(_funciones.crear_cuadro_herramienta(9, "lbx_" & nombreTb, "", "", 1), ListBox)
        ' The list starts hidden and only appears once a typed phrase has matches.
        lbx.Visible = False
        lbx.Dock = DockStyle.Fill
        AddHandler lbx.KeyDown, handlerLbxKeyUp
        ' A single click and a double click both confirm the highlighted item.
        AddHandler lbx.Click, handlerLbxSeleccion
        AddHandler lbx.DoubleClick, handlerLbxSeleccion

        tlp.Controls.Add(tb, 0, 0)
        tlp.Controls.Add(lbx, 0, 1)
        Return tlp
    End Function

    Private Sub OnBuscadorUnidadClick(sender As Object, e As EventArgs)
        PrepararTextBoxBuscadorParaEdicion(tbUnidad)
    End Sub

    Private Sub OnBuscadorTecnicoClick(sender As Object, e As EventArgs)
        PrepararTextBoxBuscadorParaEdicion(tbTecnico)
    End Sub

    ''' <summary>
    ''' Reopens a confirmed, read-only value for editing and selects all of it, so the next
    ''' keystroke replaces it.
    ''' </summary>
    Private Shared Sub PrepararTextBoxBuscadorParaEdicion(tb As TextBox)
        If tb Is Nothing Then Return
        tb.ReadOnly = False
        If String.IsNullOrEmpty(tb.Text) Then Return
        tb.SelectionStart = 0
        tb.SelectionLength = tb.Text.Length
    End Sub

    Private Sub FiltrarListadoBuscadorMarcaje(tb As TextBox, lbx As ListBox, catalogo As List(Of String))
        ' A read-only box holds a confirmed value, so no suggestions are computed for it.
        If tb Is Nothing OrElse lbx Is Nothing OrElse catalogo Is Nothing OrElse tb.ReadOnly Then Return
        Dim frase = tb.Text.Trim()
        lbx.Items.Clear()
        ' Phrases of zero or one character after trimming hide the list instead of matching almost
        ' everything.
        If frase.Length <= 1 Then
            lbx.Visible = False
            Return
        End If
        ' Each space-separated word must appear somewhere in an item, ignoring case. For example,
        ' "ab 12" keeps items that contain both "ab" and "12", in any order.
        Dim partes = frase.ToLowerInvariant().Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim coincidencias = catalogo.ToArray()
        For Each parte In partes
            ' Copies the loop variable so each lambda filters by its own word.
            Dim p = parte
            coincidencias = coincidencias.Where(Function(item) item.ToLowerInvariant().Contains(p)).ToArray()
        Next
        If coincidencias.Length = 0 Then
            lbx.Visible = False
            Return
        End If
        lbx.Items.AddRange(coincidencias)
        lbx.Visible = True
        lbx.BringToFront()
        ' The height allows one spare row and is capped at 180 pixels. With a 15-pixel item
        ' height, 3 matches give 60, and 20 matches would give 315 but are capped at 180.
        lbx.Height = Math.Min(lbx.ItemHeight * (lbx.Items.Count + 1), 180)
        ' Preselects the first match so Enter confirms it without touching the list.
        If lbx.SelectedIndex < 0 Then lbx.SelectedIndex = 0
    End Sub

    Private Sub OnBuscadorMarcajeTbKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode <> Keys.Enter Then Return
        ' SuppressKeyPress stops the Enter key from also reaching the text box.
        e.SuppressKeyPress = True
        If tbUnidad IsNot Nothing AndAlso sender Is tbUnidad Then
            OnBuscadorUnidadSeleccion(sender, EventArgs.Empty)
        ElseIf tbTecnico IsNot Nothing AndAlso sender Is tbTecnico Then
            OnBuscadorTecnicoSeleccion(sender, EventArgs.Empty)
        End If
    End Sub

    Private Sub OnBuscadorUnidadKeyUp(sender As Object, e As KeyEventArgs)
        If e.KeyCode <> Keys.Enter Then Return
        e.SuppressKeyPress = True
        OnBuscadorUnidadSeleccion(sender, EventArgs.Empty)
    End Sub

    Private Sub OnBuscadorTecnicoKeyUp(sender As Object, e As KeyEventArgs)
        If e.KeyCode <> Keys.Enter Then Return
        e.SuppressKeyPress = True
        OnBuscadorTecnicoSeleccion(sender, EventArgs.Empty)
    End Sub

    Private Sub OnBuscadorUnidadSeleccion(sender As Object, e As EventArgs)
        If lbxUnidad Is Nothing OrElse tbUnidad Is Nothing Then Return
        ' The sender may be the list box (click or key) or the text box (Enter). In the text box
        ' case the searcher's own list is used.
        Dim lbx = If(TypeOf sender Is ListBox, DirectCast(sender, ListBox), lbxUnidad)
        ' With no selection but some items, the first item is taken, matching what Enter picks in
        ' the text box.
        If lbx.SelectedIndex < 0 AndAlso lbx.Items.Count > 0 Then lbx.SelectedIndex = 0
        If lbx.SelectedIndex < 0 OrElse lbx.SelectedIndex >= lbx.Items.Count Then Return
        Dim textoFrase = Convert.ToString(lbx.Items(lbx.SelectedIndex), Globalization.CultureInfo.InvariantCulture)
        If String.IsNullOrWhiteSpace(textoFrase) Then Return
        ConfirmarItemBuscadorLista(lbxUnidad, tbUnidad, textoFrase, AddressOf OnBuscadorUnidadTextChanged)
        _filtroEndDetalle = ""
        ' A new unit invalidates any END detail filter, so it is cleared before the filters are
        ' applied immediately.
        AplicarFiltrosInmediato()
    End Sub

    Private Sub OnBuscadorTecnicoSeleccion(sender As Object, e As EventArgs)
        If lbxTecnico Is Nothing OrElse tbTecnico Is Nothing Then Return
        Dim lbx = If(TypeOf sender Is ListBox, DirectCast(sender, ListBox), lbxTecnico)
        If lbx.SelectedIndex < 0 AndAlso lbx.Items.Count > 0 Then lbx.SelectedIndex = 0
        If lbx.SelectedIndex < 0 OrElse lbx.SelectedIndex >= lbx.Items.Count Then Return
        Dim textoFrase = Convert.ToString(lbx.Items(lbx.SelectedIndex), Globalization.CultureInfo.InvariantCulture)
        If String.IsNullOrWhiteSpace(textoFrase) Then Return
        ' Mirrors the unit path: confirm the text, clear the END filter and apply the filters at
        ' once.
        ConfirmarItemBuscadorLista(lbxTecnico, tbTecnico, textoFrase, AddressOf OnBuscadorTecnicoTextChanged)
        _filtroEndDetalle = ""
        AplicarFiltrosInmediato()
    End Sub

    Private Sub ConfirmarItemBuscadorLista(lbx As ListBox, tb As TextBox, texto As String, handlerTextChanged As EventHandler)
        If tb Is Nothing OrElse String.IsNullOrWhiteSpace(texto) Then Return
        Dim valor = texto.Trim()
        ' The handler is detached while the text is set, so the programmatic change does not
        ' re-filter the list or trigger another apply.
        If handlerTextChanged IsNot Nothing Then RemoveHandler tb.TextChanged, handlerTextChanged
        tb.ReadOnly = True
        ' A read-only TextBox normally turns grey. White keeps the confirmed value looking like a
        ' normal field.
        tb.BackColor = Color.White
        tb.Text = valor
        If handlerTextChanged IsNot Nothing Then AddHandler tb.TextChanged, handlerTextChanged
        If lbx IsNot Nothing Then
            lbx.Items.Clear()
            lbx.Visible = False
        End If
    End Sub

    Private Sub OnBuscadorUnidadTextChanged(sender As Object, e As EventArgs)
        If _suprimirCambioTextoUnidad Then Return
        ' Changes to a confirmed read-only value are ignored, and so are changes made while the
        ' suppression flag is set.
        If tbUnidad Is Nothing OrElse tbUnidad.ReadOnly Then Return
        FiltrarListadoBuscadorMarcaje(tbUnidad, lbxUnidad, _catalogoUnidades)
        ' Applies only once the text looks complete and its parsed id is positive and different
        ' from the last applied area id, which ConstruirFiltroMarcajeDesdeUi stores. This avoids
        ' reloading while the user is still typing.
        If EsTextoBuscadorCompleto(tbUnidad.Text) Then
            Dim idAr As Integer = 0
            Integer.TryParse(_funciones.id_dato(tbUnidad.Text), idAr)
            If idAr > 0 AndAlso idAr <> _idAreaFiltro Then
                _filtroEndDetalle = ""
                AplicarFiltrosInmediato()
            End If
        End If
    End Sub

    Private Sub OnBuscadorTecnicoTextChanged(sender As Object, e As EventArgs)
        If _suprimirCambioTextoTecnico Then Return
        If tbTecnico Is Nothing OrElse tbTecnico.ReadOnly Then Return
        FiltrarListadoBuscadorMarcaje(tbTecnico, lbxTecnico, _catalogoTecnicos)
        If EsTextoBuscadorCompleto(tbTecnico.Text) Then
            Dim nombre As String = ResolverNombreTecnicoFiltroDesdeBuscador(tbTecnico.Text)
            ' The resolved name is compared ordinally with the name last applied, so only a real
            ' change in technician reapplies the filters.
            If Not String.IsNullOrWhiteSpace(nombre) AndAlso Not String.Equals(nombre, _nombreTecnicoFiltro, StringComparison.Ordinal) Then
                _filtroEndDetalle = ""
                AplicarFiltrosInmediato()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Treats text as complete when it contains both parentheses anywhere in it. "(7) X" counts,
    ''' while "X (" does not.
    ''' </summary>
    Private Shared Function EsTextoBuscadorCompleto(texto As String) As Boolean
        Dim t = (If(texto, "")).Trim()
        Return t.Contains("(") AndAlso t.Contains(")")
    End Function

    Private Function ConstruirFiltroMarcajeDesdeUi(Optional codIso As String = "",
                                                   Optional codEnd As String = "",
                                                   Optional batch As String = "",
                                                   Optional codCircuito As String = "") _
        As PorcentajeEndLiberacionConsultas.FiltroMarcajeEnd

        ' The id stays 0 when the unit box is empty or id_dato yields text that does not parse,
        ' and 0 means no unit filter.
        Dim idArea = 0
        If tbUnidad IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(tbUnidad.Text) Then
            Integer.TryParse(_funciones.id_dato(tbUnidad.Text), idArea)
        End If
        ' Caching the applied area id and technician name lets the TextChanged handlers detect
        ' real changes.
        _idAreaFiltro = idArea

        Dim nombreTec = ""
        If tbTecnico IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(tbTecnico.Text) Then
            nombreTec = ResolverNombreTecnicoFiltroDesdeBuscador(tbTecnico.Text)
        End If
        _nombreTecnicoFiltro = nombreTec

        ' "C" stands for the campo radio, "T" for taller, and an empty value for the remaining
        ' option, which LimpiarControlesFiltroCalidad restores through rbCampoTodo.
        Dim campoTaller = ""
        If rbCampo IsNot Nothing AndAlso rbCampo.Checked Then
            campoTaller = "C"
        ElseIf rbTaller IsNot Nothing AndAlso rbTaller.Checked Then
            campoTaller = "T"
        End If

        Return New PorcentajeEndLiberacionConsultas.FiltroMarcajeEnd With {
            .IdAsunto = _asunto,
            .IdContratoUnidad = idArea,
            .NombreTecnico = nombreTec,
            .CampoTaller = campoTaller,
            .VerCircuitos = (chkVerCircuitos IsNot Nothing AndAlso chkVerCircuitos.Checked),
            .VerIsometricos = (chkVerIsometricos IsNot Nothing AndAlso chkVerIsometricos.Checked),
            .FiltroConjunto = (chkFiltroConjunto Is Nothing OrElse chkFiltroConjunto.Checked),
            .CodIsometrico = If(codIso, ""),
            .CodCircuito = If(codCircuito, ""),
            .CodEnd = If(codEnd, ""),
            .BatchNo = If(batch, ""),
            .BatchIgnorarFiltrosGenerales = Not String.IsNullOrWhiteSpace(batch),
            .SoloConProduccion = (chkSoloConProduccion IsNot Nothing AndAlso chkSoloConProduccion.Checked),
            .FiltrarFechaProduccion = (chkFiltrarFechaProduccion IsNot Nothing AndAlso chkFiltrarFechaProduccion.Checked),
            .FechaProduccion = If(dtpFechaProduccion IsNot Nothing, dtpFechaProduccion.Value.Date, Date.Today),
            .IdEndRemesaFiltro = _idRemesaFiltroDetalle,
            .IdEndInformeFiltro = _idInformeFiltroDetalle,
            .IdAlcanceFiltro = _idAlcanceFiltroDetalle,
            .RemesaInformeIgnorarFiltrosGenerales = (chkRemesaInformeIgnorarFiltros IsNot Nothing AndAlso chkRemesaInformeIgnorarFiltros.Checked),
            .SinLimiteFilas = _sinLimiteGrids
        }
    End Function

    ''' <summary>
    ''' Returns the text after the first closing parenthesis. "(7) ABC" gives "ABC", while text with
    ''' no ")" or ending in ")" is returned whole after trimming.
    ''' </summary>
    Private Shared Function TextoCodigoBuscador(texto As String) As String
        Dim t = (If(texto, "")).Trim()
        Dim idxPar = t.IndexOf(")"c)
        If idxPar >= 0 AndAlso idxPar < t.Length - 1 Then
            Return t.Substring(idxPar + 1).Trim()
        End If
        Return t
    End Function

    ''' <summary>
    ''' Tries a positive id from id_dato and the short name stored for it. If that fails, it falls
    ''' back to the text after the parenthesis, so a name is still returned when the lookup finds
    ''' nothing.
    ''' </summary>
    Private Function ResolverNombreTecnicoFiltroDesdeBuscador(texto As String) As String
        Dim t = (If(texto, "")).Trim()
        If t.Length = 0 Then Return ""
        Dim id As Integer = 0
        Integer.TryParse(_funciones.id_dato(t), id)
        If id > 0 Then
            Dim nombre = PorcentajeEndAsuntoConsultas.ResolverNombreTecnicoCorto(id)
            If nombre.Length > 0 Then Return nombre
        End If
        Return TextoCodigoBuscador(t)
    End Function

    Private Sub OnFiltroCalidadChanged(sender As Object, e As EventArgs)
        ' Ignored while loading, so controls set programmatically during a load do not trigger
        ' filtering.
        If _cargando Then Return
        LimpiarFiltrosExclusivosDetalle()
        _filtroEndDetalle = ""
        ' Uses AplicarFiltros rather than the immediate variant that the searchers and circuit
        ' toggles call.
        AplicarFiltros()
    End Sub

    Private Sub OnSoloConProduccionChanged(sender As Object, e As EventArgs)
        If _cargando Then Return
        ' Toggling production-only keeps the END detail filter and the exclusive detail filters,
        ' unlike OnFiltroCalidadChanged.
        AplicarFiltros()
    End Sub

    Private Sub OnLimpiarFiltrosCalidad(sender As Object, e As EventArgs)
        LimpiarControlesFiltroCalidad()
        LimpiarBusquedaIsometrico()
        _filtroEndDetalle = ""
        ' Resetting the cached id and name means the next valid value typed in a searcher counts
        ' as a change and triggers filtering.
        _idAreaFiltro = 0
        _nombreTecnicoFiltro = ""
        _cargaDetalleExplicita = False
        If cboEndPct100 IsNot Nothing AndAlso cboEndPct100.Items.Count > 0 Then
            ' The suppression flag keeps the combo's own handler from reacting to the reset.
            ' Finally clears the flag even if setting the index throws.
            _suprimirEventoEndPct100 = True
            Try
                cboEndPct100.SelectedIndex = 0
            Finally
                _suprimirEventoEndPct100 = False
            End Try
        End If
        ActualizarLabelEndSeleccionado()
        AplicarFiltrosInmediato()
    End Sub

    Private Sub LimpiarControlesFiltroCalidad()
        If tbUnidad IsNot Nothing Then
            ' TextChanged is detached around Clear so emptying the box does not run the filter or
            ' the apply logic.
            RemoveHandler tbUnidad.TextChanged, AddressOf OnBuscadorUnidadTextChanged
            ' ReadOnly is cleared first so a previously confirmed value becomes editable again.
            tbUnidad.ReadOnly = False
            tbUnidad.Clear()
            AddHandler tbUnidad.TextChanged, AddressOf OnBuscadorUnidadTextChanged
        End If
        If lbxUnidad IsNot Nothing Then
            lbxUnidad.Items.Clear()
            lbxUnidad.Visible = False
        End If
        If tbTecnico IsNot Nothing Then
            RemoveHandler tbTecnico.TextChanged, AddressOf OnBuscadorTecnicoTextChanged
            tbTecnico.ReadOnly = False
            tbTecnico.Clear()
            AddHandler tbTecnico.TextChanged, AddressOf OnBuscadorTecnicoTextChanged
        End If
        If lbxTecnico IsNot Nothing Then
            lbxTecnico.Items.Clear()
            lbxTecnico.Visible = False
        End If
        If rbCampoTodo IsNot Nothing Then rbCampoTodo.Checked = True
        If chkVerCircuitos IsNot Nothing Then chkVerCircuitos.Checked = False
        If chkVerIsometricos IsNot Nothing Then chkVerIsometricos.Checked = False
        If chkFiltroConjunto IsNot Nothing Then chkFiltroConjunto.Checked = True
        If chkSoloConProduccion IsNot Nothing Then chkSoloConProduccion.Checked = False
        ' Resets the production date last, in its own routine, because it also guards its checkbox
        ' handler.
        LimpiarFechaProduccion()
    End Sub

    Private Sub LimpiarFechaProduccion()
        If dtpFechaProduccion IsNot Nothing Then
            dtpFechaProduccion.Value = Date.Today
            If chkFiltrarFechaProduccion IsNot Nothing Then
                ' Detaching the handler keeps the uncheck from triggering a detail reapply in the
                ' middle of a reset. The date only resets when the picker exists.
                RemoveHandler chkFiltrarFechaProduccion.CheckedChanged, AddressOf OnFiltroDetalleChanged
                chkFiltrarFechaProduccion.Checked = False
                AddHandler chkFiltrarFechaProduccion.CheckedChanged, AddressOf OnFiltroDetalleChanged
            End If
        End If
    End Sub

    Private Sub OnVerCircuitosChanged(sender As Object, e As EventArgs)
        If _cargando Then Return
        ' Circuits and isometrics exclude each other. Checking one unchecks the other with the
        ' other's handler detached, so the filters are applied only once, by this handler.
        If chkVerCircuitos IsNot Nothing AndAlso chkVerCircuitos.Checked AndAlso chkVerIsometricos IsNot Nothing Then
            RemoveHandler chkVerIsometricos.CheckedChanged, AddressOf OnVerIsometricosChanged
            chkVerIsometricos.Checked = False
            AddHandler chkVerIsometricos.CheckedChanged, AddressOf OnVerIsometricosChanged
        End If
        _filtroEndDetalle = ""
        AplicarFiltrosInmediato()
    End Sub

    Private Sub OnVerIsometricosChanged(sender As Object, e As EventArgs)
        If _cargando Then Return
        ' The mirror of OnVerCircuitosChanged, so the two views cannot both be checked.
        If chkVerIsometricos IsNot Nothing AndAlso chkVerIsometricos.Checked AndAlso chkVerCircuitos IsNot Nothing Then
            RemoveHandler chkVerCircuitos.CheckedChanged, AddressOf OnVerCircuitosChanged
            chkVerCircuitos.Checked = False
            AddHandler chkVerCircuitos.CheckedChanged, AddressOf OnVerCircuitosChanged
        End If
        _filtroEndDetalle = ""
        AplicarFiltrosInmediato()
    End Sub

    Private Sub CargarComboRemesa(Optional idSeleccionar As Integer = 0)
        ' Lists the subject's open remesas, plus closed ones when VerRemesasCerradas says so, and
        ' passes idSeleccionar on to the combo filler. The default value is 0.
        PoblarComboRemesa(PorcentajeEndMarcajeAcciones.CargarRemesasAbiertas(_asunto, VerRemesasCerradas()), idSeleccionar)
    End Sub

#End Region

End Class
