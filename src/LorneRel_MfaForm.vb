' Shows a small always-on-top window with the sign-in confirmation number and a countdown while a
' multi-factor prompt is pending. The constructor builds a five-row layout and pins the form near
' the bottom-right corner, and a caller then feeds it state through ActualizarDesde, which
' rewrites the labels and their colours. TraerAlFrente, which the button also runs, restores and
' re-raises the window and can then hand focus to a browser window. When the user closes it, the
' form is only hidden so the same instance can be reused, and only CerrarDefinitivo really closes
' it.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' Ventana MFA estable: topmost, trae al frente al pulsar "Traer MFA",
''' pensada para mostrarse encima de Chromium sin confundir con el navegador.
''' </summary>
Public Class LorneRel_MfaForm

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function SetForegroundWindow(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function ShowWindow(hWnd As IntPtr, nCmdShow As Integer) As Boolean
    End Function

    ''' <summary>
    ''' This is the Win32 SW_RESTORE command, which returns a minimized or maximized window to its
    ''' normal size and position.
    ''' </summary>
    Private Const SwRestore As Integer = 9

    Private _ultimoNumero As String = ""
    ''' <summary>
    ''' Only CerrarDefinitivo sets this; while it is False, OnFormClosing turns a user close into
    ''' Hide.
    ''' </summary>
    Private _cerrarDeVerdad As Boolean

    Public Sub New()
        Text = "LorneRel · confirmar acceso"
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        ' The Manual start position is needed so that the Left and Top values set by
        ' PosicionarEsquina take effect when the form first shows.
        StartPosition = FormStartPosition.Manual
        ShowInTaskbar = True
        TopMost = True
        MinimizeBox = False
        MaximizeBox = False
        Width = 360
        Height = 220
        BackColor = Color.FromArgb(248, 250, 252)

        Dim tabla As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 5,
            .Padding = New Padding(16)
        }
        ' From the top, the rows hold the message (28 px), the large number (64 px), the countdown
        ' (28 px), the hint taking the leftover height, and the button (36 px).
        tabla.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        tabla.RowStyles.Add(New RowStyle(SizeType.Absolute, 64))
        tabla.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        tabla.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        tabla.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))

        _lblMensaje = New Label() With {
            .Dock = DockStyle.Fill,
            .Text = "Confirma el número en Authenticator",
            .Font = New Font("Tahoma", 9, FontStyle.Regular),
            .ForeColor = Color.FromArgb(40, 50, 70),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        tabla.Controls.Add(_lblMensaje, 0, 0)

        _lblNumero = New Label() With {
            .Dock = DockStyle.Fill,
            .Text = "—",
            .Font = New Font("Tahoma", 28, FontStyle.Bold),
            .ForeColor = Color.FromArgb(20, 80, 160),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        tabla.Controls.Add(_lblNumero, 0, 1)

        _lblCuenta = New Label() With {
            .Dock = DockStyle.Fill,
            .Text = "",
            .Font = New Font("Tahoma", 9, FontStyle.Regular),
            .ForeColor = Color.FromArgb(80, 80, 80),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        tabla.Controls.Add(_lblCuenta, 0, 2)

        Dim lblHint As New Label() With {
            .Dock = DockStyle.Fill,
            .Text = "Abre Microsoft Authenticator y elige el número mostrado.",
            .Font = New Font("Tahoma", 8.25!),
            .ForeColor = Color.DimGray,
            .TextAlign = ContentAlignment.TopCenter
        }
        tabla.Controls.Add(lblHint, 0, 3)

        _btnTraer = New Button() With {
            .Text = "Traer MFA",
            .Dock = DockStyle.Fill,
            .Font = New Font("Tahoma", 9, FontStyle.Bold)
        }
        ' The button passes intentarChromium True, so after raising this form it also tries to
        ' focus a browser window.
        AddHandler _btnTraer.Click, Sub() TraerAlFrente(intentarChromium:=True)
        tabla.Controls.Add(_btnTraer, 0, 4)

        Controls.Add(tabla)
        PosicionarEsquina()
    End Sub

    Public Sub CerrarDefinitivo()
        _cerrarDeVerdad = True
        ' Errors from Close are swallowed, such as the one a form that is already disposed would
        ' raise.
        Try : Close() : Catch : End Try
    End Sub

    Public Sub ActualizarDesde(snap As LorneRel_MfaEstado.Snapshot)
        If snap Is Nothing Then Return

        ' An empty message puts back the default prompt, so an old message does not stay between
        ' updates.
        If Not String.IsNullOrEmpty(snap.Mensaje) Then _lblMensaje.Text = snap.Mensaje Else _lblMensaje.Text = "Confirma el número en Authenticator"
        Dim num = If(String.IsNullOrWhiteSpace(snap.Numero), "—", snap.Numero.Trim())
        _lblNumero.Text = num
        If Not String.Equals(num, _ultimoNumero, StringComparison.Ordinal) AndAlso num <> "—" Then
            _ultimoNumero = num
        End If

        Dim r = snap.SegundosRestantes()
        If snap.EsPending Then
            _lblCuenta.Text = "Tiempo restante: " & r.ToString(Globalization.CultureInfo.InvariantCulture) & " s"
            ' The colour checks run in sequence, so 20 s stays grey, 12 s turns dark orange, and 4
            ' s first turns orange and then firebrick.
            If r <= 15 Then _lblCuenta.ForeColor = Color.DarkOrange
            If r <= 5 Then _lblCuenta.ForeColor = Color.Firebrick
            If r > 15 Then _lblCuenta.ForeColor = Color.FromArgb(80, 80, 80)
        ElseIf snap.EsTimeout OrElse snap.EsError Then
            _lblCuenta.Text = If(String.IsNullOrEmpty(snap.Mensaje), "no logado", snap.Mensaje)
            _lblCuenta.ForeColor = Color.Firebrick
        ElseIf snap.EsOk Then
            _lblCuenta.Text = "Acceso confirmado"
            _lblCuenta.ForeColor = Color.SeaGreen
        End If
    End Sub

    Public Sub TraerAlFrente(Optional intentarChromium As Boolean = False)
        Try
            ' Repositioning first puts the window back in the corner each time it is raised, even
            ' if it was moved.
            PosicionarEsquina()
            If WindowState = FormWindowState.Minimized Then WindowState = FormWindowState.Normal
            If Not Visible Then Show()
            Opacity = 1.0
            ShowInTaskbar = True
            Activate()
            BringToFront()
            ' Switching TopMost off and on again makes Windows re-apply the topmost z-order for
            ' this form.
            TopMost = True
            TopMost = False
            TopMost = True
            SetForegroundWindow(Handle)
        Catch
        End Try

        ' The browser is focused after this form is raised, so it gets keyboard focus while this
        ' topmost form stays visible above it.
        If intentarChromium Then
            TryFocusChromiumLorneRel()
        End If
    End Sub

    Private Sub PosicionarEsquina()
        Try
            Dim wa = Screen.PrimaryScreen.WorkingArea
            ' With a working area whose Right is 1920 and Bottom is 1040, the form lands at Left
            ' 1920-360-24 = 1536 and Top 1040-220-24 = 796.
            Left = wa.Right - Width - 24
            Top = wa.Bottom - Height - 24
        Catch
            ' Setting CenterScreen here only affects where a form that has not yet been shown
            ' first appears.
            StartPosition = FormStartPosition.CenterScreen
        End Try
    End Sub

    Private Shared Sub TryFocusChromiumLorneRel()
        Try
            ' Stops at the first process whose main window title contains one of the listed words
            ' or whose process name contains chrome or chromium, so the process order decides
            ' which one wins when several match.
            Dim procs = Process.GetProcesses()
            For Each proc In procs
                ' A per-process error, such as denied access to a process that has exited or is
                ' protected, skips only that process.
                Try
                    If proc.MainWindowHandle = IntPtr.Zero Then Continue For
                    Dim t = If(proc.MainWindowTitle, "")
                    If t.Length = 0 Then Continue For
                    Dim okTitle = t.IndexOf("Chromium", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                        t.IndexOf("Microsoft", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                        t.IndexOf("login.microsoftonline", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                        t.IndexOf("EasyPip", StringComparison.OrdinalIgnoreCase) >= 0
                    Dim pn = If(proc.ProcessName, "")
                    Dim okProc = pn.IndexOf("chrome", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                        pn.IndexOf("chromium", StringComparison.OrdinalIgnoreCase) >= 0
                    If Not okTitle AndAlso Not okProc Then Continue For
                    ' The window is restored before the foreground call so that a minimized
                    ' browser becomes visible.
                    ShowWindow(proc.MainWindowHandle, SwRestore)
                    SetForegroundWindow(proc.MainWindowHandle)
                    Exit For
                Catch
                End Try
            Next
            ' Every Process object returned by GetProcesses is disposed, including the ones that
            ' were skipped.
            For Each p In procs
                p.Dispose()
            Next
        Catch
        End Try
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Only closes started by the user while the flag is False are cancelled and turned into
        ' Hide; closes for other reasons, such as shutdown, go ahead.
        If Not _cerrarDeVerdad AndAlso e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Hide()
            Return
        End If
        MyBase.OnFormClosing(e)
    End Sub
End Class
