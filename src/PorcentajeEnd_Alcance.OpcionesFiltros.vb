Partial Public Class PorcentajeEnd_Alcance
    Inherits System.Windows.Forms.Form

    ' Filtros buscables (Circuito e Isométrico).

    ' Facetas: filas de dimensiones por unión y, por cada unión, sus END candidatos,
    ' pendientes y requeridos. El flag de reentrancia evita que el auto-marcado dispare un
    ' recálculo en cascada; _facetasPendiente agrupa las peticiones en un solo recálculo.

    ' Lista de columnas de END.

    ' Grupo "Opciones": Ver cubiertas, END sin Rx, Solo tratamiento térmico y Generar
    ' seleccionado, apilados en vertical.
    Private Function ConstruirGroupBoxOpciones() As Control
        chkVerCubiertas = New CheckBox With {
            .Text = "Ver cubiertas/en alcance",
            .AutoSize = True,
            .Checked = False,
            .Margin = New Padding(2, 0, 2, 0),
            .Font = New Font("Tahoma", 7.5F)
        }
        _toolTip.SetToolTip(chkVerCubiertas, "Incluye uniones con requerido pendiente que no son candidatas: agregadas de batch sin cupo o ya en otro alcance (marca ✓ gris).")
        ' Checking this box switches FacetasEndsVigentes from candidate to pending ENDs, so the
        ' facets are recalculated.
        AddHandler chkVerCubiertas.CheckedChanged, AddressOf OnFiltroModoEndChanged

        chkEndSinRx = New CheckBox With {
            .Text = "END SIN Rx",
            .AutoSize = True,
            .Checked = False,
            .Margin = New Padding(2, 0, 2, 0),
            .Font = New Font("Tahoma", 7.5F)
        }
        _toolTip.SetToolTip(chkEndSinRx, "Excluye del resultado las uniones que llevan algún END del grupo Rx (Rx / RxATT / RxDTT), aunque tengan otros END.")

        ' Casilla del grupo Opciones: deja solo las uniones que exigen tratamiento térmico
        ' en su especificación.
        chkSoloTt = New CheckBox With {
            .Text = "Solo tratamiento térmico",
            .AutoSize = True,
            .Checked = False,
            .Margin = New Padding(2, 0, 2, 0),
            .Font = New Font("Tahoma", 7.5F)
        }
        _toolTip.SetToolTip(chkSoloTt, "Deja solo las uniones cuya especificación exige tratamiento térmico. Se combina con el resto de filtros, así que sirve para ver qué END faltan en todo lo que lleva TT.")

        chkGenerarSeleccion = New CheckBox With {
            .Text = "Generar Seleccionado",
            .AutoSize = True,
            .Checked = False,
            .Margin = New Padding(2, 0, 2, 0),
            .Font = New Font("Tahoma", 7.5F)
        }
        _toolTip.SetToolTip(chkGenerarSeleccion,
            "Generar incluye solo lo seleccionado en el grid (uniones/END marcados con ✓) en vez de todo el resultado consultado.")

        Dim gb As New GroupBox With {
            .Text = "Opciones",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(4, 0, 4, 2),
            .Margin = New Padding(1, 0, 1, 0),
            .Font = New Font("Tahoma", 8.0F)
        }
        Dim flow As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .AutoScroll = True,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }
        flow.Controls.Add(chkVerCubiertas)
        flow.Controls.Add(chkEndSinRx)
        flow.Controls.Add(chkSoloTt)
        flow.Controls.Add(chkGenerarSeleccion)
        gb.Controls.Add(flow)
        Return gb
    End Function

    ' ComboBox (DropDownList, una sola selección) para filtros de categorías mutuamente
    ' excluyentes en vez de checklist Todas/Ninguna. Arranca en la primera opción.
    Private Shared Function CrearComboClaseFiltro(opciones As String()) As ComboBox
        Dim cbo As New ComboBox With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Dock = DockStyle.Fill,
            .Font = New Font("Tahoma", 7.5F),
            .IntegralHeight = False,
            .Margin = New Padding(0, 0, 3, 0)
        }
        For Each op In opciones
            cbo.Items.Add(op)
        Next
        ' An empty array makes this throw ArgumentOutOfRangeException, and Nothing fails in the
        ' For Each. Callers must pass at least one option.
        cbo.SelectedIndex = 0
        Return cbo
    End Function

    ' Filtro buscable: caja de búsqueda sobre la lista marcable, envuelta con la cabecera
    ' Todas | Ninguna. Devuelve el GroupBox y deja el modelo del filtro en 'filtro'.
    ' queBusca = término para el placeholder de la búsqueda ("Buscar <queBusca>…").
    Private Function ConstruirFiltroBuscable(titulo As String, queBusca As String,
            clb As CheckedListBox, ByRef filtro As PorcentajeEndAlcanceFiltroBuscable,
            tooltip As String) As GroupBox
        Dim buscador = CrearBuscadorFiltro()
        ' Scroll horizontal para ver entero el texto de ítems largos (p. ej. rutas de
        ' isométricos).
        clb.HorizontalScrollbar = True
        ' The placeholder is built from queBusca, e.g. "Buscar isométrico…".
        Dim nuevoFiltro As New PorcentajeEndAlcanceFiltroBuscable(buscador, clb, "Buscar " & queBusca & "…")
        ' The filter model is created before the box because the box's buttons need its
        ' MarcarVisibles delegate. FijarCaja then runs once the box exists.
        Dim gbCaja = EnvolverControlFiltro(titulo, clb, buscador, aMitad:=False, alMarcar:=AddressOf nuevoFiltro.MarcarVisibles)
        nuevoFiltro.FijarCaja(gbCaja, titulo)
        AddHandler nuevoFiltro.Cambiado, AddressOf OnFiltroBuscableChanged
        _toolTip.SetToolTip(clb, tooltip)
        _toolTip.SetToolTip(buscador,
            "Acorta la lista mientras escribe. Lo marcado que quede fuera de la búsqueda sigue filtrando; el título indica cuántos hay marcados.")
        filtro = nuevoFiltro
        Return gbCaja
    End Function

    ' Caja de búsqueda compacta para la cabecera de un filtro buscable.
    Private Shared Function CrearBuscadorFiltro() As TextBox
        Return New TextBox With {
            .Dock = DockStyle.Fill,
            .Font = New Font("Tahoma", 7.5F),
            .Margin = New Padding(0, 1, 3, 1)
        }
    End Function

    ' CheckedListBox de filtro (toggle por clic sobre el texto).
    Private Shared Function CrearClbFiltro() As CheckedListBox
        Return New CheckedListBox With {
            .Dock = DockStyle.Fill,
            .CheckOnClick = True,
            .IntegralHeight = False,
            .Font = New Font("Tahoma", 8.0F),
            .BorderStyle = BorderStyle.FixedSingle
        }
    End Function

    ' Envuelve una lista de filtro en un GroupBox con cabecera: el control opcional de la
    ' cabecera (p. ej. el buscador) a la izquierda y los botones Todas | Ninguna a la
    ' derecha. aMitad marca la caja con TagFiltroMitad.
    Private Shared Function EnvolverControlFiltro(titulo As String, clb As CheckedListBox,
            Optional ctrlCabecera As Control = Nothing, Optional aMitad As Boolean = False,
            Optional alMarcar As Action(Of Boolean) = Nothing) As GroupBox
        Dim gb As New GroupBox With {
            .Text = titulo,
            .Dock = DockStyle.Fill,
            .Padding = New Padding(4, 2, 4, 4),
            .Margin = New Padding(1, 0, 1, 0),
            .Font = New Font("Tahoma", 8.0F)
        }
        ' Only half-width boxes carry the tag. All others have Tag = Nothing.
        gb.Tag = If(aMitad, TagFiltroMitad, Nothing)
        Dim tabla As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }
        ' The fixed 23-px header row fits the 21-px buttons, and the list takes the remaining
        ' height.
        tabla.RowStyles.Add(New RowStyle(SizeType.Absolute, 23.0F))
        tabla.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        Dim cabecera As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .RowCount = 1,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }
        Dim botones = CrearBotonesTodasNinguna(clb, alMarcar)
        If ctrlCabecera IsNot Nothing Then
            cabecera.ColumnCount = 2
            cabecera.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
            ' The 86-px column holds the buttons: 42 + 2 margin + 36 = 80 px.
            cabecera.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 86.0F))
            cabecera.Controls.Add(ctrlCabecera, 0, 0)
            cabecera.Controls.Add(botones, 1, 0)
        Else
            cabecera.ColumnCount = 1
            cabecera.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
            cabecera.Controls.Add(botones, 0, 0)
        End If
        tabla.Controls.Add(cabecera, 0, 0)
        tabla.Controls.Add(clb, 0, 1)
        gb.Controls.Add(tabla)
        Return gb
    End Function

    ' Botones Todas | Ninguna. Sin alMarcar, marcan/desmarcan toda la lista.
    Private Shared Function CrearBotonesTodasNinguna(clb As CheckedListBox, Optional alMarcar As Action(Of Boolean) = Nothing) As Control
        Dim flow As New FlowLayoutPanel With {
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Anchor = AnchorStyles.None,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }
        Dim btnTodas As New Button With {
            .Text = "Todas",
            .Width = 42,
            .Height = 21,
            .Margin = New Padding(0, 0, 2, 0),
            .Font = New Font("Tahoma", 7.5F)
        }
        Dim btnNinguna As New Button With {
            .Text = "Ning.",
            .Width = 36,
            .Height = 21,
            .Margin = New Padding(0),
            .Font = New Font("Tahoma", 7.5F)
        }
        ' With alMarcar, both buttons go through that action instead of checking every item
        ' directly. For searchable filters, that action is the filter's MarcarVisibles.
        Dim marcarLista As Action(Of Boolean) = If(alMarcar, New Action(Of Boolean)(Sub(valor) MarcarTodosClbFiltro(clb, valor)))
        AddHandler btnTodas.Click, Sub(sender, e) marcarLista(True)
        AddHandler btnNinguna.Click, Sub(sender, e) marcarLista(False)
        flow.Controls.Add(btnTodas)
        flow.Controls.Add(btnNinguna)
        Return flow
    End Function

    Private Shared Sub MarcarTodosClbFiltro(clb As CheckedListBox, marcar As Boolean)
        ' A Nothing list is ignored, so OnLimpiarFiltros can pass lists that were never built.
        If clb Is Nothing Then Return
        ' SetItemChecked raises ItemCheck for every item. Where the facet handler is attached,
        ' each of those calls ends in the same single deferred recalculation.
        For i = 0 To clb.Items.Count - 1
            clb.SetItemChecked(i, marcar)
        Next
    End Sub

    ' Limpiar filtros: desmarca todas las listas y devuelve el resto de controles de
    ' filtro a su estado por defecto.
    Private Sub OnLimpiarFiltros(sender As Object, e As EventArgs)
        ' Filtros de tipo checklist (Todas | Ninguna): grupos clb planos.
        Dim clbsLimpiar As CheckedListBox() = {
            clbArea, clbNotas, clbMaterial, clbDiametro, clbSchedule, clbEspecificacion, clbTipoUnion
        }
        For Each clbFiltro In clbsLimpiar
            MarcarTodosClbFiltro(clbFiltro, False)
        Next

        ' Filtros buscables (Isométrico y Circuito): a su estado inicial.
        If _filtroCircuito IsNot Nothing Then _filtroCircuito.Restablecer()
        If _filtroIsometrico IsNot Nothing Then _filtroIsometrico.Restablecer()

        ' Clase de diámetro (uno solo): primera opción.
        If cboDiametroClase IsNot Nothing AndAlso cboDiametroClase.Items.Count > 0 Then cboDiametroClase.SelectedIndex = 0
        ' Especificación TT (uno solo): primera opción.
        If cboEspecTt IsNot Nothing AndAlso cboEspecTt.Items.Count > 0 Then cboEspecTt.SelectedIndex = 0

        ' Ubicación, técnico y fecha: valores por defecto.
        If rbTodo IsNot Nothing Then rbTodo.Checked = True
        If rbTecTodas IsNot Nothing Then rbTecTodas.Checked = True
        ' SelectedIndex = 0 throws on an empty combo, hence the Items.Count check here and for the
        ' other combos.
        If cboTecnico IsNot Nothing AndAlso cboTecnico.Items.Count > 0 Then cboTecnico.SelectedIndex = 0
        If chkFecha IsNot Nothing Then chkFecha.Checked = False
        If dtpFecha IsNot Nothing Then dtpFecha.Value = Date.Today

        ' Toggles de modo y grupo Opciones: desmarcados.
        If chkWeldingCompleto IsNot Nothing Then chkWeldingCompleto.Checked = False
        If chkVerCubiertas IsNot Nothing Then chkVerCubiertas.Checked = False
        If chkEndSinRx IsNot Nothing Then chkEndSinRx.Checked = False
        If chkSoloTt IsNot Nothing Then chkSoloTt.Checked = False
        If chkGenerarSeleccion IsNot Nothing Then chkGenerarSeleccion.Checked = False

        ' Grupo Ends: desmarcar todos los END y las columnas de END.
        MarcarTodosEnds(False)
        MarcarTodosEndsColumnas(False)
        If rbEndsO IsNot Nothing Then rbEndsO.Checked = True
        ActualizarNombreSugerido(forzar:=True)

        ' Recalcular las facetas de los filtros.
        SolicitarRecalculoFacetas()

        ' The status text is set last, once every filter is back to its default.
        If lblEstado IsNot Nothing Then lblEstado.Text = "Filtros limpios · seleccione filtros y pulse Consultar"
    End Sub

    ' Marca/desmarca todas las columnas de END sin disparar OnEndsColumnasItemCheck por
    ' cada ítem: quita el handler mientras escribe y lo vuelve a poner.
    Private Sub MarcarTodosEndsColumnas(marcar As Boolean)
        If clbEndsColumnas Is Nothing Then Return
        ' The handler is detached so the loop does not run OnEndsColumnasItemCheck once per item.
        ' Finally re-attaches it even if SetItemChecked throws. If it was not attached before,
        ' this leaves it attached.
        RemoveHandler clbEndsColumnas.ItemCheck, AddressOf OnEndsColumnasItemCheck
        Try
            For i = 0 To clbEndsColumnas.Items.Count - 1
                clbEndsColumnas.SetItemChecked(i, marcar)
            Next
        Finally
            AddHandler clbEndsColumnas.ItemCheck, AddressOf OnEndsColumnasItemCheck
        End Try
    End Sub

    Private Shared Function ConstruirFilasFacetas(dt As DataTable) As List(Of Integer())
        Dim filas As New List(Of Integer())
        If dt Is Nothing Then Return filas
        ' Capacity is preset to the row count, so the list never regrows while filling.
        filas.Capacity = dt.Rows.Count
        For Each row As DataRow In dt.Rows
            ' Each row's array is positional: 0 union, 1 area, 2 circuit, 3 material, 4 diameter,
            ' 5 schedule, 6 specification, 7 union type, 8 campo_taller, 9 isometric. Readers
            ' index by position, so this order must not change. A DBNull value makes
            ' Convert.ToInt32 throw InvalidCastException.
            filas.Add({
                Convert.ToInt32(row("id_union"), Globalization.CultureInfo.InvariantCulture),
                Convert.ToInt32(row("id_area"), Globalization.CultureInfo.InvariantCulture),
                Convert.ToInt32(row("id_circuito"), Globalization.CultureInfo.InvariantCulture),
                Convert.ToInt32(row("id_material"), Globalization.CultureInfo.InvariantCulture),
                Convert.ToInt32(row("id_diametro"), Globalization.CultureInfo.InvariantCulture),
                Convert.ToInt32(row("id_schedule"), Globalization.CultureInfo.InvariantCulture),
                Convert.ToInt32(row("id_especificacion"), Globalization.CultureInfo.InvariantCulture),
                Convert.ToInt32(row("id_tipo_union"), Globalization.CultureInfo.InvariantCulture),
                Convert.ToInt32(row("campo_taller"), Globalization.CultureInfo.InvariantCulture),
                Convert.ToInt32(row("id_isometrico"), Globalization.CultureInfo.InvariantCulture)
            })
        Next
        Return filas
    End Function

    Private Sub GuardarFacetasEnds(dt As DataTable)
        ' All three maps are cleared first, so a Nothing table leaves no data from an earlier
        ' load. FacetasEndsVigentes then returns Nothing.
        _facetasEndsCandidato = Nothing
        _facetasEndsPendiente = Nothing
        _facetasEndsRequerido = Nothing
        If dt Is Nothing Then Return

        Dim dicCandidato As New Dictionary(Of Integer, List(Of Integer))
        Dim dicPendiente As New Dictionary(Of Integer, List(Of Integer))
        Dim dicRequerido As New Dictionary(Of Integer, List(Of Integer))
        For Each row As DataRow In dt.Rows
            Dim idUnion = Convert.ToInt32(row("id_union"), Globalization.CultureInfo.InvariantCulture)
            Dim idEnd = Convert.ToInt32(row("id_end"), Globalization.CultureInfo.InvariantCulture)
            ' id_end <= 0: fila sin END, no entra en las facetas.
            If idEnd <= 0 Then Continue For
            ' Only a value of exactly 1 counts as set. The three flags are independent, so one row
            ' can add its END to several maps.
            If Convert.ToInt32(row("candidato"), Globalization.CultureInfo.InvariantCulture) = 1 Then
                AnadirEndUnion(dicCandidato, idUnion, idEnd)
            End If
            If Convert.ToInt32(row("pendiente"), Globalization.CultureInfo.InvariantCulture) = 1 Then
                AnadirEndUnion(dicPendiente, idUnion, idEnd)
            End If
            If Convert.ToInt32(row("tiene_rq"), Globalization.CultureInfo.InvariantCulture) = 1 Then
                AnadirEndUnion(dicRequerido, idUnion, idEnd)
            End If
        Next
        ' Lists are frozen into arrays. A union with no END in a category has no key at all, not
        ' an empty array. For example, rows (union 5, END 2, candidato 1) twice plus (5, 3,
        ' candidato 0) give candidato {5: [2]}.
        _facetasEndsCandidato = dicCandidato.ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value.ToArray())
        _facetasEndsPendiente = dicPendiente.ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value.ToArray())
        _facetasEndsRequerido = dicRequerido.ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value.ToArray())
    End Sub

    ' Crea la entrada de la unión si falta y añade el END una sola vez.
    Private Shared Sub AnadirEndUnion(destino As Dictionary(Of Integer, List(Of Integer)), idUnion As Integer, idEnd As Integer)
        Dim lista As List(Of Integer) = Nothing
        If Not destino.TryGetValue(idUnion, lista) Then
            lista = New List(Of Integer)
            destino(idUnion) = lista
        End If
        ' Duplicates are dropped with a linear scan, and ENDs keep the order they were first seen
        ' in.
        If Not lista.Contains(idEnd) Then lista.Add(idEnd)
    End Sub

    ' Mapa idUnion → END de las facetas según el modo de la pantalla: los requeridos con
    ' "Welding completo", los pendientes con "Ver cubiertas/en alcance" y, si no, los
    ' candidatos.
    Private Function FacetasEndsVigentes() As Dictionary(Of Integer, Integer())
        ' "Welding completo" takes precedence: with both boxes checked, the required map is used
        ' and "Ver cubiertas" has no effect here.
        If chkWeldingCompleto IsNot Nothing AndAlso chkWeldingCompleto.Checked Then
            Return _facetasEndsRequerido
        ElseIf chkVerCubiertas IsNot Nothing AndAlso chkVerCubiertas.Checked Then
            Return _facetasEndsPendiente
        Else
            Return _facetasEndsCandidato
        End If
    End Function

    ' Cualquier cambio en una faceta recalcula las demás.
    Private Sub OnFiltroFacetaItemCheck(sender As Object, e As ItemCheckEventArgs)
        SolicitarRecalculoFacetas()
    End Sub

    Private Sub OnFiltroBuscableChanged(sender As Object, e As EventArgs)
        SolicitarRecalculoFacetas()
    End Sub

    Private Sub OnFiltroUbicacionChanged(sender As Object, e As EventArgs)
        Dim rb = TryCast(sender, RadioButton)
        ' CheckedChanged fires on both the radio button being cleared and the one being set. Only
        ' the checked one requests a recalculation. A sender that is not a RadioButton always
        ' requests one.
        If rb Is Nothing OrElse rb.Checked Then SolicitarRecalculoFacetas()
    End Sub

    ' Toggles del modo (Welding completo / Ver cubiertas): cambian el dominio de filas, así
    ' que recalculan las facetas.
    Private Sub OnFiltroModoEndChanged(sender As Object, e As EventArgs)
        SolicitarRecalculoFacetas()
    End Sub

    ' Coalesce: las muchas llamadas (handlers + MarcarTodos*/Restablecer bajo
    ' _actualizandoFacetas) se reducen a un único recálculo diferido, evitando parpadeo.
    Private Sub SolicitarRecalculoFacetas()
        ' Each guard skips a request. A recalculation is running, one is already queued, the rows
        ' are not loaded yet, or there is no window handle, since BeginInvoke throws
        ' InvalidOperationException without one. Any call made before the handle exists is
        ' dropped, not queued.
        If _actualizandoFacetas OrElse _facetasPendiente OrElse _facetasFilas Is Nothing OrElse Not IsHandleCreated Then Return
        _facetasPendiente = True
        ' The posted call runs only after the current event finishes. ItemCheck fires before the
        ' item's check state changes, so running later lets the recalculation see the new state.
        ' It also folds a burst of SetItemChecked calls into one pass.
        BeginInvoke(New MethodInvoker(Sub()
                                          ' This flag is cleared before recalculating. That way a
                                          ' change arriving after the pass starts can queue a
                                          ' fresh one instead of being dropped behind a stale
                                          ' pending flag.
                                          _facetasPendiente = False
                                          RecalcularFacetasFiltros()
                                      End Sub))
    End Sub
End Class
