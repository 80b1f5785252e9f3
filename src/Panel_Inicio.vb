' Builds and runs the login window. At construction it replaces the designer layout with two
' columns: a brand panel on the left and a white card on the right that reuses the designer's
' input controls. On load it restores remembered credentials and shows which database environment
' is active. The login button runs the authentication service on a worker thread and may walk an
' external Microsoft account through registration dialogs. It then loads the user's permission
' slugs and extra permission codes from MySQL, checks the required access permissions, records a
' session row and hands off to the main form. The environment button switches the shared
' `Conexion.entorno` between preproduction and production, and rolls back if the new connection
' cannot open.
Imports MySqlConnector
Imports JalnoVio.AuthDiagnostics
Imports System
Imports System.Deployment.Application
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text

Partial Public Class Panel_Inicio

    ''' <summary>
    ''' Makes sure the layout rebuild runs only once. Both the constructor and `Load` call the
    ''' builder, and a second run would add another root panel over the first.
    ''' </summary>
    Private _uiSolvirelAplicada As Boolean
    ''' <summary>
    ''' Left column of the rebuilt layout. `CentrarMarca` returns early while this is Nothing, so
    ''' the brand controls are only positioned after the rebuild.
    ''' </summary>
    Private _pnlBrand As Panel
    Private _pnlLogin As Panel
    Private _rootSolvirel As TableLayoutPanel
    Private Const DiasCaducidadRecordatorioCredenciales As Integer = 3
    ''' <summary>
    ''' Created lazily by `AsegurarIndicadorEntorno`, so it stays Nothing until
    ''' `SincronizarTextoBotonEntorno` first runs.
    ''' </summary>
    Private lblEntornoActual As Label

    ''' <summary>Tema claro tipo Solvirel: marca y logo a la izquierda, tarjeta blanca a la derecha.</summary>
    Private Sub AplicarUiSolvirelLogin()
        If _uiSolvirelAplicada Then
            Return
        End If
        ' The flag is set before any control is built. If a later step throws, `Load` will not try
        ' the rebuild a second time over a half-moved layout.
        _uiSolvirelAplicada = True

        ' Layout is suspended while dozens of properties change. The `Finally` resumes it even
        ' when a step throws, so the form never stays frozen.
        SuspendLayout()
        Try
            BackColor = SolvirelUi.FondoClaro
            Font = SolvirelUi.FuenteUi(10.0F, False)
            Text = "JalnoVio · Acceso"
            DoubleBuffered = True

            ' The designer root is hidden, disabled and taken out of `Controls` rather than
            ' disposed. Its input controls are detached further down and moved into the new card.
            If TableLayoutPanel1 IsNot Nothing Then
                TableLayoutPanel1.BackgroundImage = Nothing
                TableLayoutPanel1.Visible = False
                TableLayoutPanel1.Enabled = False
                Controls.Remove(TableLayoutPanel1)
            End If

            _rootSolvirel = New TableLayoutPanel() With {
                .Name = "tlpSolvirelLoginRoot",
                .Dock = DockStyle.Fill,
                .ColumnCount = 2,
                .RowCount = 1,
                .Padding = New Padding(0),
                .Margin = New Padding(0),
                .BackColor = SolvirelUi.FondoClaro
            }
            ' A 48/52 percent split leaves the login card column slightly wider than the brand
            ' column at any window width.
            _rootSolvirel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 48.0F))
            _rootSolvirel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 52.0F))
            _rootSolvirel.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

            _pnlBrand = New Panel() With {.Dock = DockStyle.Fill, .BackColor = SolvirelUi.FondoClaro, .Padding = New Padding(40)}
            ' Two narrow strips docked to the left edge give the brand column a 12-pixel colored
            ' border in total (8 + 4).
            Dim brandEdge = New Panel() With {.Dock = DockStyle.Left, .Width = 8, .BackColor = SolvirelUi.AzulOscuroPanel}
            Dim brandAccent = New Panel() With {.Dock = DockStyle.Left, .Width = 4, .BackColor = SolvirelUi.Rojo}
            _pnlBrand.Controls.Add(brandEdge)
            _pnlBrand.Controls.Add(brandAccent)
            ' Draws a one-pixel divider on the brand panel's right edge. `Width - 1` keeps the
            ' line inside the client area so it is not clipped.
            AddHandler _pnlBrand.Paint, Sub(s As Object, ev As PaintEventArgs)
                                            Dim pnl = DirectCast(s, Panel)
                                            Using pen As New Pen(SolvirelUi.BordeSuave, 1.0F)
                                                ev.Graphics.DrawLine(pen, pnl.Width - 1, 0, pnl.Width - 1, pnl.Height)
                                            End Using
                                        End Sub
            Dim picSolvirelLogo = New PictureBox() With {
                .Name = "picSolvirelLogo",
                .SizeMode = PictureBoxSizeMode.Zoom,
                .Image = SolvirelUi.LogoSolvirel(),
                .BackColor = Color.Transparent,
                .Size = New Size(320, 110)
            }
            Dim lblProd = New Label() With {
                .Text = "JalnoVio",
                .ForeColor = SolvirelUi.Azul,
                .Font = SolvirelUi.FuenteTitulo(26.0F),
                .AutoSize = True,
                .BackColor = Color.Transparent
            }
            Dim picDodoSplash = New PictureBox() With {
                .Name = "picDodoSplash",
                .SizeMode = PictureBoxSizeMode.Zoom,
                .Image = SolvirelUi.DodoProgressImage(),
                .BackColor = Color.Transparent,
                .Size = New Size(280, 190)
            }
            ' Each resize re-centers the logo, product label and image. The lambda captures these
            ' three locals, so it keeps working after this method returns.
            AddHandler _pnlBrand.Resize, Sub() CentrarMarca(picSolvirelLogo, lblProd, picDodoSplash)
            _pnlBrand.Controls.Add(picSolvirelLogo)
            _pnlBrand.Controls.Add(lblProd)
            _pnlBrand.Controls.Add(picDodoSplash)

            _pnlLogin = New Panel() With {.Dock = DockStyle.Fill, .BackColor = SolvirelUi.FondoClaro}
            ' The card has a fixed 380x430 size. Its inner controls sit at x=32 with a width of
            ' 316, which leaves a 32-pixel margin on both sides (32 + 316 + 32 = 380).
            Dim pnlCard = New Panel() With {.Name = "pnlLoginCard", .BackColor = Color.White, .Size = New Size(380, 430)}
            AddHandler pnlCard.Paint, Sub(s As Object, ev As PaintEventArgs)
                                          Dim rect = DirectCast(s, Panel).ClientRectangle
                                          ' The rectangle shrinks by one pixel because
                                          ' `DrawRectangle` paints its right and bottom edges at
                                          ' x+width and y+height. Those edges would fall outside
                                          ' the client area and be clipped.
                                          rect.Width = rect.Width - 1
                                          rect.Height = rect.Height - 1
                                          Using pen As New Pen(SolvirelUi.BordeSuave, 1.0F)
                                              ev.Graphics.DrawRectangle(pen, rect)
                                          End Using
                                      End Sub

            Dim lblAcc = New Label() With {
                .Text = "Acceso",
                .Font = SolvirelUi.FuenteTitulo(16.0F),
                .ForeColor = SolvirelUi.Azul,
                .AutoSize = True,
                .Location = New Point(32, 28)
            }
            pnlCard.Controls.Add(lblAcc)

            ' Each designer control is detached from its old parent and given `Dock = None`.
            ' Without that, the explicit `Location` and `Size` set on it would be ignored once it
            ' is re-added to the card.
            Label1.Parent = Nothing
            Label1.Text = "Usuario"
            Label1.Font = SolvirelUi.FuenteUi(9.5F, True)
            Label1.ForeColor = SolvirelUi.Azul
            Label1.AutoSize = True
            Label1.Dock = DockStyle.None
            Label1.Location = New Point(32, 78)
            Label1.TextAlign = ContentAlignment.MiddleLeft

            email.Parent = Nothing
            email.Font = SolvirelUi.FuenteUi(12.0F, False)
            email.Dock = DockStyle.None
            email.Location = New Point(32, 106)
            email.Size = New Size(316, 32)
            email.BorderStyle = BorderStyle.FixedSingle
            email.BackColor = Color.White

            Label2.Parent = Nothing
            Label2.Text = "Contraseña"
            Label2.Font = SolvirelUi.FuenteUi(9.5F, True)
            Label2.ForeColor = SolvirelUi.Azul
            Label2.AutoSize = True
            Label2.Dock = DockStyle.None
            Label2.Location = New Point(32, 156)
            Label2.TextAlign = ContentAlignment.MiddleLeft

            password.Parent = Nothing
            password.Font = SolvirelUi.FuenteUi(12.0F, False)
            password.Dock = DockStyle.None
            password.Location = New Point(32, 184)
            password.Size = New Size(316, 32)
            password.BorderStyle = BorderStyle.FixedSingle
            password.BackColor = Color.White

            chk_recordar_credenciales.Parent = Nothing
            chk_recordar_credenciales.Font = SolvirelUi.FuenteUi(9.0F, False)
            chk_recordar_credenciales.Dock = DockStyle.None
            chk_recordar_credenciales.Location = New Point(32, 232)
            chk_recordar_credenciales.AutoSize = True
            chk_recordar_credenciales.ForeColor = SolvirelUi.TextoMuted
            chk_recordar_credenciales.BackColor = Color.White
            ' The three days in this text match the `AddDays(3)` used when the credential file is
            ' written.
            chk_recordar_credenciales.Text = "Recordar 3 días en este equipo"

            btn_autenticar.Parent = Nothing
            btn_autenticar.Text = "Entrar"
            btn_autenticar.Dock = DockStyle.None
            btn_autenticar.Location = New Point(32, 278)
            btn_autenticar.Size = New Size(316, 44)
            SolvirelUi.EstiloBotonPrimario(btn_autenticar, 40)

            ' The environment button's text is overwritten later by
            ' `SincronizarTextoBotonEntorno`, which depends on the active environment.
            btn_entorno.Parent = Nothing
            btn_entorno.Text = "Cambiar entorno (PRE/PRO)"
            btn_entorno.Dock = DockStyle.None
            btn_entorno.Location = New Point(32, 334)
            btn_entorno.Size = New Size(316, 34)
            SolvirelUi.EstiloBotonSecundario(btn_entorno)

            pnlCard.Controls.Add(Label1)
            pnlCard.Controls.Add(email)
            pnlCard.Controls.Add(Label2)
            pnlCard.Controls.Add(password)
            pnlCard.Controls.Add(chk_recordar_credenciales)
            pnlCard.Controls.Add(btn_autenticar)
            pnlCard.Controls.Add(btn_entorno)

            _pnlLogin.Controls.Add(pnlCard)

            ' Centers the card in the right column, with minimum offsets of 24 and 48. Example: a
            ' client area of 600x500 gives x = (600-380)\2 = 110 and y = Max(48, (500-430)\2 = 35)
            ' = 48.
            AddHandler _pnlLogin.Resize, Sub()
                                             pnlCard.Location = New Point(
                                                 Math.Max(24, (_pnlLogin.ClientSize.Width - pnlCard.Width) \ 2),
                                                 Math.Max(48, (_pnlLogin.ClientSize.Height - pnlCard.Height) \ 2))
                                         End Sub

            _rootSolvirel.Controls.Add(_pnlBrand, 0, 0)
            _rootSolvirel.Controls.Add(_pnlLogin, 1, 0)
            Controls.Add(_rootSolvirel)
            ' Brings the new root to the front of the form's z-order so no leftover designer
            ' control draws over it.
            _rootSolvirel.BringToFront()

            ' Gives an initial placement before the first `Resize` event. The card stays at
            ' (40,80) until `_pnlLogin` is resized by docking.
            CentrarMarca(picSolvirelLogo, lblProd, picDodoSplash)
            pnlCard.Location = New Point(40, 80)
        Finally
            ' `ResumeLayout(True)` performs the pending layout pass. That pass docks the new
            ' panels to their real sizes, which in turn triggers the centering handlers.
            ResumeLayout(True)
        End Try
    End Sub

    ''' <summary>
    ''' Centers the three brand controls horizontally at fixed heights of 70, 190 and 250. The label
    ''' uses `PreferredWidth` because an AutoSize label's `Width` may not be updated yet. Example: a
    ''' width of 400 puts the 320-wide logo at x = (400-320)\2 = 40. The width is clamped to at
    ''' least 1.
    ''' </summary>
    Private Sub CentrarMarca(picLogo As PictureBox, lblProd As Label, picDodo As PictureBox)
        If _pnlBrand Is Nothing Then Return
        Dim w = Math.Max(1, _pnlBrand.ClientSize.Width)
        picLogo.Location = New Point((w - picLogo.Width) \ 2, 70)
        lblProd.Location = New Point((w - lblProd.PreferredWidth) \ 2, 190)
        picDodo.Location = New Point((w - picDodo.Width) \ 2, 250)
    End Sub

    Sub New()
        InitializeComponent()
        ' A failure here is swallowed and the designer layout stays. Because the flag is already
        ' set, `Load` will not retry the rebuild.
        Try
            AplicarUiSolvirelLogin()
        Catch
            ' layout antiguo
        End Try
        ' If the icon cannot be loaded, the designer icon is kept.
        Try
            Icon = SolvirelUi.IconoAplicacion()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Runs the startup steps in order: splash, layout fallback, version log, credential restore,
    ''' username prefill, Enter key binding, then the environment indicator. The indicator comes
    ''' last because it looks for the card built by the layout step.
    ''' </summary>
    Private Sub Panelinicio_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            SplashDodoForm.MostrarAlArranque(Me, 1600)
        Catch
        End Try

        Try
            If Not _uiSolvirelAplicada Then AplicarUiSolvirelLogin()
        Catch
        End Try

        Try
            ' The whole chain is inside `Try`, so a missing assembly version only skips the log
            ' line.
            Dim asmVersion As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
            LogAuth("startup", "info", "Panel_Inicio_Load build=msal-embedded-timeout, version=" & asmVersion)
        Catch
        End Try

        ' The checkbox is cleared first. It then ends up checked only if
        ' `CargarCredencialesRecordadasSeguras` finds a valid, unexpired cache file.
        chk_recordar_credenciales.Checked = False
        CargarCredencialesRecordadasSeguras()
        ' Falls back to the username saved by the last successful login when the credential cache
        ' filled nothing. Focus moves to the password box because the username is already known.
        If email.Text.Trim.Length = 0 AndAlso My.Settings.ChkUser Then
            email.Text = My.Settings.StrUser
            password.Select()
            password.Focus()
        ElseIf email.Text.Trim.Length = 0 Then
            email.Text = ""
        End If
        ' Makes Enter in any field trigger the login button.
        AcceptButton = btn_autenticar

        SincronizarTextoBotonEntorno()
    End Sub

    ''' <summary>
    ''' Compares the shared environment setting case-insensitively. Any other value, including
    ''' Nothing, counts as production.
    ''' </summary>
    Private Shared Function EsEntornoPre() As Boolean
        Return String.Equals(Conexion.entorno, "Preproduccion", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function EtiquetaEntornoActivo() As String
        If EsEntornoPre() Then
            Return "PRE (preproducción, puerto 41306)"
        End If
        Return "PRO (producción, puerto 23306)"
    End Function

    ''' <summary>
    ''' Returns an empty string in production, so callers can append the result to any message
    ''' without checking the environment first.
    ''' </summary>
    Private Shared Function NotaSiEntornoPre() As String
        If Not EsEntornoPre() Then Return ""
        Return vbCrLf & vbCrLf & "Está en el entorno de pruebas PRE: usuarios y permisos son la copia del último volcado de producción." & vbCrLf &
               "Para entrar con su cuenta habitual pulse ""salir del modo pruebas (volver a PRO)""."
    End Function

    ''' <summary>
    ''' Does nothing in production. On Yes, it sets the shared environment to production, closes the
    ''' current connection while ignoring errors, and replaces `cnx`. The next login then queries
    ''' production; the new connection is not opened here.
    ''' </summary>
    Private Sub OfrecerVolverAProDesdePre()
        If Not EsEntornoPre() Then Return
        Dim r = MessageBox.Show("¿Volver al entorno de producción (PRO) para intentarlo de nuevo?",
                                "Entorno MySQL", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If r = DialogResult.Yes Then
            Conexion.entorno = "Produccion"
            Try
                If cnx IsNot Nothing Then cnx.CerrarConexion()
            Catch
            End Try
            cnx = New Conexion(Nothing)
            SincronizarTextoBotonEntorno()
            MessageBox.Show("Ya está en " & EtiquetaEntornoActivo() &
                            ". Pulse ""Entrar"" para acceder con su cuenta habitual.",
                            "Entorno MySQL", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Ensures the indicator label exists first, because it is Nothing until
    ''' `AsegurarIndicadorEntorno` creates it.
    ''' </summary>
    Private Sub SincronizarTextoBotonEntorno()
        AsegurarIndicadorEntorno()
        Dim esPre = EsEntornoPre()
        btn_entorno.Text = If(esPre, "salir del modo pruebas (volver a PRO)", "modo pruebas (PRE)")
        lblEntornoActual.Text = If(esPre, "Entorno activo: PRE (41306)", "Entorno activo: PRO (23306)")
        lblEntornoActual.ForeColor = If(esPre, Color.DarkOrange, Color.DarkGreen)
    End Sub

    Private Sub AsegurarIndicadorEntorno()
        If lblEntornoActual Is Nothing Then
            lblEntornoActual = New Label() With {
                .Name = "lblEntornoActual",
                .AutoSize = True,
                .Font = SolvirelUi.FuenteUi(9.0F, True),
                .TextAlign = ContentAlignment.MiddleLeft,
                .ForeColor = SolvirelUi.Azul
            }

            ' Searches recursively for the card by name. It is found only when the rebuilt layout
            ' exists.
            Dim host = Controls.Find("pnlLoginCard", True).FirstOrDefault
            If host IsNot Nothing Then
                ' Placed at y=380, just below the environment button, which ends at 334 + 34 =
                ' 368. `Math.Max` keeps the card at least 430 high so the label stays visible.
                lblEntornoActual.Location = New Point(32, 380)
                lblEntornoActual.BackColor = Color.White
                host.Controls.Add(lblEntornoActual)
                host.Height = Math.Max(host.Height, 430)
            ElseIf TableLayoutPanel1 IsNot Nothing Then
                lblEntornoActual.Anchor = AnchorStyles.Right
                lblEntornoActual.Margin = New Padding(3, 8, 8, 3)
                TableLayoutPanel1.Controls.Add(lblEntornoActual, 2, 0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies of the username and password fields, taken when the login button is clicked.
    ''' </summary>
    Public usuario As String
    Public contraseña As String
    ''' <summary>
    ''' Permission slugs filled by `recuperar_permisos`. This same list instance is handed to the
    ''' main form.
    ''' </summary>
    Public permisos As New ArrayList
    Public permisos_cptcn As New ArrayList
    ''' <summary>
    ''' Holds the authenticated employee id, which the permission and session queries read, plus the
    ''' details of the last LDAP endpoint used.
    ''' </summary>
    Dim auth = New autenticarLDAP
    ''' <summary>Id del empleado autenticado; el mando lo usa como usuario ejecutor (e_crear).</summary>
    Friend lbldodo As New Label() With {.Visible = False}
    Dim authService As New AuthService()

    ''' <summary>
    ''' Replaced whenever the environment changes, so it always targets the active environment's
    ''' database.
    ''' </summary>
    Dim cnx As New Conexion(Nothing)
    Dim lect As MySqlDataReader

    ''' <summary>
    ''' Returns True and sets `codEmpleadoNuevo` when the external account ends up linked to an
    ''' employee. Flow: a DNI-only dialog, then a lookup by DNI. An existing employee only gets an
    ''' authorized-email record; otherwise a full-data dialog creates a new employee. Every False
    ''' path shows its own message first, and any exception becomes False.
    ''' </summary>
    Private Function RegistrarNuevoUsuarioExternoTrasAutenticacion(loginResult As AuthAttemptResult, ByRef codEmpleadoNuevo As Integer) As Boolean
        codEmpleadoNuevo = 0
        Dim traceIdLocal As String = If(loginResult?.TraceId, "ext-alta")

        Try
            ' The email from the identity provider is preferred, normalized to trimmed lowercase.
            ' The typed username is used only when the provider returned none.
            Dim emailLogin As String = If(loginResult?.ExternalEmail, "").Trim.ToLowerInvariant
            If emailLogin.Length = 0 Then
                emailLogin = If(email.Text, "").Trim.ToLowerInvariant
            End If
            Dim dominio As String = ObtenerDominioDesdeEmail(emailLogin)
            LogAuth(traceIdLocal, "info", "Inicio alta externo. email=" & emailLogin & ", dominio=" & dominio)

            Dim dniIntroducido As String = ""
            Using frm As New nuevo_usuario_externo(emailLogin, ModoNuevoUsuarioExterno.SoloDni, "")
                If frm.ShowDialog(Me) <> DialogResult.OK OrElse frm.Datos Is Nothing Then
                    LogAuth(traceIdLocal, "warn", "Alta externo cancelada en formulario DNI.")
                    MessageBox.Show("Alta de usuario externo cancelada. No se completó el inicio de sesión.",
                                    "Autenticación", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return False
                End If
                dniIntroducido = If(frm.Datos.DniSf, "").Trim
            End Using
            LogAuth(traceIdLocal, "info", "DNI capturado para externo: " & dniIntroducido)

            Dim err As String = ""
            Dim codExistente As Integer = 0
            ' False means the lookup itself failed. Success with `codExistente` of 0 means no
            ' employee has that DNI, and the code continues to full registration.
            If Not authService.ResolverEmpleadoPorDni(dniIntroducido, codExistente, err) Then
                LogAuth(traceIdLocal, "warn", "ResolverEmpleadoPorDni KO: " & err)
                MessageBox.Show(If(String.IsNullOrWhiteSpace(err), "No se pudo consultar el DNI/NIE en empleados.", err),
                                "Autenticación", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If
            LogAuth(traceIdLocal, "info", "ResolverEmpleadoPorDni OK. codExistente=" & codExistente.ToString)

            If codExistente > 0 Then
                ' Si el empleado existe, en la alta del externo solo se obtiene cod_empleado
                ' por DNI y se registra el correo autorizado asociado.
                If Not authService.RegistrarExternoAutorizadoPendiente(emailLogin,
                                                                      codExistente,
                                                                      loginResult.ExternalProviderId,
                                                                      loginResult.ExternalTenantId,
                                                                      dominio,
                                                                      err) Then
                    LogAuth(traceIdLocal, "warn", "RegistrarExternoAutorizadoPendiente KO: " & err)
                    MessageBox.Show(If(String.IsNullOrWhiteSpace(err), "No se pudo crear el registro en auth_externos_autorizados.", err),
                                    "Autenticación", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return False
                End If

                codEmpleadoNuevo = codExistente
                LogAuth(traceIdLocal, "info", "Externo enlazado a empleado existente. cod_empleado=" & codEmpleadoNuevo.ToString)
                MessageBox.Show("Empleado existente localizado (cod_empleado=" & codEmpleadoNuevo.ToString &
                                "). Se ha generado/actualizado registro en auth_externos_autorizados y queda activo para próximos accesos.",
                                "Autenticación", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return True
            End If

            ' The second dialog opens in full-data mode with the DNI already entered, so the user
            ' does not have to type it again.
            Using frm As New nuevo_usuario_externo(emailLogin, ModoNuevoUsuarioExterno.DatosCompletos, dniIntroducido)
                If frm.ShowDialog(Me) <> DialogResult.OK OrElse frm.Datos Is Nothing Then
                    LogAuth(traceIdLocal, "warn", "Alta externo cancelada en formulario de datos completos.")
                    MessageBox.Show("Alta de usuario externo cancelada. No se completó el inicio de sesión.",
                                    "Autenticación", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return False
                End If

                ' The service fills `codEmpleadoNuevo` through its ByRef argument when the new
                ' employee row is created.
                If Not authService.RegistrarNuevoUsuarioExterno(emailLogin,
                                                                frm.Datos.Nombre,
                                                                frm.Datos.Apellidos,
                                                                frm.Datos.Nacionalidad,
                                                                frm.Datos.DniSf,
                                                                frm.Datos.EmailPersonal,
                                                                dominio,
                                                                loginResult.ExternalProviderId,
                                                                loginResult.ExternalTenantId,
                                                                codEmpleadoNuevo,
                                                                err) Then
                    LogAuth(traceIdLocal, "warn", "RegistrarNuevoUsuarioExterno KO: " & err)
                    MessageBox.Show(If(String.IsNullOrWhiteSpace(err), "No se pudo completar el alta del nuevo usuario externo.", err),
                                    "Autenticación", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return False
                End If
            End Using

            LogAuth(traceIdLocal, "info", "Usuario externo creado correctamente. cod_empleado=" & codEmpleadoNuevo.ToString)
            MessageBox.Show("Usuario externo creado correctamente en empleados (cod_empleado=" & codEmpleadoNuevo.ToString & ").",
                            "Autenticación", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return True
        Catch ex As Exception
            LogAuth(traceIdLocal, "error", "Excepcion en alta externo: " & ex.GetType().Name & " - " & ex.Message)
            MessageBox.Show("Error no esperado en alta de usuario externo: " & ex.Message,
                            "Autenticación", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    Private Shared Function ObtenerDominioDesdeEmail(emailValor As String) As String
        If String.IsNullOrWhiteSpace(emailValor) Then
            Return ""
        End If

        Dim emailNormalizado As String = emailValor.Trim.ToLowerInvariant
        Dim posArroba As Integer = emailNormalizado.LastIndexOf("@"c)
        If posArroba < 0 OrElse posArroba >= emailNormalizado.Length - 1 Then
            Return ""
        End If

        Return emailNormalizado.Substring(posArroba + 1).Trim
    End Function

    Private Sub recuperar_permisos()

        ' The list is cleared first so that repeated login attempts in the same window do not
        ' accumulate slugs.
        permisos.Clear()

        If Not cnx.IsOpen Then
            cnx.AbrirConexion(True)
        End If

        ' Combines the user's direct permissions with those inherited through roles. The `UNION`
        ' and `GROUP BY permission_id` make each permission appear once. Because of the `LEFT
        ' JOIN`, a permission id with no matching row yields a null slug. The query needs
        ' `auth.id_empleado_auth` to be set first.
        Dim sql = "SELECT p.slug 
         FROM(SELECT p.permission_id
              FROM permission_user AS p
              WHERE p.user_id = " & auth.id_empleado_auth & " UNION
              SELECT pr.permission_id
              FROM permission_role AS pr
              WHERE pr.role_id IN (SELECT role_id FROM role_user WHERE user_id = " & auth.id_empleado_auth & ")) AS s
              LEFT JOIN permissions AS p On p.id = s.permission_id
              GROUP BY s.permission_id"

        lect = cnx.Consulta(sql)

        Do While lect.Read()

            permisos.Add(lect.Item("slug"))

        Loop

        lect.Close()

        ' The connection is closed on return. The next caller, `recuperar_permisos_cptcn`, reopens
        ' it through its `IsOpen` check.
        cnx.CerrarConexion()

    End Sub

    ''' <summary>
    ''' Loads the extra permission codes that are marked with access '1' and not deleted. It returns
    ''' the `permisos_cptcn` field itself, so assigning the result back to that field keeps the same
    ''' list.
    ''' </summary>
    Public Function recuperar_permisos_cptcn(cod_empleado As Integer) As ArrayList

        If Not cnx.IsOpen Then
            cnx.AbrirConexion(True)
        End If

        permisos_cptcn.Clear()

        Dim sql = "SELECT n.cod_permiso FROM cptcn_permisos_empleado AS p LEFT JOIN cptcn_permisos as n on n.id_permiso=p.id_permiso
WHERE p.f_eliminar IS NULL AND p.acceso = '1' AND p.cod_empleado = " & cod_empleado

        lect = cnx.Consulta(sql)

        Do While lect.Read()

            permisos_cptcn.Add(lect.Item("cod_permiso"))

        Loop

        lect.Close()

        cnx.CerrarConexion()

        recuperar_permisos_cptcn = permisos_cptcn

    End Function

    ''' <summary>
    ''' Production to preproduction needs confirmation; preproduction to production switches at
    ''' once. A Nothing environment is treated as production. The shared setting changes before the
    ''' new `Conexion` is created, so the connection targets the chosen environment.
    ''' </summary>
    Private Sub btn_entorno_Click(sender As Object, e As EventArgs) Handles btn_entorno.Click

        Try
            If cnx IsNot Nothing Then
                cnx.CerrarConexion()
            End If
        Catch
        End Try
        Dim previo = If(Conexion.entorno, "Produccion")

        Dim destino As String
        If String.Equals(previo, "Preproduccion", StringComparison.OrdinalIgnoreCase) Then
            destino = "Produccion"
        Else
            Dim ok = MessageBox.Show("Va a cambiar a PRE (preproducción, puerto 41306)." & vbCrLf & vbCrLf &
                                     "En PRE la cola LorneRel y los datos de producción NO están." & vbCrLf &
                                     "Para trabajo normal / demos use PRO (puerto 23306)." & vbCrLf & vbCrLf &
                                     "¿Cambiar a PRE solo para pruebas?",
                                     "Entorno MySQL · aviso PRE", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If ok <> DialogResult.Yes Then
                Return
            End If
            destino = "Preproduccion"
        End If

        ' The button text and indicator are updated before the connection attempt. The failure
        ' branch changes them back if the attempt fails.
        Conexion.entorno = destino
        SincronizarTextoBotonEntorno()

        cnx = New Conexion(Nothing)
        cnx.AbrirConexion(False)

        If cnx.IsOpen Then
            Dim etiqueta = If(String.Equals(Conexion.entorno, "Preproduccion", StringComparison.OrdinalIgnoreCase),
                "Preproducción (puerto 41306)", "Producción (puerto 23306)")
            MessageBox.Show("Conectado a " & etiqueta & ". Las siguientes conexiones de la aplicación usarán este entorno hasta que pulse de nuevo el botón o cierre la aplicación." & If(
                String.Equals(Conexion.entorno, "Preproduccion", StringComparison.OrdinalIgnoreCase),
                vbCrLf & vbCrLf & "Recuerde: con JalnoVio en PRE el robot también usa BD PRE (cola vacía respecto a PRO).",
                ""),
                "Entorno MySQL", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            ' The failure detail is read before `cnx` is replaced, because the fresh object would
            ' not carry it.
            Dim detalle = If(cnx.UltimoFalloAbrirConexion, "")
            ' On failure the shared setting goes back to the previous environment, and an unopened
            ' connection for that environment replaces the failed one.
            Conexion.entorno = previo
            SincronizarTextoBotonEntorno()
            cnx = New Conexion(Nothing)
            Dim etiquetaDestino = If(String.Equals(destino, "Preproduccion", StringComparison.OrdinalIgnoreCase),
                "Preproducción (puerto 41306)", "Producción (puerto 23306)")
            Dim etiquetaPrevio = If(String.Equals(previo, "Preproduccion", StringComparison.OrdinalIgnoreCase),
                "Preproducción (puerto 41306)", "Producción (puerto 23306)")
            Dim mensaje = "No se pudo cambiar al entorno " & etiquetaDestino & "." & vbCrLf &
                          "Se mantiene el entorno anterior: " & etiquetaPrevio & "." & vbCrLf & vbCrLf &
                          "Sugerencia: revise VPN/firewall y acceso de red al servidor 203.0.113.10 y al puerto del entorno."
            If Not String.IsNullOrWhiteSpace(detalle) Then
                mensaje &= vbCrLf & vbCrLf & "Detalle técnico: " & detalle
            End If
            MessageBox.Show(mensaje, "Entorno MySQL", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Builds the cache path under the user's local application data folder. The folder is created
    ''' on every call, so read, write and delete all work on first use.
    ''' </summary>
    Private Shared Function RutaCredencialesRecordadasSeguras() As String
        Dim basePath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "JalnoVio")
        If Not Directory.Exists(basePath) Then
            Directory.CreateDirectory(basePath)
        End If
        Return Path.Combine(basePath, "login_cred_cache_v1.bin")
    End Function

    ''' <summary>
    ''' Reads the DPAPI-protected file and expects UTF-8 text in the form
    ''' `user|password|expiryTicks`, with the expiry in UTC. A file that fails to decrypt, has fewer
    ''' than three parts, has unparseable ticks or is already expired is deleted. The fields are
    ''' then left as they were.
    ''' </summary>
    Private Sub CargarCredencialesRecordadasSeguras()
        Try
            Dim ruta As String = RutaCredencialesRecordadasSeguras()
            If Not File.Exists(ruta) Then
                Exit Sub
            End If
            Dim bytesCifrados As Byte() = File.ReadAllBytes(ruta)
            If bytesCifrados Is Nothing OrElse bytesCifrados.Length = 0 Then
                Exit Sub
            End If
            Dim clearBytes As Byte() = DescifrarCredencialesLocales(bytesCifrados)
            Dim plain As String = Encoding.UTF8.GetString(clearBytes)
            Dim partes = plain.Split("|"c)
            If partes.Length < 3 Then
                BorrarCredencialesRecordadasSeguras()
                Exit Sub
            End If
            Dim usuarioGuardado As String = partes(0)
            Dim passwordGuardada As String = partes(1)
            Dim expiraUtcTicks As Long
            If Not Long.TryParse(partes(2), expiraUtcTicks) Then
                BorrarCredencialesRecordadasSeguras()
                Exit Sub
            End If
            Dim expiraUtc As New Date(expiraUtcTicks, DateTimeKind.Utc)
            ' Example: a file written at 10:00 UTC on day 1 holds ticks for 10:00 UTC on day 4. It
            ' loads until then and is deleted on the first start after that moment.
            If DateTime.UtcNow > expiraUtc Then
                BorrarCredencialesRecordadasSeguras()
                Exit Sub
            End If
            email.Text = usuarioGuardado
            password.Text = passwordGuardada
            ' Checking the box means the next successful login rewrites the file, which pushes the
            ' expiry three days forward from that login.
            chk_recordar_credenciales.Checked = True
        Catch
            BorrarCredencialesRecordadasSeguras()
        End Try
    End Sub

    ''' <summary>
    ''' An unchecked box deletes any existing cache. Write failures are ignored so that a successful
    ''' login still goes ahead.
    ''' </summary>
    Private Sub ActualizarCredencialesRecordadasSeguras(usuarioLogin As String, contrasenaLogin As String, recordar As Boolean)
        If Not recordar Then
            BorrarCredencialesRecordadasSeguras()
            Exit Sub
        End If
        Try
            Dim expiraUtc As Date = DateTime.UtcNow.AddDays(3)
            Dim payloadPlain As String = usuarioLogin & "|" & contrasenaLogin & "|" & expiraUtc.Ticks.ToString()
            Dim bytesCifrados As Byte() = CifrarCredencialesLocales(Encoding.UTF8.GetBytes(payloadPlain))
            File.WriteAllBytes(RutaCredencialesRecordadasSeguras(), bytesCifrados)
        Catch
        End Try
    End Sub

    Private Sub BorrarCredencialesRecordadasSeguras()
        Try
            Dim ruta As String = RutaCredencialesRecordadasSeguras()
            If File.Exists(ruta) Then
                File.Delete(ruta)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The extra entropy is a 32-byte SHA-256 hash of the Windows user name, machine name and a
    ''' fixed label. It must be the same when protecting and unprotecting. After a user or machine
    ''' rename, `Unprotect` throws, and the loader then deletes the file.
    ''' </summary>
    Private Shared Function ClaveLocalCredenciales() As Byte()
        ' Entropía adicional por usuario/equipo; el cifrado lo hace DPAPI con la clave del usuario de Windows.
        ' No se persiste, se deriva en runtime.
        Dim semilla As String = Environment.UserName & "|" & Environment.MachineName & "|JalnoVio|cred-cache-v1"
        Using sha As SHA256 = SHA256.Create()
            Return sha.ComputeHash(Encoding.UTF8.GetBytes(semilla))
        End Using
    End Function

    Private Shared Function CifrarCredencialesLocales(datosPlano As Byte()) As Byte()
        ' With `CurrentUser` scope, only the same Windows account on this machine can unprotect
        ' the bytes.
        Return ProtectedData.Protect(datosPlano, ClaveLocalCredenciales(), DataProtectionScope.CurrentUser)
    End Function

    Private Shared Function DescifrarCredencialesLocales(datosCifrados As Byte()) As Byte()
        ' Empty input is rejected before reaching DPAPI. The exception lands in the caller's
        ' `Catch`, which deletes the file.
        If datosCifrados Is Nothing OrElse datosCifrados.Length = 0 Then
            Throw New InvalidDataException("Cifrado inválido")
        End If
        Return ProtectedData.Unprotect(datosCifrados, ClaveLocalCredenciales(), DataProtectionScope.CurrentUser)
    End Function

    ''' <summary>
    ''' `Async Sub` event handler. It authenticates off the UI thread, handles registration for
    ''' external users, loads permissions, checks the two access slugs, saves the username and
    ''' credentials, replaces any open session row with a new one, and opens the main form.
    ''' </summary>
    Private Async Sub btn_autenticar_Click(sender As Object, e As EventArgs) Handles btn_autenticar.Click


        usuario = email.Text
        contraseña = password.Text

        ' A username that is only whitespace, or an empty password, is rejected before any network
        ' call.
        If String.IsNullOrWhiteSpace(email.Text.Trim()) OrElse String.IsNullOrEmpty(password.Text) Then
            password.Text = ""
            MessageBox.Show("Rellene usuario (correo) y contraseña.", "Autenticación", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Try
            ' The button is disabled and the wait cursor shown during login. The `Finally`
            ' restores both on every path, including each `Exit Sub` inside the `Try`.
            btn_autenticar.Enabled = False
            UseWaitCursor = True

            ' Autenticación (incl. OAuth + navegador) sin bloquear el hilo de UI.
            Dim emailLoginUi As String = email.Text.Trim()
            ' The text is copied to locals on the UI thread so the worker lambda never touches
            ' controls. The `Await` then resumes on the UI thread, where the dialogs and control
            ' updates below run.
            Dim passwordLoginUi As String = password.Text
            Dim loginResult As AuthAttemptResult = Await System.Threading.Tasks.Task.Run(Function() authService.Login(emailLoginUi, passwordLoginUi))
            If loginResult Is Nothing OrElse Not loginResult.IsSuccess Then
                ' Only a Microsoft OIDC result flagged as needing registration takes this path. On
                ' success the result is marked successful with the new employee id and the
                ' external flag, so it continues through the normal path.
                If loginResult IsNot Nothing AndAlso loginResult.NeedsExternalRegistration AndAlso loginResult.ProviderType = AuthProviderType.MicrosoftOidc Then
                    Dim codNuevoExterno As Integer = 0
                    If Not RegistrarNuevoUsuarioExternoTrasAutenticacion(loginResult, codNuevoExterno) Then
                        password.Text = ""
                        Exit Sub
                    End If
                    loginResult.IsSuccess = True
                    loginResult.CodEmpleado = codNuevoExterno
                    loginResult.IsExternal = True
                Else
                    ' The failure message is built in layers: the service error or a generic text,
                    ' a browser hint for OIDC, the trace reference, and the preproduction note.
                    password.Text = ""
                    Dim errMsg As String = If(loginResult Is Nothing OrElse String.IsNullOrWhiteSpace(loginResult.ErrorMessage),
                                              "No se pudo completar el inicio de sesión.",
                                              loginResult.ErrorMessage)
                    If loginResult IsNot Nothing AndAlso loginResult.ProviderType = AuthProviderType.MicrosoftOidc Then
                        errMsg &= vbCrLf & vbCrLf &
                                  "Sugerencia: si no aparece la ventana de Microsoft o queda en espera, reintente y complete el acceso en el navegador del sistema."
                    End If
                    If loginResult IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(loginResult.TraceId) Then
                        errMsg &= vbCrLf & vbCrLf & "Ref: " & loginResult.TraceId
                    End If
                    errMsg &= NotaSiEntornoPre()
                    MessageBox.Show(errMsg, "Autenticación", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Try
                        cnx.CerrarConexion()
                    Catch
                    End Try
                    OfrecerVolverAProDesdePre()
                    Exit Sub
                End If
            End If

            ' The id goes into `auth` first because both permission queries read
            ' `auth.id_empleado_auth`.
            auth.id_empleado_auth = loginResult.CodEmpleado
            auth.UltimoBindLdapNoSeguro = loginResult.UsedInsecureLdapBind
            lbldodo.Text = CStr(auth.id_empleado_auth)
            recuperar_permisos()

            permisos_cptcn = recuperar_permisos_cptcn(auth.id_empleado_auth)

            If loginResult.UsedInsecureLdapBind Then
                MessageBox.Show("Se ha iniciado sesión con un bind LDAP sin cifrar (sin SSL/TLS)." & vbCrLf &
                                "Endpoint usado: " & auth.UltimoEndpointUsado & vbCrLf &
                                vbCrLf &
                                "Avise a sistemas: la contraseña ha viajado en claro.",
                               "Aviso de seguridad LDAP", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            ' External users need `acceso_externo_office365` in addition to `acceso_jalnovio`.
            ' Each failed check clears the password and offers to return to production.
            If loginResult.IsExternal AndAlso Not permisos.Contains("acceso_externo_office365") Then
                password.Text = ""
                MessageBox.Show("No tiene permiso ""acceso_externo_office365""." & NotaSiEntornoPre(), "Autenticación", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                OfrecerVolverAProDesdePre()
                Exit Sub
            End If
            Dim accesoJalnoVioSlug = "acceso_jalnovio"
            If Not permisos.Contains(accesoJalnoVioSlug) Then
                password.Text = ""
                MessageBox.Show("No tiene permiso ""acceso_jalnovio"" en el entorno " & EtiquetaEntornoActivo() & "." & NotaSiEntornoPre(), "Autenticación", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                OfrecerVolverAProDesdePre()
                Exit Sub
            End If
            ' The main form receives the same permission list instances and a reference back to
            ' this window.
            Dim frm = New Form_DodoMilenium
            frm._auth_id = auth.id_empleado_auth
            frm._permisos = permisos
            frm._permisos_cptcn = permisos_cptcn
            frm._es_usuario_externo = loginResult.IsExternal
            frm.FormLogin_Alterno = Me
            ' The username is saved here; the next start uses it to prefill the field when the
            ' credential cache is empty.
            My.Settings.ChkUser = True
            My.Settings.StrUser = email.Text
            My.Settings.Save()
            My.Settings.Reload()
            ActualizarCredencialesRecordadasSeguras(email.Text.Trim(), password.Text, chk_recordar_credenciales.Checked)

            If Not cnx.IsOpen Then
                cnx.AbrirConexion(True)
            End If

            ' Finds session rows for this user that have no exit time. If several exist, only the
            ' last `id_acceso` read is closed, on a separate connection.
            Dim sql = "SELECT id_acceso FROM gstpr_acceso WHERE fecha_salida IS NULL " &
            "AND usuario = " & auth.id_empleado_auth
            lect = cnx.Consulta(sql)
            Dim id_acceso As Integer
            If lect.HasRows Then
                While lect.Read
                    id_acceso = lect("id_acceso")
                End While
                lect.Close()

                Dim cerrar_acceso As New Conexion(Nothing)
                sql = "UPDATE gstpr_acceso SET fecha_salida = Now() WHERE id_acceso = " & id_acceso
                cerrar_acceso.ManipuladorDatos(sql)
                cerrar_acceso.CerrarConexion()
            Else
                lect.Close()
            End If
            ' Inserts the new session row. `LAST_INSERT_ID()` is per connection in MySQL, so it
            ' must run on `cnx`, the same connection that ran the `INSERT`.
            sql = "INSERT INTO gstpr_acceso (usuario, fecha_acceso) VALUES (" & auth.id_empleado_auth & ", Now())"
            cnx.ManipuladorDatos(sql)
            ' The main form closes this same row on exit (DodoMilenium_Closed uses id_acceso).
            Using r = cnx.Consulta("SELECT LAST_INSERT_ID()")
                If r.Read() Then frm.id_acceso = CInt(r(0))
            End Using

            ' The login form is hidden, not closed, because the main form keeps a reference to it.
            Me.Hide()
            frm.Show()

            cnx.CerrarConexion()

        Catch ex As Exception
            ' Any unexpected error clears the password and shows the exception type to help
            ' diagnose it. The `Finally` then re-enables the button.
            password.Text = ""
            MessageBox.Show("Error no esperado al iniciar sesión:" & vbCrLf & ex.Message & vbCrLf & vbCrLf & ex.GetType().FullName,
                            "Autenticación", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            UseWaitCursor = False
            btn_autenticar.Enabled = True
        End Try

    End Sub

End Class
