''' <summary>Qué pide el alta de usuario externo: sólo el DNI/NIE, o todos los datos del empleado.</summary>
Public Enum ModoNuevoUsuarioExterno
    SoloDni
    DatosCompletos
End Enum

''' <summary>
''' Alta de un usuario externo tras autenticarse con Microsoft (Panel_Inicio).
''' En modo <see cref="ModoNuevoUsuarioExterno.SoloDni"/> sólo pide el DNI/NIE, con el que se busca
''' el empleado; en <see cref="ModoNuevoUsuarioExterno.DatosCompletos"/> pide los datos del nuevo
''' empleado (nombre, apellidos, nacionalidad, DNI/NIE y correo personal). Con "Aceptar" y los datos
''' completos devuelve DialogResult.OK y deja lo introducido en <see cref="Datos"/>.
''' </summary>
Public Class nuevo_usuario_externo
    Inherits Form

    ''' <summary>Datos introducidos en el formulario.</summary>
    Public Class DatosUsuarioExterno
        Public Property DniSf As String = ""
        Public Property Nombre As String = ""
        Public Property Apellidos As String = ""
        Public Property Nacionalidad As String = ""
        Public Property EmailPersonal As String = ""
    End Class

    ''' <summary>Nothing hasta que el usuario acepta con los datos válidos.</summary>
    Public Property Datos As DatosUsuarioExterno

    ''' <summary>
    ''' Fixed at construction: the constructor uses it to choose which fields appear, and
    ''' Aceptar_Click uses it to choose which fields are required.
    ''' </summary>
    Private ReadOnly _modo As ModoNuevoUsuarioExterno
    Private ReadOnly txtDni As New TextBox()
    Private ReadOnly txtNombre As New TextBox()
    Private ReadOnly txtApellidos As New TextBox()
    Private ReadOnly txtNacionalidad As New TextBox()
    Private ReadOnly txtEmailPersonal As New TextBox()
    Private ReadOnly lblError As New Label()

    ''' <summary>
    ''' emailExterno only feeds the header label and is not kept; dni pre-fills the DNI/NIE box, and
    ''' Nothing for either becomes an empty string.
    ''' </summary>
    Public Sub New(emailExterno As String, modo As ModoNuevoUsuarioExterno, dni As String)
        _modo = modo
        Text = If(modo = ModoNuevoUsuarioExterno.SoloDni, "Alta de usuario externo · DNI/NIE", "Alta de usuario externo · datos")
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        Font = SolvirelUi.FuenteUi(9.5F, False)
        BackColor = Color.White

        Dim tlp As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .Padding = New Padding(16), .AutoSize = True}
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 300))

        Dim lblCab As New Label() With {
            .AutoSize = True,
            .MaximumSize = New Size(440, 0),
            .Margin = New Padding(3, 3, 3, 12),
            .Text = "Cuenta autenticada: " & If(emailExterno, "") & vbCrLf &
                    If(modo = ModoNuevoUsuarioExterno.SoloDni,
                       "Indique su DNI/NIE para localizarle en la plantilla.",
                       "No consta como empleado. Complete sus datos para darle de alta.")
        }
        tlp.Controls.Add(lblCab, 0, 0)
        tlp.SetColumnSpan(lblCab, 2)

        ' Only trimmed here; the full normalisation (upper case, no dashes or spaces) happens when
        ' Aceptar is pressed.
        txtDni.Text = If(dni, "").Trim()
        AgregarCampo(tlp, "DNI/NIE", txtDni)
        ' In SoloDni mode the other four text boxes are never added to the form, so their Text
        ' stays "" and Datos receives empty strings for them.
        If modo = ModoNuevoUsuarioExterno.DatosCompletos Then
            AgregarCampo(tlp, "Nombre", txtNombre)
            AgregarCampo(tlp, "Apellidos", txtApellidos)
            AgregarCampo(tlp, "Nacionalidad", txtNacionalidad)
            AgregarCampo(tlp, "Correo personal", txtEmailPersonal)
        End If

        lblError.AutoSize = True
        lblError.ForeColor = Color.Firebrick
        ' Placed after AgregarCampo's row counting: in SoloDni mode RowCount is 2 after the DNI
        ' field, so the error label goes to row 3 and the buttons to row 4; with all five fields
        ' RowCount is 10, giving rows 11 and 12.
        tlp.Controls.Add(lblError, 0, tlp.RowCount + 1)
        tlp.SetColumnSpan(lblError, 2)

        Dim btnAceptar As New Button() With {.Text = "Aceptar", .Width = 110}
        ' Cancelar carries DialogResult.Cancel, so it closes the dialog without validation and
        ' Datos stays Nothing; Aceptar has no DialogResult, so a failed check leaves the form
        ' open.
        Dim btnCancelar As New Button() With {.Text = "Cancelar", .Width = 110, .DialogResult = DialogResult.Cancel}
        AddHandler btnAceptar.Click, AddressOf Aceptar_Click
        Dim pnlBotones As New FlowLayoutPanel() With {.FlowDirection = FlowDirection.RightToLeft, .AutoSize = True, .Dock = DockStyle.Fill}
        pnlBotones.Controls.Add(btnCancelar)
        ' With RightToLeft flow the first control added sits rightmost, so Cancelar ends up on the
        ' right and Aceptar to its left.
        pnlBotones.Controls.Add(btnAceptar)
        tlp.Controls.Add(pnlBotones, 0, tlp.RowCount + 2)
        tlp.SetColumnSpan(pnlBotones, 2)

        Controls.Add(tlp)
        ' Enter runs Aceptar_Click (with its validation) and Escape acts as Cancelar.
        AcceptButton = btnAceptar
        CancelButton = btnCancelar
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
    End Sub

    Private Shared Sub AgregarCampo(tlp As TableLayoutPanel, etiqueta As String, txt As TextBox)
        ' Each call uses RowCount + 1 as its row and then sets RowCount one past it, so with the
        ' header on row 0 successive fields land on rows 1, 3, 5, 7 and 9.
        Dim fila = tlp.RowCount + 1
        tlp.RowCount = fila + 1
        tlp.Controls.Add(New Label() With {.Text = etiqueta, .AutoSize = True, .Anchor = AnchorStyles.Left}, 0, fila)
        ' Kept a little narrower than the 300-pixel second column it sits in.
        txt.Width = 290
        tlp.Controls.Add(txt, 1, fila)
    End Sub

    Private Sub Aceptar_Click(sender As Object, e As EventArgs)
        ' Normalised before checking and storing: " 12 345-a " becomes "12345A". Only emptiness is
        ' checked, not the DNI/NIE format.
        Dim dni = txtDni.Text.Trim().ToUpperInvariant().Replace("-", "").Replace(" ", "")
        If dni.Length = 0 Then
            lblError.Text = "Indique el DNI/NIE."
            txtDni.Focus()
            Return
        End If
        If _modo = ModoNuevoUsuarioExterno.DatosCompletos Then
            ' Only these three are required; the personal email may stay empty. The first empty
            ' box in this order receives the focus.
            For Each t In {txtNombre, txtApellidos, txtNacionalidad}
                If t.Text.Trim().Length = 0 Then
                    lblError.Text = "Complete nombre, apellidos y nacionalidad."
                    t.Focus()
                    Return
                End If
            Next
        End If
        ' Datos is set only after every check passes, so a caller that gets DialogResult.OK can
        ' rely on it not being Nothing; the email is trimmed and lower-cased.
        Datos = New DatosUsuarioExterno With {
            .DniSf = dni,
            .Nombre = txtNombre.Text.Trim(),
            .Apellidos = txtApellidos.Text.Trim(),
            .Nacionalidad = txtNacionalidad.Text.Trim(),
            .EmailPersonal = txtEmailPersonal.Text.Trim().ToLowerInvariant()
        }
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
