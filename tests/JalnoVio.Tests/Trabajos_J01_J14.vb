Imports System.Reflection
Imports System.Threading

''' <summary>
''' Trabajos J01–J14 (issue 17): inicio y fin de sesión, entorno PRE/PRO, credenciales recordadas,
''' alta de externo, backfill por consola, asunto de trabajo, Leer Excel, Mi actividad, simulación de
''' permisos, telemetría y robot LorneRel. Las pruebas entran por los formularios del programa
''' (Panel_Inicio → Form_DodoMilenium) como un usuario; los MessageBox se cierran solos y se anotan.
''' </summary>
Public Class Trabajos_J01_J14

    Private Const CorreoDemo As String = "demo@jalnovio.local"
    Private Const ClaveDemo As String = "demo1234"

    ''' <summary>Crea un empleado enlazado al correo LDAP demo con los permisos dados; es el de mayor código, el que elige el login.</summary>
    Private Shared Function CrearUsuarioDemo(ParamArray slugs() As String) As Integer
        Dim cod = CInt(Bd.Escalar("SELECT GREATEST(917000, IFNULL(MAX(cod_empleado), 0) + 1) FROM empleados"))
        Bd.Ejecutar("INSERT INTO emails_zimbra (id_email, email) VALUES (@p0, @p1)", cod, CorreoDemo)
        Bd.Ejecutar("INSERT INTO empleados (cod_empleado, id_email, nombre, apellidos, nombre_completo) VALUES (@p0, @p0, 'Demo', 'Prueba J', 'Prueba J, Demo')", cod)
        For Each s In slugs
            Bd.Ejecutar("INSERT INTO permission_user (user_id, permission_id) SELECT @p0, id FROM permissions WHERE slug = @p1", cod, s)
        Next
        Return cod
    End Function

    ' ---------------------------------------------------------------------------------------------
    ' J01 · Entrar con LDAP local y cerrar la sesión
    ' ---------------------------------------------------------------------------------------------
    <Fact>
    Public Sub J01_Login_LDAP_y_cierre_de_sesion()
        Dim cod = CrearUsuarioDemo("acceso_jalnovio")
        Using ui As New Ui()
            Dim shell = ui.Entrar(CorreoDemo, ClaveDemo)
            Assert.NotNull(shell)
            Assert.Contains(ui.Mensajes, Function(m) m.Contains("bind LDAP sin cifrar"))
            Dim abierta = Bd.Escalar("SELECT COUNT(*) FROM gstpr_acceso WHERE usuario = @p0 AND fecha_acceso IS NOT NULL AND fecha_salida IS NULL", cod)
            Assert.Equal(1L, Convert.ToInt64(abierta))
            shell.Close()
            ui.Bombear(500)
            Dim cerrada = Bd.Escalar("SELECT COUNT(*) FROM gstpr_acceso WHERE usuario = @p0 AND fecha_salida IS NOT NULL", cod)
            Assert.Equal(1L, Convert.ToInt64(cerrada))
        End Using
    End Sub

    ' =============================================================================================
    ' Ayuda de interfaz: un Panel_Inicio real, los MessageBox se cierran solos (respuesta elegida por
    ' texto) y se anotan en Mensajes; Bombear procesa la cola de mensajes de WinForms.
    ' =============================================================================================
    Friend NotInheritable Class Ui
        Implements IDisposable

        Public ReadOnly Mensajes As New List(Of String)
        ''' <summary>Respuesta para cada MessageBox según su texto (por defecto Yes/OK).</summary>
        Public Respuesta As Func(Of String, DialogResult) = Function(t) DialogResult.Yes
        Public ReadOnly Inicio As Panel_Inicio
        Private ReadOnly _timer As New System.Windows.Forms.Timer() With {.Interval = 50}

        Public Sub New()
            SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
            AddHandler _timer.Tick, AddressOf CerrarDialogos
            _timer.Start()
            Inicio = New Panel_Inicio()
            Inicio.Show()
            Bombear(200)
        End Sub

        Private Sub CerrarDialogos(sender As Object, e As EventArgs)
            For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                If f.GetType().Name.Contains("MessageBox") AndAlso f.Visible Then
                    Dim texto = String.Join(" ", Todos(f).OfType(Of Label)().Select(Function(l) l.Text)) & " " & TextoPintado(f)
                    Mensajes.Add(texto)
                    Dim r = Respuesta(texto)
                    f.DialogResult = If(r = DialogResult.None, DialogResult.OK, r)
                End If
            Next
        End Sub

        ''' <summary>Mono dibuja el texto del MessageBox sin Label: se lee de su campo privado.</summary>
        Private Shared Function TextoPintado(f As Form) As String
            For Each c In {"msgbox_text", "message", "text"}
                Dim fi = f.GetType().GetField(c, BindingFlags.NonPublic Or BindingFlags.Instance)
                If fi IsNot Nothing Then Return Convert.ToString(fi.GetValue(f))
            Next
            Return f.Text
        End Function

        Public Shared Iterator Function Todos(c As Control) As IEnumerable(Of Control)
            For Each h As Control In c.Controls
                Yield h
                For Each n In Todos(h)
                    Yield n
                Next
            Next
        End Function

        Public Shared Function Buscar(Of T As Control)(raiz As Control, nombre As String) As T
            Return Todos(raiz).OfType(Of T)().First(Function(c) c.Name = nombre)
        End Function

        Public Sub Bombear(ms As Integer)
            Dim fin = DateTime.UtcNow.AddMilliseconds(ms)
            Do
                Application.DoEvents()
                Thread.Sleep(10)
            Loop While DateTime.UtcNow < fin
        End Sub

        Public Function Esperar(condicion As Func(Of Boolean), Optional ms As Integer = 30000) As Boolean
            Dim fin = DateTime.UtcNow.AddMilliseconds(ms)
            Do
                Application.DoEvents()
                If condicion() Then Return True
                Thread.Sleep(10)
            Loop While DateTime.UtcNow < fin
            Return False
        End Function

        ''' <summary>Rellena usuario y contraseña, pulsa "Entrar" y devuelve la ventana principal (Nothing si no se abre).</summary>
        Public Function Entrar(correo As String, clave As String, Optional recordar As Boolean = False) As Form_DodoMilenium
            Buscar(Of TextBox)(Inicio, "email").Text = correo
            Buscar(Of TextBox)(Inicio, "password").Text = clave
            Buscar(Of CheckBox)(Inicio, "chk_recordar_credenciales").Checked = recordar
            Dim boton = Buscar(Of Button)(Inicio, "btn_autenticar")
            boton.PerformClick()
            ' El manejador desactiva el botón hasta que termina (Finally).
            Esperar(Function() boton.Enabled, 60000)
            Bombear(300)
            Return Shell()
        End Function

        Public Function Shell() As Form_DodoMilenium
            Return Application.OpenForms.OfType(Of Form_DodoMilenium)().FirstOrDefault()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                Try
                    If TypeOf f IsNot Panel_Inicio Then f.Close()
                Catch
                End Try
            Next
            Bombear(200)
            Try : Inicio.Close() : Catch : End Try
            _timer.Stop()
            _timer.Dispose()
        End Sub
    End Class

End Class
