' Marks every open Windows Forms window while `Conexion.entorno` equals "Preproduccion", ignoring
' case. It appends " · PRE" to each title and sets the caption, border and title-text colours
' through `DwmSetWindowAttribute`. `MostrarSiAplica` starts a 700 ms timer, and each tick either
' decorates every open form, including ones opened later, or undoes everything once the
' environment no longer matches. `_handlesDecorados` records which window handles are already
' coloured, so the DWM calls run once per handle until `OcultarTodo` clears the set. Application
' exit also undoes everything.
Imports System.Runtime.InteropServices

Public Class EntornoPreproduccionBanner

    ''' <summary>
    ''' Guards the `ApplicationExit` subscription so repeated calls to `MostrarSiAplica` attach the
    ''' handler only once.
    ''' </summary>
    Private Shared _salidaAplicacionRegistrada As Boolean

    Private Shared _monitor As Timer
    Private Const MarcadorTitulo As String = " · PRE"
    Private Const NombreEtiquetaLegacy As String = "__env_pre_label__"
    Private Const DWMWA_BORDER_COLOR As Integer = 34
    Private Const DWMWA_CAPTION_COLOR As Integer = 35
    Private Const DWMWA_TEXT_COLOR As Integer = 36
    ''' <summary>
    ''' Passing -1 for an attribute asks DWM to go back to its own default for that colour.
    ''' </summary>
    Private Const DWMWA_COLOR_DEFAULT As Integer = -1

    <DllImport("dwmapi.dll")>
    Private Shared Function DwmSetWindowAttribute(hwnd As IntPtr, dwAttribute As Integer, ByRef pvAttribute As Integer, cbAttribute As Integer) As Integer
    End Function

    ''' <summary>
    ''' Handles already coloured, so timer ticks skip the DWM calls; shared under `_sync`.
    ''' </summary>
    Private Shared ReadOnly _handlesDecorados As New HashSet(Of IntPtr)
    Private Shared ReadOnly _sync As New Object
    Private Shared ReadOnly ColorCaption As Color = Color.FromArgb(255, 235, 156)
    Private Shared ReadOnly ColorBorde As Color = Color.FromArgb(212, 156, 36)
    Private Shared ReadOnly ColorTextoTitulo As Color = Color.FromArgb(102, 51, 0)

    ''' <summary>
    ''' `formPrincipal` is only checked for Nothing; every form in `Application.OpenForms` is
    ''' processed. Calling this outside preproduction removes any decoration and stops the timer.
    ''' </summary>
    Public Shared Sub MostrarSiAplica(formPrincipal As Form)
        If formPrincipal Is Nothing Then Return

        If Not EsEntornoPreproduccion() Then
            OcultarTodo()
            Return
        End If

        If Not _salidaAplicacionRegistrada Then
            AddHandler Application.ApplicationExit, AddressOf AlSalirAplicacion
            _salidaAplicacionRegistrada = True
        End If

        IniciarMonitor()
        ActualizarFormulariosAbiertos()
    End Sub

    Private Shared Sub AlSalirAplicacion(sender As Object, e As EventArgs)
        OcultarTodo()
    End Sub

    Private Shared Sub OcultarTodo()
        DetenerMonitor()

        ' A snapshot is taken first so the removal loop works on a fixed set of forms while their
        ' titles and controls change.
        Dim formularios As New List(Of Form)
        For Each frm As Form In Application.OpenForms
            If frm Is Nothing OrElse frm.IsDisposed Then Continue For
            formularios.Add(frm)
        Next

        For Each frm In formularios
            QuitarDecoracionFormulario(frm)
        Next

        SyncLock _sync
            _handlesDecorados.Clear()
        End SyncLock
    End Sub

    Private Shared Function EsEntornoPreproduccion() As Boolean
        Return String.Equals(Conexion.entorno, "Preproduccion", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Sub IniciarMonitor()
        If _monitor IsNot Nothing Then Return

        ' The 700 ms polling is what catches forms opened later and environment changes made after
        ' start-up.
        _monitor = New Timer With {.Interval = 700}
        AddHandler _monitor.Tick, AddressOf MonitorTick
        _monitor.Start()
    End Sub

    Private Shared Sub DetenerMonitor()
        If _monitor Is Nothing Then Return
        Try
            RemoveHandler _monitor.Tick, AddressOf MonitorTick
            _monitor.Stop()
            _monitor.Dispose()
        Catch
        End Try
        _monitor = Nothing
    End Sub

    Private Shared Sub MonitorTick(sender As Object, e As EventArgs)
        If EsEntornoPreproduccion() Then
            ActualizarFormulariosAbiertos()
        Else
            OcultarTodo()
        End If
    End Sub

    Private Shared Sub ActualizarFormulariosAbiertos()
        For Each frm As Form In Application.OpenForms
            If frm Is Nothing OrElse frm.IsDisposed Then Continue For
            AsegurarDecoracionFormulario(frm)
        Next
    End Sub

    Private Shared Sub AsegurarDecoracionFormulario(frm As Form)
        If frm Is Nothing OrElse frm.IsDisposed Then Return
        QuitarEtiquetaLegacySiExiste(frm)
        ' Without a handle there is nothing to colour yet. Removing before adding keeps a single
        ' subscription even though every tick revisits the form.
        If Not frm.IsHandleCreated Then
            RemoveHandler frm.HandleCreated, AddressOf FormHandleCreated
            AddHandler frm.HandleCreated, AddressOf FormHandleCreated
            Return
        End If

        AsegurarMarcadorTitulo(frm)
        AplicarColoresDwm(frm.Handle)
    End Sub

    Private Shared Sub FormHandleCreated(sender As Object, e As EventArgs)
        Dim frm = TryCast(sender, Form)
        If frm Is Nothing OrElse frm.IsDisposed Then Return
        ' Re-checked because the environment may have changed between subscribing and the handle
        ' being created.
        If Not EsEntornoPreproduccion() Then Return
        AsegurarMarcadorTitulo(frm)
        AplicarColoresDwm(frm.Handle)
    End Sub

    Private Shared Sub AsegurarMarcadorTitulo(frm As Form)
        If frm Is Nothing OrElse frm.IsDisposed Then Return

        Dim estiloBorde = frm.FormBorderStyle
        If estiloBorde = FormBorderStyle.None Then Return
        ' Borderless windows, and windows with no control box, empty title and no taskbar entry,
        ' are left without the marker.
        If Not frm.ControlBox AndAlso frm.Text.Length = 0 AndAlso Not frm.ShowInTaskbar Then
            Return
        End If

        Dim tituloActual As String = If(frm.Text, String.Empty)

        ' The suffix check keeps this idempotent: "Clientes " becomes "Clientes · PRE", and later
        ' ticks see the suffix and leave it.
        If Not tituloActual.EndsWith(MarcadorTitulo, StringComparison.Ordinal) Then
            frm.Text = tituloActual.TrimEnd() & MarcadorTitulo
        End If
    End Sub

    Private Shared Sub QuitarMarcadorTitulo(frm As Form)
        If frm Is Nothing OrElse frm.IsDisposed Then Return

        Dim tituloActual As String = If(frm.Text, String.Empty)
        If Not tituloActual.EndsWith(MarcadorTitulo, StringComparison.Ordinal) Then Return

        ' Removes exactly the marker length, so "Clientes · PRE" returns to "Clientes"; trailing
        ' spaces trimmed when the marker was added do not come back.
        frm.Text = tituloActual.Substring(0, tituloActual.Length - MarcadorTitulo.Length)
    End Sub

    Private Shared Sub AplicarColoresDwm(hwnd As IntPtr)
        If hwnd = IntPtr.Zero Then Return

        Dim yaDecorado As Boolean
        SyncLock _sync
            yaDecorado = _handlesDecorados.Contains(hwnd)
        End SyncLock

        ' The DWM return codes are not inspected, and the handle is recorded either way, so each
        ' window is attempted once.
        If yaDecorado Then Return

        Dim caption = ToColorRef(ColorCaption)
        Dim borde = ToColorRef(ColorBorde)
        Dim texto = ToColorRef(ColorTextoTitulo)

        Try
            DwmSetWindowAttribute(hwnd, DWMWA_CAPTION_COLOR, caption, 4)
            DwmSetWindowAttribute(hwnd, DWMWA_BORDER_COLOR, borde, 4)
            DwmSetWindowAttribute(hwnd, DWMWA_TEXT_COLOR, texto, 4)
        Catch
        End Try

        SyncLock _sync
            _handlesDecorados.Add(hwnd)
        End SyncLock
    End Sub

    Private Shared Sub RestaurarColoresDwm(hwnd As IntPtr)
        If hwnd = IntPtr.Zero Then Return

        ' Needed as a variable because the parameter is `ByRef`.
        Dim defaultValue As Integer = DWMWA_COLOR_DEFAULT
        Try
            DwmSetWindowAttribute(hwnd, DWMWA_CAPTION_COLOR, defaultValue, 4)
            DwmSetWindowAttribute(hwnd, DWMWA_BORDER_COLOR, defaultValue, 4)
            DwmSetWindowAttribute(hwnd, DWMWA_TEXT_COLOR, defaultValue, 4)
        Catch
        End Try

        SyncLock _sync
            ' Removing the handle lets `AplicarColoresDwm` colour this window again if
            ' preproduction is detected later.
            _handlesDecorados.Remove(hwnd)
        End SyncLock
    End Sub

    Private Shared Sub QuitarDecoracionFormulario(frm As Form)
        If frm Is Nothing OrElse frm.IsDisposed Then Return

        Try
            RemoveHandler frm.HandleCreated, AddressOf FormHandleCreated
        Catch
        End Try

        QuitarEtiquetaLegacySiExiste(frm)
        QuitarMarcadorTitulo(frm)

        ' Only windows that have a handle can have had DWM colours applied.
        If frm.IsHandleCreated Then
            RestaurarColoresDwm(frm.Handle)
        End If
    End Sub

    Private Shared Sub QuitarEtiquetaLegacySiExiste(frm As Form)
        If frm Is Nothing OrElse frm.IsDisposed Then Return

        ' Searches direct children only; just the first match is removed and disposed.
        Dim controles = frm.Controls.Find(NombreEtiquetaLegacy, False)
        If controles Is Nothing OrElse controles.Length = 0 Then Return

        Dim etiqueta = controles(0)
        Try
            frm.Controls.Remove(etiqueta)
            etiqueta.Dispose()
        Catch
        End Try
    End Sub

    Private Shared Function ToColorRef(c As Color) As Integer
        ' Packs the colour as 0x00BBGGRR: (255, 235, 156) gives 255 + 235·256 + 156·65536 =
        ' 10284031, that is 0x009CEBFF.
        Return CInt(c.R) Or (CInt(c.G) << 8) Or (CInt(c.B) << 16)
    End Function

End Class
