' Shows a borderless, topmost popup that never takes focus. For the spool segment in a grid row it
' lists, per END code, how many remesas and ensayos are done out of the total required. Mostrar
' checks the row and reads its cells. It then asks PorcentajeEndSpoolLiberacion for a summary,
' measures a LayoutTooltip, places the popup inside the screen's working area, and either shows
' the one shared instance or repaints it. OnPaint draws from _res and _layout, and Ocultar clears
' both. CalcularLayout and OnPaint must stack the same lines with the same spacing, because sizes
' are computed apart from drawing.
Imports System.Globalization

''' <summary>Popup flotante (sin robar foco) con información de Porcentaje END de segmentos de Spool.</summary>
Friend NotInheritable Class PorcentajeEndSpoolTooltipPopup
    Inherits Form

    ''' <summary>
    ''' Width kept for the "Remesas"/"Ensayos" row labels; the first metric column starts right
    ''' after it.
    ''' </summary>
    Private Const AnchoEtiquetaFila As Integer = 72
    Private Const EspacioTrasTitulo As Integer = 4
    Private Const EspacioTrasAviso As Integer = 4
    Private Const EspacioTrasCabecera As Integer = 2
    ''' <summary>
    ''' Extra width added to the table when either row will draw the trailing "OK".
    ''' </summary>
    Private Const AnchoSufijoOk As Integer = 28

    ''' <summary>
    ''' Summary and layout written by Mostrar and read by OnPaint and GetPreferredSize; Ocultar sets
    ''' both back to Nothing.
    ''' </summary>
    Private _res As PorcentajeEndSpoolLiberacion.ResumenSegmentoSpool = Nothing
    Private _layout As LayoutTooltip = Nothing

    ''' <summary>
    ''' One popup shared by every grid; once it is disposed, Mostrar and Ocultar just return and
    ''' nothing recreates it.
    ''' </summary>
    Private Shared ReadOnly Instancia As New PorcentajeEndSpoolTooltipPopup()

    ''' <summary>
    ''' The two "Ok" colours are used for completed cells and their row's OK marker; ColorRatioPend
    ''' is used for every unmet cell.
    ''' </summary>
    Private Shared ReadOnly ColorRatioRemesaOk As Color = Color.FromArgb(180, 95, 15)
    Private Shared ReadOnly ColorRatioEndOk As Color = Color.FromArgb(22, 120, 55)
    Private Shared ReadOnly ColorRatioPend As Color = Color.FromArgb(55, 55, 55)
    Private Shared ReadOnly ColorEtiqueta As Color = Color.FromArgb(70, 70, 70)
    Private Shared ReadOnly ColorCabecera As Color = Color.FromArgb(30, 50, 80)
    Private Shared ReadOnly ColorAviso As Color = Color.FromArgb(170, 90, 0)

    ''' <summary>
    ''' Fonts shared by all calls; FuenteRatioOk is bold, so the layout measures cell text in both
    ''' fonts.
    ''' </summary>
    Private Shared ReadOnly FuenteNormal As New Font("Segoe UI", 9, FontStyle.Regular, GraphicsUnit.Point)
    Private Shared ReadOnly FuenteCabecera As New Font("Segoe UI", 9, FontStyle.Bold, GraphicsUnit.Point)
    Private Shared ReadOnly FuenteRatioOk As New Font("Segoe UI", 9, FontStyle.Bold, GraphicsUnit.Point)

    ''' <summary>
    ''' The Padding set here must match the hard-coded pad in CalcularLayout, because the layout
    ''' measures with its own copy.
    ''' </summary>
    Private Sub New()
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        TopMost = True
        AutoSize = False
        BackColor = Color.FromArgb(255, 255, 245)
        Padding = New Padding(10, 8, 10, 8)
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
    End Sub

    ''' <summary>
    ''' Lets Show display the popup without activating it, so the grid keeps keyboard focus.
    ''' </summary>
    Protected Overrides ReadOnly Property ShowWithoutActivation() As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp = MyBase.CreateParams
            ' Keeps the base extended styles and adds WS_EX_NOACTIVATE (&H8000000) and
            ' WS_EX_TOOLWINDOW (&H80).
            cp.ExStyle = cp.ExStyle Or &H8000000 Or &H80
            Return cp
        End Get
    End Property

    ''' <summary>
    ''' Structural mismatches (no grid, negative row, wrong grid kind, missing columns) return and
    ''' leave any visible popup as it is. Data problems (no valid weld date, empty spool code, no
    ''' summary) hide it instead.
    ''' </summary>
    Public Shared Sub Mostrar(dgv As DataGridView, rowIndex As Integer, screenPoint As Point)
        If dgv Is Nothing OrElse rowIndex < 0 OrElse dgv.IsDisposed OrElse dgv.Disposing Then Return
        If Instancia.IsDisposed Then Return
        If Not PorcentajeEndGridEstilo.EsGridDetallePivot(dgv) Then Return
        If Not dgv.Columns.Contains("cod_spool") OrElse Not dgv.Columns.Contains("fecha_soldado") Then Return
        If Not PorcentajeEndGridEstilo.TieneFechaValidaCelda(dgv, rowIndex, "fecha_soldado") Then
            Ocultar()
            Return
        End If

        Dim codSpool = PorcentajeEndGridEstilo.ValorCeldaTexto(dgv, rowIndex, "cod_spool")
        If codSpool = "" Then
            Ocultar()
            Return
        End If

        ' Optional columns fall back to "" and idUnion to 0; a failed TryParse also leaves idUnion
        ' at 0.
        Dim campoTaller = If(dgv.Columns.Contains("campo_taller"), PorcentajeEndGridEstilo.ValorCeldaTexto(dgv, rowIndex, "campo_taller"), "")
        Dim codIso = If(dgv.Columns.Contains("cod_isometrico"), PorcentajeEndGridEstilo.ValorCeldaTexto(dgv, rowIndex, "cod_isometrico"), "")
        Dim idUnion As Integer = 0
        If dgv.Columns.Contains("id_union") Then
            Integer.TryParse(PorcentajeEndGridEstilo.ValorCeldaTexto(dgv, rowIndex, "id_union"), NumberStyles.Integer, CultureInfo.InvariantCulture, idUnion)
        End If

        Dim res = PorcentajeEndSpoolLiberacion.TryObtenerResumenSegmentoSpool(codSpool, campoTaller, codIso, idUnion)
        ' When there is no summary or the index is not complete, the optional request action runs
        ' once and the lookup is retried. A Nothing retry keeps the first result, so the popup
        ' hides only when both lookups fail.
        If res Is Nothing OrElse Not PorcentajeEndSpoolLiberacion.IndiceEsCompletoAsunto Then
            Dim accion As Action = PorcentajeEndSpoolLiberacion.AccionSolicitarIndiceCompleto
            If accion IsNot Nothing Then accion.Invoke()
            Dim res2 = PorcentajeEndSpoolLiberacion.TryObtenerResumenSegmentoSpool(codSpool, campoTaller, codIso, idUnion)
            If res2 IsNot Nothing Then res = res2
            If res Is Nothing Then
                Ocultar()
                Return
            End If
        End If

        Instancia._res = res
        ' A 1x1 bitmap supplies a Graphics for measuring text before the popup has been shown.
        Using bmp As New Bitmap(1, 1)
            Using g As Graphics = Graphics.FromImage(bmp)
                Instancia._layout = CalcularLayout(g, res)
            End Using
        End Using

        Dim tamano As New Size(Instancia._layout.Ancho, Instancia._layout.Alto)
        ' Uses the working area of the screen holding the grid, so the popup never covers the
        ' taskbar.
        Dim apunte As Point = CalcularPosicionPopupPantalla(screenPoint, tamano, Screen.FromControl(dgv).WorkingArea)

        ' A grid not on a form yields Nothing, and Show(Nothing) then opens an unowned popup; the
        ' popup hides only when an owner exists but cannot be used.
        Dim owner = dgv.FindForm()
        If owner IsNot Nothing AndAlso (owner.IsDisposed OrElse owner.Disposing OrElse Not owner.IsHandleCreated) Then
            Ocultar()
            Return
        End If

        ' Checked again just before the window is touched.
        If dgv.IsDisposed OrElse dgv.Disposing OrElse Instancia.IsDisposed Then Return

        ' Bounds is reset on every call, so the first call shows the popup and later calls only
        ' move, resize and invalidate it. Failures from a disposed or invalid window are
        ' swallowed.
        Try
            Instancia.Bounds = New Rectangle(apunte.X, apunte.Y, tamano.Width, tamano.Height)
            If Not Instancia.Visible Then
                Instancia.Show(owner)
            Else
                Instancia.Invalidate()
            End If
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ''' <summary>
    ''' Offsets 6 px right and below the anchor, flips to the other side when it overflows, then
    ''' clamps with a 6 px margin. Example in a 1920x1080 area with size 200x80 and anchor
    ''' (1800,1050): y becomes 964 and x becomes 1594, and both already fit. When the popup is
    ''' larger than the area, the outer Max wins and keeps the top-left corner visible.
    ''' </summary>
    Public Shared Function CalcularPosicionPopupPantalla(anchor As Point, size As Size, area As Rectangle) As Point
        Dim x As Integer = anchor.X + 6
        Dim y As Integer = anchor.Y + 6

        If y + size.Height > area.Bottom Then y = anchor.Y - size.Height - 6
        If x + size.Width > area.Right Then x = anchor.X - size.Width - 6

        x = Math.Max(area.Left + 6, Math.Min(x, area.Right - size.Width - 6))
        y = Math.Max(area.Top + 6, Math.Min(y, area.Bottom - size.Height - 6))

        Return New Point(x, y)
    End Function

    ''' <summary>
    ''' Clears the state even if Hide throws, so a later paint draws only the frame.
    ''' </summary>
    Public Shared Sub Ocultar()
        If Instancia.IsDisposed Then Return
        Try
            If Instancia.Visible Then Instancia.Hide()
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
        Instancia._res = Nothing
        Instancia._layout = Nothing
    End Sub

#Region "Layout / dibujo"

    ''' <summary>
    ''' AnchosCol and XCols are filled only when MostrarTabla is True; Activas is always set.
    ''' </summary>
    Private Class LayoutTooltip
        Public Ancho As Integer
        Public Alto As Integer
        Public LineH As Integer
        Public Activas As List(Of PorcentajeEndSpoolLiberacion.MetricaEndSpool)
        Public AnchosCol As List(Of Integer)
        Public XCols As List(Of Integer)
        Public MostrarTabla As Boolean
        Public MostrarSinOblig As Boolean
    End Class

    Private Shared Function CalcularLayout(g As Graphics, res As PorcentajeEndSpoolLiberacion.ResumenSegmentoSpool) As LayoutTooltip
        Dim L As New LayoutTooltip()
        ' Line height is the measured height of "Ag" plus 2 px.
        L.LineH = CInt(Math.Ceiling(g.MeasureString("Ag", FuenteNormal).Height)) + 2

        Dim pad = New Padding(10, 8, 10, 8)
        Dim metricas = If(res.Metricas, New List(Of PorcentajeEndSpoolLiberacion.MetricaEndSpool))
        ' Only metrics with a nonzero remesa or ensayo total become columns; a Nothing Metricas
        ' counts as empty.
        Dim activas = metricas.Where(Function(m As PorcentajeEndSpoolLiberacion.MetricaEndSpool) m.RemesaTotal > 0 OrElse m.EnsayoTotal > 0).ToList()
        L.Activas = activas
        L.MostrarTabla = activas.Count > 0
        ' The "no obligations" message needs both no active metrics and no pending unions; with
        ' pending unions and no metrics, only the title and the warning appear.
        L.MostrarSinOblig = activas.Count = 0 AndAlso Not (res.UnionesSinProduccion > 0)

        Dim tituloSpool = "Spool " & res.CodSpool & " · " & res.CampoTaller
        Dim wTitulo = CInt(Math.Ceiling(g.MeasureString(tituloSpool, FuenteCabecera).Width))
        Dim altoCuerpo As Integer = pad.Top + L.LineH + EspacioTrasTitulo
        Dim anchoContenido As Integer = wTitulo

        If res.UnionesSinProduccion > 0 Then
            Dim txtAviso = "Pendiente: uniones sin producción (" & res.UnionesSinProduccion.ToString(CultureInfo.InvariantCulture) & ")."
            anchoContenido = Math.Max(anchoContenido, CInt(Math.Ceiling(g.MeasureString(txtAviso, FuenteNormal).Width)))
            altoCuerpo += L.LineH + EspacioTrasAviso
        End If

        If L.MostrarSinOblig Then
            Dim txtSinOblig = "Sin obligaciones END (liberado)."
            anchoContenido = Math.Max(anchoContenido, CInt(Math.Ceiling(g.MeasureString(txtSinOblig, FuenteNormal).Width)))
            ' This branch returns early: one message line plus bottom padding, and no table.
            altoCuerpo += L.LineH + pad.Bottom
            L.Ancho = Math.Max(180, anchoContenido + pad.Horizontal)
            L.Alto = Math.Max(48, altoCuerpo)
            Return L
        End If

        If L.MostrarTabla Then
            L.AnchosCol = New List(Of Integer)
            L.XCols = New List(Of Integer)
            For Each m As PorcentajeEndSpoolLiberacion.MetricaEndSpool In activas
                Dim codEnd = If(m.CodEnd, "")
                Dim [wEnd] = CInt(Math.Ceiling(g.MeasureString(codEnd, FuenteCabecera).Width)) + 8
                Dim txtRem = m.RemesaHechas.ToString(CultureInfo.InvariantCulture) & "/" & m.RemesaTotal.ToString(CultureInfo.InvariantCulture)
                Dim txtLib = m.EnsayoHechos.ToString(CultureInfo.InvariantCulture) & "/" & m.EnsayoTotal.ToString(CultureInfo.InvariantCulture)
                ' A cell may be drawn in either font depending on completion, so the wider
                ' measurement is used; each column is at least 40 px wide.
                Dim wRem = CInt(Math.Ceiling(Math.Max(g.MeasureString(txtRem, FuenteNormal).Width, g.MeasureString(txtRem, FuenteRatioOk).Width))) + 8
                Dim wLib = CInt(Math.Ceiling(Math.Max(g.MeasureString(txtLib, FuenteNormal).Width, g.MeasureString(txtLib, FuenteRatioOk).Width))) + 8
                L.AnchosCol.Add(Math.Max(40, Math.Max([wEnd], Math.Max(wRem, wLib))))
            Next

            Dim xCols0 As Integer = pad.Left + AnchoEtiquetaFila
            For i As Integer = 0 To L.AnchosCol.Count - 1
                ' Each column's X is the left pad plus the label width plus the widths before it;
                ' widths 50 and 60 give 82 and 132.
                L.XCols.Add(xCols0 + L.AnchosCol.Take(i).Sum())
            Next

            Dim anchoTablaCompleto = AnchoEtiquetaFila + L.AnchosCol.Sum()
            If res.LibRemesaCompleto OrElse res.LibEndCompleto Then
                anchoTablaCompleto += AnchoSufijoOk
            End If
            anchoContenido = Math.Max(anchoContenido, anchoTablaCompleto)
            ' One header line with its spacing, then the Remesas and Ensayos rows.
            altoCuerpo += L.LineH + EspacioTrasCabecera
            altoCuerpo += L.LineH
            altoCuerpo += L.LineH
        End If

        ' Size never drops below 180x48, the same fallback GetPreferredSize uses.
        altoCuerpo += pad.Bottom
        L.Ancho = Math.Max(180, anchoContenido + pad.Horizontal)
        L.Alto = Math.Max(48, altoCuerpo)
        Return L
    End Function

    ''' <summary>
    ''' Draws the label, then each "hechas/total" centred in its column. A 60 px column holding 23.4
    ''' px of text is rounded to 23, giving an offset of (60-23)\2 = 18.
    ''' </summary>
    Private Shared Sub DibujarFilaRatio(g As Graphics, etiqueta As String, xBase As Integer, y As Integer,
                                        activas As List(Of PorcentajeEndSpoolLiberacion.MetricaEndSpool),
                                        anchos As List(Of Integer), xCols As List(Of Integer),
                                        hechas As Func(Of PorcentajeEndSpoolLiberacion.MetricaEndSpool, Integer),
                                        total As Func(Of PorcentajeEndSpoolLiberacion.MetricaEndSpool, Integer),
                                        filaOk As Boolean, colorOk As Color)
        Using brocha As New SolidBrush(ColorEtiqueta)
            g.DrawString(etiqueta, FuenteNormal, brocha, xBase, y)
        End Using
        For i As Integer = 0 To activas.Count - 1
            Dim m = activas(i)
            Dim done = hechas(m)
            Dim tot = total(m)
            Dim txt As String = done.ToString(CultureInfo.InvariantCulture) & "/" & tot.ToString(CultureInfo.InvariantCulture)
            ' A zero total never counts as met: a metric active only through its ensayo total
            ' shows "0/0" on the Remesas row in the pending colour.
            Dim cumple As Boolean = tot > 0 AndAlso done >= tot
            Dim f As Font = If(cumple, FuenteRatioOk, FuenteNormal)
            Dim c As Color = If(cumple, colorOk, ColorRatioPend)
            Dim sz = g.MeasureString(txt, f)
            Dim padCol As Integer = Math.Max(0, (anchos(i) - CInt(Math.Round(sz.Width))) \ 2)
            Using brocha As New SolidBrush(c)
                g.DrawString(txt, f, brocha, xCols(i) + padCol, y)
            End Using
        Next
        ' The OK marker follows the summary's flag passed as filaOk, not the cells, and sits 6 px
        ' after the last column.
        If filaOk Then
            Dim xOk As Integer = xCols.Last() + anchos.Last() + 6
            Using brocha As New SolidBrush(colorOk)
                g.DrawString("OK", FuenteRatioOk, brocha, xOk, y)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' The border is drawn even when there is no data to show.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g = e.Graphics
        g.Clear(BackColor)
        Using pen As New Pen(Color.FromArgb(170, 185, 205))
            g.DrawRectangle(pen, 0, 0, Width - 1, Height - 1)
        End Using

        Dim res = _res
        Dim L = _layout
        ' Nothing is set after Ocultar or before the first Mostrar.
        If res Is Nothing OrElse L Is Nothing Then Return

        Dim xBase As Integer = Padding.Left
        Dim y As Integer = Padding.Top
        Dim lineH = L.LineH

        ' Must match the title string measured in CalcularLayout, or the width will not fit.
        Dim tituloSpool = "Spool " & res.CodSpool & " · " & res.CampoTaller
        Using brocha As New SolidBrush(ColorCabecera)
            g.DrawString(tituloSpool, FuenteCabecera, brocha, xBase, y)
        End Using
        y += lineH + EspacioTrasTitulo

        If res.UnionesSinProduccion > 0 Then
            Dim txtAviso = "Pendiente: uniones sin producción (" & res.UnionesSinProduccion.ToString(CultureInfo.InvariantCulture) & ")."
            Using brocha As New SolidBrush(ColorAviso)
                g.DrawString(txtAviso, FuenteNormal, brocha, xBase, y)
            End Using
            y += lineH + EspacioTrasAviso
        End If

        ' Mirrors the early-return branch of CalcularLayout.
        If L.MostrarSinOblig Then
            Using brocha As New SolidBrush(ColorEtiqueta)
                g.DrawString("Sin obligaciones END (liberado).", FuenteNormal, brocha, xBase, y)
            End Using
            Return
        End If

        If Not L.MostrarTabla Then Return

        ' Headers start at the column's left edge, while the ratio cells below are centred.
        For i As Integer = 0 To L.Activas.Count - 1
            Using brocha As New SolidBrush(ColorCabecera)
                g.DrawString(L.Activas(i).CodEnd, FuenteCabecera, brocha, L.XCols(i), y)
            End Using
        Next
        y += lineH + EspacioTrasCabecera

        DibujarFilaRatio(g, "Remesas", xBase, y, L.Activas, L.AnchosCol, L.XCols,
                         Function(m As PorcentajeEndSpoolLiberacion.MetricaEndSpool) m.RemesaHechas,
                         Function(m As PorcentajeEndSpoolLiberacion.MetricaEndSpool) m.RemesaTotal,
                         res.LibRemesaCompleto, ColorRatioRemesaOk)
        y += lineH

        DibujarFilaRatio(g, "Ensayos", xBase, y, L.Activas, L.AnchosCol, L.XCols,
                         Function(m As PorcentajeEndSpoolLiberacion.MetricaEndSpool) m.EnsayoHechos,
                         Function(m As PorcentajeEndSpoolLiberacion.MetricaEndSpool) m.EnsayoTotal,
                         res.LibEndCompleto, ColorRatioEndOk)
    End Sub

    ''' <summary>
    ''' Left empty so the background is not erased before OnPaint, which clears it itself.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        ' Pintado en OnPaint (double buffer).
    End Sub

    ''' <summary>
    ''' Reports the last computed layout size, or the 180x48 minimum when no layout is set.
    ''' </summary>
    Public Overrides Function GetPreferredSize(proposedSize As Size) As Size
        If _layout IsNot Nothing Then
            Return New Size(_layout.Ancho, _layout.Alto)
        End If
        Return New Size(180, 48)
    End Function

#End Region

End Class
