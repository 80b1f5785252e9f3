' While the connection environment is "Preproduccion", every open form with a border is given a
' Pre-production look: a pink background showing as a frame through extra padding, a " · PRE"
' title suffix, and DWM caption, border and text colors. Install hooks Application.Idle, and each
' scan (at most every 500 ms) decorates forms, saving their original background and padding in
' _estados. When the environment changes or the application exits, Restaurar puts the saved values
' and the default DWM colors back and clears all state. Nothing happens until Install has been
' called.
Imports System.Runtime.InteropServices

Public Module EntornoPreMarcaVisual

    Public ReadOnly FondoPre As Color = Color.FromArgb(235, 130, 130)

    ' Marca visual del modo Preproducción: marco, título y colores del área no cliente.
    Private Const AnchoMarco As Integer = 6
    Private Const MarcadorTitulo As String = " · PRE"

    Private ReadOnly ColorCaption As Color = Color.FromArgb(227, 6, 19)
    Private ReadOnly ColorBorde As Color = Color.FromArgb(150, 10, 16)
    Private ReadOnly ColorTextoTitulo As Color = Color.White

    Private Const DWMWA_BORDER_COLOR As Integer = 34
    Private Const DWMWA_CAPTION_COLOR As Integer = 35
    Private Const DWMWA_TEXT_COLOR As Integer = 36
    Private Const DWMWA_COLOR_DEFAULT As Integer = &HFFFFFFFF

    Private _instalado As Boolean
    ''' <summary>
    ''' Original look of each decorated form, kept until the form is disposed or Restaurar runs.
    ''' </summary>
    Private ReadOnly _estados As New Dictionary(Of Form, EstadoFormulario)
    ''' <summary>
    ''' Window handles whose DWM colors have already been set, so each handle is colored only once.
    ''' </summary>
    Private ReadOnly _handlesDecorados As New HashSet(Of IntPtr)()
    Private _ultimoScanTick As Integer

    Public Sub Install()
        If _instalado Then Return
        _instalado = True
        AddHandler Application.Idle, AddressOf OnApplicationIdle
        AddHandler Application.ApplicationExit, AddressOf OnApplicationExit
    End Sub

    Public Function EsEntornoPre() As Boolean
        Return String.Equals(Conexion.entorno, "Preproduccion", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Sub OnApplicationIdle(sender As Object, e As EventArgs)
        Dim now As Integer = Environment.TickCount
        ' Subtracting as Long avoids overflow, and Math.Abs keeps scanning after TickCount wraps.
        ' A wrap produces a large gap, which triggers a scan.
        If Math.Abs(CLng(now) - _ultimoScanTick) < 500 Then Return
        _ultimoScanTick = now
        Try
            If EsEntornoPre() Then
                For Each frm As Form In Application.OpenForms
                    AplicarEnFormulario(frm)
                Next
            ElseIf _estados.Count > 0 Then
                ' The environment is no longer Pre but some forms are still decorated, so they are
                ' undone once. Afterwards _estados is empty and this branch stays idle.
                Restaurar()
            End If
        Catch
        End Try
    End Sub

    Private Sub OnApplicationExit(sender As Object, e As EventArgs)
        Try : Restaurar() : Catch : End Try
    End Sub

    Private Function AdmiteMarca(frm As Form) As Boolean
        If frm Is Nothing OrElse frm.IsDisposed OrElse Not frm.IsHandleCreated Then Return False
        ' Borderless forms have no caption or frame to mark.
        Return CInt(frm.FormBorderStyle) <> CInt(FormBorderStyle.None)
    End Function

    Private Sub AplicarEnFormulario(frm As Form)
        If Not AdmiteMarca(frm) Then Return

        Dim st As EstadoFormulario = Nothing
        If Not _estados.TryGetValue(frm, st) Then
            st = New EstadoFormulario()
            st.FondoOriginal = frm.BackColor
            st.PaddingOriginal = frm.Padding
            _estados.Add(frm, st)
            AddHandler frm.Disposed, AddressOf OnFormularioDisposed
        End If

        ' Values are compared before being assigned, so repeated scans do not set properties that
        ' are already correct.
        If frm.BackColor <> FondoPre Then frm.BackColor = FondoPre

        ' Padding is always computed from the saved original, so it never accumulates across
        ' scans. For example, an original padding of 0 becomes 6 on every side, and stays 6.
        Dim paddingObjetivo As New Padding(st.PaddingOriginal.Left + AnchoMarco, st.PaddingOriginal.Top + AnchoMarco, st.PaddingOriginal.Right + AnchoMarco, st.PaddingOriginal.Bottom + AnchoMarco)
        If frm.Padding <> paddingObjetivo Then frm.Padding = paddingObjetivo

        AsegurarMarcadorTitulo(frm)
        ' Keeps the handle so OnFormularioDisposed can drop it from _handlesDecorados. If the form
        ' later gets a new handle, AplicarColoresDwm colors that new handle on the next scan.
        st.HandleDecorado = frm.Handle
        AplicarColoresDwm(frm.Handle)
    End Sub

    Private Sub OnFormularioDisposed(sender As Object, e As EventArgs)
        Dim frm As Form = TryCast(sender, Form)
        Dim st As EstadoFormulario = Nothing
        If frm IsNot Nothing AndAlso _estados.TryGetValue(frm, st) Then
            _handlesDecorados.Remove(st.HandleDecorado)
            _estados.Remove(frm)
        End If
    End Sub

    Private Sub Restaurar()
        ' The loop runs over a snapshot of _estados. Both collections are cleared only after every
        ' form has been processed.
        Dim copia As New List(Of KeyValuePair(Of Form, EstadoFormulario))(_estados)
        For Each kv In copia
            Dim frm As Form = kv.Key
            If frm Is Nothing OrElse frm.IsDisposed Then Continue For
            Try
                frm.BackColor = kv.Value.FondoOriginal
                frm.Padding = kv.Value.PaddingOriginal

                QuitarMarcadorTitulo(frm)
                If frm.IsHandleCreated Then RestaurarColoresDwm(frm.Handle)

                RemoveHandler frm.Disposed, AddressOf OnFormularioDisposed
            Catch
            End Try
        Next
        _estados.Clear()
        _handlesDecorados.Clear()
    End Sub

    Private Sub AsegurarMarcadorTitulo(frm As Form)
        Dim txt As String = If(frm.Text, String.Empty)
        If Not txt.EndsWith(MarcadorTitulo, StringComparison.Ordinal) Then
            ' Trailing spaces are trimmed before the marker is added. "Clientes " becomes
            ' "Clientes · PRE", and QuitarMarcadorTitulo later restores it as "Clientes".
            frm.Text = txt.TrimEnd() & MarcadorTitulo
        End If
    End Sub

    Private Sub QuitarMarcadorTitulo(frm As Form)
        Dim txt As String = If(frm.Text, String.Empty)
        If txt.EndsWith(MarcadorTitulo, StringComparison.Ordinal) Then
            frm.Text = txt.Substring(0, txt.Length - MarcadorTitulo.Length)
        End If
    End Sub

    Private Sub AplicarColoresDwm(hwnd As IntPtr)
        If hwnd = IntPtr.Zero OrElse _handlesDecorados.Contains(hwnd) Then Return

        Dim cAct As Integer = ToColorRef(ColorCaption)
        Dim cBor As Integer = ToColorRef(ColorBorde)
        Dim cTxt As Integer = ToColorRef(ColorTextoTitulo)

        Try
            ' The final argument, 4, is the size of the Integer COLORREF passed by reference.
            DwmSetWindowAttribute(hwnd, DWMWA_CAPTION_COLOR, cAct, 4)
            DwmSetWindowAttribute(hwnd, DWMWA_BORDER_COLOR, cBor, 4)
            DwmSetWindowAttribute(hwnd, DWMWA_TEXT_COLOR, cTxt, 4)
        Catch
        End Try

        ' The handle is added even if the calls failed, so each handle gets at most one attempt.
        _handlesDecorados.Add(hwnd)
    End Sub

    Private Sub RestaurarColoresDwm(hwnd As IntPtr)
        If hwnd = IntPtr.Zero Then Return

        ' DWMWA_COLOR_DEFAULT tells DWM to go back to the system colors for each attribute.
        Dim defecto As Integer = DWMWA_COLOR_DEFAULT
        Try
            DwmSetWindowAttribute(hwnd, DWMWA_CAPTION_COLOR, defecto, 4)
            DwmSetWindowAttribute(hwnd, DWMWA_BORDER_COLOR, defecto, 4)
            DwmSetWindowAttribute(hwnd, DWMWA_TEXT_COLOR, defecto, 4)
        Catch
        End Try

        _handlesDecorados.Remove(hwnd)
    End Sub

    Private Function ToColorRef(c As Color) As Integer
        ' Packs the color as a COLORREF in 0x00BBGGRR order. For example, ColorCaption (227, 6,
        ' 19) gives 227 + 6·256 + 19·65536 = &H1306E3.
        Return CInt(c.R) Or (CInt(c.G) << 8) Or (CInt(c.B) << 16)
    End Function

    <DllImport("dwmapi.dll", EntryPoint:="DwmSetWindowAttribute")>
    Private Function DwmSetWindowAttribute(hwnd As IntPtr, dwAttribute As Integer, ByRef pvAttribute As Integer, cbAttribute As Integer) As Integer
    End Function

    ''' <summary>
    ''' Original values for one form, plus the handle that received the DWM colors.
    ''' </summary>
    Private Class EstadoFormulario
        Public FondoOriginal As Color
        Public PaddingOriginal As Padding
        Public HandleDecorado As IntPtr
    End Class

End Module
