' Adds a copy/paste context menu for union characteristics to the grid, builds the element editor
' panel, and runs the automatic per-end material assignment. Copying loads a snapshot of the
' current union and keeps a clone in a form-level buffer guarded by _hayBufferCopiarUnion. Pasting
' writes that buffer to every selected union. Before writing, it clones each destination's current
' values into an undo action, which becomes the form's undo state only if the save succeeds. The
' editor panel is a three-column TableLayoutPanel whose row heights are gathered in build order.
' It remembers the material row indexes so that later selector height changes can resize those
' rows.
Imports System.ComponentModel

Partial Public Class PorcentajeEnd_ConfigUniones
    Inherits Form

#Region "Menu copiar / pegar 1:N (paridad Gestión)"

    ''' <summary>
    ''' Can be called repeatedly. It reuses the grid's existing ContextMenuStrip or creates one. The
    ''' items are created only when no item named NombreMenuCopiarUnion exists. Each handler is
    ''' removed before it is added, so repeated calls keep a single subscription instead of firing
    ''' twice per event.
    ''' </summary>
    Private Sub AsegurarMenuCopiarPegarUnion()
        If dgv Is Nothing Then Return

        Dim menu = dgv.ContextMenuStrip
        If menu Is Nothing Then
            menu = New ContextMenuStrip()
            dgv.ContextMenuStrip = menu
        End If

        If menu.Items(NombreMenuCopiarUnion) Is Nothing Then
            ' The separator is added only when the menu already holds other items, so a freshly
            ' created menu does not start with a separator.
            If menu.Items.Count > 0 AndAlso menu.Items(NombreMenuSepUnion) Is Nothing Then
                menu.Items.Add(New ToolStripSeparator() With {.Name = NombreMenuSepUnion})
            End If

            Dim itemCopiar As New ToolStripMenuItem("Copiar unión (características)")
            itemCopiar.Name = NombreMenuCopiarUnion
            AddHandler itemCopiar.Click, AddressOf OnCopiarUnionCaracteristicas
            menu.Items.Add(itemCopiar)

            Dim itemPegar As New ToolStripMenuItem("Pegar unión (características)")
            itemPegar.Name = NombreMenuPegarUnion
            AddHandler itemPegar.Click, AddressOf OnPegarUnionCaracteristicas
            menu.Items.Add(itemPegar)
        End If

        RemoveHandler menu.Opening, AddressOf OnMenuCopiarPegarOpening
        AddHandler menu.Opening, AddressOf OnMenuCopiarPegarOpening

        RemoveHandler dgv.CellMouseDown, AddressOf OnGridCellMouseDownCopiarPegar
        AddHandler dgv.CellMouseDown, AddressOf OnGridCellMouseDownCopiarPegar
    End Sub

    ''' <summary>
    ''' Recomputes state and labels each time the menu opens. Copy needs a selected id above 0.
    ''' Paste needs both a buffer and at least one selected destination. With 3 rows selected, the
    ''' paste text becomes "Pegar unión → 3 seleccionadas"; with 0 or 1 it keeps the generic text.
    ''' </summary>
    Private Sub OnMenuCopiarPegarOpening(sender As Object, e As CancelEventArgs)
        Dim menu = TryCast(sender, ContextMenuStrip)
        If menu Is Nothing Then Return

        Dim itemCopiar = TryCast(menu.Items(NombreMenuCopiarUnion), ToolStripMenuItem)
        Dim itemPegar = TryCast(menu.Items(NombreMenuPegarUnion), ToolStripMenuItem)
        Dim idSel = IdUnionSeleccionadaGrid()

        If itemCopiar IsNot Nothing Then
            itemCopiar.Enabled = idSel > 0
            Dim codSel = CodUnionSeleccionadaGrid()
            itemCopiar.Text = If(String.IsNullOrEmpty(codSel),
                "Copiar unión (características)",
                "Copiar unión " & codSel & " (características)")
        End If

        If itemPegar IsNot Nothing Then
            Dim nDestinos = IdsUnionSeleccionadosGrid().Count
            itemPegar.Enabled = _hayBufferCopiarUnion AndAlso nDestinos > 0
            itemPegar.Text = If(nDestinos <= 1,
                "Pegar unión (características)",
                "Pegar unión → " & nDestinos.ToString(Globalization.CultureInfo.InvariantCulture) & " seleccionadas")
        End If
    End Sub

    ''' <summary>
    ''' On a right-click, a row outside the current selection replaces the selection, while a row
    ''' inside a multi-selection keeps it so paste can target all of them. Header clicks (RowIndex
    ''' -1) are ignored. Any exception is swallowed, so the right-click never raises.
    ''' </summary>
    Private Sub OnGridCellMouseDownCopiarPegar(sender As Object, e As DataGridViewCellMouseEventArgs)
        If e.Button = MouseButtons.Right AndAlso e.RowIndex >= 0 AndAlso dgv IsNot Nothing Then
            Try
                If Not dgv.Rows(e.RowIndex).Selected Then
                    dgv.ClearSelection()
                    dgv.Rows(e.RowIndex).Selected = True
                End If
                ' Moving CurrentCell to the clicked row matters because CodUnionSeleccionadaGrid
                ' reads CurrentRow. The first visible column is used as the target cell.
                Dim colVisible = dgv.Columns.GetFirstColumn(DataGridViewElementStates.Visible)
                If colVisible IsNot Nothing Then
                    dgv.CurrentCell = dgv.Rows(e.RowIndex).Cells(colVisible.Index)
                End If
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns "" when there is no grid, no current row or no cod_union column, or when the value
    ''' is Nothing or DBNull. Otherwise it returns the value converted with the invariant culture.
    ''' </summary>
    Private Function CodUnionSeleccionadaGrid() As String
        If dgv Is Nothing OrElse dgv.CurrentRow Is Nothing OrElse Not dgv.Columns.Contains("cod_union") Then Return ""
        Dim o = dgv.CurrentRow.Cells("cod_union").Value
        If o Is Nothing OrElse IsDBNull(o) Then Return ""
        Return Convert.ToString(o, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The buffer and its flag are set only after CargarSnapshot and ClonarValoresCaracteristicas
    ''' both succeed. If either throws, the previous buffer stays in place and an error box is
    ''' shown.
    ''' </summary>
    Private Sub OnCopiarUnionCaracteristicas(sender As Object, e As EventArgs)
        Dim idOrigen = IdUnionSeleccionadaGrid()
        If idOrigen <= 0 Then
            MessageBox.Show(Me, "Seleccione una unión en el grid.", Me.Text,
                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Try
            Dim snap = PorcentajeEndConfigUnionesPersistencia.CargarSnapshot(_funcionesUi, idOrigen)
            _bufferCopiarUnion = ClonarValoresCaracteristicas(snap.Valores)
            _hayBufferCopiarUnion = True

            ' The status text shows the union code, or the numeric id when the grid has no code
            ' for the row.
            Dim codOrigen = CodUnionSeleccionadaGrid()
            If lblEstado IsNot Nothing Then
                lblEstado.Text = "Copiada unión " & If(String.IsNullOrEmpty(codOrigen), idOrigen.ToString(Globalization.CultureInfo.InvariantCulture), codOrigen) &
                                 " (características · paridad Gestión)"
            End If
        Catch ex As Exception
            MessageBox.Show(Me, "Error al copiar: " & ex.Message, Me.Text,
                MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The order of steps is validate buffer, validate destinations, confirm, snapshot
    ''' destinations, then save. Every destination is snapshotted before Guardar runs, so the undo
    ''' action holds the values as they were before the paste.
    ''' </summary>
    Private Sub OnPegarUnionCaracteristicas(sender As Object, e As EventArgs)
        If Not _hayBufferCopiarUnion OrElse _bufferCopiarUnion Is Nothing Then
            MessageBox.Show(Me, "No hay valores para pegar. Use «Copiar unión» primero.", Me.Text,
                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim idsDestino = IdsUnionSeleccionadosGrid()
        If idsDestino.Count = 0 Then
            MessageBox.Show(Me, "Seleccione una o más uniones destino.", Me.Text,
                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim msg = "¿Pegar características (paridad Gestión) en " &
                  idsDestino.Count.ToString(Globalization.CultureInfo.InvariantCulture) & " unión(es)?"
        If Not (MessageBox.Show(Me, msg, Me.Text,
                MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes) Then Return

        ' The field list from CamposParidadGestion is passed to Guardar and also copied into the
        ' undo action, so undo works on the same set of fields that the paste wrote.
        Dim campos = PorcentajeEndConfigUnionesPersistencia.CamposParidadGestion()
        Dim undoAccion = New UndoCaracteristicasAccion() With {
            .Campos = New List(Of String)(campos),
            .PorUnion = New Dictionary(Of Integer, PorcentajeEndConfigUnionesPersistencia.ValoresCaracteristicas)
        }
        Try
            ' Entries are keyed by union id, so a repeated id in idsDestino would overwrite its
            ' own entry rather than add one.
            For Each idDest In idsDestino
                Dim snap = PorcentajeEndConfigUnionesPersistencia.CargarSnapshot(_funcionesUi, idDest)
                undoAccion.PorUnion(idDest) = ClonarValoresCaracteristicas(snap.Valores)
            Next
            PorcentajeEndConfigUnionesPersistencia.Guardar(_funcionesUi, _auth_id, idsDestino, _bufferCopiarUnion, campos)
        Catch ex As Exception
            MessageBox.Show(Me, "Error al pegar: " & ex.Message, Me.Text,
                MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' On any failure the method returns here, before _undoCaracteristicas is replaced, so
            ' the previous undo action remains available.
            Return
        End Try

        _undoCaracteristicas = undoAccion
        ActualizarEstadoDeshacer()
        ' Keeps the union already open in the editor if it was among the destinations; otherwise
        ' it uses the first destination. For example, with the editor on 12 and destinations {5,
        ' 12} it picks 12; with the editor on 7 it picks 5.
        Dim idAPrimerPlano = If(_idUnionEditor > 0 AndAlso idsDestino.Contains(_idUnionEditor),
                                _idUnionEditor, idsDestino(0))
        Consultar()
        SeleccionarIdUnion(idAPrimerPlano)
        CargarEditor(idAPrimerPlano)
        ActualizarResumenInferior()

        If lblEstado IsNot Nothing Then
            lblEstado.Text = "Pegadas características en " &
                idsDestino.Count.ToString(Globalization.CultureInfo.InvariantCulture) & " unión(es)"
        End If
    End Sub

#End Region

#Region "Construcción de UI"

    ''' <summary>
    ''' Rows are placed with a running index r. Each row appends its height to alturas in the same
    ''' order, and those heights become absolute RowStyles at the end, so every added row needs
    ''' exactly one height entry. The columns are 70/150/90 px: label, main control, and an optional
    ''' side field.
    ''' </summary>
    Private Function ConstruirContenidoElementos() As Control
        Dim pnl As New Panel With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .Padding = New Padding(4)
        }

        Dim tlp As New TableLayoutPanel With {
            .Dock = DockStyle.Top,
            .ColumnCount = 3,
            .AutoSize = True,
            .Padding = New Padding(0),
            .Tag = "tlp_elementos_editor"
        }
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 70))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 90))

        ' Entry i of alturas is the height of row i. There are 19 entries in total: 1 header, 7
        ' per end, and 4 for the union section and buttons.
        Dim alturas As New List(Of Integer)
        Dim r As Integer = 0

        tlp.Controls.Add(New Label With {.Text = "", .AutoSize = True}, 0, r)
        tlp.Controls.Add(New Label With {.Text = "JalnoVio", .Font = New Font("Tahoma", 7, FontStyle.Italic), .AutoSize = True}, 1, r)
        tlp.Controls.Add(New Label With {.Text = "LorneRel", .Font = New Font("Tahoma", 7, FontStyle.Italic), .ForeColor = Color.FromArgb(90, 90, 90), .AutoSize = True}, 2, r)
        r += 1 : alturas.Add(16)

        Dim lblE1 As New Label With {.Text = "Extremo 1 (izq)", .Font = New Font("Tahoma", 8.25F, FontStyle.Bold), .AutoSize = True}
        tlp.Controls.Add(lblE1, 0, r) : tlp.SetColumnSpan(lblE1, 3)
        r += 1 : alturas.Add(22)
        ' The material row index is recorded before the selector is added at r, so
        ' AjustarFilaMaterial can later resize that exact row.
        _filaMaterial1 = r
        ' The initial height of 46 equals the selector container's 42 px plus the same 4 px that
        ' AjustarFilaMaterial adds.
        selMaterial1 = AgregarFilaMaterial(tlp, r) : r += 1 : alturas.Add(46)
        txtDescMaterial1 = AgregarFilaDescripcion(tlp, r) : r += 1 : alturas.Add(34)
        ' Only the "Tipo" rows pass conEp = True. Side 1 fills txtEpGrupo1 and side 2 fills
        ' txtEpGrupo2.
        cboElem1 = AgregarFilaElem(tlp, r, "Tipo", True, 1) : r += 1 : alturas.Add(28)
        cboDia1 = AgregarFilaElem(tlp, r, "Ø", False, 0) : r += 1 : alturas.Add(28)
        cboRat1 = AgregarFilaElem(tlp, r, "Rating", False, 0) : r += 1 : alturas.Add(28)
        cboCol1 = AgregarFilaElem(tlp, r, "Colada", False, 0) : r += 1 : alturas.Add(28)

        Dim lblE2 As New Label With {.Text = "Extremo 2 (dcha)", .Font = New Font("Tahoma", 8.25F, FontStyle.Bold), .AutoSize = True, .Padding = New Padding(0, 8, 0, 0)}
        tlp.Controls.Add(lblE2, 0, r) : tlp.SetColumnSpan(lblE2, 3)
        r += 1 : alturas.Add(22)
        _filaMaterial2 = r
        selMaterial2 = AgregarFilaMaterial(tlp, r) : r += 1 : alturas.Add(46)
        txtDescMaterial2 = AgregarFilaDescripcion(tlp, r) : r += 1 : alturas.Add(34)
        cboElem2 = AgregarFilaElem(tlp, r, "Tipo", True, 2) : r += 1 : alturas.Add(28)
        cboDia2 = AgregarFilaElem(tlp, r, "Ø", False, 0) : r += 1 : alturas.Add(28)
        cboRat2 = AgregarFilaElem(tlp, r, "Rating", False, 0) : r += 1 : alturas.Add(28)
        cboCol2 = AgregarFilaElem(tlp, r, "Colada", False, 0) : r += 1 : alturas.Add(28)

        Dim lblU As New Label With {.Text = "Unión (los dos extremos)", .Font = New Font("Tahoma", 8.25F, FontStyle.Bold), .AutoSize = True, .Padding = New Padding(0, 8, 0, 0)}
        tlp.Controls.Add(lblU, 0, r) : tlp.SetColumnSpan(lblU, 3)
        r += 1 : alturas.Add(22)
        cboMatBase = AgregarFilaElem(tlp, r, "Mat. aporte", False, 0) : r += 1 : alturas.Add(28)

        lblCascada = New Label With {
            .Text = "Cascada: —", .AutoSize = True,
            .Font = New Font("Tahoma", 7.5F, FontStyle.Italic),
            .ForeColor = Color.FromArgb(80, 80, 80),
            .Padding = New Padding(0, 8, 0, 0)
        }
        tlp.Controls.Add(lblCascada, 0, r) : tlp.SetColumnSpan(lblCascada, 3)
        r += 1 : alturas.Add(28)

        Dim flpAcc As New FlowLayoutPanel With {
            .AutoSize = True,
            .FlowDirection = FlowDirection.LeftToRight
        }
        btCascada = New Button With {.Text = "Rellenar cascada", .AutoSize = True, .Font = New Font("Tahoma", 8)}
        btPropagar = New Button With {.Text = "Propagar →", .AutoSize = True, .Font = New Font("Tahoma", 8)}
        AddHandler btCascada.Click, AddressOf OnRellenarCascada
        AddHandler btPropagar.Click, AddressOf OnPropagarElementos
        flpAcc.Controls.Add(btCascada)
        flpAcc.Controls.Add(btPropagar)
        ' This button row sits at index 18, the last row, so r is not advanced. Its height is
        ' still added so that RowCount matches the number of rows.
        tlp.Controls.Add(flpAcc, 0, r) : tlp.SetColumnSpan(flpAcc, 3)
        alturas.Add(30)

        ' The events are wired only after all rows exist, because the handlers refer to controls
        ' created above.
        AddHandler selMaterial1.SeleccionCambiada, AddressOf OnCambiarMaterial1
        AddHandler selMaterial2.SeleccionCambiada, AddressOf OnCambiarMaterial2
        AddHandler selMaterial1.AlturaCambiada, AddressOf AlturaSelector1
        AddHandler selMaterial2.AlturaCambiada, AddressOf AlturaSelector2
        AddHandler cboElem1.SelectedIndexChanged, AddressOf OnCambiarElemento1
        AddHandler cboElem2.SelectedIndexChanged, AddressOf OnCambiarElemento2

        tlp.RowCount = alturas.Count
        For Each h In alturas
            tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, h))
        Next

        _tlpElementos = tlp
        pnl.Controls.Add(tlp)
        Return pnl
    End Function

    ''' <summary>
    ''' Sets the material row height to the selector's Alto plus 4; for example, Alto 60 gives a row
    ''' of 64. lado 1 picks side 1 and any other value picks side 2. The method does nothing before
    ''' the panel is built or when the stored row index is out of range.
    ''' </summary>
    Private Sub AjustarFilaMaterial(lado As Integer)
        If _tlpElementos Is Nothing Then Return
        Dim sel As SelectorMaterialExtremo = If(lado = 1, selMaterial1, selMaterial2)
        Dim fila = If(lado = 1, _filaMaterial1, _filaMaterial2)
        If sel Is Nothing OrElse fila < 0 OrElse fila >= _tlpElementos.RowStyles.Count Then Return
        _tlpElementos.RowStyles(fila).Height = sel.Alto + 4
    End Sub

    ''' <summary>
    ''' Places a "Material" label in column 0 and the selector container in column 1. Docking is
    ''' turned off so the fixed 140×42 size and the top-left anchor take effect. The selector starts
    ''' disabled with a prompt to pick a union in the grid.
    ''' </summary>
    Private Function AgregarFilaMaterial(tlp As TableLayoutPanel, fila As Integer) As SelectorMaterialExtremo
        tlp.Controls.Add(New Label With {
            .Text = "Material", .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.TopLeft,
            .Font = New Font("Tahoma", 8.25F),
            .Padding = New Padding(0, 4, 0, 0)
        }, 0, fila)

        Dim sel As New SelectorMaterialExtremo("(filtrar…)")
        sel.Contenedor.Dock = DockStyle.None
        sel.Contenedor.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        sel.Contenedor.Size = New Size(140, 42)
        sel.TextoVacio = "Seleccione una unión en la rejilla"
        sel.Habilitar(False)
        tlp.Controls.Add(sel.Contenedor, 1, fila)
        Return sel
    End Function

    ''' <summary>
    ''' The description box spans columns 1–2. It is read-only and disabled, shows "—" until filled,
    ''' and returns so the caller can write into it.
    ''' </summary>
    Private Function AgregarFilaDescripcion(tlp As TableLayoutPanel, fila As Integer) As TextBox
        tlp.Controls.Add(New Label With {
            .Text = "Descripción", .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.TopLeft,
            .Font = New Font("Tahoma", 7.5F),
            .ForeColor = Color.FromArgb(90, 90, 90)
        }, 0, fila)

        Dim txt As New TextBox With {
            .Text = "—", .ReadOnly = True, .Enabled = False,
            .Multiline = True, .Dock = DockStyle.Fill,
            .Font = New Font("Tahoma", 7.5F),
            .BackColor = Color.FromArgb(245, 245, 245),
            .Margin = New Padding(0, 1, 0, 3)
        }
        tlp.Controls.Add(txt, 1, fila)
        tlp.SetColumnSpan(txt, 2)
        Return txt
    End Function

    ''' <summary>
    ''' Fills column 0 with the label and column 1 with a new combo. Column 2 gets an empty label
    ''' when conEp is False. When conEp is True, it gets a read-only box stored in txtEpGrupo1 if
    ''' ladoEp is 1, otherwise in txtEpGrupo2.
    ''' </summary>
    Private Function AgregarFilaElem(tlp As TableLayoutPanel, fila As Integer, etiqueta As String,
                                     conEp As Boolean, ladoEp As Integer) As ComboBox
        tlp.Controls.Add(New Label With {
            .Text = etiqueta, .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Tahoma", 8.25F)
        }, 0, fila)

        Dim cbo = NuevoComboElem()
        tlp.Controls.Add(cbo, 1, fila)

        If Not conEp Then
            tlp.Controls.Add(New Label With {.Text = "", .AutoSize = True}, 2, fila)
        Else
            Dim ep As New TextBox With {
                .Text = "—", .ReadOnly = True, .Enabled = False,
                .Dock = DockStyle.Fill,
                .Font = New Font("Tahoma", 7.5F),
                .BackColor = Color.FromArgb(245, 245, 245)
            }
            If ladoEp = 1 Then txtEpGrupo1 = ep Else txtEpGrupo2 = ep
            tlp.Controls.Add(ep, 2, fila)
        End If

        Return cbo
    End Function

    ''' <summary>
    ''' DropDownList limits input to catalog items. With IntegralHeight off, MaxDropDownItems caps
    ''' the list at 16 visible entries before it scrolls.
    ''' </summary>
    Private Shared Function NuevoComboElem() As ComboBox
        Return New ComboBox With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font("Tahoma", 8.25F),
            .Width = 130,
            .Anchor = AnchorStyles.Left,
            .IntegralHeight = False,
            .MaxDropDownItems = 16
        }
    End Function

    ''' <summary>
    ''' The catalogs are loaded once. The method returns early only when the flag is set and
    ''' cboElem1 already has a DataSource, so a lost binding triggers a reload. The flag is set
    ''' before loading, so the DataSource check is what allows a retry after a failed load. The
    ''' colada catalog depends on _asunto.
    ''' </summary>
    Private Sub AsegurarCatalogosElementos()
        If _funcionesUi Is Nothing Then Return
        If _catalogosElementosCargados AndAlso cboElem1 IsNot Nothing AndAlso cboElem1.DataSource IsNot Nothing Then Return
        _catalogosElementosCargados = True

        Dim listaElem = PorcentajeEndConfigUnionesPersistencia.CargarCatalogoTipoPieza(_funcionesUi)
        Dim listaDia = PorcentajeEndConfigUnionesPersistencia.CargarCatalogoDiametro(_funcionesUi)
        Dim listaRat = PorcentajeEndConfigUnionesPersistencia.CargarCatalogoRating(_funcionesUi)
        Dim listaCol = PorcentajeEndConfigUnionesPersistencia.CargarCatalogoColada(_funcionesUi, _asunto)
        Dim listaMat = PorcentajeEndConfigUnionesPersistencia.CargarCatalogoMaterialBase(_funcionesUi)

        EnlazarCombo(cboElem1, listaElem)
        EnlazarCombo(cboElem2, listaElem)
        EnlazarCombo(cboDia1, listaDia)
        EnlazarCombo(cboDia2, listaDia)
        EnlazarCombo(cboRat1, listaRat)
        EnlazarCombo(cboRat2, listaRat)
        EnlazarCombo(cboCol1, listaCol)
        EnlazarCombo(cboCol2, listaCol)
        EnlazarCombo(cboMatBase, listaMat)

        ' The shared width is computed from the tipo, diámetro, rating and material base lists
        ' only. It is then applied to all nine combos, including the colada ones.
        Dim ancho = CalcularAnchoComunCombos(New List(Of List(Of PorcentajeEndConfigUnionesPersistencia.ItemCat)) From {
            listaElem, listaDia, listaRat, listaMat
        })
        For Each c As ComboBox In {cboElem1, cboElem2, cboDia1, cboDia2, cboRat1, cboRat2, cboCol1, cboCol2, cboMatBase}
            If c IsNot Nothing Then
                c.Width = ancho
                ' The dropdown width is clamped to 160–320 px: a width of 130 gives 160, 250 stays
                ' 250, and 400 gives 320.
                c.DropDownWidth = Math.Min(Math.Max(ancho, 160), 320)
            End If
        Next
        If selMaterial1 IsNot Nothing Then selMaterial1.AjustarAncho(ancho)
        If selMaterial2 IsNot Nothing Then selMaterial2.AjustarAncho(ancho)
    End Sub

#End Region

#Region "Material por extremo · automático"

    ''' <summary>Asigna automáticamente el material de los extremos: primero simula,
    ''' y según la respuesta asigna lo que falta o deshace lo automático.</summary>
    Private Sub OnMaterialAutomatico(sender As Object, e As EventArgs)
        ' The simulation and the count of ends already set automatically both run before the user
        ' is asked anything. The simulation passes employee 0 and the action "simular".
        If _asunto <= 0 Then
            MessageBox.Show(Me, "Elige un asunto antes de asignar material.", "Material automático",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The previous cursor is restored explicitly on each path, success or error, rather than
        ' in a Finally block.
        Dim cursorPrevio = Cursor
        Cursor = Cursors.WaitCursor
        Dim res As PorcentajeEndConfigUnionesPersistencia.ResumenMaterialExtremo
        Dim auto As Integer
        Try
            res = PorcentajeEndConfigUnionesPersistencia.EjecutarMaterialExtremo(_funcionesUi, _asunto, "simular", 0)
            auto = PorcentajeEndConfigUnionesPersistencia.ContarMaterialExtremoAuto(_funcionesUi, _asunto)
        Catch ex As Exception
            Cursor = cursorPrevio
            MessageBox.Show(Me, "No se pudo calcular la asignación: " & ex.Message, "Material automático",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        Cursor = cursorPrevio

        Dim sb As New System.Text.StringBuilder()
        If res.Extremos > 0 Then
            sb.AppendLine("Se pueden resolver " & res.Extremos.ToString("N0") & " extremos sin ambigüedad:")
            sb.AppendLine("  · " & res.PorSpool.ToString("N0") & " por el MTO de su spool")
            sb.AppendLine("  · " & res.PorIsometrico.ToString("N0") & " por el del isométrico, al no haber MTO del spool")
        Else
            sb.AppendLine("No queda ningún extremo que se pueda resolver sin ambigüedad.")
        End If
        sb.AppendLine()
        sb.AppendLine("Ya hay " & auto.ToString("N0") & " extremos con material puesto automáticamente.")
        sb.AppendLine()
        sb.AppendLine("Sí = asignar lo que falta")
        sb.AppendLine("No = deshacer lo automático")
        sb.AppendLine("Cancelar = dejarlo como está")

        Dim resp = MessageBox.Show(Me, sb.ToString(), "Material automático",
                                   MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
        If resp = DialogResult.Cancel Then Return
        ' Yes does nothing when the simulation found no resolvable ends. No always runs
        ' "deshacer", even when the automatic count is zero.
        If resp = DialogResult.Yes AndAlso res.Extremos = 0 Then Return

        Dim accion = If(resp = DialogResult.Yes, "asignar", "deshacer")
        Cursor = Cursors.WaitCursor
        Try
            Dim r = PorcentajeEndConfigUnionesPersistencia.EjecutarMaterialExtremo(
                        _funcionesUi, _asunto, accion, EmpleadoAuth())
            Cursor = cursorPrevio
            ' The count is queried again after the action, so the message reports the state the
            ' persistence layer now holds, not one computed here.
            Dim despues = PorcentajeEndConfigUnionesPersistencia.ContarMaterialExtremoAuto(_funcionesUi, _asunto)
            MessageBox.Show(Me,
                If(accion = "asignar",
                   "Asignados " & r.Extremos.ToString("N0") & " extremos.",
                   "Quitada la asignación automática.") &
                vbCrLf & "Ahora hay " & despues.ToString("N0") & " extremos con material automático.",
                "Material automático", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            Cursor = cursorPrevio
            MessageBox.Show(Me, "No se pudo completar: " & ex.Message, "Material automático",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' The editor elements are reloaded only when a union is open, so the material shown
        ' reflects the assignment that was just made or undone.
        If _idUnionEditor > 0 Then CargarEditorElementos(_idUnionEditor)
    End Sub

    ''' <summary>auth_id del editor como numerico, o 0 si no cuadra.</summary>
    Private Function EmpleadoAuth() As Integer
        ' A Nothing value becomes "", and the text is trimmed before parsing. For example, " 37 "
        ' gives 37, while "abc", "0" and "-5" all give 0.
        Dim n As Integer = 0
        If Integer.TryParse((If(_auth_id, "")).Trim(), n) AndAlso n > 0 Then Return n
        Return 0
    End Function

#End Region

End Class
