Imports System.Drawing.Drawing2D

''' <summary>
''' Overlay de espera: PNG pelícano + mini tarjeta blanca.
''' Cancelá con el botón.
''' </summary>
Public NotInheritable Class DodoWaitOverlay
    Inherits Form

    Private Const CicloMs As Single = 2600.0F  ' un strike completo

    Private ReadOnly _card As New Panel
    Private ReadOnly _pic As New PictureBox
    Private ReadOnly _lbl As New Label
    Private ReadOnly _btnCancelar As New Button
    Private ReadOnly _tmrAnim As New Timer
    Private _fase As Single
    Private _img As Image
    Private _spark As Integer

    ' Anclas en la imagen fuente (proporción del ancho/alto).
    Private Const BeakX As Single = 0.166F
    Private Const BeakY As Single = 0.252F
    Private Const SeamX As Single = 0.407F
    Private Const SeamY As Single = 0.659F
    Private Const NeckX As Single = 0.34F
    Private Const NeckY As Single = 0.27F
    ''' <summary>
    ''' The head crop is given as fractions of the image. Its width is (HeadSrcR − HeadSrcL) ×
    ''' image width, so it scales with the drawn size.
    ''' </summary>
    Private Const HeadSrcL As Single = 0.14F
    Private Const HeadSrcT As Single = 0.12F
    Private Const HeadSrcR As Single = 0.5F
    Private Const HeadSrcB As Single = 0.44F


    Public Sub New(Optional mensaje As String = "Procesando…")
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        TopMost = False
        BackColor = Color.FromArgb(18, 32, 56)
        ' The partial opacity of the dark background dims the owner form underneath.
        Opacity = 0.88
        DoubleBuffered = True
        Cursor = Cursors.Default
        UseWaitCursor = False

        _card.Size = New Size(440, 360)
        _card.BackColor = Color.White
        _card.Padding = New Padding(0)
        _card.Cursor = Cursors.Default

        Dim barraRoja As New Panel With {.BackColor = SolvirelUi.Rojo, .Height = 5, .Dock = DockStyle.Top}
        _card.Controls.Add(barraRoja)

        _img = SolvirelUi.DodoProgressImage()

        _pic.Size = New Size(300, 210)
        ' (440 − 300) \ 2 = 70 centers the picture box horizontally in the card.
        _pic.Location = New Point((_card.Width - _pic.Width) \ 2, 24)
        _pic.BackColor = Color.White
        _pic.Cursor = Cursors.Default
        AddHandler _pic.Paint, AddressOf OnPaintDodo
        _card.Controls.Add(_pic)

        ' A null, empty or whitespace message falls back to the default text.
        _lbl.Text = If(String.IsNullOrWhiteSpace(mensaje), "Procesando…", mensaje)
        _lbl.Font = SolvirelUi.FuenteUi(11.5F, True)
        _lbl.ForeColor = SolvirelUi.Azul
        _lbl.TextAlign = ContentAlignment.MiddleCenter
        _lbl.Size = New Size(_card.Width - 40, 32)
        _lbl.Location = New Point(20, 246)
        _card.Controls.Add(_lbl)

        _btnCancelar.Text = "Cancelar"
        _btnCancelar.Size = New Size(120, 34)
        _btnCancelar.Location = New Point((_card.Width - _btnCancelar.Width) \ 2, 292)
        SolvirelUi.EstiloBotonSecundario(_btnCancelar)
        AddHandler _btnCancelar.Click, AddressOf OnCancelarClick
        _card.Controls.Add(_btnCancelar)

        Controls.Add(_card)

        _tmrAnim.Interval = 40
        AddHandler _tmrAnim.Tick, Sub(sender, e) AvanzarAnimacion()
    End Sub

    Private _onCancelar As Action
    Private _canceladoLocal As Boolean

    ''' <summary>
    ''' Registra la acción que se dispara al tocar "Cancelar".
    ''' Se registra desde <see cref="UiWait"/>, que es quien conoce
    ''' la CancellationTokenSource del trabajo en curso.
    ''' </summary>
    Public Sub SetCancelarHandler(accion As Action)
        ' This replaces any earlier action, so only the last one registered runs.
        _onCancelar = accion
    End Sub

    Public ReadOnly Property FueCancelado As Boolean
        Get
            Return _canceladoLocal
        End Get
    End Property

    Private Sub OnCancelarClick(sender As Object, e As EventArgs)
        ' The handler runs at most once per overlay, even on repeated clicks. FueCancelado
        ' stays True afterwards.
        If _canceladoLocal Then Exit Sub
        _canceladoLocal = True
        _btnCancelar.Enabled = False
        Try
            ' Exceptions from the handler do not propagate out of the click event.
            _onCancelar?.Invoke()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Muestra el overlay sobre el formulario dueño, con la tarjeta
    ''' centrada, sin cambiar el tamaño del form principal.
    ''' </summary>
    Public Sub ShowOver(owner As Form)
        If owner Is Nothing OrElse owner.IsDisposed Then
            StartPosition = FormStartPosition.CenterScreen
            Size = Screen.PrimaryScreen.WorkingArea.Size
            Location = Screen.PrimaryScreen.WorkingArea.Location
        Else
            ' Respeta el monitor actual del dueño y evita que el overlay
            ' quede clavado al monitor primario en configuraciones multi-pantalla.
            Dim limites = owner.Bounds
            ' A maximized form's Bounds extend past its screen. Using the working area of the
            ' owner's own monitor keeps the overlay there.
            If owner.WindowState = FormWindowState.Maximized Then
                limites = Screen.FromControl(owner).WorkingArea
            End If
            Bounds = limites
        End If

        ' El mismo bounds que el dueño: cubre el formulario entero
        ' y la tarjeta queda centrada sobre su área visible.
        _card.Location = New Point((ClientSize.Width - _card.Width) \ 2,
                                   (ClientSize.Height - _card.Height) \ 2)
        Cursor = Cursors.Default
        UseWaitCursor = False
        ' Show(owner) makes the overlay an owned window. It stays above the owner and follows
        ' it when minimized.
        If owner IsNot Nothing AndAlso Not owner.IsDisposed Then
            Show(owner)
        Else
            Show()
        End If
        ' TopMost stays False so the overlay covers only this application, not other windows.
        TopMost = False
        BringToFront()
        Activate()
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        Cursor = Cursors.Default
        UseWaitCursor = False
        ' The animation runs only while the overlay is visible. It starts here and stops in
        ' OnFormClosed.
        _tmrAnim.Start()
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        _tmrAnim.Stop()
        MyBase.OnFormClosed(e)
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ' OnResize can run while the base Form is being constructed, before the field
        ' initializers have created _card.
        If _card IsNot Nothing Then
            ' Math.Max(0, …) keeps the 440×360 card's top-left corner visible when the window
            ' is smaller than the card.
            _card.Location = New Point(Math.Max(0, (ClientSize.Width - _card.Width) \ 2),
                                       Math.Max(0, (ClientSize.Height - _card.Height) \ 2))
        End If
    End Sub

    Private Sub AvanzarAnimacion()
        ' Each 40 ms tick advances the phase by 40 / 2600 ≈ 0.0154, so one cycle takes about
        ' 65 ticks. If Interval changes, the cycle still lasts about CicloMs.
        _fase += _tmrAnim.Interval / CicloMs
        ' Subtracting 1 instead of resetting to 0 keeps the overshoot, so the cycle length
        ' does not drift.
        If _fase >= 1.0F Then _fase -= 1.0F
        _spark = (_spark + 1) Mod 6
        _pic.Invalidate()
    End Sub

    '==================================================================
    ' Separación del electrodo: 0 = juntos, 1 = abierto al máximo.
    '==================================================================

    Private Function SeparacionElectrodo() As Single
        ' (1 − cos 2πf) / 2 maps phase 0 → 0, 0.5 → 1 and back to 0 at 1. The change is smooth
        ' at both ends of the cycle.
        Return CSng((1.0 - Math.Cos(_fase * 2.0 * Math.PI)) * 0.5)
    End Function


    ' --- Dibuja el PNG `_img` y encima la fase MIG:
    '     el alambre-electrodo con su gota en la punta,
    '     con chispas cuando el electrodo está casi cerrado.
    Private Sub OnPaintDodo(sender As Object, e As PaintEventArgs)
        ' With no image, nothing is drawn, not even the white background.
        If _img Is Nothing Then Exit Sub

        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.InterpolationMode = InterpolationMode.HighQualityBicubic
        g.PixelOffsetMode = PixelOffsetMode.HighQuality
        g.CompositingMode = CompositingMode.SourceOver
        g.Clear(Color.White)

        Dim sepElect = SeparacionElectrodo()
        ' sep < 0.18 means cos(2πf) > 0.64. That only happens near the start and end of each
        ' cycle, when the electrode is almost closed.
        Dim enSpark = sepElect < 0.18F

        ' Tamaño del dodo para que entre sin estirarse
        Dim dodoW = Math.Min(_pic.Width - 24, _img.Width)
        ' VB "/" divides as Double, so the aspect ratio is kept. Math.Max(1, …) avoids
        ' division by zero for an image with zero width. For example, a 600×400 image in the
        ' 300×210 box gives dodoW = 276 and dodoH = 184.
        Dim dodoH = CInt(dodoW * (_img.Height / Math.Max(1, _img.Width)))
        ' If the width-fitted height does not fit, height is capped at box height − 16 and
        ' width is recomputed from it. This keeps the image unstretched.
        If dodoH > _pic.Height - 16 Then
            dodoH = _pic.Height - 16
            dodoW = CInt(dodoH * (_img.Width / Math.Max(1, _img.Height)))
        End If
        Dim dodoX = (_pic.Width - dodoW) \ 2
        Dim dodoY = (_pic.Height - dodoH) \ 2
        Dim dodoRect = New Rectangle(dodoX, dodoY, dodoW, dodoH)
        g.DrawImage(_img, dodoRect)

        '-------------------------------------------------------------
        '  CABEZA
        '  Recorta la zona de la cabeza (pico, cuello y codo) de la imagen
        '  fuente, la rota alrededor del cuello según la separación del
        '  electrodo y la redibuja encima.
        '-------------------------------------------------------------
        Dim ang = -sepElect * 9.0F          ' grados del giro; negativo = levantada
        ' The angle runs from 0 to −9° (sep × 9). Below 0.25°, about sep < 0.028, the head is
        ' drawn only by the static image.
        If Math.Abs(ang) > 0.25F Then
            ' Eje de rotación: el cuello
            Dim axX = dodoX + NeckX * dodoW
            Dim axY = dodoY + NeckY * dodoH

            ' Zona de la cabeza (con pico y cuello y codo) del PNG original
            Dim srcRect = New RectangleF(HeadSrcL * _img.Width, HeadSrcT * _img.Height,
                                         (HeadSrcR - HeadSrcL) * _img.Width,
                                         (HeadSrcB - HeadSrcT) * _img.Height)
            ' Lo mismo pero en coordenadas de pantalla
            Dim headScreen = New RectangleF(dodoX + HeadSrcL * dodoW, dodoY + HeadSrcT * dodoH,
                                            (HeadSrcR - HeadSrcL) * dodoW, (HeadSrcB - HeadSrcT) * dodoH)

            ' Parche blanco suave detrás de la cabeza: tapa la cabeza
            ' del dibujo fijo antes de redibujarla rotada.
            Dim parche = New RectangleF(headScreen.X - 2, headScreen.Y - 2,
                                        headScreen.Width + 4, headScreen.Height + 4)
            ' The white patch hides the static head. Without it, the unrotated head would show
            ' behind the rotated copy.
            Using br As New SolidBrush(Color.White)
                g.FillEllipse(br, parche)
            End Using

            ' Rota la zona de la cabeza alrededor del cuello
            Dim st = g.Save()
            Try
                ' Translating to the neck, rotating, and translating back makes the rotation
                ' pivot on the neck instead of the box origin.
                g.TranslateTransform(axX, axY)
                g.RotateTransform(ang)
                g.TranslateTransform(-axX, -axY)
                ' srcRect is in source-image pixels and headScreen in box coordinates. The
                ' crop is scaled the same way as the full image.
                g.DrawImage(_img, headScreen, srcRect, GraphicsUnit.Pixel)
            Finally
                g.Restore(st)
            End Try
        End If

        ' =============================================================
        '  ALAMBRE (MIG): la punta se acerca a la raíz a medida que el
        '  electrodo se abre; con el electrodo casi cerrado saltan
        '  chispas en la punta.
        ' =============================================================
        ' Donde está la raíz del electrodo
        Dim rootX = dodoX + BeakX * dodoW
        Dim rootY = dodoY + BeakY * dodoH

        ' La punta del alambre, prolongación del pico (alineado)
        Dim costuraX = dodoX + SeamX * dodoW
        Dim costuraY = dodoY + SeamY * dodoH
        ' At sep = 0 the tip sits on the seam point. At sep = 1 it has moved 55% of the way
        ' toward the root.
        Dim tipX = costuraX + (rootX - costuraX) * sepElect * 0.55F
        Dim tipY = costuraY + (rootY - costuraY) * sepElect * 0.55F

        ' Al abrirse, el alambre gira levemente sobre su centro
        If sepElect > 0.05F Then
            Dim midX = (rootX + tipX) * 0.5F
            Dim midY = (rootY + tipY) * 0.5F
            ' Up to 6° at sep = 1, converted to radians for Math.Cos and Math.Sin.
            Dim sway = sepElect * 6.0F * CSng(Math.PI / 180)
            Dim cw = CSng(Math.Cos(sway)), sw As Single = CSng(Math.Sin(sway))
            Dim tx = tipX - midX, ty = tipY - midY
            ' This is a 2D rotation of the tip around the wire midpoint. Both the wire length
            ' and the midpoint stay the same.
            tipX = midX + tx * cw - ty * sw
            tipY = midY + tx * sw + ty * cw
        End If

        ' Alambre gris
        Using sheen As New Pen(Color.FromArgb(255, 55, 55, 60), 3.2F)
            sheen.StartCap = LineCap.Round
            sheen.EndCap = LineCap.Round
            g.DrawLine(sheen, rootX, rootY, tipX, tipY)
        End Using
        ' This is drawn after the dark 3.2 px stroke so the thin, lighter line appears as a
        ' highlight on top of it.
        Using sheen As New Pen(Color.FromArgb(180, 140, 145, 155), 1.2F)
            g.DrawLine(sheen, rootX, rootY, tipX, tipY)
        End Using

        ' Gota líquida en la punta
        Using gotici As New SolidBrush(Color.FromArgb(240, 255, 140, 40))
            g.FillEllipse(gotici, tipX - 3.5F, tipY - 3.5F, 7.0F, 7.0F)
        End Using

        Using borde As New Pen(Color.FromArgb(200, 180, 80, 20), 1.0F)
            g.DrawEllipse(borde, tipX - 3.5F, tipY - 3.5F, 7.0F, 7.0F)
        End Using

        ' Contacto eléctrico saltando
        If enSpark Then
            Using chispa As New Pen(Color.FromArgb(220, 255, 180, 40), 2.0F)
                For k = 0 To 3
                    ' The angle follows the phase, and _spark (0–5) shifts it by 18° per tick.
                    ' The four rays are 35° apart.
                    Dim cAng As Double = (_fase * 360.0 + k * 35 + _spark * 18) * Math.PI / 180
                    ' The length ranges from 10 (k = 0, _spark = 0) to 30 (k = 3, _spark = 5).
                    Dim cLen As Double = 10 + (_spark + k) * 2.5
                    g.DrawLine(chispa, tipX, tipY,
                               tipX + CSng(Math.Cos(cAng) * cLen),
                               tipY + CSng(Math.Sin(cAng) * cLen) - 3)
                Next
            End Using

            Using punta As New SolidBrush(Color.FromArgb(200, 255, 90, 20))
                g.FillEllipse(punta, tipX - 4, tipY - 4, 8.0F, 8.0F)
            End Using

            Using glow As New SolidBrush(Color.FromArgb(80, 255, 220, 80))
                g.FillEllipse(glow, tipX - 12, tipY - 8, 24.0F, 16.0F)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Ejecuta una tarea async sin bloquear la UI, mostrando el overlay
    ''' con un botón Cancelar si no termina dentro del umbral.
    ''' </summary>
    Public Shared Async Function RunAsync(owner As Form,
                                          mensaje As String,
                                          trabajo As Func(Of Task),
                                          Optional umbralMs As Integer = 2000) As Task
        ' The overlay appears only if the work is still running after umbralMs, which defaults
        ' to 2000 ms.
        Await UiWait.RunAsync(owner, mensaje, trabajo, umbralMs)
    End Function

    ''' <summary>
    ''' Versión Func(Of Task) con acceso a un CancellationToken que se
    ''' cancela al apretar Cancelar. La tarea compartida (trabajo) es
    ''' responsable de observar el token y abortar el último tramo.
    ''' </summary>
    Public Shared Async Function RunAsync(owner As Form,
                                          mensaje As String,
                                          trabajo As Func(Of Threading.CancellationToken, Task),
                                          Optional umbralMs As Integer = 2000) As Task
        Await UiWait.RunAsync(owner, mensaje, trabajo, umbralMs)
    End Function

    ''' <summary>
    ''' Ejecuta una tarea async que devuelve un valor con overlay.
    ''' </summary>
    Public Shared Async Function RunFuncAsync(Of T)(owner As Form,
                                                    mensaje As String,
                                                    trabajo As Func(Of T),
                                                    Optional umbralMs As Integer = 2000) As Task(Of T)
        Return Await UiWait.RunFuncAsync(Of T)(owner, mensaje, trabajo, umbralMs)
    End Function

    ''' <summary>
    ''' Versión Func(Of T) con CancellationToken — ver comentario
    ''' en la sobrecarga no-generica.
    ''' </summary>
    Public Shared Async Function RunFuncAsync(Of T)(owner As Form,
                                                    mensaje As String,
                                                    trabajo As Func(Of Threading.CancellationToken, T),
                                                    Optional umbralMs As Integer = 2000) As Task(Of T)
        Return Await UiWait.RunFuncAsync(Of T)(owner, mensaje, trabajo, umbralMs)
    End Function
End Class
