''' <summary>
''' Captura de usuario/contraseña de LorneRel (PIPE) que JalnoVio usa para
''' disparar la autorización en nombre del empleado.
''' </summary>
Public Class LorneRel_CredencialesForm
    Inherits Form

    Private ReadOnly _authId As Integer
    Private txtUsuario As TextBox
    Private txtPassword As TextBox
    Private chkAuto15 As CheckBox
    Private chkActivo As CheckBox
    Private chkMostrarSubida As CheckBox
    Private lblEstado As Label
    Private ReadOnly _mostrarToggleDemo As Boolean

    Public Sub New(authId As String)
        Dim pid As Integer
        ' If the text is null or not an integer, TryParse leaves pid at 0, so the form runs with
        ' _authId 0 and both FormLoad and GuardarClick then treat it as having no employee.
        Integer.TryParse(If(authId, ""), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, pid)
        _authId = pid
        ' This flag must be set before InicializarUi, because it decides the window height, the
        ' row count and whether the extra checkbox exists at all.
        _mostrarToggleDemo = LorneRel_Preferencias.PuedeVerToggleMostrarSubida(_authId)
        InicializarUi()
    End Sub

    Public Sub New(authId As Integer)
        _authId = authId
        _mostrarToggleDemo = LorneRel_Preferencias.PuedeVerToggleMostrarSubida(_authId)
        InicializarUi()
    End Sub

    Private Sub InicializarUi()
        Text = "Credenciales LorneRel · empleado " & _authId.ToString(Globalization.CultureInfo.InvariantCulture)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Width = 520
        Height = If(_mostrarToggleDemo, 360, 320)
        ShowInTaskbar = False

        ' The rows run user, password, auto 15 min, active, the optional toggle, status, buttons
        ' and help. With the toggle that is 7 fixed rows, with the help label in an eighth row.
        ' Without it there are 6 fixed rows plus the help row.
        Dim totalRows As Integer = If(_mostrarToggleDemo, 7, 6)
        Dim tlp As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = totalRows + 1,
            .Padding = New Padding(12)
        }
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 140))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        ' Only the first totalRows rows get a fixed 32 px height. For example, with the toggle,
        ' rows 0 to 6 are fixed and row 7 takes the remaining space for the help label.
        For i As Integer = 0 To totalRows - 1
            tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
        Next
        tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        tlp.Controls.Add(New Label With {.Text = "Usuario Entra:", .AutoSize = True, .Anchor = AnchorStyles.Left, .Padding = New Padding(0, 6, 0, 0)}, 0, 0)
        txtUsuario = New TextBox With {.Dock = DockStyle.Fill}
        tlp.Controls.Add(txtUsuario, 1, 0)

        tlp.Controls.Add(New Label With {.Text = "Contraseña:", .AutoSize = True, .Anchor = AnchorStyles.Left, .Padding = New Padding(0, 6, 0, 0)}, 0, 1)
        txtPassword = New TextBox With {.Dock = DockStyle.Fill, .UseSystemPasswordChar = True}
        tlp.Controls.Add(txtPassword, 1, 1)

        chkAuto15 = New CheckBox With {
            .Text = "Autorización automática cada 15 min (mientras JalnoVio esté abierto)",
            .AutoSize = True,
            .Dock = DockStyle.Fill
        }
        tlp.SetColumnSpan(chkAuto15, 2)
        tlp.Controls.Add(chkAuto15, 0, 2)

        chkActivo = New CheckBox With {.Text = "Credenciales activas", .AutoSize = True, .Checked = True, .Dock = DockStyle.Fill}
        tlp.SetColumnSpan(chkActivo, 2)
        tlp.Controls.Add(chkActivo, 0, 3)

        ' nextRow is where the status label goes. It is 4, or 5 when the toggle takes row 4, and
        ' the buttons and help label follow at nextRow + 1 and nextRow + 2.
        Dim nextRow As Integer = 4
        If _mostrarToggleDemo Then
            chkMostrarSubida = New CheckBox With {
                .Text = "Mostrar proceso de subida (demostración)",
                .AutoSize = True,
                .Dock = DockStyle.Fill
            }
            tlp.SetColumnSpan(chkMostrarSubida, 2)
            tlp.Controls.Add(chkMostrarSubida, 0, 4)
            nextRow = 5
        End If

        ' The status text is filled only in FormLoad, with the load result, the environment label
        ' or an error.
        lblEstado = New Label With {.Dock = DockStyle.Fill, .AutoSize = False, .ForeColor = Color.FromArgb(60, 60, 60)}
        tlp.SetColumnSpan(lblEstado, 2)
        tlp.Controls.Add(lblEstado, 0, nextRow)

        Dim pnlAcciones As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft}
        ' Cancel closes the dialog through its DialogResult alone. Guardar has no DialogResult, so
        ' the dialog stays open until GuardarClick closes it after a successful save.
        Dim btnCancelar As New Button With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel, .AutoSize = True}
        Dim btnGuardar As New Button With {.Text = "Guardar", .AutoSize = True}
        AddHandler btnGuardar.Click, AddressOf GuardarClick
        ' With RightToLeft flow, the first control added sits at the right edge, so Cancel ends up
        ' to the right of Guardar.
        pnlAcciones.Controls.Add(btnCancelar)
        pnlAcciones.Controls.Add(btnGuardar)
        tlp.SetColumnSpan(pnlAcciones, 2)
        tlp.Controls.Add(pnlAcciones, 0, nextRow + 1)

        Dim lblAyuda As New Label With {
            .Dock = DockStyle.Fill,
            .Text = "Estas credenciales son las de LorneRel (Entra ID), distintas de la contraseña JalnoVio. Cifrado AES en BD; clave en %USERPROFILE%\.solvirel\credentials.local.json → lornerel.crypto. Deje la contraseña en blanco para no cambiarla si ya existe.",
            .ForeColor = Color.DimGray
        }
        tlp.SetColumnSpan(lblAyuda, 2)
        tlp.Controls.Add(lblAyuda, 0, nextRow + 2)

        Controls.Add(tlp)
        AcceptButton = btnGuardar
        CancelButton = btnCancelar

        ' Stored values are read in Load rather than in the constructor, so any errors show in the
        ' status label of a dialog that is already built.
        AddHandler Load, AddressOf FormLoad
    End Sub

    Private Sub FormLoad(sender As Object, e As EventArgs)
        ' A missing employee id stops before any read. The fields stay empty and the active box
        ' keeps its default of checked.
        If _authId <= 0 Then
            lblEstado.Text = "Sin empleado autenticado (_auth_id)."
            Return
        End If

        ' Preferencia local; el toggle sólo existe si el empleado puede verlo.
        If chkMostrarSubida IsNot Nothing Then
            chkMostrarSubida.Checked = LorneRel_Preferencias.MostrarProcesoSubida(_authId)
        End If

        Try
            ' A Nothing result is taken to mean that this employee has nothing saved.
            Dim cred As LorneRel_Credenciales.CredencialLorneRel = LorneRel_Credenciales.Cargar(_authId, Nothing)
            If cred Is Nothing Then
                lblEstado.Text = "Sin credenciales guardadas. Entorno: " & LorneRel_Credenciales.EtiquetaEntornoPuerto()
                Return
            End If
            ' The stored password is never put back into the box, so it always opens empty.
            txtUsuario.Text = If(cred.Username, "")
            chkAuto15.Checked = cred.AutoAutorizar15Min
            chkActivo.Checked = cred.Activo
            Dim tAct As String = If(cred.FActualizado.HasValue,
                          cred.FActualizado.Value.ToString("yyyy-MM-dd HH:mm", Globalization.CultureInfo.InvariantCulture),
                          "—")
            ' An empty PasswordPlano on a loaded record is reported as not decryptable with the
            ' current key, rather than as missing.
            lblEstado.Text = "Cargadas · actualizado " & tAct & " · " & LorneRel_Credenciales.EtiquetaEntornoPuerto() & If(String.IsNullOrEmpty(cred.PasswordPlano), " · (password no descifrable con la clave actual)", " · password OK")
        Catch ex As Exception
            ' A load failure is shown only in the status label, and the form stays usable for
            ' entering new values.
            lblEstado.Text = "Error al cargar: " & ex.Message
        End Try
    End Sub

    Private Sub GuardarClick(sender As Object, e As EventArgs)
        If _authId <= 0 Then
            MessageBox.Show(Me, "Sin empleado autenticado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            ' The user name is trimmed but the password is passed exactly as typed, even when
            ' empty. What an empty password does to a stored one is decided inside Guardar.
            LorneRel_Credenciales.Guardar(_authId,
                                          txtUsuario.Text.Trim(),
                                          txtPassword.Text,
                                          chkAuto15.Checked,
                                          chkActivo.Checked,
                                          Nothing)
            ' The display preference is written only after Guardar returns without throwing, and
            ' only when the toggle was created.
            If chkMostrarSubida IsNot Nothing Then
                LorneRel_Preferencias.GuardarMostrarProcesoSubida(_authId, chkMostrarSubida.Checked)
            End If
            MessageBox.Show(Me, "Credenciales LorneRel guardadas.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Setting OK lets the caller of ShowDialog tell a save apart from a cancel.
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            ' On error the dialog stays open with its inputs intact, so the user can correct them
            ' and retry.
            MessageBox.Show(Me, "No se pudo guardar: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
