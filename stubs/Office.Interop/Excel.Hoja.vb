' Stand-in for Microsoft.Office.Interop.Excel (no registry serves the Office PIA): Worksheet and
' what hangs from it (PageSetup, HPageBreaks, ListObjects, Pictures), over an NPOI sheet.
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports NPOI.XSSF.UserModel
Imports NPOI.HSSF.UserModel

Namespace Microsoft.Office.Interop.Excel

    Public Class Worksheet
        Friend ReadOnly Libro As Workbook
        Friend ReadOnly Hoja As ISheet
        Friend SelFila As Integer = 1, SelColumna As Integer = 1
        ' Autofiltro: rango (cabecera incluida), criterios por campo y filas que oculta.
        Friend FiltroRango As CellRangeAddress
        Friend ReadOnly Criterios As New Dictionary(Of Integer, HashSet(Of String))
        Friend ReadOnly OcultasPorFiltro As New HashSet(Of Integer)

        ''' <summary>Hoja suelta, sin libro; solo sirve hasta asignarle una hoja real.</summary>
        Public Sub New()
            Libro = Nothing
        End Sub

        Friend Sub New(libro As Workbook, hoja As ISheet)
            Me.Libro = libro
            Me.Hoja = hoja
        End Sub

        Friend ReadOnly Property MaxFilas As Integer
            Get
                Return If(Libro.EsXls, 65536, 1048576)
            End Get
        End Property

        Friend ReadOnly Property MaxColumnas As Integer
            Get
                Return If(Libro.EsXls, 256, 16384)
            End Get
        End Property

        ''' <summary>Número (desde 1) de la última columna con alguna celda.</summary>
        Friend Function UltimaColumnaUsada() As Integer
            Dim m = 0
            For f = Math.Max(0, Hoja.FirstRowNum) To Hoja.LastRowNum
                Dim r = Hoja.GetRow(f)
                If r IsNot Nothing Then m = Math.Max(m, CInt(r.LastCellNum))
            Next
            Return m
        End Function

        Public Property Name As String
            Get
                Return Hoja.SheetName
            End Get
            Set(value As String)
                Libro.Libro.SetSheetName(Libro.Libro.GetSheetIndex(Hoja), value)
            End Set
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return Libro.App
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, 1, 1, MaxFilas, MaxColumnas, TipoRango.Celdas)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Me, 1, 1, MaxFilas, MaxColumnas, TipoRango.Filas)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Me, 1, 1, MaxFilas, MaxColumnas, TipoRango.Columnas)
            End Get
        End Property

        ''' <summary>Range("A1"), Range("A1:C3"), Range("A1", "C3") o Range(celda1, celda2).</summary>
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Dim a = If(TypeOf Cell1 Is Range, DirectCast(Cell1, Range), Motor.Analizar(Me, CStr(Cell1)))
                Cell2 = Motor.SinValor(Cell2)
                If Cell2 Is Nothing Then Return a
                Dim b = If(TypeOf Cell2 Is Range, DirectCast(Cell2, Range), Motor.Analizar(Me, CStr(Cell2)))
                Return New Range(Me, Math.Min(a.F1, b.F1), Math.Min(a.C1, b.C1), Math.Max(a.F2, b.F2), Math.Max(a.C2, b.C2), TipoRango.Celdas)
            End Get
        End Property

        Public Sub Activate()
            Libro.HojaActiva = Me
            Libro.App.Workbooks.Activo = Libro
            Libro.Libro.SetActiveSheet(Libro.Libro.GetSheetIndex(Hoja))
        End Sub

        ''' <summary>Copia la hoja antes/después de otra; sin destino, a un libro nuevo que pasa a ser el activo.</summary>
        Public Sub Copy(Optional Before As Object = Nothing, Optional After As Object = Nothing)
            Dim antes = TryCast(Motor.SinValor(Before), Worksheet)
            Dim despues = TryCast(Motor.SinValor(After), Worksheet)
            If antes Is Nothing AndAlso despues Is Nothing Then
                Dim nuevo As IWorkbook = If(Libro.EsXls, CType(New HSSFWorkbook(), IWorkbook), New XSSFWorkbook())
                Motor.CopiarHoja(Hoja, nuevo.CreateSheet(Hoja.SheetName))
                Dim wb = Libro.App.Workbooks.Registrar(New Workbook(Libro.App, nuevo, Nothing))
                wb.HojaActiva.Activate()
                Return
            End If
            Dim destinoLibro = If(despues, antes).Libro
            Dim copia As ISheet
            If destinoLibro Is Libro Then
                copia = Libro.Libro.CloneSheet(Libro.Libro.GetSheetIndex(Hoja))
            Else
                Dim n = Hoja.SheetName, k = 2
                Do While destinoLibro.Libro.GetSheetIndex(n) >= 0
                    n = Hoja.SheetName & " (" & k & ")" : k += 1
                Loop
                copia = destinoLibro.Libro.CreateSheet(n)
                Motor.CopiarHoja(Hoja, copia)
            End If
            Dim l = destinoLibro.Libro
            Dim pos = If(despues IsNot Nothing, l.GetSheetIndex(despues.Hoja) + 1, l.GetSheetIndex(antes.Hoja))
            l.SetSheetOrder(copia.SheetName, Math.Min(pos, l.NumberOfSheets - 1))
            destinoLibro.Hoja(copia).Activate()
        End Sub

        Public Sub ExportAsFixedFormat(Type As XlFixedFormatType, Optional Filename As Object = Nothing, Optional Quality As Object = Nothing,
                                       Optional IncludeDocProperties As Object = Nothing, Optional IgnorePrintAreas As Object = Nothing,
                                       Optional From As Object = Nothing, Optional [To] As Object = Nothing, Optional OpenAfterPublish As Object = Nothing,
                                       Optional FixedFormatExtClassPtr As Object = Nothing)
            ' Type, Quality, IncludeDocProperties, From, To and OpenAfterPublish are ignored here,
            ' so the output is always a PDF of the whole sheet, whereas Excel honours them
            ' (xlTypeXPS, a page range, opening the file).
            PdfHojas.Exportar(New List(Of Worksheet) From {Me}, CStr(Filename), Motor.SinValor(IgnorePrintAreas) IsNot Nothing AndAlso CBool(IgnorePrintAreas))
        End Sub

        Public ReadOnly Property PageSetup As PageSetup
            Get
                Return New PageSetup(Me)
            End Get
        End Property

        Public ReadOnly Property HPageBreaks As HPageBreaks
            Get
                Return New HPageBreaks(Me)
            End Get
        End Property

        Public Sub ResetAllPageBreaks()
            ' Only horizontal breaks are removed here, whereas Excel's ResetAllPageBreaks also
            ' resets the vertical ones.
            For Each f In Hoja.RowBreaks.ToArray()
                Hoja.RemoveRowBreak(f)
            Next
        End Sub

        Public ReadOnly Property ListObjects As ListObjects
            Get
                Return New ListObjects(Me)
            End Get
        End Property

        Public Function Pictures(Optional Index As Object = Nothing) As Object
            ' Index is ignored and the whole collection comes back, whereas Excel with an index
            ' returns that single picture.
            Return New Pictures(Me)
        End Function

        Public Property AutoFilterMode As Boolean
            Get
                If FiltroRango IsNot Nothing Then Return True
                Dim x = TryCast(Hoja, XSSFSheet)
                Return x IsNot Nothing AndAlso x.GetCTWorksheet().autoFilter IsNot Nothing
            End Get
            Set(value As Boolean)
                If value Then Return
                ShowAllData()
                Criterios.Clear()
                FiltroRango = Nothing
                Dim x = TryCast(Hoja, XSSFSheet)
                If x IsNot Nothing Then x.GetCTWorksheet().autoFilter = Nothing
            End Set
        End Property

        ''' <summary>Hay filas ocultas por el autofiltro.</summary>
        Public ReadOnly Property FilterMode As Boolean
            Get
                Return OcultasPorFiltro.Count > 0
            End Get
        End Property

        Public Sub ShowAllData()
            ' With nothing filtered this quietly does nothing, whereas Excel raises an error when
            ' ShowAllData is called on a sheet that isn't filtered.
            For Each f In OcultasPorFiltro
                Dim r = Hoja.GetRow(f)
                If r IsNot Nothing Then r.ZeroHeight = False
            Next
            OcultasPorFiltro.Clear()
            Criterios.Clear()
        End Sub

        ''' <summary>Oculta las filas del rango de filtro que no cumplen todos los criterios.</summary>
        Friend Sub AplicarFiltro()
            For Each f In OcultasPorFiltro
                Dim r = Hoja.GetRow(f)
                If r IsNot Nothing Then r.ZeroHeight = False
            Next
            OcultasPorFiltro.Clear()
            If FiltroRango Is Nothing Then Return
            For f = FiltroRango.FirstRow + 1 To Math.Min(FiltroRango.LastRow, Hoja.LastRowNum)
                Dim r = Hoja.GetRow(f)
                Dim visible = True
                For Each par In Criterios
                    Dim t = Motor.Texto(r?.GetCell(FiltroRango.FirstColumn + par.Key - 1)).Trim()
                    If Not par.Value.Contains(t) Then visible = False : Exit For
                Next
                If Not visible Then
                    If r Is Nothing Then r = Hoja.CreateRow(f)
                    r.ZeroHeight = True
                    OcultasPorFiltro.Add(f)
                End If
            Next
        End Sub
    End Class

    ''' <summary>Configuración de página, guardada en la hoja NPOI (y usada por la exportación a PDF).</summary>
    Public Class PageSetup
        Private ReadOnly _h As Worksheet

        Friend Sub New(h As Worksheet)
            _h = h
        End Sub

        Private ReadOnly Property S As ISheet
            Get
                Return _h.Hoja
            End Get
        End Property

        Public Property PrintArea As String
            Get
                Dim a = _h.Libro.Libro.GetPrintArea(_h.Libro.Libro.GetSheetIndex(S))
                If a Is Nothing Then Return ""
                Return a.Substring(a.IndexOf("!"c) + 1)
            End Get
            Set(value As String)
                Dim i = _h.Libro.Libro.GetSheetIndex(S)
                If String.IsNullOrEmpty(value) Then
                    _h.Libro.Libro.RemovePrintArea(i)
                Else
                    _h.Libro.Libro.SetPrintArea(i, value.Replace("$", ""))
                End If
            End Set
        End Property

        Public Property PrintTitleRows As String
            Get
                Return If(S.RepeatingRows Is Nothing, "", "$" & (S.RepeatingRows.FirstRow + 1) & ":$" & (S.RepeatingRows.LastRow + 1))
            End Get
            Set(value As String)
                S.RepeatingRows = If(String.IsNullOrEmpty(value), Nothing, CellRangeAddress.ValueOf(value.Replace("$", "")))
            End Set
        End Property

        Public Property Orientation As XlPageOrientation
            Get
                Return If(S.PrintSetup.Landscape, XlPageOrientation.xlLandscape, XlPageOrientation.xlPortrait)
            End Get
            Set(value As XlPageOrientation)
                S.PrintSetup.Landscape = (value = XlPageOrientation.xlLandscape)
            End Set
        End Property

        Public Property PaperSize As XlPaperSize
            Get
                Return CType(CInt(S.PrintSetup.PaperSize), XlPaperSize)
            End Get
            Set(value As XlPaperSize)
                S.PrintSetup.PaperSize = CShort(value)
            End Set
        End Property

        ''' <summary>Porcentaje de escala, o False para ajustar a páginas (FitToPages*).</summary>
        Public Property Zoom As Object
            Get
                Return If(S.FitToPage, CObj(False), CObj(CInt(S.PrintSetup.Scale)))
            End Get
            Set(value As Object)
                If TypeOf value Is Boolean AndAlso Not CBool(value) Then
                    S.FitToPage = True
                Else
                    S.FitToPage = False
                    ' There is no range check here, whereas Excel rejects a Zoom outside 10 to
                    ' 400.
                    S.PrintSetup.Scale = CShort(value)
                End If
            End Set
        End Property

        Public Property FitToPagesWide As Object
            Get
                Return CInt(S.PrintSetup.FitWidth)
            End Get
            Set(value As Object)
                S.PrintSetup.FitWidth = If(TypeOf value Is Boolean, 0S, CShort(value))
            End Set
        End Property

        Public Property FitToPagesTall As Object
            Get
                Return CInt(S.PrintSetup.FitHeight)
            End Get
            Set(value As Object)
                S.PrintSetup.FitHeight = If(TypeOf value Is Boolean, 0S, CShort(value))
            End Set
        End Property

        Public Property CenterHorizontally As Boolean
            Get
                Return S.HorizontallyCenter
            End Get
            Set(value As Boolean)
                S.HorizontallyCenter = value
            End Set
        End Property

        ''' <summary>Márgenes en puntos (NPOI los guarda en pulgadas).</summary>
        Public Property LeftMargin As Double
            Get
                Return S.GetMargin(MarginType.LeftMargin) * 72
            End Get
            Set(value As Double)
                S.SetMargin(MarginType.LeftMargin, value / 72)
            End Set
        End Property

        Public Property RightMargin As Double
            Get
                Return S.GetMargin(MarginType.RightMargin) * 72
            End Get
            Set(value As Double)
                S.SetMargin(MarginType.RightMargin, value / 72)
            End Set
        End Property

        Public Property RightHeader As String
            Get
                Return S.Header.Right
            End Get
            Set(value As String)
                S.Header.Right = value
            End Set
        End Property

        Public Property RightFooter As String
            Get
                Return S.Footer.Right
            End Get
            Set(value As String)
                S.Footer.Right = value
            End Set
        End Property
    End Class

    Public Class HPageBreaks
        Private ReadOnly _h As Worksheet

        Friend Sub New(h As Worksheet)
            _h = h
        End Sub

        ''' <summary>Salto de página encima de la fila de <paramref name="Before"/>.</summary>
        Public Function Add(Before As Object) As Object
            Dim r = DirectCast(Before, Range)
            ' The given Range comes back rather than an HPageBreak, unlike Excel.
            If r.F1 > 1 Then _h.Hoja.SetRowBreak(r.F1 - 2)
            Return r
        End Function
    End Class

    Public Class ListObjects
        Private ReadOnly _h As Worksheet

        Friend Sub New(h As Worksheet)
            _h = h
        End Sub

        ''' <summary>Tabla sobre un rango: queda con autofiltro en la cabecera.</summary>
        Public Function Add(Optional SourceType As XlListObjectSourceType = XlListObjectSourceType.xlSrcRange, Optional Source As Object = Nothing,
                            Optional LinkSource As Object = Nothing, Optional XlListObjectHasHeaders As Object = Nothing,
                            Optional Destination As Object = Nothing, Optional TableStyleName As Object = Nothing) As ListObject
            Dim r = DirectCast(Source, Range)
            ' SourceType, LinkSource, XlListObjectHasHeaders and Destination are ignored, and no
            ' real table is created, only an autofilter over Source; Name stays Nothing, whereas
            ' Excel names a new table (Table1 and so on).
            _h.FiltroRango = New CellRangeAddress(r.F1 - 1, r.F2 - 1, r.C1 - 1, r.C2 - 1)
            _h.Hoja.SetAutoFilter(_h.FiltroRango)
            Return New ListObject With {.Range = r, .TableStyle = CStr(Motor.SinValor(TableStyleName))}
        End Function
    End Class

    Public Class ListObject
        Public Property Name As String
        Public Property Range As Range
        Public Property TableStyle As Object
    End Class

    ''' <summary>Imágenes de la hoja (late-bound: Pictures.Insert(ruta) con Left/Top/Width/Height en puntos).</summary>
    Public Class Pictures
        Private ReadOnly _h As Worksheet

        Friend Sub New(h As Worksheet)
            _h = h
        End Sub

        Public Function Insert(Filename As String, Optional Converter As Object = Nothing) As Picture
            Dim bytes = File.ReadAllBytes(Filename)
            ' Any extension other than .png is embedded as JPEG, whereas Excel reads the file's
            ' actual format.
            Dim tipo = If(Path.GetExtension(Filename).ToLowerInvariant() = ".png", PictureType.PNG, PictureType.JPEG)
            Dim idx = _h.Libro.Libro.AddPicture(bytes, tipo)
            Dim anc = _h.Libro.Libro.GetCreationHelper().CreateClientAnchor()
            anc.Col1 = _h.SelColumna - 1 : anc.Row1 = _h.SelFila - 1
            Dim p = _h.Hoja.CreateDrawingPatriarch().CreatePicture(anc, idx)
            Dim tam = p.GetImageDimension()
            Return New Picture(_h, anc) With {.AnchoInicial = tam.Width * 0.75, .AltoInicial = tam.Height * 0.75}
        End Function
    End Class

    Public Class Picture
        Private ReadOnly _h As Worksheet
        Private ReadOnly _anc As IClientAnchor
        ''' <summary>
        ''' Left and Top start at 0 and read back only what was set, though the picture is anchored
        ''' at the selected cell; Excel reports its real position in points.
        ''' </summary>
        Private _left, _top As Double
        Friend AnchoInicial, AltoInicial As Double
        Private _ancho, _alto As Double

        Friend Sub New(h As Worksheet, anc As IClientAnchor)
            _h = h : _anc = anc
        End Sub

        Public Property Left As Double
            Get
                Return _left
            End Get
            Set(value As Double)
                _left = value : Recolocar()
            End Set
        End Property

        Public Property Top As Double
            Get
                Return _top
            End Get
            Set(value As Double)
                _top = value : Recolocar()
            End Set
        End Property

        Public Property Width As Double
            Get
                Return If(_ancho > 0, _ancho, AnchoInicial)
            End Get
            Set(value As Double)
                _ancho = value : Recolocar()
            End Set
        End Property

        Public Property Height As Double
            Get
                Return If(_alto > 0, _alto, AltoInicial)
            End Get
            Set(value As Double)
                _alto = value : Recolocar()
            End Set
        End Property

        ''' <summary>Lleva la posición y el tamaño en puntos al ancla de celdas de NPOI.</summary>
        Private Sub Recolocar()
            Dim c1 = 0, r1 = 0, c2 = 0, r2 = 0
            Dim x = _left, y = _top
            Do While c1 < 255 AndAlso x >= AnchoColumna(c1) : x -= AnchoColumna(c1) : c1 += 1 : Loop
            Do While r1 < 65535 AndAlso y >= AltoFila(r1) : y -= AltoFila(r1) : r1 += 1 : Loop
            Dim x2 = _left + Width, y2 = _top + Height
            Do While c2 < 255 AndAlso x2 >= AnchoColumna(c2) : x2 -= AnchoColumna(c2) : c2 += 1 : Loop
            Do While r2 < 65535 AndAlso y2 >= AltoFila(r2) : y2 -= AltoFila(r2) : r2 += 1 : Loop
            _anc.Col1 = c1 : _anc.Row1 = r1 : _anc.Col2 = c2 : _anc.Row2 = r2
            ' In .xls no offsets inside cells are written, so the picture snaps to cell corners,
            ' whereas Excel places it exactly.
            Dim emu = If(_h.Libro.EsXls, 0, 12700)
            If emu > 0 Then
                _anc.Dx1 = CInt(x * emu) : _anc.Dy1 = CInt(y * emu) : _anc.Dx2 = CInt(x2 * emu) : _anc.Dy2 = CInt(y2 * emu)
            End If
        End Sub

        Private Function AnchoColumna(c As Integer) As Double
            Return Math.Max(1, _h.Hoja.GetColumnWidthInPixels(c) * 0.75)
        End Function

        Private Function AltoFila(f As Integer) As Double
            Dim r = _h.Hoja.GetRow(f)
            Return Math.Max(1, If(r Is Nothing, _h.Hoja.DefaultRowHeightInPoints, r.HeightInPoints))
        End Function
    End Class

End Namespace
