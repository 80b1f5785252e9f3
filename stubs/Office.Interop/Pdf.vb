' Stand-in for Microsoft.Office.Interop.Excel/Word PDF export (no registry serves the Office PIA):
' draws a sheet's cells, or a document's paragraphs, into a PDF with PDFsharp. PDFsharp has no
' system fonts under Mono, so a font resolver reads DejaVu Sans (or Arial on Windows).
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports NPOI.XSSF.UserModel
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf

Namespace Microsoft.Office.Interop

    ''' <summary>Da a PDFsharp los ficheros TTF de DejaVu Sans (o Arial) para cualquier familia pedida.</summary>
    Friend Class ResolutorFuentes
        Implements IFontResolver

        Private Shared ReadOnly Carpetas As String() = {"/usr/share/fonts/truetype/dejavu", "/usr/share/fonts/TTF", "/usr/share/fonts/dejavu",
                                                        Environment.GetFolderPath(Environment.SpecialFolder.Fonts)}
        Private Shared ReadOnly Candado As New Object()

        Friend Shared Sub Registrar()
            SyncLock Candado
                If GlobalFontSettings.FontResolver Is Nothing Then GlobalFontSettings.FontResolver = New ResolutorFuentes()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Every requested family maps to the same faces, so all text in the PDF is DejaVu Sans (or
        ''' Arial) whatever font the sheet or document asked for; only bold and italic are kept.
        ''' </summary>
        Public Function ResolveTypeface(familyName As String, bold As Boolean, italic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
            Return New FontResolverInfo(If(bold, "B", "R") & If(italic, "I", ""))
        End Function

        Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
            Dim nombres As String()
            Select Case faceName
                Case "B" : nombres = {"DejaVuSans-Bold.ttf", "arialbd.ttf"}
                Case "RI" : nombres = {"DejaVuSans-Oblique.ttf", "ariali.ttf"}
                Case "BI" : nombres = {"DejaVuSans-BoldOblique.ttf", "arialbi.ttf"}
                Case Else : nombres = {"DejaVuSans.ttf", "arial.ttf"}
            End Select
            For Each n In nombres
                For Each c In Carpetas
                    If String.IsNullOrEmpty(c) Then Continue For
                    Dim p = System.IO.Path.Combine(c, n)
                    If System.IO.File.Exists(p) Then Return System.IO.File.ReadAllBytes(p)
                Next
            Next
            Throw New System.IO.FileNotFoundException("No hay fuente TTF para el PDF (instale fonts-dejavu-core).")
        End Function
    End Class

    ''' <summary>Texto por párrafos a PDF A4 con saltos de línea por ancho y los saltos de página del documento (documentos Word combinados).</summary>
    Friend Module PdfTexto
        ''' <summary>
        ''' Each paragraph keeps only its text, bold flag and size (11 points when the size is zero
        ''' or less), and pages are always A4 with fixed 56-point margins, unlike Word, which
        ''' exports the document's own page setup and formatting.
        ''' </summary>
        Friend Sub Escribir(parrafos As IEnumerable(Of Tuple(Of String, Boolean, Double)), ruta As String)
            ResolutorFuentes.Registrar()
            Using doc As New PdfDocument()
                Dim pagina As PdfPage = Nothing, g As XGraphics = Nothing
                Dim y = 0.0, margen = 56.0
                Dim nueva = Sub()
                                g?.Dispose()
                                pagina = doc.AddPage()
                                pagina.Size = PdfSharp.PageSize.A4
                                g = XGraphics.FromPdfPage(pagina)
                                y = margen
                            End Sub
                nueva()
                For Each p In parrafos
                    Dim f As New XFont("DejaVu Sans", If(p.Item3 > 0, p.Item3, 11), If(p.Item2, XFontStyleEx.Bold, XFontStyleEx.Regular))
                    Dim alto = f.GetHeight() * 1.15
                    Dim ancho = pagina.Width.Point - 2 * margen
                    For Each linea In Partir(g, f, p.Item1.Replace(vbFormFeed, vbLf & vbFormFeed & vbLf), ancho)
                        ' Salto de página del documento: la página siguiente.
                        If linea = vbFormFeed Then nueva() : Continue For
                        If y + alto > pagina.Height.Point - margen Then nueva()
                        g.DrawString(linea, f, XBrushes.Black, New XPoint(margen, y + f.GetHeight() * 0.8))
                        y += alto
                    Next
                Next
                g.Dispose()
                doc.Save(ruta)
            End Using
        End Sub

        Friend Function Partir(g As XGraphics, f As XFont, texto As String, ancho As Double) As List(Of String)
            Dim lineas As New List(Of String)
            For Each trozo In texto.Replace(vbCrLf, vbLf).Split(ControlChars.Lf, ControlChars.Cr, ChrW(11))
                Dim actual = ""
                For Each palabra In trozo.Split(" "c)
                    Dim prueba = If(actual = "", palabra, actual & " " & palabra)
                    If actual <> "" AndAlso g.MeasureString(prueba, f).Width > ancho Then
                        lineas.Add(actual)
                        actual = palabra
                    Else
                        actual = prueba
                    End If
                Next
                lineas.Add(actual)
            Next
            Return lineas
        End Function
    End Module

End Namespace

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>PDF de hojas: celdas visibles del área de impresión (o del rango usado), con rellenos, bordes, combinadas y saltos.</summary>
    Friend Module PdfHojas

        Friend Sub Exportar(hojas As List(Of Worksheet), ruta As String, ignorarAreas As Boolean)
            ResolutorFuentes.Registrar()
            Using doc As New PdfDocument()
                For Each h In hojas
                    DibujarHoja(doc, h, ignorarAreas)
                Next
                If doc.PageCount = 0 Then doc.AddPage()
                doc.Save(ruta)
            End Using
        End Sub

        Private Sub DibujarHoja(doc As PdfDocument, h As Worksheet, ignorarAreas As Boolean)
            Dim s = h.Hoja
            Dim f1 = 0, f2 = s.LastRowNum, c1 = 0, c2 = h.UltimaColumnaUsada() - 1
            Dim area = If(ignorarAreas, "", h.PageSetup.PrintArea)
            If area <> "" Then
                ' Only the first range of a comma-separated print area is drawn, whereas Excel
                ' exports every area.
                Dim r = Motor.Analizar(h, area.Split(","c)(0))
                f1 = r.F1 - 1 : c1 = r.C1 - 1 : f2 = Math.Min(r.F2 - 1, s.LastRowNum) : c2 = Math.Min(r.C2 - 1, h.MaxColumnas - 1)
            End If
            If c2 < c1 OrElse s.PhysicalNumberOfRows = 0 Then Return

            Dim cols = Enumerable.Range(c1, c2 - c1 + 1).Where(Function(c) Not s.IsColumnHidden(c)).ToList()
            Dim filas = Enumerable.Range(f1, f2 - f1 + 1).Where(Function(f) s.GetRow(f) Is Nothing OrElse Not s.GetRow(f).ZeroHeight).ToList()
            Dim anchoCol = cols.ToDictionary(Function(c) c, Function(c) s.GetColumnWidthInPixels(c) * 0.75)
            Dim altoFila = Function(f As Integer) As Double
                               Dim r = s.GetRow(f)
                               Return If(r Is Nothing, s.DefaultRowHeightInPoints, r.HeightInPoints)
                           End Function

            ' Tamaño y orientación de la página.
            Dim ps = s.PrintSetup
            ' Any paper size other than code 8 is laid out on 595 by 842 points.
            Dim ancho = If(ps.PaperSize = 8, 842.0, 595.0), alto = If(ps.PaperSize = 8, 1191.0, 842.0)
            If ps.Landscape Then
                Dim t = ancho : ancho = alto : alto = t
            End If
            Dim mIzq = s.GetMargin(MarginType.LeftMargin) * 72, mDer = s.GetMargin(MarginType.RightMargin) * 72
            Dim mSup = s.GetMargin(MarginType.TopMargin) * 72, mInf = s.GetMargin(MarginType.BottomMargin) * 72
            Dim util = ancho - mIzq - mDer
            Dim total = cols.Sum(Function(c) anchoCol(c))
            Dim escala = If(Not s.FitToPage AndAlso ps.Scale >= 10 AndAlso ps.Scale <= 400, ps.Scale / 100.0, 1.0)
            ' Lo que no cabe a lo ancho se reduce (Excel lo repartiría en más páginas).
            If total * escala > util Then escala = util / total

            ' Filas de título repetidas y reparto en páginas (saltos manuales y por altura).
            Dim titulos As New List(Of Integer)
            If s.RepeatingRows IsNot Nothing Then titulos = filas.Where(Function(f) f >= s.RepeatingRows.FirstRow AndAlso f <= s.RepeatingRows.LastRow).ToList()
            Dim saltos = New HashSet(Of Integer)(s.RowBreaks)
            Dim paginas As New List(Of List(Of Integer))
            Dim actual As New List(Of Integer), y = 0.0
            Dim altoUtil = alto - mSup - mInf
            For Each f In filas
                Dim hf = altoFila(f) * escala
                If actual.Count > 0 AndAlso y + hf > altoUtil Then
                    paginas.Add(actual)
                    actual = New List(Of Integer)(titulos.Where(Function(t) t < f))
                    y = actual.Sum(Function(t) altoFila(t) * escala)
                End If
                actual.Add(f) : y += hf
                If saltos.Contains(f) Then
                    paginas.Add(actual)
                    actual = New List(Of Integer)(titulos.Where(Function(t) t <= f))
                    y = actual.Sum(Function(t) altoFila(t) * escala)
                End If
            Next
            If actual.Count > titulos.Count OrElse paginas.Count = 0 Then paginas.Add(actual)

            Dim x0 = If(s.HorizontallyCenter, (ancho - total * escala) / 2, mIzq)
            Dim colX As New Dictionary(Of Integer, Double)
            Dim acum = x0
            For Each c In cols
                colX(c) = acum : acum += anchoCol(c) * escala
            Next
            Dim evaluador = s.Workbook.GetCreationHelper().CreateFormulaEvaluator()
            Dim pie As New XFont("DejaVu Sans", 8, XFontStyleEx.Regular)

            For p = 0 To paginas.Count - 1
                Dim pagina = doc.AddPage()
                pagina.Width = XUnit.FromPoint(ancho) : pagina.Height = XUnit.FromPoint(alto)
                Using g = XGraphics.FromPdfPage(pagina)
                    Dim filaY As New Dictionary(Of Integer, Double)
                    Dim yy = mSup
                    For Each f In paginas(p)
                        filaY(f) = yy : yy += altoFila(f) * escala
                    Next
                    For Each f In paginas(p)
                        Dim r = s.GetRow(f)
                        If r Is Nothing Then Continue For
                        For Each c In cols
                            Dim celda = r.GetCell(c)
                            If celda Is Nothing Then Continue For
                            Dim w = anchoCol(c) * escala, hh = altoFila(f) * escala
                            Dim region = s.MergedRegions.FirstOrDefault(Function(m) m.IsInRange(f, c))
                            If region IsNot Nothing Then
                                If region.FirstRow <> f OrElse region.FirstColumn <> c Then Continue For
                                w = cols.Where(Function(k) k >= region.FirstColumn AndAlso k <= region.LastColumn).Sum(Function(k) anchoCol(k)) * escala
                                hh = paginas(p).Where(Function(k) k >= region.FirstRow AndAlso k <= region.LastRow).Sum(Function(k) altoFila(k)) * escala
                            End If
                            DibujarCelda(g, celda, New XRect(colX(c), filaY(f), w, hh), escala, evaluador)
                        Next
                    Next
                    ' Only the right section of the header and footer is drawn, while Excel also
                    ' prints the left and centre sections.
                    Dim cab = Textos(s.Header.Right, p + 1, paginas.Count), pieT = Textos(s.Footer.Right, p + 1, paginas.Count)
                    If cab <> "" Then g.DrawString(cab, pie, XBrushes.Black, New XRect(0, 8, ancho - mDer, mSup - 8), XStringFormats.TopRight)
                    If pieT <> "" Then g.DrawString(pieT, pie, XBrushes.Black, New XRect(0, alto - mInf, ancho - mDer, mInf - 8), XStringFormats.BottomRight)
                End Using
            Next
        End Sub

        ''' <summary>Códigos de cabecera/pie de Excel: &amp;P página, &amp;N total.</summary>
        Private Function Textos(t As String, pagina As Integer, total As Integer) As String
            If String.IsNullOrEmpty(t) Then Return ""
            ' Only &P and &N are replaced with numbers; every other ampersand code, quoted font
            ' code or number is deleted instead of being expanded as Excel does.
            Return Text.RegularExpressions.Regex.Replace(t.Replace("&P", pagina.ToString()).Replace("&N", total.ToString()), "&(""[^""]*""|[A-Z]|\d+)", "")
        End Function

        Private Sub DibujarCelda(g As XGraphics, celda As ICell, rc As XRect, escala As Double, evaluador As IFormulaEvaluator)
            Dim st = celda.CellStyle
            If st.FillPattern = FillPattern.SolidForeground Then
                Dim rgb As Byte() = Nothing
                Dim xs = TryCast(st, XSSFCellStyle)
                If xs IsNot Nothing Then
                    rgb = xs.FillForegroundXSSFColor?.RGB
                Else
                    Dim col As NPOI.HSSF.Util.HSSFColor = Nothing
                    If NPOI.HSSF.Util.HSSFColor.GetIndexHash().TryGetValue(st.FillForegroundColor, col) Then rgb = col.RGB
                End If
                ' Fill patterns other than solid draw no background here.
                If rgb IsNot Nothing Then g.DrawRectangle(New XSolidBrush(XColor.FromArgb(rgb(0), rgb(1), rgb(2))), rc)
            End If
            ' Border colour and dash style are ignored: each border is a solid black line, 1.2
            ' points wide for medium or thick and 0.5 otherwise.
            Dim lapiz = Function(b As BorderStyle) If(b = BorderStyle.None, Nothing, New XPen(XColors.Black, If(b = BorderStyle.Medium OrElse b = BorderStyle.Thick, 1.2, 0.5)))
            Dim pz = lapiz(st.BorderTop) : If pz IsNot Nothing Then g.DrawLine(pz, rc.TopLeft, rc.TopRight)
            pz = lapiz(st.BorderBottom) : If pz IsNot Nothing Then g.DrawLine(pz, rc.BottomLeft, rc.BottomRight)
            pz = lapiz(st.BorderLeft) : If pz IsNot Nothing Then g.DrawLine(pz, rc.TopLeft, rc.BottomLeft)
            pz = lapiz(st.BorderRight) : If pz IsNot Nothing Then g.DrawLine(pz, rc.TopRight, rc.BottomRight)

            Dim texto As String
            Try
                texto = New DataFormatter(Globalization.CultureInfo.CurrentCulture).FormatCellValue(celda, evaluador)
            Catch
                texto = Motor.Texto(celda)
            End Try
            If String.IsNullOrEmpty(texto) Then Return
            Dim fuente = st.GetFont(celda.Sheet.Workbook)
            ' Text is always black, with the font name and colour ignored, and sized at 90% of the
            ' cell font's scaled size with a floor of 4 points.
            Dim f As New XFont("DejaVu Sans", Math.Max(4, fuente.FontHeightInPoints * escala * 0.9),
                               If(fuente.IsBold, XFontStyleEx.Bold, XFontStyleEx.Regular) Or If(fuente.IsItalic, XFontStyleEx.Italic, XFontStyleEx.Regular))
            Dim numero = celda.CellType = CellType.Numeric OrElse (celda.CellType = CellType.Formula AndAlso celda.CachedFormulaResultType = CellType.Numeric)
            Dim formato As New XStringFormat()
            Select Case st.Alignment
                Case HorizontalAlignment.Center, HorizontalAlignment.CenterSelection : formato.Alignment = XStringAlignment.Center
                Case HorizontalAlignment.Right : formato.Alignment = XStringAlignment.Far
                Case HorizontalAlignment.Left : formato.Alignment = XStringAlignment.Near
                Case Else : formato.Alignment = If(numero, XStringAlignment.Far, XStringAlignment.Near)
            End Select
            ' Vertical alignments other than centre and top, such as justify or distributed, are
            ' drawn at the bottom.
            formato.LineAlignment = If(st.VerticalAlignment = VerticalAlignment.Center, XLineAlignment.Center, If(st.VerticalAlignment = VerticalAlignment.Top, XLineAlignment.Near, XLineAlignment.Far))
            Dim interior = New XRect(rc.X + 1.5, rc.Y + 0.5, Math.Max(1, rc.Width - 3), Math.Max(1, rc.Height - 1))
            g.Save()
            g.IntersectClip(rc)
            If st.WrapText OrElse texto.Contains(vbLf) Then
                Dim lineas = PdfTexto.Partir(g, f, texto, interior.Width)
                Dim hl = f.GetHeight()
                Dim y0 = If(formato.LineAlignment = XLineAlignment.Near, interior.Y, If(formato.LineAlignment = XLineAlignment.Center, interior.Y + (interior.Height - hl * lineas.Count) / 2, interior.Bottom - hl * lineas.Count))
                For i = 0 To lineas.Count - 1
                    g.DrawString(lineas(i), f, XBrushes.Black, New XRect(interior.X, y0 + i * hl, interior.Width, hl), New XStringFormat With {.Alignment = formato.Alignment, .LineAlignment = XLineAlignment.Near})
                Next
            Else
                g.DrawString(texto, f, XBrushes.Black, interior, formato)
            End If
            g.Restore()
        End Sub

    End Module

End Namespace
