Partial Public Class PorcentajeEnd_ConfigUniones
    Inherits System.Windows.Forms.Form

    Private Sub ConstruirUi()
        Dim rootLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 5,
            .Padding = New Padding(8)
        }
        rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))   ' estado
        rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 200))  ' filtros (altura fija)
        rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 40))   ' botones reordenador
        rootLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))   ' grilla trabajo + panel edición
        rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 26))   ' resumen inferior

        lblEstado = New Label() With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Tahoma", 8.25F, FontStyle.Regular),
            .Text = "Configuración uniones · ISO/unión con búsqueda · orden de cadena"
        }

        ' ---- Panel datos: filtros (izq) + motivo nueva unión + eliminadas ----
        Dim gridLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 5,
            .RowCount = 1,
            .Padding = New Padding(0)
        }
        gridLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 240)) ' Isométrico
        gridLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 190)) ' Unión ISO
        gridLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 210)) ' Consultar
        gridLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 180)) ' Motivo nueva unión
        gridLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))  ' Uniones eliminadas

        Dim grpIso As New GroupBox() With {
            .Text = "Isométrico",
            .Dock = DockStyle.Fill,
            .Font = New Font("Tahoma", 8.25F),
            .Padding = New Padding(6)
        }
        grpIso.Controls.Add(CrearTlpBuscador("tb_cfg_iso", tbIso, lbxIso,
            AddressOf OnIsoTextChanged,
            AddressOf OnIsoClick,
            AddressOf OnIsoLbxKeyUp,
            AddressOf OnIsoSeleccion,
            permitirTextoLibre:=False))

        Dim grpUnion As New GroupBox() With {
            .Text = "Unión (ISO)",
            .Dock = DockStyle.Fill,
            .Font = New Font("Tahoma", 8.25F),
            .Padding = New Padding(6)
        }
        Dim tlpUnion As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2
        }
        tlpUnion.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        tlpUnion.RowStyles.Add(New RowStyle(SizeType.Absolute, 22))
        tlpUnion.Controls.Add(CrearTlpBuscador("tb_cfg_union", tbUnion, lbxUnion,
            AddressOf OnUnionTextChanged,
            AddressOf OnUnionClick,
            AddressOf OnUnionLbxKeyUp,
            AddressOf OnUnionSeleccion,
            permitirTextoLibre:=True), 0, 0)
        lblHintUnion = New Label() With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Tahoma", 7.5F, FontStyle.Italic),
            .ForeColor = Color.FromArgb(80, 80, 80),
            .Text = "Elija ISO · liste uniones · o escriba cod nuevo"
        }
        tlpUnion.Controls.Add(lblHintUnion, 0, 1)
        grpUnion.Controls.Add(tlpUnion)

        Dim panelFiltros As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .Padding = New Padding(8, 4, 0, 0)
        }

        Dim panelCampoTaller As New FlowLayoutPanel() With {
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .Margin = New Padding(0, 0, 0, 2)
        }
        rbTodo = New RadioButton() With {
            .Text = "Todos",
            .AutoSize = True,
            .Checked = True,
            .Font = New Font("Tahoma", 8.25F),
            .Margin = New Padding(0, 0, 8, 0)
        }
        rbCampo = New RadioButton() With {
            .Text = "Campo",
            .AutoSize = True,
            .Font = New Font("Tahoma", 8.25F),
            .Margin = New Padding(0, 0, 8, 0)
        }
        rbTaller = New RadioButton() With {
            .Text = "Taller",
            .AutoSize = True,
            .Font = New Font("Tahoma", 8.25F),
            .Margin = New Padding(0)
        }
        panelCampoTaller.Controls.Add(rbTodo)
        panelCampoTaller.Controls.Add(rbCampo)
        panelCampoTaller.Controls.Add(rbTaller)

        chkIncompletos = New CheckBox() With {
            .Text = "Solo incompletos",
            .AutoSize = True,
            .Font = New Font("Tahoma", 8.25F)
        }
        chkSinOrden = New CheckBox() With {
            .Text = "Sin orden",
            .AutoSize = True,
            .Font = New Font("Tahoma", 8.25F)
        }
        btConsultar = New Button() With {
            .Text = "Consultar",
            .AutoSize = True,
            .Font = New Font("Tahoma", 8.25F),
            .Margin = New Padding(0, 8, 0, 0)
        }
        AddHandler btConsultar.Click, Sub() Consultar()

        panelFiltros.Controls.Add(panelCampoTaller)
        panelFiltros.Controls.Add(chkIncompletos)
        panelFiltros.Controls.Add(chkSinOrden)
        panelFiltros.Controls.Add(btConsultar)

        ' Motivo de carga para nueva unión
        Dim grpMotivoNuevaUnion As New GroupBox() With {
            .Dock = DockStyle.Fill,
            .Text = "Motivo nueva unión",
            .Font = New Font("Tahoma", 8.25F),
            .Padding = New Padding(6)
        }
        Dim tlpMotivoNuevaUnion As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 4
        }
        tlpMotivoNuevaUnion.RowStyles.Add(New RowStyle(SizeType.Absolute, 26))
        tlpMotivoNuevaUnion.RowStyles.Add(New RowStyle(SizeType.Absolute, 24))
        tlpMotivoNuevaUnion.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        tlpMotivoNuevaUnion.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        cboMotivoNuevaUnion = New ComboBox() With {
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font("Tahoma", 8.25F),
            .IntegralHeight = False
        }
        tbMotivoDetalle = New TextBox() With {
            .Dock = DockStyle.Fill,
            .Font = New Font("Tahoma", 8.0F),
            .MaxLength = 250
        }
        btAplicarMotivo = New Button() With {
            .Text = "Aplicar a selección",
            .Dock = DockStyle.Fill,
            .Font = New Font("Tahoma", 8.0F)
        }
        AddHandler btAplicarMotivo.Click, AddressOf OnAplicarMotivoNuevaUnion
        Dim lblMotivoNuevaUnion As New Label() With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.TopLeft,
            .Font = New Font("Tahoma", 7.25F, FontStyle.Italic),
            .ForeColor = Color.FromArgb(80, 80, 80),
            .Text = "Filtro + alta/insertar/reemplazar. Detalle opcional."
        }
        tlpMotivoNuevaUnion.Controls.Add(cboMotivoNuevaUnion, 0, 0)
        tlpMotivoNuevaUnion.Controls.Add(tbMotivoDetalle, 0, 1)
        tlpMotivoNuevaUnion.Controls.Add(btAplicarMotivo, 0, 2)
        tlpMotivoNuevaUnion.Controls.Add(lblMotivoNuevaUnion, 0, 3)
        grpMotivoNuevaUnion.Controls.Add(tlpMotivoNuevaUnion)

        ' ---- Panel derecha: uniones eliminadas por el usuario + restaurar ----
        Dim grpEliminadas As New GroupBox() With {
            .Dock = DockStyle.Fill,
            .Text = "Uniones eliminadas (restaurar)",
            .Font = New Font("Tahoma", 8.25F),
            .Padding = New Padding(4)
        }
        Dim tlpEliminadas As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3
        }
        tlpEliminadas.RowStyles.Add(New RowStyle(SizeType.Absolute, 18))
        tlpEliminadas.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        tlpEliminadas.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))

        lblEliminadasMeta = New Label() With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Tahoma", 7.5F, FontStyle.Italic),
            .Text = "ISO del buscador · vacío = todo el asunto"
        }

        dgvEliminadas = New DataGridView()
        PorcentajeEndGridEstilo.PrepararGrid(dgvEliminadas, "pe_config_uniones_elim")
        dgvEliminadas.Dock = DockStyle.Fill
        dgvEliminadas.ReadOnly = True
        dgvEliminadas.AllowUserToAddRows = False
        dgvEliminadas.MultiSelect = False
        dgvEliminadas.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvEliminadas.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells

        Dim pnlEliminadasBtns As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False
        }
        btRestaurarEliminada = New Button() With {.Text = "Restaurar", .AutoSize = True, .Font = New Font("Tahoma", 8.0F)}
        btRefrescarEliminadas = New Button() With {.Text = "Actualizar", .AutoSize = True, .Font = New Font("Tahoma", 8.0F)}
        AddHandler btRestaurarEliminada.Click, AddressOf OnRestaurarEliminada
        AddHandler btRefrescarEliminadas.Click, Sub() CargarUnionesEliminadas()
        pnlEliminadasBtns.Controls.Add(btRestaurarEliminada)
        pnlEliminadasBtns.Controls.Add(btRefrescarEliminadas)

        tlpEliminadas.Controls.Add(lblEliminadasMeta, 0, 0)
        tlpEliminadas.Controls.Add(dgvEliminadas, 0, 1)
        tlpEliminadas.Controls.Add(pnlEliminadasBtns, 0, 2)
        grpEliminadas.Controls.Add(tlpEliminadas)

        gridLayout.Controls.Add(grpIso, 0, 0)
        gridLayout.Controls.Add(grpUnion, 1, 0)
        gridLayout.Controls.Add(panelFiltros, 2, 0)
        gridLayout.Controls.Add(grpMotivoNuevaUnion, 3, 0)
        gridLayout.Controls.Add(grpEliminadas, 4, 0)

        ' ---- Barra herramientas reordenador ----
        Dim herramientasLayout As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .Padding = New Padding(0, 4, 0, 0)
        }

        btSubir = New Button() With {.Text = "↑ Orden", .AutoSize = True, .Font = New Font("Tahoma", 8.25F)}
        btBajar = New Button() With {.Text = "↓ Orden", .AutoSize = True, .Font = New Font("Tahoma", 8.25F)}
        btAsignarOrden = New Button() With {.Text = "Asignar al final", .AutoSize = True, .Font = New Font("Tahoma", 8.25F)}
        btMarcarRevisada = New Button() With {.Text = "Marcar cadena revisada", .AutoSize = True, .Font = New Font("Tahoma", 8.25F)}
        btNuevaUnion = New Button() With {.Text = "Nueva al final", .AutoSize = True, .Font = New Font("Tahoma", 8.25F)}
        btInsertarEntre = New Button() With {.Text = "Insertar después", .AutoSize = True, .Font = New Font("Tahoma", 8.25F)}
        btReemplazar = New Button() With {.Text = "Reemplazar", .AutoSize = True, .Font = New Font("Tahoma", 8.25F)}
        btMaterialAuto = New Button() With {.Text = "Material automático…", .AutoSize = True, .Font = New Font("Tahoma", 8.25F)}
        AddHandler btMaterialAuto.Click, AddressOf OnMaterialAutomatico
        AddHandler btSubir.Click, Sub() SubirOrdenSeleccion()
        AddHandler btBajar.Click, Sub() BajarOrdenSeleccion()
        AddHandler btAsignarOrden.Click, AddressOf OnAsignarOrden
        AddHandler btMarcarRevisada.Click, AddressOf OnMarcarRevisada
        AddHandler btNuevaUnion.Click, AddressOf OnNuevaUnionAlFinal
        AddHandler btInsertarEntre.Click, AddressOf OnInsertarEntre
        AddHandler btReemplazar.Click, AddressOf OnReemplazarUnion

        herramientasLayout.Controls.Add(btSubir)
        herramientasLayout.Controls.Add(btBajar)
        herramientasLayout.Controls.Add(btAsignarOrden)
        herramientasLayout.Controls.Add(btMarcarRevisada)
        herramientasLayout.Controls.Add(btNuevaUnion)
        herramientasLayout.Controls.Add(btInsertarEntre)
        herramientasLayout.Controls.Add(btReemplazar)
        herramientasLayout.Controls.Add(btMaterialAuto)

        ' ---- Grilla principal ----
        Dim pnlGrid As New Panel() With {.Dock = DockStyle.Fill}
        Dim tlpTrabajo As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Padding = New Padding(0)
        }
        tlpTrabajo.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        tlpTrabajo.RowStyles.Add(New RowStyle(SizeType.Absolute, 22))

        lblConteo = New Label() With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Tahoma", 8.25F),
            .Text = "Filas: 0"
        }

        dgv = New DataGridView()
        PorcentajeEndGridEstilo.PrepararGrid(dgv, "pe_config_uniones")
        dgv.Dock = DockStyle.Fill
        dgv.ReadOnly = True
        dgv.AllowUserToAddRows = False
        dgv.AllowUserToDeleteRows = False
        dgv.MultiSelect = True
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
        AddHandler dgv.DataBindingComplete, AddressOf OnGridDataBindingComplete
        AddHandler dgv.CellFormatting, AddressOf OnGridCellFormatting
        AddHandler dgv.SelectionChanged, AddressOf OnGridSelectionChangedEditor

        tlpTrabajo.Controls.Add(dgv, 0, 0)
        tlpTrabajo.Controls.Add(lblConteo, 0, 1)
        pnlGrid.Controls.Add(tlpTrabajo)

        ' ---- Grilla + panel edición (altura completa; sin quedar cortado bajo la grilla) ----
        Dim mainLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(0)
        }
        mainLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        mainLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 420))
        mainLayout.Controls.Add(pnlGrid, 0, 0)
        mainLayout.Controls.Add(ConstruirPanelEditor(), 1, 0)

        lblResumenInferior = New Label() With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Tahoma", 8.0F),
            .ForeColor = Color.FromArgb(40, 40, 40),
            .BackColor = Color.FromArgb(245, 248, 250),
            .Padding = New Padding(6, 0, 0, 0),
            .Text = "Resumen · seleccione una unión"
        }

        rootLayout.Controls.Add(lblEstado, 0, 0)
        rootLayout.Controls.Add(gridLayout, 0, 1)
        rootLayout.Controls.Add(herramientasLayout, 0, 2)
        rootLayout.Controls.Add(mainLayout, 0, 3)
        rootLayout.Controls.Add(lblResumenInferior, 0, 4)

        Me.Controls.Add(rootLayout)
    End Sub

    ''' <summary>TextBox + ListBox de búsqueda; permitirTextoLibre permite cod de union nueva.</summary>
    Private Function CrearTlpBuscador(nombreTb As String, ByRef tb As TextBox, ByRef lbx As ListBox,
                                      handlerTextChanged As EventHandler,
                                      handlerTbClick As EventHandler,
                                      handlerLbxKeyUp As KeyEventHandler,
                                      handlerLbxSeleccion As EventHandler,
                                      permitirTextoLibre As Boolean) As TableLayoutPanel
        Dim contenedor As New TableLayoutPanel() With {
            .Name = "tlp_buscador_" & nombreTb,
            .ColumnCount = 1,
            .RowCount = 2,
            .Dock = DockStyle.Fill
        }
        contenedor.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        contenedor.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        tb = _funcionesUi.crear_cuadro_herramienta(2, nombreTb, "", "", 1)
        tb.Dock = DockStyle.Fill
        tb.Tag = If(permitirTextoLibre, "libre", "catalogo")
        AddHandler tb.TextChanged, handlerTextChanged
        AddHandler tb.Click, handlerTbClick
        AddHandler tb.GotFocus, handlerTbClick
        AddHandler tb.KeyDown, AddressOf OnBuscadorTbKeyDown
        AddHandler tb.Leave, AddressOf OnBuscadorTbLeave

        lbx = _funcionesUi.crear_cuadro_herramienta(9, "lbx_" & nombreTb, "", "", 1)
        lbx.Visible = False
        lbx.Dock = DockStyle.Fill
        AddHandler lbx.KeyUp, handlerLbxKeyUp
        AddHandler lbx.Click, handlerLbxSeleccion
        AddHandler lbx.DoubleClick, handlerLbxSeleccion

        contenedor.Controls.Add(tb, 0, 0)
        contenedor.Controls.Add(lbx, 0, 1)
        Return contenedor
    End Function

    Private Sub CargarCatalogoIso()
        _catalogoIso.Clear()
        If _asunto <= 0 OrElse _funcionesUi Is Nothing Then Return
        Try
            BuscadorListaColumna.AnadirFilasTabla(_funcionesUi.Consulta_datatable(PorcentajeEndConfigUnionesConsultas.SqlCatalogoIsometricos(_asunto)), _catalogoIso)
        Catch ex As Exception
            _catalogoIso.Clear()
            If lblEstado IsNot Nothing Then lblEstado.Text = "Error al cargar isométricos: " & ex.Message
        End Try
    End Sub

    Private Sub CargarCatalogoUniones(idIsometrico As Integer)
        _catalogoUnion.Clear()
        If idIsometrico <= 0 OrElse _funcionesUi Is Nothing Then Return
        Try
            BuscadorListaColumna.AnadirFilasTabla(_funcionesUi.Consulta_datatable(PorcentajeEndConfigUnionesConsultas.SqlCatalogoUnionesIso(idIsometrico)), _catalogoUnion)
        Catch ex As Exception
            _catalogoUnion.Clear()
            If lblEstado IsNot Nothing Then lblEstado.Text = "Error al cargar uniones del isométrico: " & ex.Message
        End Try
    End Sub

    Private Shared Sub PrepararTextBoxParaEdicion(tb As TextBox)
        If tb Is Nothing Then Return
        tb.ReadOnly = False
        If String.IsNullOrEmpty(tb.Text) Then Return
        tb.SelectionStart = 0
        tb.SelectionLength = tb.Text.Length
    End Sub

    Private Sub FiltrarListado(tb As TextBox, lbx As ListBox, catalogo As List(Of String), minChars As Integer)
        If tb Is Nothing OrElse lbx Is Nothing OrElse catalogo Is Nothing Then Return
        If tb.ReadOnly Then Return
        Dim fil As String() = BuscadorListaColumna.FiltrarCatalogo(tb.Text, catalogo, "", minChars)
        lbx.Items.Clear()
        If fil.Length = 0 Then
            lbx.Visible = False
            Return
        End If
        lbx.Items.AddRange(fil)
        lbx.Visible = True
        lbx.BringToFront()
        If lbx.SelectedIndex < 0 Then
            lbx.SelectedIndex = 0
        End If
    End Sub

    Private Sub ConfirmarSeleccion(tb As TextBox, lbx As ListBox, ByRef idOut As Integer, dejarEditable As Boolean)
        If tb Is Nothing OrElse lbx Is Nothing Then Return
        Dim elegido As String = Nothing
        If lbx.Visible AndAlso lbx.SelectedIndex >= 0 AndAlso lbx.SelectedIndex < lbx.Items.Count Then
            elegido = Convert.ToString(lbx.Items(lbx.SelectedIndex), System.Globalization.CultureInfo.InvariantCulture)
        ElseIf lbx.Visible AndAlso lbx.Items.Count > 0 Then
            elegido = Convert.ToString(lbx.Items(0), System.Globalization.CultureInfo.InvariantCulture)
        End If
        If String.IsNullOrWhiteSpace(elegido) Then
            idOut = BuscadorListaColumna.IdDesdeTexto(tb.Text, _funcionesUi, "")
            Return
        End If

        _suppressBuscadorText = True
        Try
            tb.Text = elegido
        Finally
            _suppressBuscadorText = False
        End Try

        idOut = BuscadorListaColumna.IdDesdeTexto(elegido, _funcionesUi, "")
        lbx.Visible = False
        tb.ReadOnly = Not dejarEditable
    End Sub

    Private Sub OnIsoClick(sender As Object, e As EventArgs)
        PrepararTextBoxParaEdicion(tbIso)
    End Sub

    Private Sub OnUnionClick(sender As Object, e As EventArgs)
        PrepararTextBoxParaEdicion(tbUnion)
    End Sub

    Private Sub OnIsoTextChanged(sender As Object, e As EventArgs)
        If _suppressBuscadorText Then Return
        FiltrarListado(tbIso, lbxIso, _catalogoIso, 2)
        Dim idTyped As Integer = BuscadorListaColumna.IdDesdeTexto(If(tbIso Is Nothing, "", tbIso.Text), _funcionesUi, "")
        If idTyped = _idIsoFiltro Then Return
        If idTyped = 0 Then
            If tbIso IsNot Nothing AndAlso tbIso.Text.Trim().StartsWith("(") Then Return
            LimpiarFiltroUnion()
        End If
    End Sub

    Private Sub OnUnionTextChanged(sender As Object, e As EventArgs)
        If _suppressBuscadorText Then Return
        If _idIsoFiltro <= 0 Then
            If lbxUnion IsNot Nothing Then
                lbxUnion.Items.Clear()
                lbxUnion.Visible = False
            End If
            Return
        End If
        FiltrarListado(tbUnion, lbxUnion, _catalogoUnion, 1)
        Dim idTyped As Integer = BuscadorListaColumna.IdDesdeTexto(If(tbUnion Is Nothing, "", tbUnion.Text), _funcionesUi, "")
        If idTyped <= 0 Then _idUnionFiltro = 0
    End Sub

    Private Sub OnIsoLbxKeyUp(sender As Object, e As KeyEventArgs)
        If e.KeyCode <> Keys.Enter Then Return
        e.SuppressKeyPress = True
        OnIsoSeleccion(sender, EventArgs.Empty)
    End Sub

    Private Sub OnUnionLbxKeyUp(sender As Object, e As KeyEventArgs)
        If e.KeyCode <> Keys.Enter Then Return
        e.SuppressKeyPress = True
        OnUnionSeleccion(sender, EventArgs.Empty)
    End Sub

    Private Sub OnBuscadorTbKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode <> Keys.Enter Then Return
        e.SuppressKeyPress = True
        If sender Is tbIso Then
            OnIsoSeleccion(sender, EventArgs.Empty)
        ElseIf sender Is tbUnion Then
            OnUnionSeleccion(sender, EventArgs.Empty)
        End If
    End Sub

    Private Sub OnBuscadorTbLeave(sender As Object, e As EventArgs)
        BeginInvoke(New MethodInvoker(Sub()
                                          If ActiveControl Is lbxIso OrElse ActiveControl Is lbxUnion Then Return
                                          If lbxIso IsNot Nothing Then lbxIso.Visible = False
                                          If lbxUnion IsNot Nothing Then lbxUnion.Visible = False
                                      End Sub))
    End Sub

    Private Sub OnIsoSeleccion(sender As Object, e As EventArgs)
        ConfirmarSeleccion(tbIso, lbxIso, _idIsoFiltro, dejarEditable:=False)
        If _idIsoFiltro > 0 Then
            CargarCatalogoUniones(_idIsoFiltro)
            LimpiarFiltroUnion(mantenerCatalogo:=True)
            If lblHintUnion IsNot Nothing Then
                lblHintUnion.Text = "Uniones del ISO · o escriba cod nuevo para alta"
            End If
        Else
            LimpiarFiltroUnion()
        End If
        ' rejilla principal no depende de ISO en Configuración
    End Sub

    Private Sub OnUnionSeleccion(sender As Object, e As EventArgs)
        If lbxUnion IsNot Nothing AndAlso lbxUnion.Visible AndAlso lbxUnion.Items.Count > 0 Then
            ConfirmarSeleccion(tbUnion, lbxUnion, _idUnionFiltro, dejarEditable:=True)
            Return
        End If
        _idUnionFiltro = BuscadorListaColumna.IdDesdeTexto(If(tbUnion Is Nothing, "", tbUnion.Text), _funcionesUi, "")
        If lbxUnion IsNot Nothing Then lbxUnion.Visible = False
        If tbUnion IsNot Nothing Then tbUnion.ReadOnly = False
    End Sub

    Private Sub LimpiarFiltroUnion(Optional mantenerCatalogo As Boolean = False)
        _idUnionFiltro = 0
        If Not mantenerCatalogo Then _catalogoUnion.Clear()
        If tbUnion IsNot Nothing Then
            _suppressBuscadorText = True
            Try
                tbUnion.Text = ""
                tbUnion.ReadOnly = False
            Finally
                _suppressBuscadorText = False
            End Try
        End If
        If lbxUnion IsNot Nothing Then
            lbxUnion.Items.Clear()
            lbxUnion.Visible = False
        End If
        If Not mantenerCatalogo AndAlso lblHintUnion IsNot Nothing Then
            lblHintUnion.Text = "Elija ISO · liste uniones · o escriba cod nuevo"
        End If
    End Sub

    Private Function CampoTallerSeleccionado() As String
        If rbCampo IsNot Nothing AndAlso rbCampo.Checked Then Return "C"
        If rbTaller IsNot Nothing AndAlso rbTaller.Checked Then Return "T"
        Return ""
    End Function


End Class
