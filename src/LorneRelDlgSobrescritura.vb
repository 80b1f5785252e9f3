' Builds, entirely in code, a fixed-size modal dialog that asks the user to confirm overwriting
' LorneRel. It shows the value LorneRel holds now beside the value JalnoVio will write, lists the
' affected rows, and requires a typed reason before the accept button can be used. The constructor
' stacks the controls from top to bottom. Typing in the reason box runs Validar, and clicking
' accept runs Autorizar, which closes the dialog with OK. The caller reads Motivo after the dialog
' returns.
Partial Friend NotInheritable Class LorneRelDlgSobrescritura

    ''' <summary>Motivo que el usuario ha escrito para la sobrescritura.</summary>
    Public ReadOnly Property Motivo As String
        Get
            ' The value is trimmed, so leading and trailing spaces neither count toward the
            ' minimum in Validar nor reach the caller. For example, "  abc  " becomes "abc".
            Return _txtMotivo.Text.Trim()
        End Get
    End Property

    ''' <param name="filas">Filas afectadas.</param>
    ''' <param name="repLorneRel">Lo que hay AHORA en LorneRel.</param>
    ''' <param name="fechaLorneRel">Su fecha actual (ya formateada o vacía).</param>
    ''' <param name="origenValor">De dónde se ha sacado el valor de LorneRel: "ROBOT" o "WDUMP".</param>
    ''' <param name="repNuevo">Lo que JalnoVio va a poner.</param>
    ''' <param name="fechaNueva">Fecha que va a poner; Nothing si no hay que cambiarla.</param>
    ''' <param name="horasValidez">Caducidad de la autorización que se creará.</param>
    Public Sub New(filas As IList(Of String), repLorneRel As String, fechaLorneRel As String,
                   origenValor As String, repNuevo As String, fechaNueva As Date?, horasValidez As Integer)
        Me.Text = "Sobrescribir en LorneRel"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MinimizeBox = False
        Me.MaximizeBox = False
        Me.ShowInTaskbar = False
        Me.ClientSize = New Size(620, 430)

        ' y is the running top coordinate. Each block is placed at y, and then y advances by that
        ' block's height plus a gap. A control inserted without advancing y will overlap the
        ' blocks below it.
        Dim y As Integer = 12

        Dim lblAviso As New Label() With {
            .Text = "LorneRel ya tiene un dato en estas filas. Al autorizar, el robot lo sustituirá.",
            .AutoSize = False,
            .Width = 596,
            .Height = 32,
            .Left = 12,
            .Top = y,
            .Font = New Font(Me.Font, FontStyle.Bold)
        }
        Me.Controls.Add(lblAviso)
        y += 38

        ' Any value other than "ROBOT", compared case-insensitively, falls into the WDUMP wording.
        ' This includes Nothing, because String.Equals returns False when one side is null.
        Dim sufijo As String = If(String.Equals(origenValor, "ROBOT", StringComparison.OrdinalIgnoreCase),
                                  "leído en vivo por el robot",
                                  "según el último WDUMP importado (puede haber cambiado en la web desde entonces)")

        Dim gbAhora As New GroupBox() With {.Text = "Ahora en LorneRel · " & sufijo, .Left = 12, .Top = y, .Width = 596, .Height = 76}
        gbAhora.Controls.Add(New Label() With {.Text = "Informe:", .Left = 12, .Top = 24, .Width = 60, .AutoSize = False})
        gbAhora.Controls.Add(New TextBox() With {.Text = repLorneRel, .Left = 78, .Top = 21, .Width = 300, .ReadOnly = True})
        gbAhora.Controls.Add(New Label() With {.Text = "Fecha:", .Left = 390, .Top = 24, .Width = 46, .AutoSize = False})
        ' A blank or whitespace-only date shows a placeholder instead of an empty box.
        gbAhora.Controls.Add(New TextBox() With {.Text = If(String.IsNullOrWhiteSpace(fechaLorneRel), "(sin fecha)", fechaLorneRel), .Left = 440, .Top = 21, .Width = 140, .ReadOnly = True})
        Me.Controls.Add(gbAhora)
        y += 84

        Dim gbNuevo As New GroupBox() With {.Text = "Se pondrá (JalnoVio)", .Left = 12, .Top = y, .Width = 596, .Height = 76}
        gbNuevo.Controls.Add(New Label() With {.Text = "Informe:", .Left = 12, .Top = 24, .Width = 60, .AutoSize = False})
        gbNuevo.Controls.Add(New TextBox() With {.Text = repNuevo, .Left = 78, .Top = 21, .Width = 300, .ReadOnly = True})
        gbNuevo.Controls.Add(New Label() With {.Text = "Fecha:", .Left = 390, .Top = 24, .Width = 46, .AutoSize = False})
        ' Nothing means the date stays as it is. Otherwise the date is formatted with the
        ' invariant culture, so the month abbreviation is the same whatever the user's locale.
        gbNuevo.Controls.Add(New TextBox() With {.Text = If(fechaNueva Is Nothing, "(sin fecha)",
                                                            fechaNueva.Value.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture)),
                                                  .Left = 440, .Top = 21, .Width = 140, .ReadOnly = True})
        Me.Controls.Add(gbNuevo)
        y += 84

        Dim lstFilas As New ListBox() With {.Left = 12, .Top = y, .Width = 596, .Height = 84, .IntegralHeight = False}
        For Each f In filas
            lstFilas.Items.Add(f)
        Next
        ' This label goes 18 pixels above the list, which already starts at y. filas must not be
        ' Nothing, because both the loop above and Count would throw.
        Me.Controls.Add(New Label() With {.Text = "Filas afectadas (" & filas.Count.ToString(System.Globalization.CultureInfo.InvariantCulture) & "):",
                                          .Left = 12, .Top = y - 18, .Width = 300, .AutoSize = False})
        Me.Controls.Add(lstFilas)
        y += 92

        Me.Controls.Add(New Label() With {.Text = "Motivo (obligatorio, queda guardado con el valor anterior):",
                                          .Left = 12, .Top = y, .Width = 400, .AutoSize = False})
        y += 20
        _txtMotivo = New TextBox() With {.Left = 12, .Top = y, .Width = 596, .Height = 44, .Multiline = True}
        Me.Controls.Add(_txtMotivo)
        y += 52

        Me.Controls.Add(New Label() With {
            .Text = "La autorización caduca en " & horasValidez.ToString(System.Globalization.CultureInfo.InvariantCulture) & " h. El robot no escribirá si LorneRel ya no tiene ese valor.",
            .Left = 12, .Top = y, .Width = 596, .Height = 18, .AutoSize = False
        })
        y += 24

        ' The button starts disabled, and only Validar enables it. The user therefore can't return
        ' OK until a long enough reason has been typed.
        _btnAceptar = New Button() With {.Text = "Autorizar sobrescritura", .Left = 356, .Top = y, .Width = 160, .Enabled = False}
        ' The button's DialogResult, together with CancelButton below, makes both a click and the
        ' Esc key close the form with Cancel.
        Dim btnCancelar As New Button() With {.Text = "Cancelar", .Left = 524, .Top = y, .Width = 84, .DialogResult = DialogResult.Cancel}
        Me.Controls.Add(_btnAceptar)
        Me.Controls.Add(btnCancelar)
        Me.CancelButton = btnCancelar
        ' The height is recomputed from the final y so the form fits the stacked content. This
        ' replaces the earlier 620x430 size, and the extra 40 leaves room for the button row.
        Me.ClientSize = New Size(620, y + 40)

        ' The handlers are attached only after every control exists, so Validar never sees an
        ' uncreated button.
        AddHandler _txtMotivo.TextChanged, AddressOf Validar
        AddHandler _btnAceptar.Click, AddressOf Autorizar
    End Sub

    Private Sub Validar()
        ' Validar runs on every text change, so deleting characters disables the button again. For
        ' example, a trimmed reason of 9 characters keeps it disabled, and 10 characters enables
        ' it.
        _btnAceptar.Enabled = Motivo.Length >= 10
    End Sub

    Private Sub Autorizar()
        ' The accept button has no DialogResult of its own, so this handler is the only path that
        ' returns OK.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class
