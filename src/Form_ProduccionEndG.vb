''' <summary>
''' Corrección de la producción de una unión desde el marcaje END: elige soldador y WPS
''' (los del batch como referencia) y devuelve los ids elegidos al aceptar.
''' </summary>
Public Class Form_ProduccionEndG
    Inherits Form

    Private ReadOnly _funciones As Funciones
    Private ReadOnly _idAsunto As Integer
    Private ReadOnly _authId As String
    Private ReadOnly _idCliente As Integer
    ''' <summary>
    ''' DropDownList lets the user pick only items that Cargar put in. SelectedItem is therefore one
    ''' of the KeyValuePair(Of Integer, String) entries or Nothing, which IdSeleccionado relies on
    ''' when it casts.
    ''' </summary>
    Private ReadOnly cboSoldador As New ComboBox() With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboWps As New ComboBox() With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}

    ''' <summary>
    ''' Key of the chosen soldador entry. 0 stands for the "(sin asignar)" entry or for no
    ''' selection. OnAceptar keeps the dialog from closing with OK unless it is above 0.
    ''' </summary>
    Public ReadOnly Property IdSoldadorSeleccionado As Integer
        Get
            Return IdSeleccionado(cboSoldador)
        End Get
    End Property

    ''' <summary>
    ''' Same as IdSoldadorSeleccionado, read from the WPS combo; 0 means unassigned.
    ''' </summary>
    Public ReadOnly Property IdWpsSeleccionado As Integer
        Get
            Return IdSeleccionado(cboWps)
        End Get
    End Property

    ''' <summary>
    ''' Builds the whole layout in code, then fills both combos from lk. For each combo the current
    ''' production id wins when it is above 0; otherwise the batch id is preselected. For example,
    ''' idSoldProd = 0 with idSoldBatch = 17 preselects 17, while idSoldProd = 9 preselects 9
    ''' whatever the batch says. The batch names are only shown as labels.
    ''' </summary>
    Public Sub New(funciones As Funciones, idAsunto As Integer, authId As String, idCliente As Integer,
                   codIso As String, codUnion As String,
                   soldadorBatch As String, wpsBatch As String,
                   idSoldBatch As Integer, idWpsBatch As Integer,
                   idSoldProd As Integer, idWpsProd As Integer,
                   batchNoEp As String, codEnd As String,
                   lk As PorcentajeEndAsuntoConsultas.LookupsPorcentajeEnd, owner As Form)
        _funciones = funciones
        _idAsunto = idAsunto
        _authId = authId
        _idCliente = idCliente
        Text = "Corregir producción · " & codIso & " / " & codUnion
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = If(owner IsNot Nothing, FormStartPosition.CenterParent, FormStartPosition.CenterScreen)
        MinimizeBox = False : MaximizeBox = False
        ' Five fixed rows of 28 px plus 10 px padding top and bottom use 160 of the 210 px height.
        ' That leaves about 50 px for the percent row that holds the buttons.
        ClientSize = New Size(460, 210)
        Font = New Font("Tahoma", 8.25F)

        Dim tlp As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 6, .Padding = New Padding(10)}
        ' Captions get a fixed 120 px. The percent column takes the rest, about 460 - 20 - 120 =
        ' 320 px, for the combos and values.
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        For i = 1 To 5
            tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        Next
        tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        ' A null batch shows as empty, and codEnd is appended after " · " only when it has
        ' non-blank text. For example, "B12" with "E3" gives "B12 · E3", and "B12" with Nothing
        ' gives "B12".
        AgregarFila(tlp, 0, "Batch / END:", New Label() With {.Text = If(batchNoEp, "") & If(String.IsNullOrWhiteSpace(codEnd), "", " · " & codEnd), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft})
        AgregarFila(tlp, 1, "Soldador batch:", New Label() With {.Text = If(soldadorBatch, ""), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft})
        AgregarFila(tlp, 2, "Soldador:", cboSoldador)
        AgregarFila(tlp, 3, "WPS batch:", New Label() With {.Text = If(wpsBatch, ""), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft})
        AgregarFila(tlp, 4, "WPS:", cboWps)

        ' RightToLeft flow puts the first added button, Cancelar, at the right edge and Aceptar to
        ' its left.
        Dim pnlBotones As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft}
        Dim btCancelar As New Button() With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel, .AutoSize = True}
        Dim btAceptar As New Button() With {.Text = "Aceptar", .DialogResult = DialogResult.OK, .AutoSize = True}
        pnlBotones.Controls.Add(btCancelar)
        pnlBotones.Controls.Add(btAceptar)
        tlp.Controls.Add(pnlBotones, 0, 5)
        tlp.SetColumnSpan(pnlBotones, 2)
        Controls.Add(tlp)
        ' Enter presses Aceptar and Esc presses Cancelar. Each button's DialogResult closes the
        ' modal dialog with that result unless a handler resets it.
        AcceptButton = btAceptar
        CancelButton = btCancelar

        ' La producción actual manda; si no hay, se propone la del batch.
        Cargar(cboSoldador, If(lk IsNot Nothing, lk.Soldadores, Nothing), If(idSoldProd > 0, idSoldProd, idSoldBatch))
        ' When lk is Nothing, both combos hold only the placeholder, so Aceptar cannot pass its
        ' check.
        Cargar(cboWps, If(lk IsNot Nothing, lk.Wps, Nothing), If(idWpsProd > 0, idWpsProd, idWpsBatch))
        ' The button sets the form's DialogResult to OK before Click is raised, which is why
        ' OnAceptar can still cancel the close.
        AddHandler btAceptar.Click, AddressOf OnAceptar
    End Sub

    ''' <summary>
    ''' Puts a caption label in column 0 and the given control in column 1 of the same row, both
    ''' docked to fill.
    ''' </summary>
    Private Shared Sub AgregarFila(tlp As TableLayoutPanel, fila As Integer, titulo As String, ctl As Control)
        tlp.Controls.Add(New Label() With {.Text = titulo, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, fila)
        tlp.Controls.Add(ctl, 1, fila)
    End Sub

    ''' <summary>Rellena el combo con las filas (id, cod) y selecciona el id indicado.</summary>
    Private Shared Sub Cargar(cbo As ComboBox, dt As DataTable, idSel As Integer)
        ' Index 0 is always the placeholder with key 0, so a missing or unmatched id leaves the
        ' combo on "(sin asignar)".
        cbo.Items.Clear()
        cbo.Items.Add(New KeyValuePair(Of Integer, String)(0, "(sin asignar)"))
        Dim idx As Integer = 0
        ' Without both an id and a cod column the table is ignored and only the placeholder is
        ' offered.
        If dt IsNot Nothing AndAlso dt.Columns.Contains("id") AndAlso dt.Columns.Contains("cod") Then
            For Each r As DataRow In dt.Rows
                If r.IsNull("id") Then Continue For
                Dim id = Convert.ToInt32(r("id"), Globalization.CultureInfo.InvariantCulture)
                cbo.Items.Add(New KeyValuePair(Of Integer, String)(id, Convert.ToString(r("cod"), Globalization.CultureInfo.InvariantCulture)))
                ' Records the position of the row just added when it matches idSel. With duplicate
                ' ids the last match wins.
                If id = idSel Then idx = cbo.Items.Count - 1
            Next
        End If
        ' Items are KeyValuePair values, so showing Value displays the cod text while Key keeps
        ' the id.
        cbo.DisplayMember = "Value"
        cbo.SelectedIndex = idx
    End Sub

    Private Shared Function IdSeleccionado(cbo As ComboBox) As Integer
        ' No selection reads as 0, the same as the placeholder.
        If cbo.SelectedItem Is Nothing Then Return 0
        Return CType(cbo.SelectedItem, KeyValuePair(Of Integer, String)).Key
    End Function

    Private Sub OnAceptar(sender As Object, e As EventArgs)
        ' Both ids must be above 0; the placeholder or an empty selection fails here.
        If IdSoldadorSeleccionado <= 0 OrElse IdWpsSeleccionado <= 0 Then
            MessageBox.Show("Seleccione soldador y WPS.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Resetting DialogResult to None overrides the OK the button set, so the dialog stays
            ' open for the user to choose.
            DialogResult = DialogResult.None
        End If
    End Sub

End Class
