''' <summary>
''' Formulario emergente para elegir a mano el destino (isométrico y, opcionalmente, spool)
''' de un grupo de entregas pendientes que comparten el mismo tag. Devuelve el isométrico,
''' el spool y el motivo elegidos.
''' </summary>
Public Class ControlMaterialesAsignarDestino
    Inherits Form

    ''' <summary>
    ''' Tags are copied into a new list, so later changes to the caller's collection do not alter
    ''' the summary count or the list shown.
    ''' </summary>
    Private ReadOnly _tags As List(Of String)
    ''' <summary>
    ''' Shown only in the summary label; nothing else in the form reads it.
    ''' </summary>
    Private ReadOnly _lineas As Integer
    ''' <summary>
    ''' Source of the isometric combo items; Proponer searches this same list, so a preselected item
    ''' is the exact object held in the combo.
    ''' </summary>
    Private ReadOnly _isometricos As List(Of ControlMaterialesConsultas.ItemFiltro)

    Private cboIsometrico As ComboBox
    Private cboSpool As ComboBox
    Private txtMotivo As TextBox
    Private btAceptar As Button

    ''' <summary>Isométrico de destino elegido (0 si no hay).</summary>
    Public Property IdIsometrico As Integer

    ''' <summary>Spool de destino elegido (0 = sin spool, colgado del isométrico).</summary>
    Public Property IdSpool As Integer

    ''' <summary>Motivo opcional indicado por el usuario.</summary>
    Public Property Motivo As String = ""

    ''' <summary>
    ''' Crea el formulario para un grupo de entregas pendientes identificado por sus tags.
    ''' El combo de isométrico se rellena con la lista que se le pasa.
    ''' </summary>
    ''' <param name="idIsoPropuesto">Isométrico a preseleccionar (0 = ninguno).</param>
    ''' <param name="idSpoolPropuesto">Spool a preseleccionar (0 = ninguno).</param>
    Public Sub New(tags As IEnumerable(Of String), lineas As Integer,
                   isometricos As List(Of ControlMaterialesConsultas.ItemFiltro),
                   Optional idIsoPropuesto As Integer = 0, Optional idSpoolPropuesto As Integer = 0)
        ' A null tags argument becomes an empty list, so the summary shows 0 tags instead of
        ' failing.
        _tags = If(tags, Enumerable.Empty(Of String)()).ToList()
        _lineas = lineas
        _isometricos = If(isometricos, New List(Of ControlMaterialesConsultas.ItemFiltro)())
        ' The controls must exist before Proponer runs, because it writes to both combos.
        ConstruirUi()
        Proponer(idIsoPropuesto, idSpoolPropuesto)
    End Sub

    ''' <summary>
    ''' Setting the isometric fires OnCambioIsometrico, which reloads the spool combo; only then can
    ''' the loop find the proposed spool. An isometric id missing from the list leaves nothing
    ''' selected, so Asignar stays disabled.
    ''' </summary>
    Private Sub Proponer(idIso As Integer, idSpool As Integer)
        If idIso <= 0 Then Return
        Dim iso = _isometricos.FirstOrDefault(Function(x) x.Id = idIso)
        If iso Is Nothing Then Return
        cboIsometrico.SelectedItem = iso
        If idSpool <= 0 Then Return
        ' Index 0 is the "(sin spool)" string, which TryCast turns into Nothing, so it is skipped.
        ' If no spool matches, the placeholder stays selected and IdSpool will come out as 0.
        For i = 0 To cboSpool.Items.Count - 1
            Dim s = TryCast(cboSpool.Items(i), ControlMaterialesConsultas.ItemFiltro)
            If s IsNot Nothing AndAlso s.Id = idSpool Then
                cboSpool.SelectedIndex = i
                Return
            End If
        Next
    End Sub

    Private Sub ConstruirUi()
        Text = "Asignar destino a las entregas por tag"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        MaximizeBox = False
        ShowInTaskbar = False
        Font = New Font("Tahoma", 8.25F)
        ClientSize = New Size(520, 396)

        ' Seven rows, two columns: a fixed 90-pixel column for labels and the rest for the inputs.
        Dim grid As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 7, .Padding = New Padding(10, 8, 10, 8)}
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 90))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 34)) ' resumen
        ' The only percent row takes the leftover height: 396 minus 16 of padding minus 180 of
        ' fixed rows leaves about 200 pixels for the tag list.
        grid.RowStyles.Add(New RowStyle(SizeType.Percent, 100)) ' lista de tags
        grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 28)) ' isometrico
        grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 28)) ' spool
        grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 28)) ' motivo
        grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 24)) ' ayuda spool
        grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 38)) ' botones

        Dim resumen As New Label() With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Tahoma", 8.25F, FontStyle.Bold)}
        ' "N0" adds the current culture's group separators, e.g. 1234 is shown as "1,234" under
        ' en-US.
        resumen.Text = _tags.Count.ToString("N0", Globalization.CultureInfo.CurrentCulture) & " tags · " &
                       _lineas.ToString("N0", Globalization.CultureInfo.CurrentCulture) & " líneas del documento"
        grid.Controls.Add(resumen, 0, 0) : grid.SetColumnSpan(resumen, 2)

        ' With SelectionMode.None the list only displays the tags; the user cannot select any of
        ' them.
        Dim listaTags As New ListBox() With {.Dock = DockStyle.Fill, .Font = New Font("Tahoma", 8.0F),
                                              .SelectionMode = SelectionMode.None, .BorderStyle = BorderStyle.FixedSingle}
        For Each t In _tags
            listaTags.Items.Add(t)
        Next
        grid.Controls.Add(listaTags, 0, 1) : grid.SetColumnSpan(listaTags, 2)

        grid.Controls.Add(Etiqueta("Isométrico"), 0, 2)
        ' The editable style with autocomplete lets the user type to find an isometric among many.
        ' Each item's text comes from ItemFiltro's ToString, since no DisplayMember is set.
        cboIsometrico = New ComboBox() With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDown,
                                              .AutoCompleteMode = AutoCompleteMode.SuggestAppend,
                                              .AutoCompleteSource = AutoCompleteSource.ListItems,
                                              .Margin = New Padding(0, 2, 0, 2)}
        For Each i In _isometricos
            cboIsometrico.Items.Add(i)
        Next
        AddHandler cboIsometrico.SelectedIndexChanged, AddressOf OnCambioIsometrico
        grid.Controls.Add(cboIsometrico, 1, 2)

        grid.Controls.Add(Etiqueta("Spool"), 0, 3)
        ' Stays disabled until an isometric is selected, which also fills it.
        cboSpool = New ComboBox() With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList,
                                         .Margin = New Padding(0, 2, 0, 2), .Enabled = False}
        grid.Controls.Add(cboSpool, 1, 3)

        grid.Controls.Add(Etiqueta("Motivo"), 0, 4)
        txtMotivo = New TextBox() With {.Dock = DockStyle.Fill, .Margin = New Padding(0, 2, 0, 2)}
        grid.Controls.Add(txtMotivo, 1, 4)

        Dim ayuda As New Label() With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft,
                                       .ForeColor = Color.FromArgb(90, 90, 90),
                                       .Text = "Sin spool el material queda colgado del isométrico."}
        grid.Controls.Add(ayuda, 0, 5) : grid.SetColumnSpan(ayuda, 2)

        Dim pnlBotones As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft,
                                                           .WrapContents = False, .Padding = New Padding(0, 6, 0, 0)}
        ' Because of its DialogResult, this button closes the modal dialog with Cancel without a
        ' handler.
        Dim btCancelar As New Button() With {.Text = "Cancelar", .Width = 84, .Height = 26, .DialogResult = DialogResult.Cancel}
        ' Has no DialogResult, so the dialog closes only after OnAceptar validates and sets the
        ' result itself.
        btAceptar = New Button() With {.Text = "Asignar", .Width = 84, .Height = 26, .Enabled = False}
        AddHandler btAceptar.Click, AddressOf OnAceptar
        pnlBotones.Controls.Add(btCancelar)
        pnlBotones.Controls.Add(btAceptar)
        grid.Controls.Add(pnlBotones, 0, 6) : grid.SetColumnSpan(pnlBotones, 2)

        Controls.Add(grid)
        ' Enter acts as Asignar and Escape as Cancelar.
        AcceptButton = btAceptar
        CancelButton = btCancelar
    End Sub

    Private Shared Function Etiqueta(texto As String) As Label
        Return New Label() With {.Text = texto, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Tahoma", 8.25F)}
    End Function

    ''' <summary>
    ''' The spool list is rebuilt on every change of isometric, so spools from an earlier choice
    ''' never remain selectable.
    ''' </summary>
    Private Sub OnCambioIsometrico(sender As Object, e As EventArgs)
        Dim iso = TryCast(cboIsometrico.SelectedItem, ControlMaterialesConsultas.ItemFiltro)
        cboSpool.Items.Clear()
        cboSpool.Items.Add("(sin spool)")
        cboSpool.SelectedIndex = 0
        ' The spool combo and the Asignar button are enabled only while the selection is a real
        ' isometric item.
        cboSpool.Enabled = iso IsNot Nothing
        btAceptar.Enabled = iso IsNot Nothing
        If iso Is Nothing Then Return
        For Each s In ControlMaterialesConsultas.CargarSpools(iso.Id)
            cboSpool.Items.Add(s)
        Next
    End Sub

    Private Sub OnAceptar(sender As Object, e As EventArgs)
        ' Rechecked here even though the button is disabled without a selection, because the
        ' editable combo text can leave SelectedItem empty.
        Dim iso = TryCast(cboIsometrico.SelectedItem, ControlMaterialesConsultas.ItemFiltro)
        If iso Is Nothing Then
            MessageBox.Show("Elige el isométrico de destino.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        IdIsometrico = iso.Id
        Dim spool = TryCast(cboSpool.SelectedItem, ControlMaterialesConsultas.ItemFiltro)
        ' The "(sin spool)" string is not an ItemFiltro, so choosing it yields 0, which hangs the
        ' material from the isometric.
        IdSpool = If(spool Is Nothing, 0, spool.Id)
        ' Trimmed, so a reason made only of spaces is stored as an empty string.
        Motivo = txtMotivo.Text.Trim()
        ' The caller should read IdIsometrico, IdSpool and Motivo only when the dialog returns OK.
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
