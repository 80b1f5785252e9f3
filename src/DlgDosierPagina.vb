''' <summary>
''' A dialog for editing one section's page settings: paper, orientation, header, footer and
''' numbering. Construir builds the layout and fills the controls from _cfg, and both action buttons
''' read the controls back through LeerUi. "Guardar en plantilla" saves through
''' DocumentoDosierPagina.Guardar and closes with OK. "Usar al generar" stores the settings in
''' OverrideAlGenerar without saving and closes with Yes, while Cancel closes with Cancel. Callers
''' tell the outcomes apart by DialogResult and should read OverrideAlGenerar only after Yes.
''' </summary>
Public Class DlgDosierPagina

    ''' <summary>
    ''' _fn and _authId are used only when saving in AlGuardar.
    ''' </summary>
    Private ReadOnly _fn As Funciones
    Private ReadOnly _authId As Integer
    ''' <summary>
    ''' _cfg is never modified. Its Id and IdDosierSeccion are copied into every result of LeerUi.
    ''' </summary>
    Private ReadOnly _cfg As DocumentoDosierPagina
    Private ReadOnly _tituloSeccion As String

    ''' <summary>Tras "Usar al generar": la configuracion leida del dialogo.</summary>
    Public Property OverrideAlGenerar As DocumentoDosierPagina

    Public Sub New(ByVal fn As Funciones, ByVal authId As Integer, ByVal cfg As DocumentoDosierPagina, ByVal tituloSeccion As String)
        _fn = fn
        _authId = authId
        ' A null cfg becomes the defaults with section id 0. Guardar writes nothing for that
        ' section id.
        _cfg = If(cfg, DocumentoDosierPagina.PorDefecto(0))
        _tituloSeccion = If(tituloSeccion, "Documento")
        Me.Construir()
    End Sub

    Private Sub Construir()
        Me.Text = "Pagina — " & _tituloSeccion
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MinimizeBox = False
        Me.MaximizeBox = False
        Me.ClientSize = New Size(460, 320)
        Me.Font = New Font("Segoe UI", 9.0!)

        ' The layout has two columns: 140 px for labels and the rest for inputs. The first seven
        ' rows are fixed at 32 px, and the eighth takes the remaining height for the note.
        Dim tlp As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2,
                                                .RowCount = 8, .Padding = New Padding(12),
                                                .Margin = New Padding(0)}
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 140.0!))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        For i As Integer = 0 To 6
            tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 32.0!))
        Next
        tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))

        ' If the stored value matches no item, the combo shows the first item, and that item is
        ' what LeerUi returns. For example, a stored "B5" comes back as "A4".
        _cbPapel = NuevoCombo(New String() {"A4", "A3", "Letter"}, _cfg.FormatoPagina)
        _cbOri = NuevoCombo(New String() {"PORTRAIT", "LANDSCAPE"}, _cfg.Orientacion)
        _ckEnc = New CheckBox() With {.Text = "Mostrar encabezado", .Checked = _cfg.MostrarEncabezado, .Dock = DockStyle.Fill}
        _tbEnc = New TextBox() With {.Dock = DockStyle.Fill, .Text = _cfg.TextoEncabezado}
        _ckPie = New CheckBox() With {.Text = "Mostrar pie", .Checked = _cfg.MostrarPie, .Dock = DockStyle.Fill}
        _tbPie = New TextBox() With {.Dock = DockStyle.Fill, .Text = _cfg.FormatoPie}
        _cbNum = NuevoCombo(New String() {"DOSIER", "DOCUMENTO"}, _cfg.Numeracion)

        tlp.Controls.Add(New Label() With {.Text = "Tamano", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 0)
        tlp.Controls.Add(_cbPapel, 1, 0)
        tlp.Controls.Add(New Label() With {.Text = "Orientacion", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 1)
        tlp.Controls.Add(_cbOri, 1, 1)
        ' The checkboxes carry their own text, so each spans both columns and has no label cell.
        tlp.Controls.Add(_ckEnc, 0, 2) : tlp.SetColumnSpan(_ckEnc, 2)
        tlp.Controls.Add(New Label() With {.Text = "Texto encabezado", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 3)
        tlp.Controls.Add(_tbEnc, 1, 3)
        tlp.Controls.Add(_ckPie, 0, 4) : tlp.SetColumnSpan(_ckPie, 2)
        tlp.Controls.Add(New Label() With {.Text = "Formato pie", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 5)
        tlp.Controls.Add(_tbPie, 1, 5)
        tlp.Controls.Add(New Label() With {.Text = "Numeracion", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 6)
        tlp.Controls.Add(_cbNum, 1, 6)
        ' The note only tells the user about the tokens. Nothing in this dialog replaces or checks
        ' them.
        Dim nota As New Label() With {.Dock = DockStyle.Fill, .ForeColor = Color.FromArgb(90, 100, 110),
                                      .Text = "Tokens: {TP} {TITULO} {REV} {FECHA} {n} {total}. DOSIER = correlativa en el PDF completo; DOCUMENTO = 1/n del individual."}
        tlp.Controls.Add(nota, 0, 7) : tlp.SetColumnSpan(nota, 2)

        ' With RightToLeft flow, the first button added (Cancelar) ends up rightmost.
        Dim flp As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 40,
                                               .FlowDirection = FlowDirection.RightToLeft,
                                               .Padding = New Padding(8)}
        ' Only Cancel closes through its DialogResult property. The other two set DialogResult in
        ' their handlers, so a failed save can keep the dialog open.
        Dim bCan As New Button() With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel, .Width = 90}
        Dim bGua As New Button() With {.Text = "Guardar en plantilla", .Width = 140}
        Dim bOve As New Button() With {.Text = "Usar al generar", .Width = 120}
        AddHandler bGua.Click, AddressOf AlGuardar
        AddHandler bOve.Click, AddressOf AlOverride
        flp.Controls.Add(bCan) : flp.Controls.Add(bGua) : flp.Controls.Add(bOve)

        Me.Controls.Add(tlp)
        Me.Controls.Add(flp)
        ' Setting CancelButton makes the Esc key close the dialog with Cancel.
        Me.CancelButton = bCan
    End Sub

    ''' <summary>
    ''' The match ignores case, so a stored "landscape" selects "LANDSCAPE". DropDownList allows no
    ''' free text, so SelectedItem is always one of the items.
    ''' </summary>
    Private Shared Function NuevoCombo(ByVal items() As String, ByVal valor As String) As ComboBox
        Dim cb As New ComboBox() With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}
        cb.Items.AddRange(items)
        Dim i As Integer = Array.FindIndex(items, Function(x) String.Equals(x, valor, StringComparison.OrdinalIgnoreCase))
        cb.SelectedIndex = If(i >= 0, i, 0)
        Return cb
    End Function

    ''' <summary>
    ''' The text boxes are trimmed. Paper, orientation and numbering are taken as shown, and Guardar
    ''' normalizes orientation and numbering again when writing.
    ''' </summary>
    Private Function LeerUi() As DocumentoDosierPagina
        Return New DocumentoDosierPagina() With {
            .Id = _cfg.Id,
            .IdDosierSeccion = _cfg.IdDosierSeccion,
            .FormatoPagina = Convert.ToString(_cbPapel.SelectedItem),
            .Orientacion = Convert.ToString(_cbOri.SelectedItem),
            .MostrarEncabezado = _ckEnc.Checked,
            .TextoEncabezado = _tbEnc.Text.Trim(),
            .MostrarPie = _ckPie.Checked,
            .FormatoPie = _tbPie.Text.Trim(),
            .Numeracion = Convert.ToString(_cbNum.SelectedItem)
        }
    End Function

    ''' <summary>
    ''' When the save fails, the dialog stays open with its values kept, so the user can retry,
    ''' override or cancel.
    ''' </summary>
    Private Sub AlGuardar(ByVal sender As Object, ByVal e As EventArgs)
        Dim c As DocumentoDosierPagina = LeerUi()
        Try
            c.Guardar(_fn, _authId)
            MessageBox.Show(Me, "Configuracion de pagina guardada en la plantilla.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo guardar (¿DDL aplicado en PRE?): " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' This path touches no database. The caller gets the settings only through OverrideAlGenerar.
    ''' </summary>
    Private Sub AlOverride(ByVal sender As Object, ByVal e As EventArgs)
        Me.OverrideAlGenerar = LeerUi()
        Me.DialogResult = DialogResult.Yes
        Me.Close()
    End Sub
End Class
