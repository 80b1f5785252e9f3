''' <summary>Datos generales de la fila WPS (edición desde la ficha principal).</summary>
Public Class HomologacionWpsDatosEditForm
    Inherits Form

    ''' <summary>
    ''' Used only by ElegirMaterial to run the catalogue query that feeds the material selector.
    ''' </summary>
    Private ReadOnly _funciones As Funciones
    Private txtWps As TextBox
    Private txtPt As TextBox
    Private txtEsp1 As TextBox
    Private txtEsp2 As TextBox
    Private chkTodos As CheckBox
    ''' <summary>
    ''' The rod and electrode boxes are made read-only below, so their text changes only through the
    ''' selector button, which writes it as "(id) name".
    ''' </summary>
    Private txtVarilla As TextBox
    Private txtElectrodo As TextBox

    ''' <summary>
    ''' These properties hold the constructor values until OnAceptar overwrites them with the
    ''' trimmed text of the controls. On Cancelar they keep the initial values.
    ''' </summary>
    Property Procedimiento As String
    Property WpsPortugal As String
    Property Espesor1 As String
    Property Espesor2 As String
    Property TodosEspesores As Boolean
    Property AporteVarillaTexto As String
    Property AporteElectrodoTexto As String
    ''' <summary>
    ''' Set to True only in OnAceptar. It stays False when the dialog closes through Cancelar,
    ''' Escape or the window's close box.
    ''' </summary>
    Property Aceptado As Boolean

    Public Sub New(funciones As Funciones,
                   procedimientoInicial As String,
                   wpsPortugalInicial As String,
                   esp1 As String,
                   esp2 As String,
                   todosEsp As Boolean,
                   aporteVarilla As String,
                   aporteElectrodo As String)
        _funciones = funciones
        Procedimiento = If(procedimientoInicial, "")
        WpsPortugal = If(wpsPortugalInicial, "")
        Espesor1 = If(esp1, "")
        Espesor2 = If(esp2, "")
        TodosEspesores = todosEsp
        AporteVarillaTexto = If(aporteVarilla, "")
        AporteElectrodoTexto = If(aporteElectrodo, "")
        ' Must run after the properties are assigned, because NuevoTxt and the checkbox read them
        ' as their starting values.
        InicializarUi()
    End Sub

    Private Sub InicializarUi()
        Text = "Datos del WPS"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(520, 320)

        Dim tlp As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .Padding = New Padding(10),
            .RowCount = 8
        }
        ' The label column is fixed at 120 pixels and the control column takes the remaining
        ' width. Every row is a fixed 30 pixels high.
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        For i = 0 To 7
            tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
        Next

        txtWps = NuevoTxt(Procedimiento)
        txtPt = NuevoTxt(WpsPortugal)
        txtEsp1 = NuevoTxt(Espesor1)
        txtEsp2 = NuevoTxt(Espesor2)
        ' The checkbox goes straight into column 1 of row 4 without a label, so it lines up under
        ' the thickness fields.
        chkTodos = New CheckBox() With {.Text = "Todos los espesores", .Checked = TodosEspesores, .AutoSize = True, .Dock = DockStyle.Fill}
        txtVarilla = NuevoTxt(AporteVarillaTexto)
        txtVarilla.ReadOnly = True
        txtElectrodo = NuevoTxt(AporteElectrodoTexto)
        txtElectrodo.ReadOnly = True

        ' Etiqueta + control
        AnadirFila(tlp, 0, "Nombre WPS", txtWps)
        AnadirFila(tlp, 1, "WPS Portugal", txtPt)
        AnadirFila(tlp, 2, "Espesor min", txtEsp1)
        AnadirFila(tlp, 3, "Espesor max", txtEsp2)
        tlp.Controls.Add(chkTodos, 1, 4)
        ' Each lambda captures its own textbox, so the shared ElegirMaterial knows which field to
        ' fill.
        Dim rowVar = FilaSelector(txtVarilla, Sub() ElegirMaterial(txtVarilla))
        Dim rowEle = FilaSelector(txtElectrodo, Sub() ElegirMaterial(txtElectrodo))
        AnadirFila(tlp, 5, "Varilla", rowVar)
        AnadirFila(tlp, 6, "Electrodo", rowEle)

        ' Botones
        Dim fp = New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 44, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(0, 8, 10, 0)}
        Dim btnAceptar = New Button() With {.Text = "Aceptar", .AutoSize = True}
        ' Cancelar closes the dialog through its DialogResult without touching the properties.
        ' Aceptar has no DialogResult and closes from OnAceptar instead.
        Dim btnCancelar = New Button() With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel, .AutoSize = True}
        SolvirelUi.EstiloBotonPrimario(btnAceptar, 40)
        SolvirelUi.EstiloBotonSecundario(btnCancelar)
        AddHandler btnAceptar.Click, AddressOf OnAceptar
        fp.Controls.Add(btnCancelar)
        fp.Controls.Add(btnAceptar)
        ' The Fill table is added before the Bottom strip, so WinForms docks the strip first and
        ' the table fills only the space above it.
        Me.Controls.Add(tlp)
        Me.Controls.Add(fp)
        ' Enter runs OnAceptar and Escape acts as Cancelar.
        Me.AcceptButton = btnAceptar
        Me.CancelButton = btnCancelar
    End Sub

    Private Shared Function NuevoTxt(valor As String) As TextBox
        Return New TextBox() With {.Dock = DockStyle.Fill, .Text = If(valor, "")}
    End Function

    Private Shared Sub AnadirFila(tlp As TableLayoutPanel, fila As Integer, etiqueta As String, ctrl As Control)
        tlp.Controls.Add(New Label() With {.Text = etiqueta, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, fila)
        tlp.Controls.Add(ctrl, 1, fila)
    End Sub

    ''' <summary>
    ''' Builds a nested two-column row with the textbox stretched on the left and a 100-pixel button
    ''' on the right.
    ''' </summary>
    Private Shared Function FilaSelector(tb As TextBox, onClick As Action) As Control
        Dim tlp As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .Margin = New Padding(0)}
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 100))
        Dim btn As New Button() With {.Text = "Seleccionar…", .Dock = DockStyle.Fill}
        SolvirelUi.EstiloBotonSecundario(btn)
        ' The lambda drops the sender and event arguments that Click supplies, because the Action
        ' takes none.
        AddHandler btn.Click, Sub() onClick()
        tlp.Controls.Add(tb, 0, 0)
        tlp.Controls.Add(btn, 1, 0)
        Return tlp
    End Function

    Private Sub ElegirMaterial(tb As TextBox)
        ' The procedure receives an empty search argument. If it returns no table or no rows, the
        ' user is told and the textbox keeps its text.
        Dim dt = _funciones.Consulta_datatable("CALL sp_homolog_material_base_buscar('')")
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            MessageBox.Show("No hay materiales de aporte en el catálogo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' A Nothing result (nothing chosen) leaves the text unchanged. Otherwise the returned row
        ' must carry id_material_base and material_base; for example, id 7 and name "X" give "(7)
        ' X".
        Dim r = HomologacionSelectorDlg.Elegir(Me, "Seleccionar material de aporte", dt, True)
        If r IsNot Nothing Then
            tb.Text = "(" & Convert.ToString(r("id_material_base")) & ") " & Convert.ToString(r("material_base"))
        End If
    End Sub

    ''' <summary>
    ''' Thickness values are stored as trimmed strings with no numeric check. The caller receives
    ''' exactly what was typed.
    ''' </summary>
    Private Sub OnAceptar(sender As Object, e As EventArgs)
        Procedimiento = txtWps.Text.Trim()
        WpsPortugal = txtPt.Text.Trim()
        Espesor1 = txtEsp1.Text.Trim()
        Espesor2 = txtEsp2.Text.Trim()
        TodosEspesores = chkTodos.Checked
        AporteVarillaTexto = txtVarilla.Text.Trim()
        AporteElectrodoTexto = txtElectrodo.Text.Trim()
        Aceptado = True
        DialogResult = DialogResult.OK
        ' Setting DialogResult already ends a modal dialog. Close also ends it when the form is
        ' shown modelessly.
        Me.Close()
    End Sub

End Class

''' <summary>Editor de una fila de la tabla lógica homol_wps_hash.</summary>
Public Class HomologacionWpsHashEditForm
    Inherits Form

    Private ReadOnly _funciones As Funciones
    ''' <summary>
    ''' A Nothing authId becomes "0". Guardar turns this string into a number with SqlEntero and
    ''' sends NULL if it is not an integer.
    ''' </summary>
    Private ReadOnly _authId As String
    Private ReadOnly _idWps As Integer
    ''' <summary>
    ''' True when no grid row is given, which means a new combination; otherwise an existing one is
    ''' being edited.
    ''' </summary>
    Private ReadOnly _modoInsert As Boolean

    Private cboProceso As ComboBox
    Private cboEspec As ComboBox
    Private cboTipoUnion As ComboBox
    Private cboMaterial As ComboBox
    Private chkEspecTodas As CheckBox
    Private chkTipoTodas As CheckBox
    Private chkMatTodos As CheckBox

    ''' <summary>
    ''' Taken from the grid row at construction. Nothing means the cell was empty or DBNull, and
    ''' CargarDesdeFila then ticks the matching "all" checkbox.
    ''' </summary>
    Private _idEspecOrig As Integer?
    Private _idTipoOrig As Integer?
    Private _idMatOrig As Integer?
    Private _procesoOrig As String

    ''' <summary>
    ''' True only after the procedure answers ok = 1. Every failure path in Guardar sets
    ''' DialogResult to None, so an OK result implies this flag.
    ''' </summary>
    Public Property GuardadoOk As Boolean

    ''' <summary>
    ''' The order matters: the originals are read first, then the controls are built, then the
    ''' catalogues are filled. CargarDesdeFila must come last because it looks up ids in the filled
    ''' combos.
    ''' </summary>
    Public Sub New(funciones As Funciones, authId As String, idWps As Integer, row As DataGridViewRow)
        _funciones = funciones
        _authId = If(authId, "0")
        _idWps = idWps
        _modoInsert = (row Is Nothing)
        If row IsNot Nothing Then
            ' The grid must have columns with these exact names; otherwise Cells(name) throws.
            _idEspecOrig = ValorIntNullable(row.Cells("id_especificacion").Value)
            _idTipoOrig = ValorIntNullable(row.Cells("id_tipo_union").Value)
            _idMatOrig = ValorIntNullable(row.Cells("id_materiales").Value)
            _procesoOrig = Convert.ToString(row.Cells("proceso_soldadura").Value)
        End If
        InicializarUi()
        CargarCatalogos()
        If row IsNot Nothing Then
            CargarDesdeFila(row)
        End If
    End Sub

    ''' <summary>
    ''' Converts a cell value to a nullable integer; for example "5" or 5L gives 5, while Nothing or
    ''' DBNull gives Nothing.
    ''' </summary>
    Private Function ValorIntNullable(v As Object) As Integer?
        If v Is Nothing OrElse v Is DBNull.Value Then Return Nothing
        Return Convert.ToInt32(v)
    End Function

    Private Sub InicializarUi()
        Text = If(_modoInsert, "Nueva combinación WPS", "Editar combinación WPS")
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New System.Drawing.Size(480, 280)

        Dim tlp As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .Padding = New Padding(10)
        }
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 130))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        cboProceso = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
        ' The process list is fixed. On saving, "Ambos" is converted to "GTAW+SMAW", so both of
        ' these entries store the same text.
        cboProceso.Items.AddRange(New Object() {"SMAW", "GTAW", "GTAW+SMAW", "Ambos"})
        cboEspec = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
        cboTipoUnion = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
        cboMaterial = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
        chkEspecTodas = New CheckBox() With {.Text = "Todas las especificaciones", .AutoSize = True}
        chkTipoTodas = New CheckBox() With {.Text = "Todos los tipos union", .AutoSize = True}
        chkMatTodos = New CheckBox() With {.Text = "Todos los materiales", .AutoSize = True}
        ' Ticking an "all" box disables its combo. Guardar then sends NULL for that id whatever
        ' the combo shows.
        AddHandler chkEspecTodas.CheckedChanged, Sub() cboEspec.Enabled = Not chkEspecTodas.Checked
        AddHandler chkTipoTodas.CheckedChanged, Sub() cboTipoUnion.Enabled = Not chkTipoTodas.Checked
        AddHandler chkMatTodos.CheckedChanged, Sub() cboMaterial.Enabled = Not chkMatTodos.Checked

        ' r advances once per row added. Only rows added through AgregarFila get a fixed 30-pixel
        ' RowStyle; the checkbox rows are added directly.
        Dim r = 0
        AgregarFila(tlp, r, "Proceso", cboProceso) : r += 1
        AgregarFila(tlp, r, "Especificacion", cboEspec) : r += 1
        tlp.Controls.Add(chkEspecTodas, 1, r) : r += 1
        AgregarFila(tlp, r, "Tipo union", cboTipoUnion) : r += 1
        tlp.Controls.Add(chkTipoTodas, 1, r) : r += 1
        AgregarFila(tlp, r, "Material", cboMaterial) : r += 1
        tlp.Controls.Add(chkMatTodos, 1, r) : r += 1

        Dim fp = New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 44, .Padding = New Padding(0, 8, 10, 0)}
        ' Because this button has DialogResult OK, the form closes after Guardar returns unless
        ' Guardar resets DialogResult to None, which it does on every failure.
        Dim btnOk = New Button() With {.Text = "Guardar", .DialogResult = DialogResult.OK, .AutoSize = True}
        Dim btnX = New Button() With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel, .AutoSize = True}
        AddHandler btnOk.Click, AddressOf Guardar
        fp.Controls.Add(btnX)
        fp.Controls.Add(btnOk)
        Me.Controls.Add(tlp)
        Me.Controls.Add(fp)
        Me.AcceptButton = btnOk
        Me.CancelButton = btnX
    End Sub

    Private Sub AgregarFila(tlp As TableLayoutPanel, fila As Integer, etiqueta As String, ctrl As Control)
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
        tlp.Controls.Add(New Label() With {.Text = etiqueta, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, fila)
        tlp.Controls.Add(ctrl, 1, fila)
    End Sub

    Private Sub CargarCatalogos()
        ' One result table carries all three catalogues, told apart by its tipo column. If the
        ' query returns Nothing, the combos stay empty and no process is preselected.
        Dim dt = _funciones.Consulta_datatable("CALL sp_homolog_hash_catalogos()")
        If dt Is Nothing Then Return
        CargarCombo(cboEspec, dt, "ESPEC")
        CargarCombo(cboTipoUnion, dt, "TIPO_UNION")
        CargarCombo(cboMaterial, dt, "MATERIAL")
        If cboProceso.Items.Count > 0 Then cboProceso.SelectedIndex = 0
    End Sub

    Private Sub CargarCombo(cbo As ComboBox, dt As DataTable, tipo As String)
        cbo.Items.Clear()
        ' DataTable.Select filters on tipo, with quotes doubled, and sorts by codigo ascending.
        ' Each item keeps the id and displays the codigo.
        For Each dr In dt.Select("tipo = '" & tipo.Replace("'", "''") & "'", "codigo ASC")
            cbo.Items.Add(New ComboItem(Convert.ToInt32(dr("id")), Convert.ToString(dr("codigo"))))
        Next
        If cbo.Items.Count > 0 Then cbo.SelectedIndex = 0
    End Sub

    Private Sub CargarDesdeFila(row As DataGridViewRow)
        Dim proc = Convert.ToString(row.Cells("proceso_soldadura").Value)
        Dim pText = proc
        ' Spaces are removed before comparing, so a stored "GTAW + SMAW" becomes "GTAW+SMAW" and
        ' is shown as "Ambos". This mirrors the conversion in Guardar.
        Dim n = If(proc, "").Replace(" ", "")
        If String.Equals(n, "GTAW+SMAW", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(n, "Ambos", StringComparison.OrdinalIgnoreCase) Then
            pText = "Ambos"
        End If
        ' If no item matches the stored process, the combo keeps the selection made by
        ' CargarCatalogos.
        For i = 0 To cboProceso.Items.Count - 1
            If String.Equals(Convert.ToString(cboProceso.Items(i)), pText, StringComparison.OrdinalIgnoreCase) Then
                cboProceso.SelectedIndex = i
                Exit For
            End If
        Next

        ' A missing id means the combination applies to all values. Ticking the box fires the
        ' CheckedChanged handler, which disables the combo.
        If _idEspecOrig.HasValue Then
            SeleccionarComboPorId(cboEspec, _idEspecOrig.Value)
        Else
            chkEspecTodas.Checked = True
        End If
        If _idTipoOrig.HasValue Then
            SeleccionarComboPorId(cboTipoUnion, _idTipoOrig.Value)
        Else
            chkTipoTodas.Checked = True
        End If
        If _idMatOrig.HasValue Then
            SeleccionarComboPorId(cboMaterial, _idMatOrig.Value)
        Else
            chkMatTodos.Checked = True
        End If
        ' When editing, the three id dimensions and their "all" boxes are locked, leaving only the
        ' process editable.
        If Not _modoInsert Then
            chkEspecTodas.Enabled = False
            chkTipoTodas.Enabled = False
            chkMatTodos.Enabled = False
            cboEspec.Enabled = False
            cboTipoUnion.Enabled = False
            cboMaterial.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' If the id is not in the catalogue, the combo keeps its current selection, which is the first
    ''' item set by CargarCombo.
    ''' </summary>
    Private Sub SeleccionarComboPorId(cbo As ComboBox, id As Integer)
        For i = 0 To cbo.Items.Count - 1
            Dim it = TryCast(cbo.Items(i), ComboItem)
            If it IsNot Nothing AndAlso it.Id = id Then
                cbo.SelectedIndex = i
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns an unquoted SQL literal, so Nothing gives NULL and 42 gives 42.
    ''' </summary>
    Private Function SqlInt(n As Integer?) As String
        If Not n.HasValue Then Return "NULL"
        Return n.Value.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Blank or whitespace-only text becomes NULL, and embedded quotes are doubled, so a'b gives
    ''' 'a''b'.
    ''' </summary>
    Private Function SqlStr(s As String) As String
        Dim t = (If(s, "")).Trim()
        If t.Length = 0 Then Return "NULL"
        Return "'" & t.Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Only text that parses as an integer is passed through; for example " 17 " gives 17, while
    ''' "abc" or "" gives NULL.
    ''' </summary>
    Private Function SqlEntero(s As String) As String
        Dim valor As Long
        If Long.TryParse(If(s, "").Trim(), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, valor) Then
            Return valor.ToString(Globalization.CultureInfo.InvariantCulture)
        End If
        Return "NULL"
    End Function

    Private Sub Guardar(sender As Object, e As EventArgs)
        ' DialogResult None cancels the OK set by the button, which keeps the dialog open.
        If cboProceso.SelectedIndex < 0 Then
            MessageBox.Show("Seleccione proceso.", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            DialogResult = DialogResult.None
            Return
        End If
        Dim iEsp As Integer? = Nothing
        Dim iTu As Integer? = Nothing
        Dim iMat As Integer? = Nothing
        ' An id is sent only when its "all" box is unticked and an item is selected. In every
        ' other case NULL is sent.
        If Not chkEspecTodas.Checked AndAlso cboEspec.SelectedItem IsNot Nothing Then iEsp = DirectCast(cboEspec.SelectedItem, ComboItem).Id
        If Not chkTipoTodas.Checked AndAlso cboTipoUnion.SelectedItem IsNot Nothing Then iTu = DirectCast(cboTipoUnion.SelectedItem, ComboItem).Id
        If Not chkMatTodos.Checked AndAlso cboMaterial.SelectedItem IsNot Nothing Then iMat = DirectCast(cboMaterial.SelectedItem, ComboItem).Id
        Dim procStr = Convert.ToString(cboProceso.SelectedItem)
        ' Both "Ambos" and "SMAW+GTAW" (case-insensitive, spaces ignored) are stored as
        ' "GTAW+SMAW". The other entries pass through unchanged.
        Dim pTok = If(procStr, "").Replace(" ", "")
        If String.Equals(pTok, "Ambos", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(pTok, "SMAW+GTAW", StringComparison.OrdinalIgnoreCase) Then
            procStr = "GTAW+SMAW"
        End If
        Dim mode = If(_modoInsert, "INSERT", "UPDATE")
        ' The arguments are ordered as WPS, specification, joint type, material, process, NULL,
        ' auth id and mode. For example, WPS 3, specification 5, all joint types, material 9,
        ' "Ambos", auth "17" in insert mode give CALL sp_homolog_wps_hash_upsert(3, 5, NULL, 9,
        ' 'GTAW+SMAW', NULL, 17, 'INSERT').
        Dim sql = "CALL sp_homolog_wps_hash_upsert(" & _idWps.ToString() & ", " &
              SqlInt(iEsp) & ", " & SqlInt(iTu) & ", " & SqlInt(iMat) & ", " &
              SqlStr(procStr) & ", NULL, " & SqlEntero(_authId) & ", " & SqlStr(mode) & ")"
        Dim dt = _funciones.Consulta_datatable(sql)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            MessageBox.Show("Sin respuesta del servidor.", Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            DialogResult = DialogResult.None
            Return
        End If
        ' The first row must contain ok and mensaje. Any ok other than 1 shows the server's
        ' message and keeps the dialog open.
        If Convert.ToInt32(dt.Rows(0)("ok")) <> 1 Then
            MessageBox.Show(Convert.ToString(dt.Rows(0)("mensaje")), Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            DialogResult = DialogResult.None
            Return
        End If
        GuardadoOk = True
    End Sub

    ''' <summary>
    ''' The ComboBox displays ToString, so users see Texto. Guardar and SeleccionarComboPorId
    ''' recover Id from the stored item.
    ''' </summary>
    Private Class ComboItem
        Public ReadOnly Id As Integer
        Public ReadOnly Texto As String
        Public Sub New(idValor As Integer, textoValor As String)
            Id = idValor
            Texto = textoValor
        End Sub
        Public Overrides Function ToString() As String
            Return Texto
        End Function
    End Class

End Class
