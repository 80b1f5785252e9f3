' Drives the desktop program end to end through its real forms, one xUnit fact per scenario. Each
' fact seeds its own rows in the local intranet database through Bd. It then opens a Ui, which
' shows a real Panel_Inicio and pumps the WinForms message loop, logs in with the demo LDAP
' account, and clicks buttons or invokes non-public handlers by reflection. Afterwards it checks
' the database, the main window's state and the message-box texts that Ui recorded. Ui's 50 ms
' timer answers every message box by its text and passes each new modal dialog to the Dialogo
' callback, so a test must set Respuesta and Dialogo before the click that opens the box. The
' backfill scenarios instead run JalnoVio.exe as a separate console process under mono.
Imports System.Reflection
Imports System.Threading

''' <summary>
''' Trabajos J01–J14: inicio y fin de sesión, entorno PRE/PRO, credenciales recordadas,
''' alta de externo, backfill por consola, asunto de trabajo, Leer Excel, Mi actividad, simulación de
''' permisos, telemetría y robot LorneRel. Las pruebas entran por los formularios del programa
''' (Panel_Inicio → Form_DodoMilenium) como un usuario; los MessageBox se cierran solos y se anotan.
''' </summary>
Public Class Trabajos_J01_J14

    ''' <summary>
    ''' Every demo employee created by any test is linked to this same address, so the login relies
    ''' on CrearUsuarioDemo always producing the newest, highest code. J01 checks that this password
    ''' authenticates and that any other is rejected.
    ''' </summary>
    Private Const CorreoDemo As String = "demo@jalnovio.local"
    Private Const ClaveDemo As String = "demo1234"

    ''' <summary>Crea un empleado enlazado al correo LDAP demo con los permisos dados; es el de mayor código, el que elige el login.</summary>
    Private Shared Function CrearUsuarioDemo(ParamArray slugs() As String) As Integer
        ' The code is the larger of a fixed floor and one more than the current maximum. On an
        ' empty table IFNULL gives 0, so 0 + 1 = 1 and GREATEST returns 917000. If the maximum is
        ' already 917004, the new code is 917005. Codes therefore only grow from run to run, which
        ' keeps the latest demo user the one the login picks.
        Dim cod = CInt(Bd.Escalar("SELECT GREATEST(917000, IFNULL(MAX(cod_empleado), 0) + 1) FROM empleados"))
        ' The mail row reuses the employee code as its id_email, so the employee row inserted next
        ' can point to it with the same number.
        Bd.Ejecutar("INSERT INTO emails_zimbra (id_email, email) VALUES (@p0, @p1)", cod, CorreoDemo)
        ' @p0 appears twice and both occurrences bind to the single parameter, so cod_empleado and
        ' id_email get the same value.
        Bd.Ejecutar("INSERT INTO empleados (cod_empleado, id_email, nombre, apellidos, nombre_completo) VALUES (@p0, @p0, 'Demo', 'Prueba J', 'Prueba J, Demo')", cod)
        For Each s In slugs
            ' INSERT … SELECT resolves the slug inside the database. An unknown slug matches no
            ' permission and inserts zero rows without any error, so a misspelt slug just leaves
            ' that permission out.
            Bd.Ejecutar("INSERT INTO permission_user (user_id, permission_id) SELECT @p0, id FROM permissions WHERE slug = @p1", cod, s)
        Next
        Return cod
    End Function

    ' ---------------------------------------------------------------------------------------------
    ' J01 · Entrar con LDAP local y cerrar la sesión
    ' ---------------------------------------------------------------------------------------------
    <Fact>
    Public Sub J01_Login_LDAP_y_cierre_de_sesion()
        ' J01 needs only the base access permission, so the shell opens with the minimal profile.
        Dim cod = CrearUsuarioDemo("acceso_jalnovio")
        Using ui As New Ui()
            Dim shell = ui.Entrar(CorreoDemo, ClaveDemo)
            Assert.NotNull(shell)
            ' This message box is raised during login and answered by Ui's timer. Mensajes keeps
            ' its text, which is why it can be checked after Entrar returns.
            Assert.Contains(ui.Mensajes, Function(m) m.Contains("bind LDAP sin cifrar"))
            ' After login there must be exactly one session row for this user with an entry time
            ' and no exit time.
            Dim abierta = Bd.Escalar("SELECT COUNT(*) FROM gstpr_acceso WHERE usuario = @p0 AND fecha_acceso IS NOT NULL AND fecha_salida IS NULL", cod)
            Assert.Equal(1L, Convert.ToInt64(abierta))
            shell.Close()
            ' The exit time is written while the shell closes, which happens as the message loop
            ' runs, so the test pumps for half a second before querying.
            ui.Bombear(500)
            ' The same user's session must now count as closed, which shows the open row was
            ' completed rather than a second row added.
            Dim cerrada = Bd.Escalar("SELECT COUNT(*) FROM gstpr_acceso WHERE usuario = @p0 AND fecha_salida IS NOT NULL", cod)
            Assert.Equal(1L, Convert.ToInt64(cerrada))
        End Using
    End Sub

    ''' <summary>
    ''' Runs without creating a user, so the password check cannot succeed even for the demo
    ''' address.
    ''' </summary>
    <Fact>
    Public Sub J01_Rechaza_clave_erronea_campo_vacio_y_dominio_desconocido()
        Using ui As New Ui()
            ' A failed attempt opens no Form_DodoMilenium, so Entrar returns Nothing. Mensajes
            ' keeps growing across the three attempts, so each Contains only proves the text has
            ' appeared by that point, and the order of checks matters.
            Assert.Null(ui.Entrar(CorreoDemo, ""))
            Assert.Contains(ui.Mensajes, Function(m) m.Contains("Rellene usuario (correo) y contraseña."))
            Assert.Null(ui.Entrar(CorreoDemo, "otra-clave"))
            Assert.Contains(ui.Mensajes, Function(m) m.Contains("Usuario o contraseña incorrectos."))
            ' An address whose domain is not configured is rejected with its own message, which is
            ' distinct from the wrong-password one.
            Assert.Null(ui.Entrar("nadie@dominio-sin-configurar.example", "x"))
            Assert.Contains(ui.Mensajes, Function(m) m.Contains("Dominio no autorizado"))
        End Using
    End Sub

    ' ---------------------------------------------------------------------------------------------
    ' J02 · Cambiar de entorno PRO ⇄ PRE (los dos apuntan a esta máquina por App.config)
    ' ---------------------------------------------------------------------------------------------
    <Fact>
    Public Sub J02_Cambiar_entorno_PRE_y_volver_a_PRO()
        ' A user is needed because the last part of J02 logs in under PRE.
        Dim cod = CrearUsuarioDemo("acceso_jalnovio")
        ' The environment is a Shared value of Conexion that outlives this test, so the Finally
        ' below must run even when an assertion fails.
        Try
            Using ui As New Ui()
                EntornoPreMarcaVisual.Install()
                ' VB names are case-insensitive, so Ui here is the local ui variable; the Shared
                ' Buscar is still what gets called. That Buscar uses First, so it throws if the
                ' button does not exist.
                Dim boton = Ui.Buscar(Of Button)(ui.Inicio, "btn_entorno")
                boton.PerformClick()
                ui.Bombear(300)
                ' The click itself switches the Shared Conexion.entorno, and the PRE confirmation
                ' box is recorded and answered Yes by default.
                Assert.Equal("Preproduccion", Conexion.entorno)
                Assert.Contains(ui.Mensajes, Function(m) m.Contains("Conectado a Preproducción"))
                Assert.Equal("Entorno activo: PRE (41306)", Ui.Buscar(Of Label)(ui.Inicio, "lblEntornoActual").Text)
                ' A fresh Conexion instance resolves the same mode, which shows the switch reaches
                ' new connections and not only the label.
                Assert.Equal("Preproduccion", New Conexion(Nothing).ModoEntornoResuelto)

                ' Pulsar de nuevo vuelve a PRO sin preguntar.
                boton.PerformClick()
                ' The second click returns to Produccion with no confirmation box. The button text
                ' then offers PRE again.
                ui.Bombear(300)
                Assert.Equal("Produccion", Conexion.entorno)
                Assert.Equal("modo pruebas (PRE)", boton.Text)

                ' En PRE se entra igual: la sesión queda en la base del entorno y la ventana lleva la marca PRE.
                boton.PerformClick()
                ui.Bombear(300)
                Dim shell = ui.Entrar(CorreoDemo, ClaveDemo)
                Assert.NotNull(shell)
                ' The title suffix is applied after the shell opens, so it is polled for up to 5
                ' s. On failure the assertion shows the actual title.
                Assert.True(ui.Esperar(Function() shell.Text.EndsWith(" · PRE"), 5000), shell.Text)
                ' Both environments resolve to this machine, so Bd, which always uses the PRO
                ' keys, still sees the session row written under PRE.
                Assert.Equal(1L, Convert.ToInt64(Bd.Escalar("SELECT COUNT(*) FROM gstpr_acceso WHERE usuario = @p0", cod)))
            End Using
        Finally
            ' Tests run one at a time in the same process, so the next one would inherit PRE
            ' without this reset.
            Conexion.entorno = "Produccion"
        End Try
    End Sub

    ' ---------------------------------------------------------------------------------------------
    ' J03 · Recordar credenciales 3 días en este equipo
    ' ---------------------------------------------------------------------------------------------
    <Fact>
    Public Sub J03_Recordar_credenciales_tres_dias()
        ' Only the seeded rows matter here, so the returned code is not kept.
        CrearUsuarioDemo("acceso_jalnovio")
        Using ui As New Ui()
            ' The first Ui is disposed before the cache is inspected, so all of its forms are
            ' closed by then.
            Assert.NotNull(ui.Entrar(CorreoDemo, ClaveDemo, recordar:=True))
        End Using
        ' The credential cache lives per Windows user under LocalApplicationData. The file
        ' therefore persists between test runs unless the last step of this test removes it.
        Dim cache = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "JalnoVio", "login_cred_cache_v1.bin")
        Assert.True(IO.File.Exists(cache))
        ' ReadAllText decodes the binary file as text. The check only proves that the password is
        ' not stored in plain characters.
        Assert.DoesNotContain(ClaveDemo, IO.File.ReadAllText(cache))
        ' El siguiente arranque rellena usuario y contraseña y deja marcada la casilla.
        Using ui As New Ui()
            Assert.Equal(CorreoDemo, Ui.Buscar(Of TextBox)(ui.Inicio, "email").Text)
            Assert.Equal(ClaveDemo, Ui.Buscar(Of TextBox)(ui.Inicio, "password").Text)
            Assert.True(Ui.Buscar(Of CheckBox)(ui.Inicio, "chk_recordar_credenciales").Checked)
            ' Entrar sin la casilla borra lo recordado.
            Assert.NotNull(ui.Entrar(CorreoDemo, ClaveDemo, recordar:=False))
        End Using
        ' Logging in with the box unchecked must delete the file, which also leaves the machine
        ' without cached credentials for later tests.
        Assert.False(IO.File.Exists(cache))
    End Sub

    ' ---------------------------------------------------------------------------------------------
    ' J06 · Elegir el asunto de trabajo (y reabrirlo al entrar)
    ' ---------------------------------------------------------------------------------------------
    <Fact>
    Public Sub J06_Elegir_asunto_y_reabrirlo_al_entrar()
        ' The user gets two visible asuntos, and the test picks the second, so a reopen that
        ' merely took the first would fail.
        Dim cod = CrearUsuarioDemo("acceso_jalnovio")
        CrearAsunto(cod, "J06-A")
        Dim a2 = CrearAsunto(cod, "J06-B")
        Using ui As New Ui()
            Dim shell = ui.Entrar(CorreoDemo, ClaveDemo)
            ElegirAsunto(ui, shell, a2)
            ' The header shows the asunto as "(id) name". The client button shows the client that
            ' CrearAsunto linked through the contract table.
            Assert.Equal("(" & a2 & ") J06-B", Ui.Miembro(Of TextBox)(shell, "tb_asunto").Text)
            Assert.Equal("Cliente J06-B", Ui.Miembro(Of Button)(shell, "bt_cliente").Text)
            ' The subasunto '0' comes from CrearAsunto. Its display joins code and name with an
            ' underscore after the generated id.
            Dim idSub = Bd.Escalar("SELECT id_subasunto FROM subasuntos WHERE id_asunto = @p0 AND subasunto = '0'", a2)
            Assert.Equal("(" & Convert.ToString(idSub) & ") 0_General", Ui.Buscar(Of TextBox)(shell, "tb_subasunto").Text)
            ' The shell is closed inside this Ui so its closing handlers run before the second
            ' login.
            shell.Close()
        End Using
        ' Al volver a entrar se reabre el último asunto elegido.
        Using ui As New Ui()
            Dim shell = ui.Entrar(CorreoDemo, ClaveDemo)
            ' The last asunto is restored after the shell opens, so the client button text is
            ' polled for up to 10 s before the header is read.
            Assert.True(ui.Esperar(Function() Ui.Miembro(Of Button)(shell, "bt_cliente").Text = "Cliente J06-B", 10000))
            Assert.Equal("(" & a2 & ") J06-B", Ui.Miembro(Of TextBox)(shell, "tb_asunto").Text)
        End Using
    End Sub

    ''' <summary>Asunto visible para el empleado (permission_asunto) con cliente de contrato y subasunto 0.</summary>
    Private Shared Function CrearAsunto(cod As Integer, nombre As String) As Integer
        ' The same floor-and-increment scheme as for employee codes gives an explicit id that can
        ' be returned without RETURNING.
        Dim id = CInt(Bd.Escalar("SELECT GREATEST(917000, IFNULL(MAX(id_asunto), 0) + 1) FROM asuntos"))
        Bd.Ejecutar("INSERT INTO asuntos (id_asunto, asunto) VALUES (@p0, @p1)", id, nombre)
        ' Without this permission row the asunto would not be offered to the employee.
        Bd.Ejecutar("INSERT INTO permission_asunto (cod_empleado, id_asunto) VALUES (@p0, @p1)", cod, id)
        ' The client id comes back as the raw scalar and is passed on unchanged to the contract
        ' insert.
        Dim cli = Bd.Escalar("INSERT INTO clientes (cliente) VALUES (@p0) RETURNING id_cliente", "Cliente " & nombre)
        ' This contract link is what makes the header's client button show "Cliente " plus the
        ' asunto name.
        Bd.Ejecutar("INSERT INTO DodoM_contrato_cliente (id_cliente, id_asunto) VALUES (@p0, @p1)", cli, id)
        ' The subasunto id is generated by the database. J06 looks it up by asunto and code '0'
        ' instead of keeping it.
        Bd.Ejecutar("INSERT INTO subasuntos (subasunto, nombre_subasunto, id_asunto) VALUES ('0', 'General', @p0)", id)
        Return id
    End Function

    ''' <summary>Escribe el id en la caja de asunto de la cabecera y pulsa Intro, como el usuario.</summary>
    Private Shared Sub ElegirAsunto(ui As Ui, shell As Form_DodoMilenium, idAsunto As Integer)
        ' tb_asunto is a designer field, so it is read through Miembro rather than searched by
        ' name in the control tree.
        Dim tb = Ui.Miembro(Of TextBox)(shell, "tb_asunto")
        tb.Text = idAsunto.ToString()
        ' Calls the form's KeyDown handler directly with an Enter key, which starts the same
        ' lookup as typing. The 300 ms pump lets the load finish before the caller reads the
        ' header.
        shell.Tb_asunto_KeyDown(tb, New KeyEventArgs(Keys.Enter))
        ui.Bombear(300)
    End Sub

    ' ---------------------------------------------------------------------------------------------
    ' J08 · Mi actividad · Actividad personal
    ' ---------------------------------------------------------------------------------------------
    <Fact>
    Public Sub J08_Actividad_personal_del_dia_con_detalle()
        ' The second permission is what puts the "mi_log" entry on the rail.
        Dim cod = CrearUsuarioDemo("acceso_jalnovio", "acceso_form_mi_actividad")
        Dim asunto = CrearAsunto(cod, "J08")
        ' The creator is stored as the employee code in text form. f_crear is NOW(), so the
        ' alcance counts in today's activity.
        Dim alc = Bd.Escalar("INSERT INTO DodoM_porcentaje_end_alcance (id_asunto, nombre, n_filas, n_pares, e_crear, f_crear) VALUES (@p0, 'ALC-J08', 2, 1, @p1, NOW()) RETURNING id_alcance", asunto, cod.ToString())
        ' Two union rows under the one alcance make the expected counts 1 alcance and 2 unions.
        For Each u In {"U1", "U2"}
            Bd.Ejecutar("INSERT INTO DodoM_porcentaje_end_alcance_union (id_alcance, cod_isometrico, cod_union, cod_end) VALUES (@p0, 'ISO-J08', @p1, 'RX')", alc, u)
        Next
        Using ui As New Ui()
            Dim shell = ui.Entrar(CorreoDemo, ClaveDemo)
            ElegirAsunto(ui, shell, asunto)
            ui.Rail(shell, "mi_log")
            Dim dgv = Ui.Miembro(Of DataGridView)(shell, "_dgvActividad")
            ' Finds a summary row by its concept text. First throws if that concept is missing,
            ' which fails the test with an exception.
            Dim fila = Function(concepto As String) dgv.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells("concepto").Value) = concepto)
            Assert.Equal(1, CInt(fila("Alcances creados").Cells("n").Value))
            Assert.Equal(2, CInt(fila("Uniones incluidas en ellos").Cells("n").Value))
            ' No remesa was seeded, so a zero row must still be listed rather than omitted.
            Assert.Equal(0, CInt(fila("Remesas creadas").Cells("n").Value))
            ' Un clic en la cabecera de fila no abre nada y deja el resumen como estaba.
            ui.Llamar(shell, "OnActividadCellMouseUp", dgv, New DataGridViewCellMouseEventArgs(-1, fila("Alcances creados").Index, 0, 0, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)))
            Assert.Equal(1, CInt(fila("Alcances creados").Cells("n").Value))
            ' Doble clic en la cifra: los alcances del día; otro en el alcance: sus uniones.
            ui.Llamar(shell, "OnActividadCellClick", dgv, New DataGridViewCellEventArgs(dgv.Columns("n").Index, fila("Alcances creados").Index))
            Assert.Equal(1, dgv.Rows.Count)
            Assert.Equal("ALC-J08", CStr(dgv.Rows(0).Cells("alcance").Value))
            ' Clicking the first cell of that alcance drills down again, and its unions come back
            ' ordered U1, U2.
            ui.Llamar(shell, "OnActividadCellClick", dgv, New DataGridViewCellEventArgs(0, 0))
            Assert.Equal({"U1", "U2"}, dgv.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells("union_cod").Value)).ToArray())
        End Using
    End Sub

    ' ---------------------------------------------------------------------------------------------
    ' J09 · Mi actividad · Tareas pendientes
    ' ---------------------------------------------------------------------------------------------
    <Fact>
    Public Sub J09_Tarea_nueva_y_marcada_hecha()
        Dim cod = CrearUsuarioDemo("acceso_jalnovio", "acceso_form_mi_actividad")
        Dim asunto = CrearAsunto(cod, "J09")
        ' La lista de empleados asignables del diálogo se guarda una vez por proceso: otra prueba pudo
        ' cargarla antes de crear este usuario, que entonces no estaría en ella.
        GetType(MiActividadDlgTarea).GetField("_cacheEmpleados", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
        Using ui As New Ui()
            Dim shell = ui.Entrar(CorreoDemo, ClaveDemo)
            ElegirAsunto(ui, shell, asunto)
            ui.Rail(shell, "mi_tareas")
            ' Dialogo must be set before the click that opens the modal. The callback fills the
            ' first multiline box and clicks Guardar, leaving every other field at the dialog's
            ' defaults.
            ui.Dialogo = Sub(dlg)
                             Ui.Todos(dlg).OfType(Of TextBox)().First(Function(t) t.Multiline).Text = "Revisar soldaduras J09"
                             Ui.Todos(dlg).OfType(Of Button)().First(Function(b) b.Text = "Guardar").PerformClick()
                         End Sub
            ' Pulsar matches the exact visible text, including the ellipsis character.
            ui.Pulsar(shell, "Nueva tarea…")
            Dim dgv = Ui.Miembro(Of DataGridView)(shell, "_dgvTareas")
            ' The new row appears after the save completes, so it is polled for up to 10 s.
            Assert.True(ui.Esperar(Function() dgv.Rows.Count = 1, 10000))
            ' The query pins the defaults the callback never touched: priority 2, assigned to and
            ' created by the user, due today, origin LIBRE. If no row matches, CInt of Nothing
            ' yields 0 and the next assertion fails.
            Dim id = CInt(Bd.Escalar("SELECT id_tarea FROM DodoM_tarea_pendiente WHERE id_asunto = @p0 AND texto = 'Revisar soldaduras J09' AND prioridad = 2 AND e_asignado = @p1 AND e_crear = @p1 AND fecha_prevista = CURDATE() AND origen_tipo = 'LIBRE'", asunto, cod.ToString()))
            ' The last grid column carries the task id as text, which ties the visible row to the
            ' database row.
            Assert.Equal(id.ToString(), CStr(dgv.Rows(0).Cells(dgv.ColumnCount - 1).Value))
            ' "Marcar hecha" acts on the current row, so one must be selected first.
            dgv.CurrentCell = dgv.Rows(0).Cells(1)
            ui.Pulsar(shell, "Marcar hecha")
            Assert.Equal(0, dgv.Rows.Count)
            ' Completing a task keeps the row and fills the finisher and finish time, and the grid
            ' no longer lists it.
            Assert.Equal(cod.ToString(), CStr(Bd.Escalar("SELECT e_concluir FROM DodoM_tarea_pendiente WHERE id_tarea = @p0 AND f_concluir IS NOT NULL", id)))
        End Using
    End Sub

    ' ---------------------------------------------------------------------------------------------
    ' J10 · Mi actividad · Comunicaciones internas
    ' ---------------------------------------------------------------------------------------------
    <Fact>
    Public Sub J10_Conversacion_con_un_companero()
        Dim cod = CrearUsuarioDemo("acceso_jalnovio", "acceso_form_mi_actividad")
        Dim asunto = CrearAsunto(cod, "J10")
        ' Adding the employee code makes the colleague's name differ from run to run, so the
        ' search in the dialog finds this colleague.
        Dim nombre = "Compañero J10 " & cod
        ' No code is given, so the database generates it and RETURNING hands it back.
        Dim otro = CInt(Bd.Escalar("INSERT INTO empleados (nombre, apellidos) VALUES ('J10', @p0) RETURNING cod_empleado", nombre))
        Bd.Ejecutar("INSERT INTO permission_user (user_id, permission_id) SELECT @p0, id FROM permissions WHERE slug = 'acceso_jalnovio'", otro)
        Using ui As New Ui()
            Dim shell = ui.Entrar(CorreoDemo, ClaveDemo)
            ElegirAsunto(ui, shell, asunto)
            ui.Rail(shell, "mi_chat")
            ' The callback types the name, ticks the first result and clicks Abrir. Ticking index
            ' 0 relies on the search listing this colleague first.
            ui.Dialogo = Sub(dlg)
                             Ui.Todos(dlg).OfType(Of TextBox)().First().Text = nombre
                             Ui.Todos(dlg).OfType(Of CheckedListBox)().First().SetItemChecked(0, True)
                             Ui.Todos(dlg).OfType(Of Button)().First(Function(b) b.Text = "Abrir").PerformClick()
                         End Sub
            ui.Pulsar(shell, "Nueva…")
            ' A one-to-one conversation (es_grupo 0) created by the user in this asunto. CInt
            ' fails the test if it is missing.
            Dim conv = CInt(Bd.Escalar("SELECT id_conversacion FROM DodoM_chat_conversacion WHERE id_asunto = @p0 AND e_crear = @p1 AND es_grupo = 0", asunto, cod.ToString()))
            ' Both the user and the colleague must be participants, with codes compared as text as
            ' they are stored.
            Assert.Equal(2L, Convert.ToInt64(Bd.Escalar("SELECT COUNT(*) FROM DodoM_chat_participante WHERE id_conversacion = @p0 AND cod_empleado IN (@p1, @p2)", conv, cod.ToString(), otro.ToString())))
            Dim txt = Ui.Miembro(Of TextBox)(shell, "_txtMensaje")
            txt.Text = "Hola, revisa la unión 7"
            ui.Pulsar(shell, "Enviar")
            ' The send clears the text box once it is done. The failure text lists the recorded
            ' messages to show any error box.
            Assert.True(ui.Esperar(Function() txt.Text = "", 10000), "envío: " & String.Join(" | ", ui.Mensajes))
            Assert.Equal("Hola, revisa la unión 7", CStr(Bd.Escalar("SELECT texto FROM DodoM_chat_mensaje WHERE id_conversacion = @p0 AND e_crear = @p1", conv, cod.ToString())))
            ' The message bubble is searched among all descendants of the messages panel, because
            ' it may be nested in child panels.
            Assert.True(ui.Esperar(Function() Ui.Todos(Ui.Miembro(Of Control)(shell, "_pnlMensajes")).Any(Function(c) c.Text.Contains("Hola, revisa la unión 7")), 5000), "burbuja: " & String.Join(" | ", ui.Mensajes))
            ' Salir del hilo (se confirma con Sí).
            ui.Pulsar(shell, "Salir del hilo")
            ' Leaving marks f_abandonar on the participant row instead of deleting it.
            Assert.Equal(1L, Convert.ToInt64(Bd.Escalar("SELECT COUNT(*) FROM DodoM_chat_participante WHERE id_conversacion = @p0 AND cod_empleado = @p1 AND f_abandonar IS NOT NULL", conv, cod.ToString())))
        End Using
    End Sub

    ' ---------------------------------------------------------------------------------------------
    ' J11 · Simular los permisos de otro empleado (administradores)
    ' ---------------------------------------------------------------------------------------------
    <Fact>
    Public Sub J11_Simular_permisos_de_un_empleado_y_restaurar()
        Dim cod = CrearUsuarioDemo("acceso_jalnovio", "acceso_form_mandos_consultas", "acceso_form_mi_actividad", "acceso_form_configurar_asunto")
        ' INSERT … SELECT gives the admin role by slug. Reglas_tarea_vacia_y_simulacion_solo_admin
        ' covers the case without it.
        Bd.Ejecutar("INSERT INTO role_user (user_id, role_id) SELECT @p0, id FROM roles WHERE slug = 'admin'", cod)
        Dim asunto = CrearAsunto(cod, "J11-admin")
        ' The employee to simulate gets a generated code and a nombre_completo, which appears
        ' later in the window title.
        Dim otro = CInt(Bd.Escalar("INSERT INTO empleados (nombre, apellidos, nombre_completo) VALUES ('Sim', 'J11', 'J11, Sim') RETURNING cod_empleado"))
        ' El perfil simulado no tiene Consultas: el administrador real conserva la entrada para restaurar.
        For Each slug In {"acceso_jalnovio"}
            Bd.Ejecutar("INSERT INTO permission_user (user_id, permission_id) SELECT @p0, id FROM permissions WHERE slug = @p1", otro, slug)
        Next
        ' The simulated employee has a single visible asunto of its own, so the simulated list
        ' must contain exactly that one.
        Dim asuntoOtro = CrearAsunto(otro, "J11-otro")
        Using ui As New Ui()
            Dim shell = ui.Entrar(CorreoDemo, ClaveDemo)
            ElegirAsunto(ui, shell, asunto)
            ' Kept so that restoring can be checked to bring back the exact original title.
            Dim titulo = shell.Text
            ' Rail entries are buttons whose Tag is the entry key. The TypeOf check skips buttons
            ' with no or non-string Tag.
            Dim rail = Function(clave As String) Ui.Todos(shell).OfType(Of Button)().Any(Function(b) TypeOf b.Tag Is String AndAlso CStr(b.Tag) = clave)
            ' The home card for configuring the asunto exists only with the matching permission,
            ' which the simulated profile lacks.
            Dim tarjeta = Function() Ui.Todos(Ui.Miembro(Of Control)(shell, "_homeTarjetasWrap")).OfType(Of Label)().Any(Function(l) l.Text = "Configurar asunto")
            Assert.True(rail("mi_log"))
            Assert.True(tarjeta())
            ui.Rail(shell, "consultas")
            ' Inside the dialog the callback types the code, loads the preview and applies it.
            ' Each Pulsar pumps, so the dialog's own message boxes are answered in between.
            ui.Dialogo = Sub(dlg)
                             Ui.Miembro(Of TextBox)(dlg, "_txtCodEmpleado").Text = otro.ToString()
                             ui.Pulsar(dlg, "Cargar vista previa")
                             ui.Pulsar(dlg, "Aplicar simulación")
                         End Sub
            ui.Pulsar(shell, "Simular permisos")
            Assert.Contains("SIM: empleado " & otro & " · J11, Sim", shell.Text)
            ' The simulated profile lacks the activity and configuration permissions, so both the
            ' rail entry and the card must disappear.
            Assert.False(rail("mi_log"))
            Assert.False(tarjeta())
            Assert.Equal({"(" & asuntoOtro & ") J11-otro"}, Ui.Miembro(Of List(Of String))(shell, "todos_datos").ToArray())
            ' Restaurar devuelve el perfil real.
            ui.Dialogo = Sub(dlg) ui.Pulsar(dlg, "Restaurar mis permisos")
            ui.Rail(shell, "consultas")
            ui.Pulsar(shell, "Simular permisos")
            ' After restoring, the title must match the saved one exactly, with no simulation
            ' marker left.
            Assert.Equal(titulo, shell.Text)
            Assert.True(rail("mi_log"))
            Assert.True(tarjeta())
            Assert.Contains("(" & asunto & ") J11-admin", Ui.Miembro(Of List(Of String))(shell, "todos_datos"))
        End Using
    End Sub

    ' ---------------------------------------------------------------------------------------------
    ' J12 · Consulta de telemetría UI y su exportación a Excel
    ' ---------------------------------------------------------------------------------------------
    <Fact>
    Public Sub J12_Telemetria_consulta_y_exportacion()
        ' Only the telemetry permission beyond access is needed to reach the query form from the
        ' rail.
        Dim cod = CrearUsuarioDemo("acceso_jalnovio", "acceso_form_telemetria_consulta")
        Dim asunto = CrearAsunto(cod, "J12")
        ' Lo que la aplicación anota en segundo plano (TelemetriaUi), con un usuario propio.
        Dim usuario = "j12-" & asunto
        For Each t In {100, 200, 300}
            ' The durations 100, 200 and 300 give a mean of 200 and a highest value of 300. The
            ' second value is t \ 2, integer division, so 50, 100 and 150, exactly half of each
            ' duration.
            TelemetriaUi.Registrar("j12.abrir_formulario", t, t \ 2, Nothing, 1, asunto, usuario)
        Next
        ' Registrar writes in the background, so the Shared Esperar polls the database without
        ' pumping; three rows must arrive within 10 s.
        Assert.True(Esperar(Function() Convert.ToInt64(Bd.Escalar("SELECT COUNT(*) FROM DodoM_telemetria_ui WHERE usuario = @p0", usuario)) = 3))
        Using ui As New Ui()
            Dim shell = ui.Entrar(CorreoDemo, ClaveDemo)
            ElegirAsunto(ui, shell, asunto)
            ui.Rail(shell, "telemetria")
            ' Single requires exactly one telemetry window to be open, so a duplicate window would
            ' fail here.
            Dim frm = Application.OpenForms.OfType(Of Telemetria_Consulta)().Single()
            Ui.Miembro(Of TextBox)(frm, "txtUsuario").Text = usuario
            ui.Pulsar(frm, "Actualizar")
            Dim resumen = Ui.Miembro(Of DataGridView)(frm, "dgvResumen")
            Assert.True(ui.Esperar(Function() resumen.Rows.Count = 1), String.Join(" | ", ui.Mensajes))
            Dim fila = resumen.Rows(0)
            Assert.Equal("j12.abrir_formulario", CStr(fila.Cells("accion").Value))
            Assert.Equal(3L, Convert.ToInt64(fila.Cells("ejecuciones").Value))
            ' The mean of 100, 200 and 300 is 200.
            Assert.Equal(200L, Convert.ToInt64(fila.Cells("media_ms").Value))
            ' With only three samples the 95th percentile is expected to be the largest one, 300.
            Assert.Equal(300L, Convert.ToInt64(fila.Cells("p95_ms").Value))
            ' Each sample's SQL share is half of its duration, so the percentage is 50 for all
            ' three and for their aggregate.
            Assert.Equal(50L, Convert.ToInt64(fila.Cells("pct_sql").Value))
            Assert.Equal(3, Ui.Miembro(Of DataGridView)(frm, "dgvDetalle").Rows.Count)
            ui.Pulsar(frm, "Exportar Excel")
            ' The export's confirmation box is the last one recorded, and its text lists the
            ' generated files one per line.
            Dim aviso = ui.Mensajes.Last()
            Assert.Contains("Excel generado correctamente", aviso)
            ' Splits on CR and LF, drops empty lines and keeps lines ending in .xlsx; two
            ' workbooks are expected.
            Dim rutas = aviso.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) l.Trim().EndsWith(".xlsx")).Select(Function(l) l.Trim()).ToList()
            Assert.Equal(2, rutas.Count)
            For Each r In rutas
                Assert.True(IO.File.Exists(r), r)
                ' An .xlsx file is a ZIP container, and ZIP files begin with the bytes "PK".
                Assert.Equal("PK", Text.Encoding.ASCII.GetString(IO.File.ReadAllBytes(r), 0, 2))
                IO.File.Delete(r)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Unlike Ui.Esperar, this never pumps the message loop, so it only suits conditions that
    ''' change off the UI thread. It evaluates the condition at least once even when ms is zero or
    ''' negative, and then polls every 50 ms.
    ''' </summary>
    Private Shared Function Esperar(condicion As Func(Of Boolean), Optional ms As Integer = 10000) As Boolean
        Dim fin = DateTime.UtcNow.AddMilliseconds(ms)
        Do
            If condicion() Then Return True
            Thread.Sleep(50)
        Loop While DateTime.UtcNow < fin
        Return False
    End Function

    ' ---------------------------------------------------------------------------------------------
    ' J13 · Automatización LorneRel en segundo plano: bandeja, ciclo de 15 min y ventana MFA
    ' (robot sustituto de stubs/LorneRelRobot por LORNEREL_ROBOT_PATH)
    ' ---------------------------------------------------------------------------------------------
    <Fact>
    Public Sub J13_Automatizacion_LorneRel_ciclo_y_MFA()
        ' The robot path comes from the environment, and without it the test fails at once with
        ' the variable's name as the message.
        Assert.False(String.IsNullOrEmpty(Environment.GetEnvironmentVariable("LORNEREL_ROBOT_PATH")), "LORNEREL_ROBOT_PATH")
        Dim cod = CrearUsuarioDemo("acceso_jalnovio", "acceso_form_lornerel_encolar_informes")
        Dim asunto = CrearAsunto(cod, "J13")
        ' Differs from the call in the rule test only in the fourth argument, which there is False
        ' and leaves the queued row AUTORIZADO.
        LorneRel_Credenciales.Guardar(cod, "tecnico.j13", "clave-portal", True, True)
        ' One AUTORIZADO row authorised by this user with zero attempts, which is the input the
        ' cycle picks up.
        Dim cola = Bd.Escalar("INSERT INTO DodoM_lornerel_cola_subida (id_asunto, estado, cod_isometrico, cod_union, cod_end, e_crear, e_autorizar, intentos, f_crear) VALUES (@p0, 'AUTORIZADO', 'ISO-J13', 'U1', 'RX', @p1, @p1, 0, NOW()) RETURNING id_cola", asunto, cod.ToString())
        Using ui As New Ui()
            Dim shell = ui.Entrar(CorreoDemo, ClaveDemo)
            ' The automation host is created after the shell opens, so its private field is polled
            ' until it is set.
            Assert.True(ui.Esperar(Function() Ui.Miembro(Of Object)(shell, "_lorneRelAutomation") IsNot Nothing, 5000))
            Dim host = Ui.Miembro(Of LorneRel_AutomationHost)(shell, "_lorneRelAutomation")
            Dim tray = Ui.Miembro(Of NotifyIcon)(host, "_tray")
            Assert.Equal("LorneRel · OK", tray.Text)

            ' Tic del ciclo de 15 minutos: lanza el robot con las filas AUTORIZADO del usuario.
            ui.Llamar(host, "OnCicloTick", Nothing, EventArgs.Empty)
            ' The run ends with the row in ERROR, one attempt counted and the robot's own text
            ' stored as the result.
            Assert.Equal("ERROR", CStr(Bd.Escalar("SELECT estado FROM DodoM_lornerel_cola_subida WHERE id_cola = @p0", cola)))
            Assert.Equal(1, CInt(Bd.Escalar("SELECT intentos FROM DodoM_lornerel_cola_subida WHERE id_cola = @p0", cola)))
            Assert.Contains("robot sustituto", CStr(Bd.Escalar("SELECT resultado_subida FROM DodoM_lornerel_cola_subida WHERE id_cola = @p0", cola)))
            ' The tray shows a balloon about the launch, while its tooltip stays at the OK state.
            Assert.Contains("Robot lanzado", tray.BalloonTipText)
            Assert.Equal("LorneRel · OK", tray.Text)

            ' El robot espera la aprobación MFA en el móvil: aparece la ventana con el número.
            IO.File.WriteAllText(LorneRel_MfaEstado.RutaFichero, "{""estado"": ""pending"", ""tipo"": ""number_matching"", ""numero"": ""47"", ""authId"": " & cod & ", ""expiresUtc"": """ & DateTimeOffset.UtcNow.AddMinutes(2).ToString("o") & """}")
            ' The MFA window is opened by the program's watcher, so it is polled for up to 5 s.
            Assert.True(ui.Esperar(Function() Application.OpenForms.OfType(Of LorneRel_MfaForm)().Any(Function(f) f.Visible), 5000))
            Assert.Equal("LorneRel · MFA 47 · confirma en Authenticator", tray.Text)
            ' Aprobada: la ventana se oculta y el estado vuelve a idle.
            IO.File.WriteAllText(LorneRel_MfaEstado.RutaFichero, "{""estado"": ""ok""}")
            Assert.True(ui.Esperar(Function() Not Application.OpenForms.OfType(Of LorneRel_MfaForm)().Any(Function(f) f.Visible), 5000))
            Assert.Equal("idle", LorneRel_MfaEstado.Leer().Estado)
            Assert.Equal("LorneRel · OK", tray.Text)
        End Using
    End Sub

    ' ---------------------------------------------------------------------------------------------
    ' J14 · Instalar o actualizar el robot LorneRel (la página de instalación y el servidor de
    ' actualizaciones no se alcanzan aquí: se sigue hasta la pregunta y la comprobación)
    ' ---------------------------------------------------------------------------------------------
    <Fact>
    Public Sub J14_Instalar_robot_desde_origen_local_y_comprobar_actualizacion()
        Dim exeSustituto = Environment.GetEnvironmentVariable("LORNEREL_ROBOT_PATH")
        ' Saved so that the Finally block can put back whatever value the environment had.
        Dim saltar = Environment.GetEnvironmentVariable("LORNEREL_SKIP_UPDATE")
        Assert.False(String.IsNullOrEmpty(exeSustituto), "LORNEREL_ROBOT_PATH")
        Dim cod = CrearUsuarioDemo("acceso_jalnovio", "acceso_form_lornerel_encolar_informes")
        Dim asunto = CrearAsunto(cod, "J14")
        ' The stable install path is built from the launcher's own constants, so it follows any
        ' change there.
        Dim instalado = IO.Path.Combine(LorneRel_RobotLauncher.DirBinRobot, LorneRel_RobotLauncher.NombreExeRobot)
        Dim junto = IO.Path.Combine(LorneRel_RobotLauncher.DirJuntoAJalnoVio(), "LorneRelRobot")
        ' Removes both candidate robot folders so each phase starts without an installed robot. It
        ' is also run again in Finally.
        Dim limpiar = Sub()
                          For Each d In {LorneRel_RobotLauncher.DirBinRobot, junto}
                              If IO.Directory.Exists(d) Then IO.Directory.Delete(d, True)
                          Next
                      End Sub
        Try
            ' Clearing the path makes the program look for an installed robot, which was just
            ' removed.
            Environment.SetEnvironmentVariable("LORNEREL_ROBOT_PATH", Nothing)
            limpiar()
            Using ui As New Ui()
                ' Every question is answered No, so the install flow stops at its question and
                ' only the message is checked.
                ui.Respuesta = Function(t) DialogResult.No
                Dim shell = ui.Entrar(CorreoDemo, ClaveDemo)
                ui.Rail(shell, "lornerel_robot_install")
                Assert.Contains(ui.Mensajes, Function(m) m.Contains("no está en este PC") AndAlso m.Contains(LorneRel_RobotLauncher.UrlInstalacionApps))
            End Using
            ' Con un origen local (LORNEREL_ROBOT_SOURCE) el arranque de la sesión lo instala en la carpeta estable.
            Environment.SetEnvironmentVariable("LORNEREL_ROBOT_SOURCE", IO.Path.GetDirectoryName(exeSustituto))
            Using ui As New Ui()
                ui.Respuesta = Function(t) DialogResult.No
                Dim shell = ui.Entrar(CorreoDemo, ClaveDemo)
                ' The file must exist right after login, which shows the copy happens during
                ' session start.
                Assert.True(IO.File.Exists(instalado))
                ' Clears earlier messages so the next check can only match the second rail click.
                ui.Mensajes.Clear()
                ui.Rail(shell, "lornerel_robot_install")
                Assert.Contains(ui.Mensajes, Function(m) m.Contains("ya está instalado en este PC") AndAlso m.Contains(instalado))
            End Using
            ' Comprobación forzada de versión: latest.json no se alcanza; se queda la versión local.
            Dim r = LorneRel_RobotUpdater.ComprobarYAplicarSiHaceFalta(True)
            Assert.False(r.Actualizado)
            Assert.StartsWith("0.0.0-sustituto", r.VersionLocal)
            ' Either message is accepted because the failure may occur while reading latest.json
            ' or while applying the update.
            Assert.True(r.Mensaje.StartsWith("Update no aplicado") OrElse r.Mensaje.StartsWith("No se pudo leer latest.json"), r.Mensaje)
            ' With this variable set, the check returns at once with the fixed skip message.
            Environment.SetEnvironmentVariable("LORNEREL_SKIP_UPDATE", "1")
            Assert.Equal("Update omitido (LORNEREL_SKIP_UPDATE).", LorneRel_RobotUpdater.ComprobarYAplicarSiHaceFalta().Mensaje)
        Finally
            ' Environment variables are process-wide and J13 needs the robot path, so all three
            ' are restored and the folders removed even after a failure.
            Environment.SetEnvironmentVariable("LORNEREL_ROBOT_PATH", exeSustituto)
            Environment.SetEnvironmentVariable("LORNEREL_ROBOT_SOURCE", Nothing)
            Environment.SetEnvironmentVariable("LORNEREL_SKIP_UPDATE", saltar)
            limpiar()
        End Try
    End Sub

    ' ---------------------------------------------------------------------------------------------
    ' J04 · Alta de un usuario externo (Microsoft 365) en su primer acceso. El inicio de sesión de
    ' Microsoft no se alcanza aquí: se entra por lo que hace Panel_Inicio cuando el proveedor responde
    ' «autenticado, pero sin registrar».
    ' ---------------------------------------------------------------------------------------------
    <Fact>
    Public Sub J04_Alta_de_externo_nuevo_tras_Microsoft()
        Dim sufijo = DateTime.UtcNow.Ticks Mod 10000000
        Dim correo = "ext" & sufijo & "@contrata.example"
        Dim dni = "Y" & sufijo.ToString("0000000") & "Z"
        Using ui As New Ui()
            ' The DNI dialog gets the value padded with spaces and in lower case. The following
            ' data dialog must already show it trimmed and upper-cased, and it receives a personal
            ' email in mixed case.
            ui.Dialogo = Sub(dlg)
                             If dlg.Text.EndsWith("DNI/NIE") Then
                                 Ui.Miembro(Of TextBox)(dlg, "txtDni").Text = " " & dni.ToLowerInvariant() & " "
                             Else
                                 Assert.Equal(dni, Ui.Miembro(Of TextBox)(dlg, "txtDni").Text)
                                 Ui.Miembro(Of TextBox)(dlg, "txtNombre").Text = "Rui"
                                 Ui.Miembro(Of TextBox)(dlg, "txtApellidos").Text = "Costa Silva"
                                 Ui.Miembro(Of TextBox)(dlg, "txtNacionalidad").Text = "Portuguesa"
                                 Ui.Miembro(Of TextBox)(dlg, "txtEmailPersonal").Text = "Rui.Costa@Correo.example"
                             End If
                             ui.Pulsar(dlg, "Aceptar")
                         End Sub
            Dim cod = RegistrarExterno(ui, correo, proveedor:=7, tenant:="tenant-j04")
            Assert.True(cod > 0, String.Join(" | ", ui.Mensajes))
            Assert.Contains(ui.Mensajes, Function(m) m.Contains("Usuario externo creado correctamente en empleados (cod_empleado=" & cod & ")"))
            ' CONCAT_WS skips NULLs but keeps empty strings, so "||" means dni_letra is an empty
            ' string. The row must hold "surname, name", the full DNI in both DNI columns, a fixed
            ' origin value, inactive 0 and the personal email in lower case.
            Assert.Equal("Costa Silva, Rui|Portuguesa|" & dni & "|" & dni & "||Dodo|0|rui.costa@correo.example",
                         CStr(Bd.Escalar("SELECT CONCAT_WS('|', nombre_completo, nacionalidad, dni_sf, dni_x, dni_letra, is_origen, is_activo_doraemom, email_personal) FROM empleados WHERE cod_empleado = @p0", cod)))
            ' The authorization row links the address to the new code with provider 7, the tenant
            ' and active 1.
            Assert.Equal(cod.ToString() & "|7|tenant-j04|1", CStr(Bd.Escalar("SELECT CONCAT_WS('|', cod_empleado, id_proveedor, tenant_id, activo) FROM auth_externos_autorizados WHERE email_externo = @p0", correo)))
            ' En el siguiente acceso el proveedor ya lo encuentra autorizado.
            Dim autorizado = New AuthRepository().ResolveEmpleadoExternoAutorizado(correo.ToUpperInvariant(), 7)
            Assert.Equal(cod, autorizado.CodEmpleado)
            Assert.Equal("tenant-j04", autorizado.TenantId)
        End Using
    End Sub

    ''' <summary>Lo que Panel_Inicio hace cuando Microsoft autentica a un externo sin registrar; devuelve el cod_empleado (0 si no se completa).</summary>
    Private Shared Function RegistrarExterno(ui As Ui, correo As String, proveedor As Integer, tenant As String) As Integer
        ' Builds the result Panel_Inicio receives when the provider authenticates someone who is
        ' not registered yet.
        Dim respuesta As New AuthAttemptResult With {.ProviderType = AuthProviderType.MicrosoftOidc, .NeedsExternalRegistration = True,
                                                     .ExternalEmail = correo, .ExternalProviderId = proveedor, .ExternalTenantId = tenant}
        ' The second element receives the ByRef output. MethodInfo.Invoke writes ByRef results
        ' back into the args array.
        Dim args As Object() = {respuesta, 0}
        Dim ok = CBool(GetType(Panel_Inicio).GetMethod("RegistrarNuevoUsuarioExternoTrasAutenticacion", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(ui.Inicio, args))
        ' The method's Boolean result must agree with whether a code was produced.
        Assert.Equal(ok, CInt(args(1)) > 0)
        Return CInt(args(1))
    End Function

    ' ---------------------------------------------------------------------------------------------
    ' J05 · Backfill por consola de las etapas de liberación de spool (22–25)
    ' ---------------------------------------------------------------------------------------------
    <Fact>
    Public Sub J05_Backfill_liberado_por_consola()
        Dim o = ObraLiberacion()
        ' The log name includes the asunto id, so runs against different asuntos write different
        ' files.
        Dim log = IO.Path.Combine(IO.Path.GetTempPath(), "backfill_j05_" & o.Asunto & ".txt")
        ' Lists the stages written by the backfill (creator '1000') that are still active for a
        ' spool, in ascending order. IFNULL turns "none" into an empty string.
        Dim etapas = Function(tramo As Integer) CStr(Bd.Escalar("SELECT IFNULL(GROUP_CONCAT(id_etapa_produccion ORDER BY id_etapa_produccion), '') FROM DodoM_tramos_fechas_datos WHERE id_tramo = @p0 AND f_eliminar IS NULL AND e_crear = '1000'", tramo))
        ' Ensayo: calcula y lo deshace todo.
        Assert.Equal(0, Backfill(o.Asunto, "--dry-run", "--out", log))
        Dim texto = IO.File.ReadAllText(log)
        Assert.Contains("modo=DRY-RUN entorno=PRE", texto)
        Assert.Contains("isometricos a procesar = 1", texto)
        Assert.Contains("segmentos_procesados=2 tramos=2 omitidos=0 errores=0", texto)
        Assert.Contains("etapa 24 (", texto)
        Assert.Contains("DRY-RUN [PRE/Preproduccion]: rollback", texto)
        ' The dry run rolled back, so no stage rows exist yet.
        Assert.Equal("", etapas(o.Spool1))
        ' De verdad: el spool soldado con su END informado queda liberado (campo: 24 pintura, 25 END); el otro no.
        Assert.Equal(0, Backfill(o.Asunto, "--out", log))
        Assert.Contains("APPLY [PRE/Preproduccion]: commit realizado.", IO.File.ReadAllText(log))
        ' Only the welded spool with its inspection filed gets stages, 24 and 25 in that order.
        Assert.Equal("24,25", etapas(o.Spool1))
        Assert.Equal("", etapas(o.Spool2))
        IO.File.Delete(log)
    End Sub

    ''' <summary>Isométrico con dos spools (zona S): SP01 soldado con su Visual (100 %) en remesa e informe; SP02 sin soldar.</summary>
    Private Shared Function ObraLiberacion() As (Asunto As Integer, Spool1 As Integer, Spool2 As Integer)
        ' Takes an explicit array so both of Bd.Escalar's ParamArray forms work; {} passes no
        ' parameters.
        Dim id = Function(sql As String, p() As Object) Convert.ToInt32(Bd.Escalar(sql, p))
        Dim asunto = id("INSERT INTO asuntos (asunto) VALUES ('J05') RETURNING id_asunto", {})
        ' Requires END 1 at 100 % for the asunto, so the single union of SP01 needs that
        ' inspection.
        Bd.Ejecutar("INSERT INTO dodom_especificacion_porcentaje_end (id_end, id_asunto, porcentaje, f_crear) VALUES (1, @p0, 100, NOW())", asunto)
        ' This and the location are global catalog rows. The assembly's RestaurarCatalogos
        ' attribute restores those tables after the test.
        Dim tipo = id("INSERT INTO gstpr_iso_tipo_union (tipo_union, cuenta_soldadas) VALUES ('BW J05', '1') RETURNING id_tipo_union", {})
        Dim zona = id("INSERT INTO gstpr_wm_ubicacion (cod_ubicacion, tipo_ubicacion) VALUES ('S', 'Taller') RETURNING id_ubicacion", {})
        Dim iso = id("INSERT INTO gstpr_wm_isometricos (id_asunto, cod_isometrico, f_crear) VALUES (@p0, 'ISO-J05', NOW()) RETURNING id_isometrico", {asunto})
        Dim spools As New List(Of Integer)
        For Each sp In {"SP01", "SP02"}
            Dim tr = id("INSERT INTO gstpr_wm_tramos (id_isometrico, cod_tramo, f_crear) VALUES (@p0, @p1, NOW()) RETURNING id_tramo", {iso, sp})
            Dim u = id("INSERT INTO gstpr_wm_uniones (id_isometrico, id_tramo, cod_union, f_crear) VALUES (@p0, @p1, @p2, NOW()) RETURNING id_union", {iso, tr, "U" & sp})
            ' Each union gets its type and work zone 'S'. That zone is what makes both spools
            ' candidates.
            Bd.Ejecutar("INSERT INTO gstpr_wm_datos_caracteristicas_union_generales (id_union, id_isometrico, tipo_union, zona_trabajo, f_crear) VALUES (@p0, @p1, @p2, @p3, NOW())", u, iso, tipo, zona)
            If sp = "SP01" Then
                ' Only SP01's union gets a weld date, two days back.
                Bd.Ejecutar("INSERT INTO gstpr_wm_datos_produccion_union (id_union, fecha_soldado, f_crear) VALUES (@p0, NOW() - INTERVAL 2 DAY, NOW())", u)
                Dim req = id("INSERT INTO gstpr_wm_end_requeridos (id_union, id_end, f_crear) VALUES (@p0, 1, NOW()) RETURNING id_end_requerido", {u})
                Dim remesa = id("INSERT INTO gstpr_wm_end_remesas (cod_end_remesa, id_asunto, f_crear) VALUES ('REM-J05', @p0, NOW()) RETURNING id_end_remesa", {asunto})
                Dim inf = id("INSERT INTO gstpr_wm_end_informes (cod_end_informe, id_asunto, f_crear) VALUES ('VT-J05', @p0, NOW()) RETURNING id_end_informe", {asunto})
                ' Ties the required inspection to both a remesa and a report, which is what makes
                ' the inspection count as filed for SP01.
                Bd.Ejecutar("INSERT INTO gstpr_wm_end_requeridos_r_i (id_end_requerido, id_end_remesa, id_end_informe, f_crear) VALUES (@p0, @p1, @p2, NOW())", req, remesa, inf)
            End If
            spools.Add(tr)
        Next
        ' Returns the tramo ids in the order SP01, SP02.
        Return (asunto, spools(0), spools(1))
    End Function

    ''' <summary>Ejecuta JalnoVio.exe --backfill-liberado como por consola (mono, sin pantalla) y devuelve su código de salida.</summary>
    Private Shared Function Backfill(asunto As Integer, ParamArray opciones() As String) As Integer
        ' The executable is expected next to the test assembly, in its build output folder.
        Dim exe = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "JalnoVio.exe")
        ' The exe path is quoted but each option is joined unquoted, so every option must be a
        ' single token without spaces.
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ --backfill-liberado " & asunto & " " & String.Join(" ", opciones)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = IO.Path.GetTempPath()}
        ' Por consola, sin servidor X.
        psi.EnvironmentVariables.Remove("DISPLAY")
        Using p = Process.Start(psi)
            ' Reading standard output to the end before waiting keeps the child from blocking on a
            ' full pipe.
            p.StandardOutput.ReadToEnd()
            ' The process gets at most two minutes; a timeout fails the test instead of hanging
            ' it.
            Assert.True(p.WaitForExit(120000))
            Return p.ExitCode
        End Using
    End Function

    ' ---------------------------------------------------------------------------------------------
    ' J07 · «Leer Excel»: importar un libro de un tipo configurado al asunto
    ' ---------------------------------------------------------------------------------------------
    <Fact>
    Public Sub J07_Leer_Excel_importa_el_libro_al_asunto()
        Dim cod = CrearUsuarioDemo("acceso_jalnovio")
        Dim asunto = CrearAsunto(cod, "J07")
        ' The value stored as cod_tipo_fichero_subir is the one later expected as the imported
        ' file's nombre_fichero.
        Dim tipo = CInt(Bd.Escalar("INSERT INTO DodoM_ImportarExcel_tiposFicheros (cod_tipo_fichero_subir, nombre, formato_fecha, orden) VALUES (@p0, @p1, 'dd/MM/yyyy', '1') RETURNING id_tipo_fichero_subir", "Soldadores J07 " & asunto, "SOLD_J07_" & asunto))
        ' Datos spans columns A–B and Datos2 spans A–C, both with titles in row 1 and data from
        ' row 2.
        Dim pestana = CInt(Bd.Escalar("INSERT INTO DodoM_ImportarExcel_pestanas (id_tipo_fichero_subir, nombre_pestana, primera_columna, ultima_columna, fila_titulos, primera_fila, is_importable) VALUES (@p0, 'Datos', 'A', 'B', 1, 2, 1) RETURNING id_tipo_fichero_pestana", tipo))
        Dim pestana2 = CInt(Bd.Escalar("INSERT INTO DodoM_ImportarExcel_pestanas (id_tipo_fichero_subir, nombre_pestana, primera_columna, ultima_columna, fila_titulos, primera_fila, is_importable) VALUES (@p0, 'Datos2', 'A', 'C', 1, 2, 1) RETURNING id_tipo_fichero_pestana", tipo))
        Dim campos As New Dictionary(Of String, Integer)
        For Each c In {"Soldador", "Sello"}
            ' Two text fields keyed by the column titles. Their ids go into the expected
            ' breakdown.
            campos(c) = CInt(Bd.Escalar("INSERT INTO DodoM_ImportarExcel_ficheros_campos (cod_campo_excel, type, id_tipo_fichero_subir) VALUES (@p0, 'texto', @p1) RETURNING id_campo_excel", c, tipo))
        Next
        ' El libro que elige el usuario (hojas Datos y Datos2: títulos en la fila 1, datos desde la 2).
        Dim libro = IO.Path.Combine(IO.Path.GetTempPath(), "soldadores_j07_" & asunto & ".xlsx")
        Dim dt As New DataTable("Datos")
        dt.Columns.Add("Soldador") : dt.Columns.Add("Sello")
        dt.Rows.Add("Ana Ruiz", "S-01") : dt.Rows.Add("Luis Gil", "S-02")
        Dim ds As New DataSet()
        ' The first table added is a detached copy named Datos. The original is then renamed
        ' Datos2 and added, so the column inserted next exists only in Datos2.
        ds.Tables.Add(dt.Copy()) : dt.TableName = "Datos2" : ds.Tables.Add(dt)
        ' Datos2 tiene en medio una columna «Notas» que el tipo no configura: no se importa.
        dt.Columns.Add("Notas", GetType(String), "'nota'").SetOrdinal(1)
        Assert.True(ExcelOpenXmlExport.ExportarDataSet(ds, libro))
        Using ui As New Ui()
            Dim shell = ui.Entrar(CorreoDemo, ClaveDemo)
            ElegirAsunto(ui, shell, asunto)
            ' Primero el usuario cancela la pregunta: no se importa nada; después la acepta. Luego el libro
            ' creado 9 días después (v2) y uno anterior a v2 (v0), que se rechaza.
            Dim respuesta = DialogResult.Cancel
            ' The captured variable respuesta is read each time the box appears, so changing it in
            ' the loop changes the answer. Every other question gets Yes.
            ui.Respuesta = Function(t) If(t.Contains("Los datos a importar se subirán al asunto J07"), respuesta, DialogResult.Yes)
            ' Every modal that opens is treated as the Open dialog and given the workbook path.
            ui.Dialogo = Sub(dlg) ElegirFichero(ui, dlg, libro)
            Dim combo As ComboBox = Nothing
            ' Each step is (answer, days): a file dated 10 days ago cancelled, the same file
            ' accepted, a file dated 1 day ago (nine days newer) accepted, and then one dated 5
            ' days ago, older than the last import, which is refused.
            For Each paso In {(DialogResult.Cancel, -10), (DialogResult.OK, -10), (DialogResult.OK, -1), (DialogResult.OK, -5)}
                respuesta = paso.Item1
                ' The workbook's last-write time is the only thing that differs between the steps.
                IO.File.SetLastWriteTime(libro, Date.Now.AddDays(paso.Item2))
                Ui.Miembro(Of Button)(shell, "Bt_leer_excel").PerformClick()
                combo = Ui.Buscar(Of ComboBox)(shell, "cb_subir_fichero")
                ' Selecting by value chooses the type by its id rather than by list position.
                combo.SelectedValue = tipo
                ' El tipo se aplica al dejar el desplegable (LostFocus).
                shell.seleccionar_tipo_fichero_subir(combo, EventArgs.Empty)
                ui.Bombear(300)
            Next
            ' The first message about importing comes from the cancelled step and must report that
            ' nothing was imported.
            Assert.EndsWith("No se han importado ficheros", ui.Mensajes.First(Function(m) m.Contains("importado")))
            Assert.True(ui.Mensajes.Any(Function(m) m.Contains("El fichero se ha importado correctamente")), String.Join(" | ", ui.Mensajes))
            ' The combo used in the loop must no longer be in the form after the import.
            Assert.DoesNotContain(combo, shell.Controls.Find("cb_subir_fichero", True))
            ' Sin tipo elegido no se importa nada.
            Ui.Miembro(Of Button)(shell, "Bt_leer_excel").PerformClick()
            ' Leaving the new combo with no type selected must import nothing. The count of two
            ' below confirms that.
            shell.seleccionar_tipo_fichero_subir(Ui.Buscar(Of ComboBox)(shell, "cb_subir_fichero"), EventArgs.Empty)
            ui.Bombear(300)
        End Using
        ' Two imports exist, from the second and third steps.
        Assert.Equal(2L, Convert.ToInt64(Bd.Escalar("SELECT COUNT(*) FROM DodoM_ImportarExcel_ficheros WHERE id_asunto = @p0", asunto)))
        ' MAX picks the latest import, the one from the third step.
        Dim fichero = CInt(Bd.Escalar("SELECT MAX(id_fichero) FROM DodoM_ImportarExcel_ficheros WHERE id_asunto = @p0 AND id_tipo_fichero_subir = @p1 AND nombre_fichero = @p2 AND f_importacion IS NOT NULL AND e_crear = @p3", asunto, tipo, "Soldadores J07 " & asunto, cod.ToString()))
        For Each hoja In {pestana, pestana2}
            ' Joins each row's line, field id and value in line and field order for one sheet.
            Dim filas = Bd.Escalar("SELECT GROUP_CONCAT(CONCAT(linea_excel, ':', id_campo_excel, '=', valor) ORDER BY linea_excel, id_campo_excel) FROM DodoM_ImportarExcel_ficheros_desglose WHERE id_fichero = @p0 AND id_tipo_fichero_pestana = @p1", fichero, hoja)
            ' Both sheets give the same string, which shows the Notas column in Datos2 was
            ' skipped.
            Assert.Equal(String.Format("2:{0}=Ana Ruiz,2:{1}=S-01,3:{0}=Luis Gil,3:{1}=S-02", campos("Soldador"), campos("Sello")), CStr(filas))
        Next
        IO.File.Delete(libro)
    End Sub

    ''' <summary>En el diálogo Abrir de Mono: escribe la ruta en «File name» y pulsa «Open».</summary>
    Private Shared Sub ElegirFichero(ui As Ui, dlg As Form, ruta As String)
        ' Here the Open dialog is a form whose private "owner" field holds the dialog object that
        ' owns the file-name combo box.
        Dim dialogo = Ui.Miembro(Of Object)(dlg, "owner")
        Ui.Miembro(Of ComboBox)(dialogo, "fileNameComboBox").Text = ruta
        ui.Pulsar(dlg, "Open")
    End Sub

    ' =============================================================================================
    ' Reglas y caminos de error en los que se apoyan estos trabajos
    ' =============================================================================================

    ''' <summary>J04: un DNI/NIE vacío no se acepta; un DNI ya en plantilla solo enlaza el correo; cancelar no registra nada.</summary>
    <Fact>
    Public Sub Reglas_alta_externo_dni_existente_vacio_y_cancelacion()
        Dim sufijo = DateTime.UtcNow.Ticks Mod 10000000
        Dim dni = "X" & sufijo.ToString("0000000") & "R"
        ' An existing employee with the generated DNI, so the alta must link to this row instead
        ' of creating a new one.
        Dim existente = CInt(Bd.Escalar("INSERT INTO empleados (nombre, apellidos, dni_sf) VALUES ('Eva', 'Plantilla', @p0) RETURNING cod_empleado", dni))
        Dim correo = "eva" & sufijo & "@contrata.example"
        Using ui As New Ui()
            Dim errores As New List(Of String)
            ' The first Aceptar with an empty DNI must show an error and keep the dialog open. The
            ' DNI is then typed and accepted.
            ui.Dialogo = Sub(dlg)
                             ui.Pulsar(dlg, "Aceptar")
                             errores.Add(Ui.Miembro(Of Label)(dlg, "lblError").Text)
                             Assert.True(dlg.Visible)
                             Ui.Miembro(Of TextBox)(dlg, "txtDni").Text = dni
                             ui.Pulsar(dlg, "Aceptar")
                         End Sub
            ' The result is the existing employee's code. errores has one entry, so the callback
            ' ran once and no second data dialog opened.
            Assert.Equal(existente, RegistrarExterno(ui, correo, 7, ""))
            Assert.Equal({"Indique el DNI/NIE."}, errores.ToArray())
            Assert.Contains(ui.Mensajes, Function(m) m.Contains("Empleado existente localizado (cod_empleado=" & existente & ")"))
            ' Still a single employee with this DNI after the link.
            Assert.Equal(1L, Convert.ToInt64(Bd.Escalar("SELECT COUNT(*) FROM empleados WHERE dni_sf = @p0", dni)))
            Assert.Equal(existente.ToString(), CStr(Bd.Escalar("SELECT cod_empleado FROM auth_externos_autorizados WHERE email_externo = @p0 AND activo = 1", correo)))

            ' A new callback cancels the dialog at once. The registration then returns 0 and
            ' writes nothing.
            ui.Dialogo = Sub(dlg) ui.Pulsar(dlg, "Cancelar")
            Dim otro = "nadie" & sufijo & "@contrata.example"
            Assert.Equal(0, RegistrarExterno(ui, otro, 7, ""))
            Assert.Contains(ui.Mensajes, Function(m) m.Contains("Alta de usuario externo cancelada"))
            Assert.Equal(0L, Convert.ToInt64(Bd.Escalar("SELECT COUNT(*) FROM auth_externos_autorizados WHERE email_externo = @p0", otro)))
        End Using
    End Sub

    ''' <summary>J09, J11: una tarea sin texto no se guarda; sin rol admin no hay «Simular permisos».</summary>
    <Fact>
    Public Sub Reglas_tarea_vacia_y_simulacion_solo_admin()
        ' The user has the consultations permission but no admin role, which is what hides
        ' "Simular permisos".
        Dim cod = CrearUsuarioDemo("acceso_jalnovio", "acceso_form_mi_actividad", "acceso_form_mandos_consultas")
        Dim asunto = CrearAsunto(cod, "Reglas")
        Using ui As New Ui()
            Dim shell = ui.Entrar(CorreoDemo, ClaveDemo)
            ElegirAsunto(ui, shell, asunto)

            ui.Rail(shell, "mi_tareas")
            Dim intentos = 0
            ' The callback presses Guardar with the text empty, expects the dialog to stay open,
            ' and then cancels it.
            ui.Dialogo = Sub(dlg)
                             intentos += 1
                             ui.Pulsar(dlg, "Guardar")
                             Assert.True(dlg.Visible)
                             ui.Pulsar(dlg, "Cancelar")
                         End Sub
            ui.Pulsar(shell, "Nueva tarea…")
            ' One call means the dialog opened once and was not reopened after the cancel.
            Assert.Equal(1, intentos)
            Assert.Equal(0L, Convert.ToInt64(Bd.Escalar("SELECT COUNT(*) FROM DodoM_tarea_pendiente WHERE id_asunto = @p0", asunto)))

            ui.Rail(shell, "consultas")
            ' The button may exist in the tree, so the check is that no visible button carries
            ' that text.
            Assert.DoesNotContain(Ui.Todos(shell).OfType(Of Button)(), Function(b) b.Text = "Simular permisos" AndAlso b.Visible)
        End Using
    End Sub

    ''' <summary>J05: un asunto no válido se rechaza; con --solo-iso solo se tocan esas iso y se vuelca su detalle.</summary>
    <Fact>
    Public Sub Reglas_backfill_asunto_no_valido_y_solo_iso()
        ' Ticks in the name give a fresh log file each run.
        Dim log = IO.Path.Combine(IO.Path.GetTempPath(), "backfill_reglas_" & DateTime.UtcNow.Ticks & ".txt")
        ' Asunto 0 still exits with 0, and the rejection is only reported in the log.
        Assert.Equal(0, Backfill(0, "--out", log))
        Assert.Contains("ERROR: idAsunto no válido.", IO.File.ReadAllText(log))
        IO.File.Delete(log)
        Dim o = ObraLiberacion()
        ' With an iso that does not exist in the asunto, no stage rows at all are written for
        ' SP01.
        Assert.Equal(0, Backfill(o.Asunto, "--solo-iso", "OTRA-ISO", "--out", log))
        Assert.Contains("solo_iso=OTRA-ISO", IO.File.ReadAllText(log))
        Assert.Equal(0L, Convert.ToInt64(Bd.Escalar("SELECT COUNT(*) FROM DodoM_tramos_fechas_datos WHERE id_tramo = @p0", o.Spool1)))
        ' With the real iso the log adds the per-spool detail section, where stage 25 of SP01 must
        ' be listed.
        Assert.Equal(0, Backfill(o.Asunto, "--solo-iso", "ISO-J05", "--out", log))
        Assert.Contains("--- detalle por iso/spool (validación) ---", IO.File.ReadAllText(log))
        Assert.Contains("ISO-J05 / SP01 · etapa 25", IO.File.ReadAllText(log))
        IO.File.Delete(log)
    End Sub

    ''' <summary>J07 y J13: el mismo libro no se vuelve a importar; sin «auto 15 min» el ciclo no lanza el robot.</summary>
    <Fact>
    Public Sub Reglas_libro_ya_importado_y_ciclo_sin_auto_autorizar()
        Dim cod = CrearUsuarioDemo("acceso_jalnovio", "acceso_form_lornerel_encolar_informes")
        Dim asunto = CrearAsunto(cod, "Reglas2")
        ' A type with empty date format and order, only to attach the seeded file row.
        Dim tipo = CInt(Bd.Escalar("INSERT INTO DodoM_ImportarExcel_tiposFicheros (cod_tipo_fichero_subir, nombre, formato_fecha, orden) VALUES (@p0, @p0, '', '') RETURNING id_tipo_fichero_subir", "REGLAS_" & asunto))
        ' The seeded file row is dated tomorrow, so any workbook chosen now is older than it and
        ' must be refused.
        Bd.Ejecutar("INSERT INTO DodoM_ImportarExcel_ficheros (id_asunto, nombre_fichero, id_tipo_fichero_subir, f_creacion_fichero) VALUES (@p0, @p1, @p2, NOW() + INTERVAL 1 DAY)", asunto, "REGLAS_" & asunto, tipo)
        ' The fourth argument is False, unlike J13, so the cycle tick below must leave the queued
        ' row as it was.
        LorneRel_Credenciales.Guardar(cod, "tecnico", "clave", False, True)
        Dim cola = Bd.Escalar("INSERT INTO DodoM_lornerel_cola_subida (id_asunto, estado, e_autorizar, intentos, f_crear) VALUES (@p0, 'AUTORIZADO', @p1, 0, NOW()) RETURNING id_cola", asunto, cod.ToString())
        Dim libro = IO.Path.Combine(IO.Path.GetTempPath(), "reglas_" & asunto & ".xlsx")
        Dim dt As New DataTable()
        dt.Columns.Add("A")
        dt.Rows.Add("x")
        ' A single-sheet workbook is enough because the import is refused before its content
        ' matters.
        Assert.True(ExcelOpenXmlExport.ExportarDataTable(dt, libro, "Datos"))
        Using ui As New Ui()
            Dim shell = ui.Entrar(CorreoDemo, ClaveDemo)
            ElegirAsunto(ui, shell, asunto)
            ui.Respuesta = Function(t) DialogResult.OK
            ui.Dialogo = Sub(dlg) ElegirFichero(ui, dlg, libro)
            Ui.Miembro(Of Button)(shell, "Bt_leer_excel").PerformClick()
            Dim combo = Ui.Buscar(Of ComboBox)(shell, "cb_subir_fichero")
            combo.SelectedValue = tipo
            shell.seleccionar_tipo_fichero_subir(combo, EventArgs.Empty)
            ui.Bombear(300)
            ' The refusal message names a newer version, and the count stays at the one seeded
            ' row.
            Assert.Contains(ui.Mensajes, Function(m) m.Contains("Hay una version superior del fichero seleccionado"))
            Assert.Equal(1L, Convert.ToInt64(Bd.Escalar("SELECT COUNT(*) FROM DodoM_ImportarExcel_ficheros WHERE id_asunto = @p0", asunto)))

            Dim host = Ui.Miembro(Of LorneRel_AutomationHost)(shell, "_lorneRelAutomation")
            ' The same direct tick as in J13. Here the row must remain AUTORIZADO.
            ui.Llamar(host, "OnCicloTick", Nothing, EventArgs.Empty)
            Assert.Equal("AUTORIZADO", CStr(Bd.Escalar("SELECT estado FROM DodoM_lornerel_cola_subida WHERE id_cola = @p0", cola)))
        End Using
        IO.File.Delete(libro)
    End Sub

    ' =============================================================================================
    ' Ayuda de interfaz: un Panel_Inicio real, los MessageBox se cierran solos (respuesta elegida por
    ' texto) y se anotan en Mensajes; Bombear procesa la cola de mensajes de WinForms.
    ' =============================================================================================
    Friend NotInheritable Class Ui
        Implements IDisposable

        ''' <summary>
        ''' Collects the text of every message box handled during this Ui's life. Only J14 clears
        ''' it.
        ''' </summary>
        Public ReadOnly Mensajes As New List(Of String)
        ''' <summary>Respuesta para cada MessageBox según su texto (por defecto Yes/OK).</summary>
        Public Respuesta As Func(Of String, DialogResult) = Function(t) DialogResult.Yes
        ''' <summary>Lo que hace el "usuario" en cada diálogo modal propio del programa que se abre.</summary>
        Public Dialogo As Action(Of Form)
        ''' <summary>
        ''' HashSet.Add returns False for a form already seen, so each modal dialog is passed to
        ''' Dialogo once, however many ticks occur while it is open.
        ''' </summary>
        Private ReadOnly _atendidos As New HashSet(Of Form)
        ''' <summary>Fallos dentro de los diálogos; Dispose los hace fallar en la prueba.</summary>
        Public ReadOnly Fallos As New List(Of Exception)
        Public ReadOnly Inicio As Panel_Inicio
        ''' <summary>
        ''' A WinForms timer ticks on the UI thread whenever messages are pumped, including inside
        ''' the modal loops of ShowDialog and MessageBox. That lets it close boxes while a click
        ''' handler is still blocked.
        ''' </summary>
        Private ReadOnly _timer As New System.Windows.Forms.Timer() With {.Interval = 50}

        Public Sub New()
            ' Installs a WinForms synchronization context so continuations of awaited work in the
            ' program's handlers come back to this thread and run when Bombear or Esperar pumps.
            SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
            AddHandler _timer.Tick, AddressOf CerrarDialogos
            _timer.Start()
            ' Showing the start form and pumping for 200 ms lets its load logic run before a test
            ' reads its fields.
            Inicio = New Panel_Inicio()
            Inicio.Show()
            Bombear(200)
        End Sub

        Private Sub CerrarDialogos(sender As Object, e As EventArgs)
            ' ToList takes a snapshot, because closing boxes and opening dialogs change OpenForms
            ' while the loop runs.
            For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                ' Message boxes are recognised by type name because here they are forms too.
                ' Setting DialogResult on a modal form closes it.
                If f.GetType().Name.Contains("MessageBox") AndAlso f.Visible Then
                    ' The text joins all label texts with the field text read by TextoPintado.
                    Dim texto = String.Join(" ", Todos(f).OfType(Of Label)().Select(Function(l) l.Text)) & " " & TextoPintado(f)
                    Mensajes.Add(texto)
                    Dim r = Respuesta(texto)
                    f.DialogResult = If(r = DialogResult.None, DialogResult.OK, r)
                ElseIf f.Modal AndAlso f.Visible AndAlso Dialogo IsNot Nothing AndAlso _atendidos.Add(f) Then
                    ' Fuera del tic, para que los MessageBox que abra el diálogo también se atiendan.
                    Dim d = Dialogo
                    ' BeginInvoke runs the callback after this tick returns, so message boxes the
                    ' dialog opens can be answered by later ticks. A failure is stored in Fallos
                    ' and rethrown by Dispose.
                    f.BeginInvoke(New MethodInvoker(Sub()
                                                        Try
                                                            d(f)
                                                        Catch ex As Exception
                                                            Fallos.Add(ex)
                                                        End Try
                                                    End Sub))
                End If
            Next
        End Sub

        ''' <summary>Mono dibuja el texto del MessageBox sin Label: se lee de su campo privado.</summary>
        Private Shared Function TextoPintado(f As Form) As String
            ' The first of these private field names present on the form wins. The form's title is
            ' the fallback when none exists.
            For Each c In {"msgbox_text", "message", "text"}
                Dim fi = f.GetType().GetField(c, BindingFlags.NonPublic Or BindingFlags.Instance)
                If fi IsNot Nothing Then Return Convert.ToString(fi.GetValue(f))
            Next
            Return f.Text
        End Function

        ''' <summary>
        ''' Walks the tree lazily, depth first, yielding each parent before its children.
        ''' </summary>
        Public Shared Iterator Function Todos(c As Control) As IEnumerable(Of Control)
            For Each h As Control In c.Controls
                Yield h
                For Each n In Todos(h)
                    Yield n
                Next
            Next
        End Function

        ''' <summary>Lee un campo o propiedad no público (controles Friend del diseñador, estado de la ventana).</summary>
        Public Shared Function Miembro(Of T)(obj As Object, nombre As String) As T
            Const f = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
            ' A property is tried first. Otherwise the field is looked up type by type, because
            ' GetField does not return private fields declared in base classes.
            Dim p = obj.GetType().GetProperty(nombre, f)
            If p IsNot Nothing Then Return CType(p.GetValue(obj), T)
            ' Los campos privados de las clases base se buscan en cada una.
            Dim tipo = obj.GetType()
            While tipo.GetField(nombre, f) Is Nothing
                tipo = tipo.BaseType
            End While
            Return CType(tipo.GetField(nombre, f).GetValue(obj), T)
        End Function

        ''' <summary>Pulsa el botón del carril lateral con esa clave (como el usuario).</summary>
        Public Sub Rail(shell As Form_DodoMilenium, clave As String)
            ' Rail buttons are identified by a string Tag equal to the key. The assertion names
            ' the missing key.
            Dim b = Todos(shell).OfType(Of Button)().FirstOrDefault(Function(x) TypeOf x.Tag Is String AndAlso CStr(x.Tag) = clave)
            Assert.True(b IsNot Nothing, "El carril no muestra " & clave)
            ' Invokes the rail's click handler directly with the button as sender, then pumps so
            ' the panel loads.
            Llamar(shell, "OnRailItemClick", b, EventArgs.Empty)
            Bombear(300)
        End Sub

        ''' <summary>Pulsa el botón visible de la ventana que lleva ese texto.</summary>
        Public Sub Pulsar(raiz As Control, texto As String)
            ' First throws if no visible button has this exact text. PerformClick on a button that
            ' opens a modal blocks until the timer gets that modal closed.
            Dim b = Todos(raiz).OfType(Of Button)().First(Function(x) x.Text = texto AndAlso x.Visible)
            b.PerformClick()
            Bombear(300)
        End Sub

        ''' <summary>Llama a un manejador o método no público de la ventana.</summary>
        Public Function Llamar(obj As Object, metodo As String, ParamArray args() As Object) As Object
            Const f = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic
            ' Picks the first method with this name and argument count, public or not, instance or
            ' Shared. Overloads with the same count are not told apart.
            Dim m = obj.GetType().GetMethods(f).First(Function(x) x.Name = metodo AndAlso x.GetParameters().Length = args.Length)
            Dim r = m.Invoke(obj, args)
            Bombear(100)
            Return r
        End Function

        Public Shared Function Buscar(Of T As Control)(raiz As Control, nombre As String) As T
            ' Unlike Controles.Buscar, this throws when no control matches instead of returning
            ' Nothing.
            Return Todos(raiz).OfType(Of T)().First(Function(c) c.Name = nombre)
        End Function

        ''' <summary>
        ''' Pumps for the whole interval even when nothing is pending, at 10 ms steps.
        ''' </summary>
        Public Sub Bombear(ms As Integer)
            Dim fin = DateTime.UtcNow.AddMilliseconds(ms)
            Do
                Application.DoEvents()
                ' Application.Run avisa de la inactividad; DoEvents no.
                Application.RaiseIdle(EventArgs.Empty)
                Thread.Sleep(10)
            Loop While DateTime.UtcNow < fin
        End Sub

        ''' <summary>
        ''' Returns as soon as the condition holds, pumping between checks. The default limit is 30
        ''' s.
        ''' </summary>
        Public Function Esperar(condicion As Func(Of Boolean), Optional ms As Integer = 30000) As Boolean
            Dim fin = DateTime.UtcNow.AddMilliseconds(ms)
            Do
                Application.DoEvents()
                Application.RaiseIdle(EventArgs.Empty)
                If condicion() Then Return True
                Thread.Sleep(10)
            Loop While DateTime.UtcNow < fin
            Return False
        End Function

        ''' <summary>Rellena usuario y contraseña, pulsa "Entrar" y devuelve la ventana principal (Nothing si no se abre).</summary>
        Public Function Entrar(correo As String, clave As String, Optional recordar As Boolean = False) As Form_DodoMilenium
            Buscar(Of TextBox)(Inicio, "email").Text = correo
            Buscar(Of TextBox)(Inicio, "password").Text = clave
            ' The box is always set, so an earlier checked state never carries over to this login.
            Buscar(Of CheckBox)(Inicio, "chk_recordar_credenciales").Checked = recordar
            Dim boton = Buscar(Of Button)(Inicio, "btn_autenticar")
            boton.PerformClick()
            ' El manejador desactiva el botón hasta que termina (Finally).
            Esperar(Function() boton.Enabled, 60000)
            Bombear(300)
            Return Shell()
        End Function

        Public Function Shell() As Form_DodoMilenium
            ' Nothing when no main window is open, which is how failed logins are detected.
            Return Application.OpenForms.OfType(Of Form_DodoMilenium)().FirstOrDefault()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Every form except the start form is closed first, and errors from closing are
            ' ignored so cleanup continues.
            For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                Try
                    If TypeOf f IsNot Panel_Inicio Then f.Close()
                Catch
                End Try
            Next
            ' Pumping lets the closing handlers, such as recording the session end, finish before
            ' the start form closes.
            Bombear(200)
            Try : Inicio.Close() : Catch : End Try
            _timer.Stop()
            _timer.Dispose()
            ' Thrown last, after all windows and the timer are gone, so the Using block fails the
            ' test with every failure that happened inside the dialogs.
            If Fallos.Count > 0 Then Throw New AggregateException(Fallos)
        End Sub
    End Class

End Class
