' Builds and runs the union editor of the form. The layout has a title line, a tab control
' (Características, Localización, Elementos) and a footer with the validation text, Guardar,
' Deshacer and a usage note. Each characteristic row pairs a checkbox, which enables its editable
' field, with a read-only LorneRel reference box. The first editor load fetches the catalogs,
' binds them behind a "—" item, then measures and applies one common width to the combos and to
' the field column, which is found again by its Tag. Grid selection changes are debounced by a
' timer, and CargarEditor then fills every tab from a snapshot while _cargandoEditor is set.
Imports System.Globalization

Partial Public Class PorcentajeEnd_ConfigUniones
    Inherits Form

    ' =====================================================================
    ' ====  CONSTRUCCIÓN DEL PANEL EDITOR UNIFICADO  ======================
    ' =====================================================================
    '<summary>Construye el panel editor: pestañas (Características
    '/ Localización / Elementos) + panel fijo de validación y
    '"Guardar" al pie.
    '</summary>
    Private Function ConstruirPanelEditor() As Panel
        ' The panel is kept in the pnlEditor field because AplicarAnchoEditorCampos searches under
        ' it for the fields grid; if it is still Nothing then, the column width is not adjusted.
        pnlEditor = New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(6, 4, 6, 2)}

        ' Three stacked rows: a fixed 24 px title, the tabs taking all remaining height, and an 86
        ' px footer.
        Dim mainTlp As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3}
        mainTlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 24)) ' cabecera unión editada
        mainTlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100)) ' pestañas
        mainTlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 86)) ' validación + guardar + nota

        ' ---- Cabecera: unión editada y dato clave ----
        lblEditorTitulo = New Label With {
            .Text = "Editor · seleccione una fila",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Drawing.Font("Tahoma", 8.25F, FontStyle.Bold)
        }

        ' ---- Pestañas ----
        tabsEditor = New TabControl With {.Dock = DockStyle.Fill, .Font = New Drawing.Font("Tahoma", 8.25F)}
        ' Only these two pages are created here; the Localización page comes whole from
        ' ConstruirTabLocalizacion further down.
        tabCaracteristicas = New TabPage("Características")
        tabElementos = New TabPage("Elementos")

        ' --- Pestaña Características: cada campo lleva CheckBox. Código limpio
        '     del maestro en el desplegable y bajo LorneRel se muestra el dato
        '     de LorneRel a modo de referencia.
        Dim spanChar As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True}
        ' Docked to the top and auto-sized inside the AutoScroll panel, so when its rows outgrow
        ' the tab the panel scrolls instead of squeezing them.
        Dim tlp As New TableLayoutPanel With {
            .Dock = DockStyle.Top, .ColumnCount = 4, .AutoSize = True,
            .Padding = New Padding(0, 2, 0, 0)}
        ' Anchos de columna: checkbox | etiqueta | campo(cod limpio) | LorneRel(ref)
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 22))    ' checkbox
        ' Initial total of the four columns is 22 + 52 + 130 + 90 = 294 px, until
        ' AplicarAnchoEditorCampos replaces the field column.
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 52))    ' etiqueta
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 130))   ' COD LIMPIO (ancho ajustable)
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 90)) ' LorneRel
        ' El ancho de la columna del campo se calcula al cargar los catálogos
        ' (AplicarAnchoEditorCampos) para que el código más largo quepa entero.
        tlp.Tag = "tlp_campos_editor"

        ' Row 0 is the column header; field rows start at index 1.
        Dim fila As Integer = 0
        tlp.RowCount = 1
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 16))
        ' The header row leaves the checkbox and label columns blank and titles the combo and
        ' reference columns; lblEpCab is kept as a field so LimpiarEditor can reset its text.
        tlp.Controls.Add(New Label With {.Text = "", .AutoSize = True}, 0, 0) ' cabecera: marcadora
        tlp.Controls.Add(New Label With {.Text = "", .AutoSize = True}, 1, 0) ' columna etiqueta vacía
        tlp.Controls.Add(New Label With {.Text = "JalnoVio", .Font = New Drawing.Font("Tahoma", 7, FontStyle.Italic), .AutoSize = True}, 2, 0)
        lblEpCab = New Label With {.Text = "LorneRel", .Font = New Drawing.Font("Tahoma", 7, FontStyle.Bold Or FontStyle.Italic), .ForeColor = Drawing.Color.FromArgb(0, 90, 140), .AutoSize = True}
        tlp.Controls.Add(lblEpCab, 3, 0)
        fila = 1

        ' AgregarFilaCampo writes the new checkbox and combo into the ByRef form fields and
        ' returns the reference box; rows whose result is not stored (Rating, UM, Crítica, Conex.,
        ' Pernos) still show a "—" reference box that nothing else can reach.
        txtEpTipoUnion = AgregarFilaCampo(tlp, fila, "TU", chkTipoUnion, cboTipoUnion) : fila += 1
        txtEpZona = AgregarFilaCampo(tlp, fila, "Zona", chkZona, cboZona) : fila += 1
        txtEpDiametro = AgregarFilaCampo(tlp, fila, "Ø", chkDiametro, cboDiametro) : fila += 1
        txtEpSchedule = AgregarFilaCampo(tlp, fila, "Sch", chkSchedule, cboSchedule) : fila += 1
        AgregarFilaCampo(tlp, fila, "Rating", chkRating, cboRating) : fila += 1
        txtEpMaterial = AgregarFilaCampo(tlp, fila, "Material", chkMaterial, cboMaterial) : fila += 1
        txtEpEspecificacion = AgregarFilaCampo(tlp, fila, "Espec.", chkEspecificacion, cboEspecificacion) : fila += 1
        AgregarFilaCampo(tlp, fila, "UM", chkUnidadMedida, cboUnidadMedida) : fila += 1
        AgregarFilaCampo(tlp, fila, "Crítica", chkUnionCritica, cboUnionCritica) : fila += 1
        AgregarFilaCampo(tlp, fila, "Conex.", chkTipoConexion, cboTipoConexion) : fila += 1
        AgregarFilaCampo(tlp, fila, "Pernos", chkNumPernos, cboNumPernos) : fila += 1
        ' After the eleven field rows fila is 12, so this reserves 14 rows: header, rows 1–11, and
        ' rows 12 and 13 for Peso and Tie-in.
        tlp.RowCount = fila + 2
        ' Runs for i = 1 to 11, adding one 26 px style per field row to go with the 16 px header
        ' style already added.
        For i As Integer = 1 To fila - 1
            tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 26))
        Next

        ' Filas de texto libre (Peso y Tie-in) con su checkbox gobernante.
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 26))
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 26))
        ' Peso and Tie-in are free-text boxes rather than catalog combos, but GobernarPorCheck
        ' gives them the same start state: unchecked and disabled.
        chkPeso = New CheckBox With {.Dock = DockStyle.Fill}
        Dim lblPeso As New Label With {.Text = "Peso", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Drawing.Font("Tahoma", 8.25F)}
        txtPeso = New TextBox With {.Width = 130, .Anchor = AnchorStyles.Left, .Font = New Drawing.Font("Tahoma", 8.25F)}
        GobernarPorCheck(chkPeso, txtPeso)
        tlp.Controls.Add(chkPeso, 0, fila)
        tlp.Controls.Add(lblPeso, 1, fila)
        tlp.Controls.Add(txtPeso, 2, fila) : fila += 1
        chkTieIn = New CheckBox With {.Dock = DockStyle.Fill}
        Dim lblTieIn As New Label With {.Text = "Tie-in", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Drawing.Font("Tahoma", 8.25F)}
        ' MaxLength caps what can be typed in Tie-in at 10 characters; text set from code is not
        ' limited by it.
        txtTieIn = New TextBox With {.Width = 130, .Anchor = AnchorStyles.Left, .Font = New Drawing.Font("Tahoma", 8.25F), .MaxLength = 10}
        GobernarPorCheck(chkTieIn, txtTieIn)
        tlp.Controls.Add(chkTieIn, 0, fila)
        tlp.Controls.Add(lblTieIn, 1, fila)
        tlp.Controls.Add(txtTieIn, 2, fila) : fila += 1

        ' fila is now 14, so the grid grows to 15 rows and the utility bar goes in row 14 with the
        ' style added next.
        tlp.RowCount = fila + 1
        ' Barra de utilidades de la hoja: marcar/desmarcar todos + limpiar.
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
        ' Spans all four columns (see SetColumnSpan below) so the three buttons sit in a single
        ' row under the fields.
        Dim pnlChkUtil As New FlowLayoutPanel With {
            .AutoSize = True, .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False, .Margin = New Padding(0, 4, 0, 0), .Padding = New Padding(0)}
        btChecksTodos = New Button With {
            .Text = "Todos", .AutoSize = True, .Font = New Drawing.Font("Tahoma", 8),
            .Margin = New Padding(0, 0, 4, 0), .Height = 24}
        btChecksNinguno = New Button With {
            .Text = "Ninguno", .AutoSize = True, .Font = New Drawing.Font("Tahoma", 8),
            .Margin = New Padding(0, 0, 4, 0), .Height = 24}
        btLimpiarCampos = New Button With {
            .Text = "Limpiar campos", .AutoSize = True, .Font = New Drawing.Font("Tahoma", 8),
            .Margin = New Padding(0), .Height = 24}
        AddHandler btChecksTodos.Click, Sub() SetChecksCaracteristicas(True)
        AddHandler btChecksNinguno.Click, Sub() SetChecksCaracteristicas(False)
        AddHandler btLimpiarCampos.Click, AddressOf OnLimpiarCamposCaracteristicas
        pnlChkUtil.Controls.Add(btChecksTodos)
        pnlChkUtil.Controls.Add(btChecksNinguno)
        pnlChkUtil.Controls.Add(btLimpiarCampos)
        tlp.Controls.Add(pnlChkUtil, 0, fila)
        tlp.SetColumnSpan(pnlChkUtil, 4)

        spanChar.Controls.Add(tlp)
        ' Math.Max(310, 280) is always 310; this is only the starting width until
        ' AplicarAnchoEditorCampos sets 74 + ancho + 90 + 16.
        tlp.Width = Math.Max(310, 280)
        tabCaracteristicas.Controls.Add(spanChar)
        ' The Elementos content is built before the Localización page exists, but the order in
        ' which the pages are added below sets the tab order.
        tabElementos.Controls.Add(ConstruirContenidoElementos())
        tabLocalizacion = ConstruirTabLocalizacion()

        tabsEditor.TabPages.Add(tabCaracteristicas)
        tabsEditor.TabPages.Add(tabLocalizacion)
        tabsEditor.TabPages.Add(tabElementos)
        ' Called only after all three pages are in tabsEditor.
        RegistrarTabsUnion()

        ' ---- Fila inferior: validación + Guardar + deshacer ----
        Dim tlpBot As New TableLayoutPanel With {
            .Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3,
            .Padding = New Padding(0, 2, 0, 4), .Margin = New Padding(0)}
        ' 20 + 32 + 22 = 74 px of rows plus 2 + 4 px of padding gives 80 px, which fits inside the
        ' 86 px footer row.
        tlpBot.RowStyles.Add(New RowStyle(SizeType.Absolute, 20))
        tlpBot.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
        tlpBot.RowStyles.Add(New RowStyle(SizeType.Absolute, 22))

        lblValidacion = New Label With {
            .Text = "Validación: —", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Drawing.Font("Tahoma", 7.5F), .ForeColor = Drawing.Color.FromArgb(60, 60, 60),
            .AutoEllipsis = True}

        ' Fila de botones: Guardar + Deshacer
        Dim pnlBtns As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False, .Padding = New Padding(0), .Margin = New Padding(0)}

        btGuardar = New Button With {
            .Text = "Guardar", .AutoSize = True,
            .Font = New Drawing.Font("Tahoma", 8), .Margin = New Padding(0, 0, 4, 0), .Height = 26}
        ' Deshacer starts disabled; nothing in this method enables it.
        btDeshacer = New Button With {
            .Text = "Deshacer", .AutoSize = True,
            .Font = New Drawing.Font("Tahoma", 8), .Margin = New Padding(0), .Height = 26, .Enabled = False}

        ' Both buttons act through handlers defined outside this method.
        AddHandler btGuardar.Click, AddressOf OnGuardarSeleccion
        AddHandler btDeshacer.Click, AddressOf OnDeshacerUltimo

        ' Peso/TieIn no son desplegables: se escucha su TextChanged.
        AddHandler txtPeso.TextChanged, AddressOf OnEditorCampoChanged
        AddHandler txtTieIn.TextChanged, AddressOf OnEditorCampoChanged

        pnlBtns.Controls.Add(btGuardar)
        pnlBtns.Controls.Add(btDeshacer)

        ' Nota de uso al pie de la hoja
        Dim lblDoc As New Label With {
            .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Drawing.Font("Tahoma", 7, FontStyle.Italic),
            .ForeColor = Drawing.Color.FromArgb(90, 90, 90),
            .Text = "Guardar: ☑ campos (caract./localiz.) → seleccionadas · Menú: Copiar/Pegar unión · Deshacer",
            .AutoEllipsis = True}

        ' Footer order from top to bottom: validation line, buttons, usage note.
        tlpBot.Controls.Add(lblValidacion, 0, 0)
        tlpBot.Controls.Add(pnlBtns, 0, 1)
        tlpBot.Controls.Add(lblDoc, 0, 2)

        ' Ensamblaje del panel editor
        mainTlp.Controls.Add(lblEditorTitulo, 0, 0)
        mainTlp.Controls.Add(tabsEditor, 0, 1)
        mainTlp.Controls.Add(tlpBot, 0, 2)
        pnlEditor.Controls.Add(mainTlp)

        Return pnlEditor
    End Function


    '<summary>Gobierna un campo por su checkbox: marcado = editable, desmarcado =
    'bloqueado. El campo arranca siempre desmarcado y deshabilitado.
    '</summary>
    Private Shared Sub GobernarPorCheck(chk As CheckBox, campo As Control)
        ' With either argument Nothing, no state is set and no handler is attached.
        If chk Is Nothing OrElse campo Is Nothing Then Exit Sub
        ' Both are set before the handler is attached, so this first assignment does not raise it;
        ' the field always starts locked.
        chk.Checked = False
        campo.Enabled = False
        ' The lambda captures both controls, so each later change to Checked, whether by a click
        ' or by code, copies the check state into Enabled. Calling this twice on the same pair
        ' would attach a second handler.
        AddHandler chk.CheckedChanged, Sub(s, ev) campo.Enabled = chk.Checked
    End Sub


    '<summary>Añade una fila de característica: checkbox, etiqueta, desplegable
    'de código limpio y caja de referencia LorneRel (que se devuelve).</summary>
    Private Function AgregarFilaCampo(tlp As TableLayoutPanel, fila As Integer, etiqueta As String, ByRef chk As CheckBox, ByRef cbo As ComboBox) As TextBox
        ' chk and cbo are ByRef so the caller's form fields (chkTipoUnion, cboTipoUnion, …)
        ' receive these new instances.
        chk = New CheckBox With {.Dock = DockStyle.Fill}
        Dim lbl As New Label With {.Text = etiqueta, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Drawing.Font("Tahoma", 8.25F)}
        ' DropDownList only allows picking a catalog entry. The 130 px width is later replaced by
        ' the common width.
        cbo = New ComboBox With {
            .DropDownStyle = ComboBoxStyle.DropDownList, .Font = New Drawing.Font("Tahoma", 8.25F),
            .Width = 130, .Anchor = AnchorStyles.Left, .IntegralHeight = False}
        ' The handler is attached before any data is bound, so binding a catalog in EnlazarCombo
        ' can already raise it. AsegurarCatalogosEditor runs before CargarEditor sets
        ' _cargandoEditor.
        AddHandler cbo.SelectedIndexChanged, AddressOf OnEditorCampoChanged
        GobernarPorCheck(chk, cbo)
        ' The reference box is read-only and disabled, so it only displays the LorneRel value. The
        ' caller keeps it only where the return value is stored.
        Dim txtEp As New TextBox With {
            .Text = "—", .ReadOnly = True, .Enabled = False, .Dock = DockStyle.Fill,
            .Font = New Drawing.Font("Tahoma", 7.5F), .BackColor = Drawing.Color.FromArgb(245, 245, 245)}
        ' Columns 0–3 match the checkbox | label | field | LorneRel layout set up in
        ' ConstruirPanelEditor.
        tlp.Controls.Add(chk, 0, fila)
        tlp.Controls.Add(lbl, 1, fila)
        tlp.Controls.Add(cbo, 2, fila)
        tlp.Controls.Add(txtEp, 3, fila)
        Return txtEp
    End Function


    '<summary>Carga una sola vez los catálogos de los desplegables del editor
    'y ajusta el ancho común de los campos.</summary>
    Private Sub AsegurarCatalogosEditor()
        ' Loads only when a _funcionesUi exists and _asunto is positive; otherwise nothing happens
        ' and the next call tries again.
        If Not _catalogosCargados AndAlso _funcionesUi IsNot Nothing AndAlso _asunto > 0 Then
            ' The flag is raised before any catalog is fetched, so if a fetch throws, the method
            ' will not load again.
            _catalogosCargados = True
            ' Tipo unión, zona, schedule, material and especificación are fetched for the current
            ' _asunto; the other six take only _funcionesUi.
            Dim catTipoUnion As List(Of PorcentajeEndConfigUnionesPersistencia.ItemCat) = PorcentajeEndConfigUnionesPersistencia.CargarCatalogoTipoUnion(_funcionesUi, _asunto)
            Dim catZona As List(Of PorcentajeEndConfigUnionesPersistencia.ItemCat) = PorcentajeEndConfigUnionesPersistencia.CargarCatalogoZona(_funcionesUi, _asunto)
            Dim catDiametro As List(Of PorcentajeEndConfigUnionesPersistencia.ItemCat) = PorcentajeEndConfigUnionesPersistencia.CargarCatalogoDiametro(_funcionesUi)
            Dim catSchedule As List(Of PorcentajeEndConfigUnionesPersistencia.ItemCat) = PorcentajeEndConfigUnionesPersistencia.CargarCatalogoSchedule(_funcionesUi, _asunto)
            Dim catRating As List(Of PorcentajeEndConfigUnionesPersistencia.ItemCat) = PorcentajeEndConfigUnionesPersistencia.CargarCatalogoRating(_funcionesUi)
            Dim catMaterial As List(Of PorcentajeEndConfigUnionesPersistencia.ItemCat) = PorcentajeEndConfigUnionesPersistencia.CargarCatalogoMaterial(_funcionesUi, _asunto)
            Dim catEspecificacion As List(Of PorcentajeEndConfigUnionesPersistencia.ItemCat) = PorcentajeEndConfigUnionesPersistencia.CargarCatalogoEspecificacion(_funcionesUi, _asunto)
            Dim catUnidadMedida As List(Of PorcentajeEndConfigUnionesPersistencia.ItemCat) = PorcentajeEndConfigUnionesPersistencia.CargarCatalogoUnidadMedida(_funcionesUi)
            Dim catUnionCritica As List(Of PorcentajeEndConfigUnionesPersistencia.ItemCat) = PorcentajeEndConfigUnionesPersistencia.CargarCatalogoUnionCritica(_funcionesUi)
            Dim catTipoConexion As List(Of PorcentajeEndConfigUnionesPersistencia.ItemCat) = PorcentajeEndConfigUnionesPersistencia.CargarCatalogoTipoConexion(_funcionesUi)
            Dim catNumPernos As List(Of PorcentajeEndConfigUnionesPersistencia.ItemCat) = PorcentajeEndConfigUnionesPersistencia.CargarCatalogoNumPernos(_funcionesUi)
            EnlazarCombo(cboTipoUnion, catTipoUnion)
            EnlazarCombo(cboZona, catZona)
            EnlazarCombo(cboDiametro, catDiametro)
            EnlazarCombo(cboSchedule, catSchedule)
            EnlazarCombo(cboRating, catRating)
            EnlazarCombo(cboMaterial, catMaterial)
            EnlazarCombo(cboEspecificacion, catEspecificacion)
            EnlazarCombo(cboUnidadMedida, catUnidadMedida)
            EnlazarCombo(cboUnionCritica, catUnionCritica)
            EnlazarCombo(cboTipoConexion, catTipoConexion)
            EnlazarCombo(cboNumPernos, catNumPernos)
            ' Called before the width is applied. cboSpool and cboCircuito also get the common
            ' width, but their items are not part of the measurement below.
            AsegurarCatalogoCircuitos()
            ' Only the eleven characteristic catalogs are measured, so the longest Cod among them
            ' sets the width of every field.
            Dim ancho As Integer = CalcularAnchoComunCombos(New List(Of List(Of PorcentajeEndConfigUnionesPersistencia.ItemCat)) From {
                catTipoUnion, catZona, catDiametro, catSchedule, catRating, catMaterial,
                catEspecificacion, catUnidadMedida, catUnionCritica, catTipoConexion, catNumPernos})
            AplicarAnchoEditorCampos(ancho)
        End If
    End Sub

    '<summary>Ancho común de los desplegables: el del código más largo de todos
    'los catálogos más margen, con mínimo 90.</summary>
    Private Function CalcularAnchoComunCombos(catalogos As List(Of List(Of PorcentajeEndConfigUnionesPersistencia.ItemCat))) As Integer
        ' Same Tahoma 8.25 as the combos, so the measured text width matches what they display.
        Dim fnt As New Drawing.Font("Tahoma", 8.25F)
        ' Starting from the width of "—" makes the placeholder count even when every catalog is
        ' empty or null.
        Dim maxAncho As Integer = TextRenderer.MeasureText("—", fnt).Width
        Dim ancho As Integer
        If catalogos IsNot Nothing Then
            For Each cat As List(Of PorcentajeEndConfigUnionesPersistencia.ItemCat) In catalogos
                If cat IsNot Nothing Then
                    For Each item As PorcentajeEndConfigUnionesPersistencia.ItemCat In cat
                        ' Null catalogs, null items and empty codes are skipped and cannot change
                        ' the maximum.
                        Dim cod As String = If(item Is Nothing, "", item.Cod)
                        If Not String.IsNullOrEmpty(cod) Then
                            Dim w As Integer = TextRenderer.MeasureText(cod, fnt).Width
                            If w > maxAncho Then
                                maxAncho = w
                            End If
                        End If
                    Next
                End If
            Next
        End If
        ' Adds 28 px to the widest code, e.g. 70 px gives 98. A widest code of 50 px gives 78,
        ' which the floor below raises to 90.
        ancho = maxAncho + 28
        If ancho < 90 Then
            ancho = 90
        End If
        ' Also capped at the width of the screen working area, in pixels.
        If ancho > SystemInformation.WorkingArea.Width Then
            ' The width is never larger than the screen work area, so a very long code cannot push
            ' the field beyond the visible screen.
            ancho = SystemInformation.WorkingArea.Width
        End If
        Return ancho
    End Function

    '<summary>Aplica el ancho calculado a los campos del editor y a la columna
    'del campo en la hoja de características.</summary>
    Private Sub AplicarAnchoEditorCampos(ancho As Integer)
        Dim tlp As TableLayoutPanel
        ' Entries that are still Nothing, because their combos are not created yet, are skipped in
        ' the loop.
        Dim combos As ComboBox() = {cboTipoUnion, cboZona, cboDiametro, cboSchedule, cboRating, cboMaterial, cboEspecificacion, cboUnidadMedida, cboUnionCritica, cboTipoConexion, cboNumPernos, cboSpool, cboCircuito}
        For Each cbo As ComboBox In combos
            If cbo IsNot Nothing Then
                cbo.Width = ancho
                ' This runs after EnlazarCombo, so for these combos it replaces the width chosen
                ' by AjustarAnchoDesplegable with at least 140 px.
                cbo.DropDownWidth = Math.Max(ancho, 140)
            End If
        Next
        If txtPeso IsNot Nothing Then
            txtPeso.Width = ancho
        End If
        If txtTieIn IsNot Nothing Then
            ' Tie-in follows the common width but never goes past 130 px.
            txtTieIn.Width = Math.Min(ancho, 130)
        End If
        If pnlEditor IsNot Nothing Then
            ' The fields grid is found by its Tag rather than a field reference, and only if it
            ' has the four expected columns.
            tlp = BuscarTlpCampos(pnlEditor)
            If tlp IsNot Nothing AndAlso tlp.ColumnCount >= 4 Then
                ' Index 2 is the field column and index 3 the LorneRel column, in the order they
                ' were added in ConstruirPanelEditor.
                tlp.ColumnStyles(2) = New ColumnStyle(SizeType.Absolute, ancho)
                ' The reference column is set back to its fixed 90 px along with the new field
                ' column.
                tlp.ColumnStyles(3) = New ColumnStyle(SizeType.Absolute, 90)
                ' 74 is the fixed checkbox plus label columns (22 + 52), then the LorneRel column
                ' and 16 of slack. E.g. ancho 120 gives a width of 300.
                tlp.Width = 74 + ancho + 90 + 16
            End If
        End If
    End Sub

    '<summary>Busca recursivamente la hoja de campos del editor por su Tag.</summary>
    Private Shared Function BuscarTlpCampos(raiz As Control) As TableLayoutPanel
        ' Depth-first search: the node itself is checked, then each child subtree in order,
        ' returning the first match.
        If raiz Is Nothing Then
            Return Nothing
        End If
        Dim tlp As TableLayoutPanel = TryCast(raiz, TableLayoutPanel)
        ' The Tag must be a String equal to "tlp_campos_editor" with an exact, case-sensitive
        ' ordinal comparison.
        If tlp IsNot Nothing AndAlso TypeOf tlp.Tag Is String AndAlso String.Equals(CStr(tlp.Tag), "tlp_campos_editor", StringComparison.Ordinal) Then
            Return tlp
        End If
        For Each hijo As Control In raiz.Controls
            Dim encontrado As TableLayoutPanel = BuscarTlpCampos(hijo)
            If encontrado IsNot Nothing Then
                Return encontrado
            End If
        Next
        Return Nothing
    End Function

    '<summary>Enlaza un desplegable a su catálogo, con un primer elemento vacío.</summary>
    Private Shared Sub EnlazarCombo(cbo As ComboBox, items As List(Of PorcentajeEndConfigUnionesPersistencia.ItemCat))
        If cbo Is Nothing Then Exit Sub
        Dim lista As New List(Of PorcentajeEndConfigUnionesPersistencia.ItemCat)
        ' A placeholder with Id 0 and Cod "—" always sits at index 0, ahead of the catalog items.
        lista.Add(New PorcentajeEndConfigUnionesPersistencia.ItemCat With {.Id = 0, .Cod = "—"})
        If items IsNot Nothing Then
            lista.AddRange(items)
        End If
        ' BeginUpdate/EndUpdate stop the combo from redrawing during the rebind; the Finally
        ' ensures EndUpdate runs even if binding throws.
        cbo.BeginUpdate()
        Try
            ' DataSource is cleared first so DisplayMember and ValueMember can be changed before
            ' the new list is attached.
            cbo.DataSource = Nothing
            cbo.DisplayMember = "Cod"
            cbo.ValueMember = "Id"
            cbo.DataSource = lista
            ' After binding, the placeholder at index 0 is selected.
            SafeSelectedIndex(cbo, 0)
            AjustarAnchoDesplegable(cbo, lista)
        Finally
            cbo.EndUpdate()
        End Try
    End Sub

    '<summary>Ensancha la lista desplegable para que quepa el código más largo.</summary>
    Private Shared Sub AjustarAnchoDesplegable(cbo As ComboBox, lista As List(Of PorcentajeEndConfigUnionesPersistencia.ItemCat))
        ' Starts from the combo's own width, so the drop-down list is never narrower than the
        ' closed box.
        Dim maxAncho As Integer
        Try
            maxAncho = cbo.Width
            For Each item As PorcentajeEndConfigUnionesPersistencia.ItemCat In lista
                ' Each code's text width plus the vertical scroll bar width plus 8 px; e.g. a 100
                ' px code with a 17 px scroll bar needs 125 px.
                Dim w As Integer = TextRenderer.MeasureText(If(item.Cod, ""), cbo.Font).Width + SystemInformation.VerticalScrollBarWidth + 8
                If w > maxAncho Then
                    maxAncho = w
                End If
            Next
            ' Any exception, such as a null item in the list, is swallowed before this line,
            ' leaving DropDownWidth as it was.
            cbo.DropDownWidth = maxAncho
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Selects an index only when it is non-negative and inside the item count; errors raised by
    ''' the selection are swallowed.
    ''' </summary>
    Private Shared Sub SafeSelectedIndex(cbo As ComboBox, index As Integer)
        If cbo Is Nothing OrElse index < 0 Then Exit Sub
        Try
            If cbo.Items.Count > index Then
                cbo.SelectedIndex = index
            End If
        Catch ex As Exception
        End Try
    End Sub


    '<summary>Evento de selección del grid: la carga del editor se difiere
    'con un temporizador para dar tiempo a que la selección se asiente.</summary>
    Private Sub OnGridSelectionChangedEditor(sender As Object, e As EventArgs)
        ' Selection changes are ignored while a query runs or while the editor itself is loading.
        If _consultando OrElse _cargandoEditor Then Exit Sub
        ' The id is taken now, so when the timer fires it uses the last selection seen, not the
        ' grid's state at that time.
        _idUnionPendiente = IdUnionSeleccionadaGrid()
        ' The timer is created lazily on the first selection and reused after that.
        If _tmrSeleccion Is Nothing Then
            _tmrSeleccion = New Timer With {.Interval = EsperaSeleccionMs}
            AddHandler _tmrSeleccion.Tick, AddressOf OnSeleccionAsentada
        End If
        ' Stop then Start restarts the countdown, so a burst of changes loads only the last union
        ' after EsperaSeleccionMs with no new selection.
        _tmrSeleccion.Stop()
        _tmrSeleccion.Start()
    End Sub

    Private Sub OnSeleccionAsentada(sender As Object, e As EventArgs)
        ' Stopped at once so the tick acts only once per settled selection.
        _tmrSeleccion.Stop()
        ' The form may have closed while the timer was waiting.
        If Me.IsDisposed OrElse Me.Disposing Then Exit Sub
        If _consultando OrElse _cargandoEditor Then Exit Sub
        ' An id of zero or less means no union is selected, so the editor is cleared.
        If _idUnionPendiente <= 0 Then
            LimpiarEditor()
            Exit Sub
        End If
        ' Selecting the union already shown does not reload it.
        If _idUnionPendiente = _idUnionEditor Then Exit Sub
        CargarEditor(_idUnionPendiente)
    End Sub


    '<summary>Carga el editor para la unión pedida. Llena los combos desde sus
    'catálogos y selecciona el valor actual de la unión, con los CheckBox de
    'captura desmarcados.</summary>
    Private Sub CargarEditor(ByVal idUnion As Integer)
        ' Catalogs are loaded before _cargandoEditor is raised, so the combos hold their lists
        ' before any id is selected.
        AsegurarCatalogosEditor()
        ' While set, the grid selection handlers do nothing; the Finally clears it even if a load
        ' below throws.
        _cargandoEditor = True
        Try
            ' --- Características: captura desactivada.
            SetChecksCaracteristicas(False)

            ' Recorded before loading, so later selection checks compare against the union being
            ' loaded.
            _idUnionEditor = idUnion
            Dim snap As PorcentajeEndConfigUnionesPersistencia.SnapshotGenerales = PorcentajeEndConfigUnionesPersistencia.CargarSnapshot(_funcionesUi, idUnion)

            ' Selecciona en cada desplegable el Id actual de la unión.
            SeleccionarId(cboTipoUnion, snap.Valores.TipoUnion)
            SeleccionarId(cboZona, snap.Valores.ZonaTrabajo)
            SeleccionarId(cboDiametro, snap.Valores.Diametro)
            SeleccionarId(cboSchedule, snap.Valores.Schedule)
            SeleccionarId(cboRating, snap.Valores.Rating)
            SeleccionarId(cboMaterial, snap.Valores.Material)
            SeleccionarId(cboEspecificacion, snap.Valores.Especificacion)
            SeleccionarId(cboUnidadMedida, snap.Valores.UnidadMedida)
            SeleccionarId(cboUnionCritica, snap.Valores.UnionCritica)
            SeleccionarId(cboTipoConexion, snap.Valores.TipoConexion)
            SeleccionarId(cboNumPernos, snap.Valores.NumPernos)
            ' Weight is written with the invariant culture, e.g. 12.5 becomes "12.5" whatever the
            ' user's locale; no value gives an empty box.
            txtPeso.Text = If(snap.Valores.Peso.HasValue, snap.Valores.Peso.Value.ToString(CultureInfo.InvariantCulture), "")
            ' A Nothing TieIn shows as an empty box.
            txtTieIn.Text = If(snap.Valores.TieIn, "")

            ' --- Títulos
            Dim codUnion As String = ""
            ' The union code comes from the grid's current row, not from the snapshot; it stays
            ' empty if the column is missing or the cell is null or DBNull.
            If dgv IsNot Nothing AndAlso dgv.CurrentRow IsNot Nothing AndAlso dgv.Columns.Contains("cod_union") Then
                Dim v As Object = dgv.CurrentRow.Cells("cod_union").Value
                If v IsNot Nothing AndAlso Not IsDBNull(v) Then codUnion = Convert.ToString(v, CultureInfo.InvariantCulture)
            End If
            ' E.g. code A-1 and id 42 give "Editor · unión A-1 · id 42".
            lblEditorTitulo.Text = "Editor · unión " & codUnion & " · id " & idUnion.ToString(CultureInfo.InvariantCulture)

            ' --- Validación
            ActualizarValidacionUi(snap.Valores)

            ' --- Otras pestañas del editor
            CargarEditorLocalizacion(idUnion)
            ' The other tabs load after the characteristics, all for the same idUnion and still
            ' inside the loading guard.
            CargarEditorElementos(idUnion)
            CargarEditorUnion(idUnion)
        Finally
            _cargandoEditor = False
        End Try
    End Sub

    '<summary>Deja el editor vacío (sin unión seleccionada).</summary>
    Private Sub LimpiarEditor()
        ' Resetting to 0 makes the next selection of any positive id differ from _idUnionEditor,
        ' so it always reloads.
        _idUnionEditor = 0
        ' Cached data for the previous union is dropped along with the visible values.
        _cacheProd = Nothing
        _cacheEp = Nothing
        _cacheTecEfectiva = ""
        ' Each control is checked for Nothing, so this can run before every part of the editor has
        ' been built.
        If lblEditorTitulo IsNot Nothing Then lblEditorTitulo.Text = "Editor · seleccione una fila"
        If lblValidacion IsNot Nothing Then lblValidacion.Text = "Validación: —"
        SetChecksCaracteristicas(False)
        LimpiarMaterialesExtremo()
        LimpiarLabelsProd()
        If dgvAptitud IsNot Nothing Then dgvAptitud.DataSource = Nothing
        If dgvAptitudProcesos IsNot Nothing Then dgvAptitudProcesos.DataSource = Nothing
        If lblAptitudMeta IsNot Nothing Then lblAptitudMeta.Text = "Procesos / WPS requeridos · soldadores aptos"
        If dgvNotas IsNot Nothing Then dgvNotas.DataSource = Nothing
        If lblTecAuto IsNot Nothing Then lblTecAuto.Text = "—"
        If lblTecEfectiva IsNot Nothing Then lblTecEfectiva.Text = "—"
        ' The override combo returns to its first entry only when it has entries.
        If cboTecOverride IsNot Nothing AndAlso cboTecOverride.Items.Count > 0 Then cboTecOverride.SelectedIndex = 0
        ' All reference boxes stored by ConstruirPanelEditor are blanked, along with the two group
        ' boxes.
        SetEpTxt(txtEpTipoUnion, "") : SetEpTxt(txtEpZona, "") : SetEpTxt(txtEpDiametro, "")
        SetEpTxt(txtEpSchedule, "") : SetEpTxt(txtEpMaterial, "") : SetEpTxt(txtEpEspecificacion, "")
        SetEpTxt(txtEpGrupo1, "") : SetEpTxt(txtEpGrupo2, "")
        If lblEpCab IsNot Nothing Then lblEpCab.Text = "LorneRel"
        If lblResumenInferior IsNot Nothing Then lblResumenInferior.Text = "Resumen · seleccione una unión"
    End Sub

End Class
