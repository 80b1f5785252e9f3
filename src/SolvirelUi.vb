' Supplies the shared look of the WinForms screens: a fixed color palette, font factories, and
' Estilo* routines that restyle buttons, grids, group boxes, text boxes, combos and lists in
' place. It also builds two cached images. The first is a dodo picture whose light border
' background is flood-filled to transparent. The second is an application icon made by cropping
' that picture to its opaque area and centering it on a 256-pixel canvas. DodoProgressImage feeds
' CrearBitmapIconoApp, which feeds IconoAplicacion. Each cache sits behind its own lock, so the
' first caller pays the loading cost and later callers get the same object.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Public Module SolvirelUi

    ''' <summary>
    ''' Background-stripped image returned to every caller of DodoProgressImage and guarded by
    ''' _dodoProgressLock. Once set it is never replaced, so callers share one object and disposing
    ''' it would hand later callers a disposed image.
    ''' </summary>
    Private _dodoProgressCache As Image
    ''' <summary>
    ''' Guarded by _appIconLock; it stays Nothing when both creation paths fail, so the next call
    ''' tries again.
    ''' </summary>
    Private _appIconCache As Icon

    ''' <summary>
    ''' Releases the native icon handle that Bitmap.GetHicon creates; that handle is not freed by
    ''' the managed Bitmap or Icon.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Function DestroyIcon(ByVal hIcon As IntPtr) As Boolean
    End Function

    Public ReadOnly Azul As Color = Color.FromArgb(11, 35, 84)
    Public ReadOnly Rojo As Color = Color.FromArgb(227, 6, 19)
    Public ReadOnly AzulOscuroPanel As Color = Color.FromArgb(8, 24, 58)

    Public ReadOnly FondoClaro As Color = Color.FromArgb(245, 247, 250)
    Public ReadOnly FondoRail As Color = Color.White
    Public ReadOnly FondoHoverClaro As Color = Color.FromArgb(230, 236, 244)
    Public ReadOnly TextoClaro As Color = Color.FromArgb(245, 246, 248)
    Public ReadOnly TextoMuted As Color = Color.FromArgb(100, 112, 130)
    Public ReadOnly BordeSuave As Color = Color.FromArgb(210, 218, 230)

    ''' <summary>
    ''' Returns a new Font on every call, so the caller owns it; the semibold weight comes from the
    ''' family name, hence FontStyle.Regular.
    ''' </summary>
    Public Function FuenteTitulo(Optional emSize As Single = 18) As Font
        Return New Font("Segoe UI Semibold", emSize, FontStyle.Regular, GraphicsUnit.Point)
    End Function

    Public Function FuenteUi(Optional emSize As Single = 10, Optional bold As Boolean = False) As Font
        Return New Font("Segoe UI", emSize, If(bold, FontStyle.Bold, FontStyle.Regular), GraphicsUnit.Point)
    End Function

    ''' <summary>
    ''' Icono de la aplicación: dodo solvirel_progress recortado sobre fondo transparente (para barras de título y taskbar).
    ''' </summary>
    Public Function IconoAplicacion() As Icon
        ' The whole build-or-fallback sequence runs under the lock, so concurrent first calls
        ' cannot both build and store an icon.
        SyncLock _appIconLock
            If _appIconCache IsNot Nothing Then Return _appIconCache
            Try
                Using bmp As Bitmap = CrearBitmapIconoApp(256)
                    If bmp IsNot Nothing Then
                        ' Icon.FromHandle wraps this handle without owning it, so a clone is
                        ' cached and the handle itself is destroyed in the Finally below.
                        Dim hIcon As IntPtr = bmp.GetHicon()
                        Try
                            Using ic As Icon = Icon.FromHandle(hIcon)
                                _appIconCache = CType(ic.Clone(), Icon)
                            End Using
                        Finally
                            Try
                                DestroyIcon(hIcon)
                            Catch
                            End Try
                        End Try
                        If _appIconCache IsNot Nothing Then Return _appIconCache
                    End If
                End Using
            Catch
            End Try
            ' Reached when the dodo could not be rendered or cloned; the icon associated with the
            ' executable is the fallback, and a failure here leaves the result Nothing.
            Try
                _appIconCache = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
            Catch
            End Try
            Return _appIconCache
        End SyncLock
    End Function

    Private ReadOnly _appIconLock As New Object()
    Private ReadOnly _dodoProgressLock As New Object()

    Private Function CrearBitmapIconoApp(ByVal lado As Integer) As Bitmap
        ' Sides below 16 pixels are raised to 16 so the margin and scaling below keep a usable
        ' drawing area.
        If lado < 16 Then lado = 16

        ' Prefers the cached, background-stripped dodo; the disk PNG is read only when no dodo
        ' image loads at all.
        Dim src As Image = DodoProgressImage()
        If src Is Nothing Then
            src = CargarPngIconoDesdeDisco()
        End If
        If src Is Nothing Then Return Nothing

        Dim bmp As New Bitmap(lado, lado, PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.Transparent)
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.SmoothingMode = SmoothingMode.HighQuality
            g.PixelOffsetMode = PixelOffsetMode.HighQuality

            ' Cropping to the opaque area lets the figure fill the icon instead of its transparent
            ' padding; a box under 2 pixels on either side falls back to the whole image.
            Dim bounds As Rectangle = BoundsOpacos(src)
            If bounds.Width < 2 OrElse bounds.Height < 2 Then
                bounds = New Rectangle(0, 0, src.Width, src.Height)
            End If

            ' The margin is 6% of the side, at least 1 pixel. For lado 256, margen is 15 and
            ' destino is 226x226 at (15, 15). A 400x200 crop gives escala = min(0.565, 1.13) =
            ' 0.565, so it is drawn at 226x113, at x 15 and y 15 + (226 - 113) \ 2 = 71.
            Dim margen As Integer = Math.Max(1, CInt(lado * 0.06))
            Dim destino As New Rectangle(margen, margen, lado - margen * 2, lado - margen * 2)
            Dim escala As Single = Math.Min(CSng(destino.Width) / bounds.Width, CSng(destino.Height) / bounds.Height)
            Dim w As Integer = CInt(bounds.Width * escala)
            Dim h As Integer = CInt(bounds.Height * escala)
            Dim x As Integer = destino.X + (destino.Width - w) \ 2
            Dim y As Integer = destino.Y + (destino.Height - h) \ 2
            g.DrawImage(src, New Rectangle(x, y, w, h), bounds, GraphicsUnit.Pixel)
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' Lee el PNG del dodo directamente del disco o del proyecto en desarrollo (no depende de Bitmap de Resources).
    ''' </summary>
    Private Function CargarPngIconoDesdeDisco() As Image
        ' Tried in order: a Resources folder beside the executable, the same folder two levels
        ' above it, and one under the application base directory.
        Dim candidatos() As String = {
            Path.Combine(Application.StartupPath, "Resources", "dodo_solvirel_progress.png"),
            Path.Combine(Application.StartupPath, "..", "..", "Resources", "dodo_solvirel_progress.png"),
            Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources", "dodo_solvirel_progress.png")
        }
        For Each p As String In candidatos
            ' An error on one candidate is swallowed and the next path is tried; Nothing is
            ' returned when none can be read.
            Try
                Dim full As String = Path.GetFullPath(p)
                If File.Exists(full) Then
                    Using fs As FileStream = File.OpenRead(full)
                        ' Copying into a new Bitmap detaches the result from the stream, which
                        ' GDI+ otherwise needs open for the bitmap's lifetime, so the file can be
                        ' closed here.
                        Using tmp As New Bitmap(fs)
                            Return New Bitmap(tmp)
                        End Using
                    End Using
                End If
            Catch
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the smallest rectangle holding every pixel with alpha above 16, so faint anti-aliased
    ''' fringes do not widen it.
    ''' </summary>
    Private Function BoundsOpacos(ByVal src As Image) As Rectangle
        If src Is Nothing Then Return Rectangle.Empty
        ' Redrawing into a 32bppArgb copy gives a fixed byte order (blue, green, red, alpha)
        ' whatever the source format, so alpha is byte 3 of each pixel.
        Using b As New Bitmap(src.Width, src.Height, PixelFormat.Format32bppArgb)
            Using g As Graphics = Graphics.FromImage(b)
                g.DrawImage(src, 0, 0, src.Width, src.Height)
            End Using
            Dim w As Integer = b.Width
            Dim h As Integer = b.Height
            Dim minX As Integer = w
            Dim minY As Integer = h
            Dim maxX As Integer = -1
            Dim maxY As Integer = -1
            Dim bd As BitmapData = b.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            Try
                Dim stride As Integer = bd.Stride
                ' This is the array's upper bound, so the buffer holds exactly one stride per row,
                ' padding included.
                Dim dataLen As Integer = Math.Abs(stride) * h - 1
                Dim data(dataLen) As Byte
                Marshal.Copy(bd.Scan0, data, 0, data.Length)
                For y As Integer = 0 To h - 1
                    Dim row As Integer = y * stride
                    For x As Integer = 0 To w - 1
                        Dim alpha As Byte = data(row + x * 4 + 3)
                        If alpha > 16 Then
                            If x < minX Then minX = x
                            If y < minY Then minY = y
                            If x > maxX Then maxX = x
                            If y > maxY Then maxY = y
                        End If
                    Next
                Next
            Finally
                b.UnlockBits(bd)
            End Try
            ' When no pixel passed the threshold, the whole image is returned. Otherwise right and
            ' bottom are exclusive: opaque pixels spanning x 10 to 49 and y 5 to 24 give
            ' Rectangle(10, 5, 40, 20).
            If maxX < minX Then Return New Rectangle(0, 0, w, h)
            Return Rectangle.FromLTRB(minX, minY, maxX + 1, maxY + 1)
        End Using
    End Function

    ''' <summary>
    ''' Logo Solvirel (1) para fondos oscuros, si está disponible; si no, logo Solvirel genérico.
    ''' </summary>
    Public Function LogoSolvirel() As Image
        ' Falls back only when reading a resource throws; a resource that yields Nothing is
        ' returned as is.
        Try
            Return My.Resources.logo_solvirel1
        Catch
            Try
                Return My.Resources.logo_solvirel
            Catch
                Return Nothing
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Imagen del dodo de progreso (splash) con fondo transparente.
    ''' </summary>
    Public Function DodoProgressImage() As Image
        ' Loading and stripping run only while nothing is cached; when no source loads, nothing is
        ' stored and the next call tries again.
        SyncLock _dodoProgressLock
            If _dodoProgressCache IsNot Nothing Then Return _dodoProgressCache

            Dim raw As Image = CargarDodoProgressRaw()
            If raw Is Nothing Then Return Nothing

            ' QuitarFondoClaro returns a new bitmap, so the source is disposed once the
            ' transparent copy exists; the reference check keeps the cached image alive if the two
            ' were ever the same object.
            _dodoProgressCache = QuitarFondoClaro(raw)
            If Not ReferenceEquals(raw, _dodoProgressCache) Then
                Try
                    raw.Dispose()
                Catch
                End Try
            End If
            Return _dodoProgressCache
        End SyncLock
    End Function

    ''' <summary>
    ''' Source order: embedded resource, then disk paths, then the Solvirel logo. The cached "dodo"
    ''' can therefore be the logo with its light background removed.
    ''' </summary>
    Private Function CargarDodoProgressRaw() As Image
        Try
            Return My.Resources.dodo_solvirel_progress
        Catch
        End Try

        Dim rutas() As String = {
            Path.Combine(Application.StartupPath, "Resources", "dodo_solvirel_progress.png"),
            Path.Combine(Application.StartupPath, "..", "..", "Resources", "dodo_solvirel_progress.png"),
            Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dodo_solvirel_progress.png")
        }
        For Each ruta As String In rutas
            Try
                Dim full As String = Path.GetFullPath(ruta)
                If File.Exists(full) Then
                    ' Image.FromFile keeps the file locked until the image is disposed, which
                    ' DodoProgressImage does after copying it.
                    Return Image.FromFile(full)
                End If
            Catch
            End Try
        Next
        Return LogoSolvirel()
    End Function

    ''' <summary>
    ''' Makes the light background transparent by flood fill from the borders. Only light pixels
    ''' connected to a seed lose their alpha, so light areas enclosed by darker outlines keep their
    ''' color. Only alpha bytes change; RGB values stay as they were.
    ''' </summary>
    Private Function QuitarFondoClaro(ByVal src As Image) As Image
        If src Is Nothing Then Return Nothing

        Dim w As Integer = src.Width
        Dim h As Integer = src.Height
        Dim bmp As New Bitmap(w, h, PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.Transparent)
            g.DrawImage(src, 0, 0, w, h)
        End Using

        Dim bd As BitmapData = bmp.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb)
        Try
            Dim stride As Integer = bd.Stride
            Dim dataLen As Integer = Math.Abs(stride) * h
            Dim data(dataLen - 1) As Byte
            Marshal.Copy(bd.Scan0, data, 0, data.Length)
            ' Visited flags use the packed index y * w + x, while pixel bytes use the stride. The
            ' queue stores the packed index, decoded below with Mod and \: with w 100, index 205
            ' gives x 5 and y 2.
            Dim visitado(w * h - 1) As Boolean
            Dim cola As New Queue(Of Integer)

            Dim encolarSiClaro = Sub(x As Integer, y As Integer)
                                    If x < 0 OrElse y < 0 OrElse x >= w OrElse y >= h Then Return
                                    Dim idx As Integer = y * w + x
                                    If visitado(idx) Then Return
                                    Dim p As Integer = y * stride + x * 4
                                    Dim b As Byte = data(p)
                                    Dim gb As Byte = data(p + 1)
                                    Dim r As Byte = data(p + 2)
                                    Dim a As Byte = data(p + 3)
                                    ' Already transparent pixels are marked but not queued, so the
                                    ' fill stops at them instead of spreading through them.
                                    If a < 8 Then
                                        visitado(idx) = True
                                        Return
                                    End If
                                    ' A pixel counts as background only if every channel is at
                                    ' least 232 and the channels differ by at most 18. So (240,
                                    ' 238, 235) is cleared, (250, 250, 220) fails on blue, and
                                    ' (255, 240, 236) has a spread of 19 and is kept.
                                    If r < 232 OrElse gb < 232 OrElse b < 232 Then Return
                                    Dim mx As Byte = Math.Max(r, Math.Max(gb, b))
                                    Dim mn As Byte = Math.Min(r, Math.Min(gb, b))
                                    If CInt(mx) - CInt(mn) > 18 Then Return
                                    visitado(idx) = True
                                    data(p + 3) = 0
                                    cola.Enqueue(idx)
                                End Sub

            ' Seeds are the four corners and the midpoints of the top, left and right edges; a
            ' seed that is not light starts no fill.
            encolarSiClaro(0, 0)
            encolarSiClaro(w - 1, 0)
            encolarSiClaro(0, h - 1)
            encolarSiClaro(w - 1, h - 1)
            encolarSiClaro(w \ 2, 0)
            encolarSiClaro(0, h \ 2)
            encolarSiClaro(w - 1, h \ 2)

            While cola.Count > 0
                Dim actual As Integer = cola.Dequeue()
                Dim x As Integer = actual Mod w
                Dim y As Integer = actual \ w
                encolarSiClaro(x + 1, y)
                encolarSiClaro(x - 1, y)
                encolarSiClaro(x, y + 1)
                encolarSiClaro(x, y - 1)
            End While
            ' Edits were made in the managed copy, so they must be written back before UnlockBits
            ' or the bitmap keeps its background.
            Marshal.Copy(data, 0, bd.Scan0, data.Length)
        Finally
            bmp.UnlockBits(bd)
        End Try
        Return bmp
    End Function

    ''' <summary>
    ''' Height is only ever raised to altoMinimo, never lowered; UseVisualStyleBackColor is turned
    ''' off so BackColor takes effect.
    ''' </summary>
    Public Sub EstiloBotonPrimario(bt As Button, Optional altoMinimo As Integer = 40)
        If bt Is Nothing Then Return
        bt.FlatStyle = FlatStyle.Flat
        bt.FlatAppearance.BorderSize = 0
        bt.BackColor = Rojo
        bt.ForeColor = Color.White
        bt.Font = FuenteUi(11, True)
        bt.Cursor = Cursors.Hand
        bt.Height = Math.Max(bt.Height, altoMinimo)
        bt.UseVisualStyleBackColor = False
    End Sub

    ''' <summary>Botón rojo compacto.</summary>
    Public Sub EstiloBotonPrimarioCompacto(bt As Button)
        If bt Is Nothing Then Return
        ' Reuses the primary style, then overrides the font and sets the height to exactly 28,
        ' which can shrink a taller button.
        EstiloBotonPrimario(bt, 28)
        bt.Font = FuenteUi(9.5, True)
        bt.Height = 28
        bt.Padding = New Padding(8, 0, 8, 0)
    End Sub

    Public Sub EstiloBotonSecundario(bt As Button)
        If bt Is Nothing Then Return
        bt.FlatStyle = FlatStyle.Flat
        bt.FlatAppearance.BorderColor = Azul
        bt.FlatAppearance.BorderSize = 1
        bt.BackColor = Color.White
        bt.ForeColor = Azul
        bt.Font = FuenteUi(9.5, True)
        bt.Cursor = Cursors.Hand
        bt.UseVisualStyleBackColor = False
        bt.FlatAppearance.MouseOverBackColor = FondoHoverClaro
    End Sub

    Public Sub EstiloBotonSecundarioCompacto(bt As Button)
        If bt Is Nothing Then Return
        EstiloBotonSecundario(bt)
        bt.Font = FuenteUi(9, True)
        bt.Height = 28
        bt.Padding = New Padding(6, 0, 6, 0)
    End Sub

    Public Sub EstiloGrid(dgv As DataGridView)
        If dgv Is Nothing Then Return
        dgv.BackgroundColor = Color.White
        dgv.BorderStyle = BorderStyle.FixedSingle
        dgv.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        dgv.GridColor = BordeSuave
        ' Header visual styles must be off, or the themed renderer ignores the header colors set
        ' below.
        dgv.EnableHeadersVisualStyles = False
        dgv.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None
        dgv.ColumnHeadersDefaultCellStyle.BackColor = Azul
        dgv.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        dgv.ColumnHeadersDefaultCellStyle.Font = FuenteUi(9, True)
        ' Header selection colors equal the normal ones so a header keeps its look when its column
        ' is selected.
        dgv.ColumnHeadersDefaultCellStyle.SelectionBackColor = Azul
        dgv.ColumnHeadersDefaultCellStyle.SelectionForeColor = Color.White
        dgv.ColumnHeadersHeight = 28
        dgv.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        dgv.DefaultCellStyle.Font = FuenteUi(9, False)
        dgv.DefaultCellStyle.ForeColor = Azul
        dgv.DefaultCellStyle.BackColor = Color.White
        ' Plain and alternating rows share one selection color, so the alternating banding does
        ' not show through a selection.
        dgv.DefaultCellStyle.SelectionBackColor = Color.FromArgb(210, 225, 245)
        dgv.DefaultCellStyle.SelectionForeColor = Azul
        dgv.AlternatingRowsDefaultCellStyle.BackColor = FondoClaro
        dgv.AlternatingRowsDefaultCellStyle.ForeColor = Azul
        dgv.AlternatingRowsDefaultCellStyle.SelectionBackColor = Color.FromArgb(210, 225, 245)
        dgv.AlternatingRowsDefaultCellStyle.SelectionForeColor = Azul
        dgv.RowHeadersVisible = False
        dgv.RowTemplate.Height = 24
        dgv.AllowUserToResizeRows = False
    End Sub

    Public Sub EstiloGroupBox(gb As GroupBox)
        If gb Is Nothing Then Return
        gb.Font = FuenteUi(9, True)
        gb.ForeColor = Azul
        gb.BackColor = FondoClaro
        gb.FlatStyle = FlatStyle.Flat
    End Sub

    Public Sub EstiloCampo(tb As TextBox)
        If tb Is Nothing Then Return
        tb.Font = FuenteUi(9.5, False)
        tb.ForeColor = Azul
        tb.BackColor = Color.White
        tb.BorderStyle = BorderStyle.FixedSingle
    End Sub

    Public Sub EstiloCombo(cbo As ComboBox)
        If cbo Is Nothing Then Return
        cbo.Font = FuenteUi(9.5, False)
        cbo.ForeColor = Azul
        cbo.BackColor = Color.White
        cbo.FlatStyle = FlatStyle.Flat
    End Sub

    Public Sub EstiloLista(lbx As ListBox)
        If lbx Is Nothing Then Return
        lbx.Font = FuenteUi(9.5, False)
        lbx.ForeColor = Azul
        lbx.BackColor = Color.White
        lbx.BorderStyle = BorderStyle.FixedSingle
        ' IntegralHeight is off so the list keeps the exact height it is given instead of snapping
        ' to whole items.
        lbx.IntegralHeight = False
    End Sub

End Module
