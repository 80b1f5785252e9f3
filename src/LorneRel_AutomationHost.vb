Imports System.Threading

''' <summary>
''' Owns the tray icon, the 1.5 s state poll and the 15-minute robot cycle. All of it runs on the
''' owner's UI thread.
''' </summary>
Public NotInheritable Class LorneRel_AutomationHost
    Implements IDisposable

    Private Const IntervaloPollMs As Integer = 1500
    Private Const IntervaloCicloMs As Integer = 15 * 60 * 1000
    ''' <summary>
    ''' The "Local\" prefix scopes the mutex to the current Windows session. Two copies of JalnoVio
    ''' in the same session therefore never run a cycle at the same time.
    ''' </summary>
    Private Const MutexCicloNombre As String = "Local\JalnoVio.LorneRel.Ciclo15"

    Private ReadOnly _owner As Form
    Private ReadOnly _authId As Integer
    Private _tray As NotifyIcon
    Private _timerPoll As System.Windows.Forms.Timer
    Private _timerCiclo As System.Windows.Forms.Timer
    Private _mfaForm As LorneRel_MfaForm
    Private _disposed As Boolean
    Private _cicloEnCurso As Boolean
    ' Anti-spam: avisa una vez por estado (timeout / error de login) y vuelve a armarse
    ' cuando el estado cambia a PENDING, OK u otro.
    Private _avisoTimeoutMostrado As Boolean
    ' Si la ventana MFA fue abierta por un estado PENDING (robot logando), al volver a OK /
    ' TIMEOUT la ocultamos para que el usuario no tenga que andar cerrándola.
    Private _mfaMostradaPorPending As Boolean
    ' Último estado mostrado en el NotifyIcon (para no refrescar el tray cada 1.5s y evitar
    ' un texto/icono "saltando" cuando ningún dato cambió).
    Private _ultimoEstadoTray As String = ""

    Public Sub New(owner As Form, authId As Integer)
        _owner = owner
        _authId = authId
    End Sub

    Public Sub Iniciar()
        ' Without a positive authId nothing is created. Dispose tolerates the missing timers, form
        ' and tray.
        If _disposed OrElse _authId <= 0 Then Return
        LorneRel_RobotLauncher.AsegurarRobotDisponible(False)
        CrearTray()
        _mfaForm = New LorneRel_MfaForm()
        _timerPoll = New System.Windows.Forms.Timer() With {.Interval = IntervaloPollMs}
        AddHandler _timerPoll.Tick, AddressOf OnPollTick
        _timerPoll.Start()

        _timerCiclo = New System.Windows.Forms.Timer() With {.Interval = IntervaloCicloMs}
        AddHandler _timerCiclo.Tick, AddressOf OnCicloTick
        _timerCiclo.Start()

        ' This is forced because no key has been recorded yet.
        ActualizarTray(LorneRel_MfaEstado.Leer(), True)

        ' Preferimos arrancar el ciclo apenas arranca JalnoVio, con un pequeño delay para que
        ' no pegue en el mismo tick en que el form termina de inicializar.
        Task.Delay(20000).ContinueWith(Sub(t)
                                           If _disposed Then Return
                                           Try
                                               If _owner IsNot Nothing AndAlso Not _owner.IsDisposed Then
                                                   _owner.BeginInvoke(New MethodInvoker(Sub() IntentarCicloAuto("arranque")))
                                               End If
                                           Catch
                                           End Try
                                       End Sub)
    End Sub

    Public Sub Detener()
        Dispose()
    End Sub

    Private Sub CrearTray()
        _tray = New NotifyIcon() With {.Visible = True, .Text = "LorneRel · OK", .Icon = System.Drawing.SystemIcons.Application}
        Dim menu As New ContextMenuStrip()
        Dim itemTraer As New ToolStripMenuItem("Traer MFA")
        AddHandler itemTraer.Click, Sub() TraerMfa()
        menu.Items.Add(itemTraer)
        _tray.ContextMenuStrip = menu
        AddHandler _tray.MouseClick, Sub(s, e)
                                         If e.Button = MouseButtons.Left Then TraerMfa()
                                     End Sub
        AddHandler _tray.DoubleClick, Sub() TraerMfa()
    End Sub

    Private Sub OnPollTick(sender As Object, e As EventArgs)
        If _disposed Then Return
        Dim snap = LorneRel_MfaEstado.Leer()
        ActualizarTray(snap, False)

        Dim esPending = snap.EsPending
        Dim esOk = snap.EsOk
        Dim esFail = snap.EsTimeout OrElse snap.EsError

        If esPending Then
            ' Estado PENDING: hay robot logando y MFA esperando. Traemos la ventana al frente.
            _avisoTimeoutMostrado = False
            _mfaMostradaPorPending = True
            ' The user may have closed the window, so it is recreated. The failure branch below
            ' does not recreate it.
            If _mfaForm Is Nothing OrElse _mfaForm.IsDisposed Then _mfaForm = New LorneRel_MfaForm()
            _mfaForm.ActualizarDesde(snap)
            If Not _mfaForm.Visible Then
                _mfaForm.Show()
                _mfaForm.TraerAlFrente(False)
            Else
                _mfaForm.ActualizarDesde(snap)
            End If
            Return
        End If

        If esOk Then
            ' Estado OK: se completó el login/MFA. Escondemos la ventana.
            CerrarUiMfaTrasExito(snap)
            _avisoTimeoutMostrado = False
            _mfaMostradaPorPending = False
            Return
        End If

        If esFail Then
            ' Estado FAIL: avisamos una sola vez y traemos el MFA form al frente para que
            ' vea el código/error en pantalla.
            If Not _avisoTimeoutMostrado Then
                ' The flag is set before the dialog, so a failure while showing it still counts as
                ' warned. Later failing ticks fall through to the neutral branch and do nothing.
                _avisoTimeoutMostrado = True
                ' This is cleared so the neutral branch on later ticks does not hide the window
                ' that this failure has just brought up.
                _mfaMostradaPorPending = False
                If _mfaForm IsNot Nothing AndAlso Not _mfaForm.IsDisposed Then
                    _mfaForm.ActualizarDesde(snap)
                    _mfaForm.Show()
                    _mfaForm.TraerAlFrente(False)
                End If
                Try
                    LorneRel_UiDialogos.Mostrar(If(String.IsNullOrWhiteSpace(snap.Mensaje), "Acceso LorneRel no completado (MFA / credenciales).", snap.Mensaje), "LorneRel · acceso", MessageBoxButtons.OK, MessageBoxIcon.Warning, _owner)
                Catch
                End Try
                Return
            End If
        End If

        ' Estado neutral -> si veníamos de un PENDING que tenía la ventana abierta,
        ' la ocultamos para que el usuario no tenga que cerrarla a mano.
        If _mfaMostradaPorPending Then
            OcultarUiMfaSiVisible()
            _mfaMostradaPorPending = False
            _avisoTimeoutMostrado = False
        End If
        If Not esFail Then _avisoTimeoutMostrado = False
    End Sub

    Private Sub CerrarUiMfaTrasExito(snap As LorneRel_MfaEstado.Snapshot)
        Try
            If _mfaForm IsNot Nothing AndAlso Not _mfaForm.IsDisposed Then
                _mfaForm.ActualizarDesde(snap)
                _mfaForm.Hide()
            End If
        Catch
        End Try
        Try
            LorneRel_MfaEstado.Limpiar()
        Catch
        End Try
    End Sub

    Private Sub OcultarUiMfaSiVisible()
        Try
            If _mfaForm IsNot Nothing AndAlso Not _mfaForm.IsDisposed AndAlso _mfaForm.Visible Then
                _mfaForm.Hide()
            End If
        Catch
        End Try
    End Sub

    Private Sub OnCicloTick(sender As Object, e As EventArgs)
        IntentarCicloAuto("timer15")
    End Sub

    Private Sub IntentarCicloAuto(origen As String)
        ' _cicloEnCurso is needed as well as the mutex. A Mutex is re-entrant for the thread that
        ' owns it, and both the timer and the startup BeginInvoke run on the UI thread, so a
        ' nested call there would not be stopped by WaitOne.
        If _disposed OrElse _cicloEnCurso OrElse _authId <= 0 Then Return
        Dim puede As Boolean = False
        Try
            ' Any failure loading credentials skips this cycle silently. The next tick retries.
            Dim cred = LorneRel_Credenciales.Cargar(_authId, Nothing)
            puede = (cred IsNot Nothing AndAlso cred.Activo AndAlso cred.AutoAutorizar15Min)
        Catch
            Return
        End Try
        If Not puede Then Return

        Dim mtx As Mutex = Nothing
        Dim lockTaken As Boolean = False
        Try
            mtx = New Mutex(False, MutexCicloNombre)
            ' WaitOne(0) does not block. If another process in this session already holds the
            ' mutex, this tick is skipped and the next 15-minute tick tries again.
            lockTaken = mtx.WaitOne(0)
            If Not lockTaken Then Return
            _cicloEnCurso = True
            ActualizarTrayTexto("LorneRel · subiendo…", "uploading")
            Dim msg As String = LorneRel_RobotLauncher.LanzarAutorizados(
                20,
                True,
                _authId,
                _authId,
                _owner,
                False,
                0,
                False,
                False,
                False)
            Try
                If _tray IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(msg) Then
                    ' The title depends on phrases in the launcher's message. If that wording
                    ' changes, the title falls back to "LorneRel · robot".
                    Dim titulo = If(msg.IndexOf("terminó al instante", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                                    msg.IndexOf("Error al lanzar", StringComparison.OrdinalIgnoreCase) >= 0,
                                    "LorneRel · no arrancó", "LorneRel · robot")
                    Dim cuerpo = msg
                    ' Long messages are cut for the balloon. A 300-character message becomes 217
                    ' characters plus "…", 218 in all.
                    If cuerpo.Length > 220 Then cuerpo = cuerpo.Substring(0, 217) & "…"
                    _tray.BalloonTipTitle = titulo
                    _tray.BalloonTipText = cuerpo
                    ' The warning icon follows from the title picked above.
                    _tray.BalloonTipIcon = If(titulo.Contains("no arranc"),
                                               ToolTipIcon.Warning, ToolTipIcon.Info)
                    _tray.ShowBalloonTip(8000)
                End If
            Catch
            End Try
        Catch ex As Exception
            ActualizarTrayTexto("LorneRel · error", "error")
            Try
                If _tray IsNot Nothing Then
                    _tray.ShowBalloonTip(8000, "LorneRel · error", If(String.IsNullOrWhiteSpace(ex.Message), "Error al lanzar el robot.", ex.Message), ToolTipIcon.Warning)
                End If
            Catch
            End Try
        Finally
            ' This is cleared before the tray is refreshed below. Otherwise ActualizarTray would
            ' pick the "subiendo" branch again.
            _cicloEnCurso = False
            If lockTaken AndAlso mtx IsNot Nothing Then
                Try
                    mtx.ReleaseMutex()
                Catch
                End Try
            End If
            If mtx IsNot Nothing Then mtx.Dispose()
            ' This must be forced. ActualizarTrayTexto has already stored "uploading" as the last
            ' key, and a normal compare could leave the upload text showing.
            ActualizarTray(LorneRel_MfaEstado.Leer(), True)
        End Try
    End Sub

    Private Sub TraerMfa()
        Dim snap = LorneRel_MfaEstado.Leer()
        If _mfaForm Is Nothing OrElse _mfaForm.IsDisposed Then
            _mfaForm = New LorneRel_MfaForm()
        End If

        ' In attention states the window is brought up topmost, since the user asked for it
        ' explicitly.
        If snap.EsPending OrElse snap.EsTimeout OrElse snap.EsError Then
            ' Con PENDING / TIMEOUT / ERROR la ventana pasa a ser el foco: el usuario la quiso
            ' traer explícitamente, así que forzamos topmost hasta que alguien la mueva/cierre.
            _mfaForm.ActualizarDesde(snap)
            _mfaForm.Show()
            _mfaForm.TraerAlFrente(True)
        Else
            _mfaForm.ActualizarDesde(snap)
            _mfaForm.Show()
            _mfaForm.TraerAlFrente(False)
        End If
    End Sub

    Private Sub ActualizarTray(snap As LorneRel_MfaEstado.Snapshot, forzando As Boolean)
        If _tray Is Nothing Then Return
        Dim txt As String
        Dim clave As String
        ' A Nothing snapshot falls through to the upload or OK state.
        If snap IsNot Nothing AndAlso snap.EsPending Then
            Dim numero = If(String.IsNullOrWhiteSpace(snap.Numero), "?", snap.Numero.Trim())
            txt = "LorneRel · MFA " & numero & " · confirma en Authenticator"
            ' The MFA number is part of the key, so a new approval number refreshes the tray
            ' during normal polling.
            clave = "mfa:" & numero
            ' Icono de atención para que sea imposible no notarlo.
            Try
                _tray.Icon = System.Drawing.SystemIcons.Warning
            Catch
            End Try
        ElseIf snap IsNot Nothing AndAlso (snap.EsTimeout OrElse snap.EsError) Then
            txt = If(String.IsNullOrWhiteSpace(snap.Mensaje), "LorneRel · acceso fallido", "LorneRel · " & snap.Mensaje.Trim())
            If txt.Length > 63 Then txt = txt.Substring(0, 63)
            ' All failure messages share one key. A changed message with the same state is not
            ' redrawn until a forced refresh.
            clave = "nologin"
            Try
                _tray.Icon = System.Drawing.SystemIcons.Error
            Catch
            End Try
        ElseIf _cicloEnCurso Then
            txt = "LorneRel · subiendo…"
            clave = "uploading"
            Try
                _tray.Icon = System.Drawing.SystemIcons.Information
            Catch
            End Try
        Else
            txt = "LorneRel · OK"
            clave = "ok"
            Try
                _tray.Icon = System.Drawing.SystemIcons.Application
            Catch
            End Try
        End If

        ' En el polling normal sólo refresqueamos el NotifyIcon cuando cambia el estado
        ' (evita parpadeos / "saltos" del texto del tray que se ven mal).
        If forzando OrElse Not String.Equals(clave, _ultimoEstadoTray, StringComparison.Ordinal) Then
            _ultimoEstadoTray = clave
            ActualizarTrayTexto(txt, clave)
        End If
    End Sub

    Private Sub ActualizarTrayTexto(tip As String, clave As String)
        If _tray Is Nothing Then Return
        ' The key shown is recorded here too, so the next poll compares against what the tray
        ' really displays.
        _ultimoEstadoTray = clave
        ' The .NET Framework NotifyIcon.Text setter rejects text longer than 63 characters.
        If tip.Length > 63 Then tip = tip.Substring(0, 63)
        Try
            _tray.Text = tip
        Catch
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Dispose can be called more than once. Only the first call releases anything.
        If _disposed Then Return
        _disposed = True

        Try
            If _timerPoll IsNot Nothing Then
                _timerPoll.Stop()
                RemoveHandler _timerPoll.Tick, AddressOf OnPollTick
                _timerPoll.Dispose()
            End If
        Catch
        End Try

        Try
            If _timerCiclo IsNot Nothing Then
                _timerCiclo.Stop()
                RemoveHandler _timerCiclo.Tick, AddressOf OnCicloTick
                _timerCiclo.Dispose()
            End If
        Catch
        End Try

        Try
            If _mfaForm IsNot Nothing AndAlso Not _mfaForm.IsDisposed Then
                _mfaForm.CerrarDefinitivo()
                _mfaForm.Dispose()
            End If
        Catch
        End Try

        Try
            If _tray IsNot Nothing Then
                _tray.Visible = False
                _tray.Dispose()
            End If
        Catch
        End Try
    End Sub
End Class
