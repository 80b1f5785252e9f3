' Stand-in for Microsoft.Office.Interop.Excel (no registry serves the Office PIA): shared helpers
' that read and write NPOI cells, parse A1 addresses, convert colours and save .xlsx/.xls/.csv.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports NPOI.XSSF.UserModel
Imports NPOI.HSSF.UserModel

Namespace Microsoft.Office.Interop.Excel

    Friend Module Motor

        ''' <summary>Nothing para argumentos omitidos (Type.Missing / Missing.Value).</summary>
        Friend Function SinValor(v As Object) As Object
            If TypeOf v Is System.Reflection.Missing Then Return Nothing
            Return v
        End Function

        Friend Function NumeroColumna(letras As String) As Integer
            Dim n = 0
            For Each ch In letras.Trim().Replace("$", "").ToUpperInvariant()
                n = n * 26 + (AscW(ch) - AscW("A"c) + 1)
            Next
            Return n
        End Function

        Friend Function LetraColumna(n As Integer) As String
            Dim s = ""
            Do While n > 0
                Dim m = (n - 1) Mod 26
                s = ChrW(AscW("A"c) + m) & s
                n = (n - 1) \ 26
            Loop
            Return s
        End Function

        ''' <summary>Columna dada como número o como letras ("C").</summary>
        Friend Function Columna(v As Object) As Integer
            If TypeOf v Is String Then
                Dim s = CStr(v)
                Dim n As Integer
                If Integer.TryParse(s, n) Then Return n
                Return NumeroColumna(s)
            End If
            Return CInt(v)
        End Function

        Private ReadOnly ReCelda As New Regex("^\$?([A-Za-z]{1,3})\$?(\d+)$")
        Private ReadOnly ReFilas As New Regex("^\$?(\d+)$")
        Private ReadOnly ReColumnas As New Regex("^\$?([A-Za-z]{1,3})$")

        ''' <summary>Rango de una dirección A1: "B3", "A1:C9", "7:12", "J:J", "DW:EA".</summary>
        Friend Function Analizar(hoja As Worksheet, texto As String) As Range
            ' Only A1-style addresses are parsed here; defined names, sheet-qualified addresses
            ' such as Sheet1!A1, R1C1 and comma-joined unions, which Excel's Range accepts, throw
            ' instead.
            Dim partes = texto.Trim().Split(":"c)
            Dim a = partes(0).Trim()
            Dim b = If(partes.Length > 1, partes(1).Trim(), a)
            If ReFilas.IsMatch(a) AndAlso ReFilas.IsMatch(b) Then
                Return New Range(hoja, CInt(a.Replace("$", "")), 1, CInt(b.Replace("$", "")), hoja.MaxColumnas, TipoRango.Filas)
            End If
            If ReColumnas.IsMatch(a) AndAlso ReColumnas.IsMatch(b) Then
                Return New Range(hoja, 1, NumeroColumna(a), hoja.MaxFilas, NumeroColumna(b), TipoRango.Columnas)
            End If
            Dim ma = ReCelda.Match(a), mb = ReCelda.Match(b)
            If Not ma.Success OrElse Not mb.Success Then Throw New System.Runtime.InteropServices.COMException("Dirección no válida: " & texto, &H800A03EC)
            Return New Range(hoja, CInt(ma.Groups(2).Value), NumeroColumna(ma.Groups(1).Value), CInt(mb.Groups(2).Value), NumeroColumna(mb.Groups(1).Value), TipoRango.Celdas)
        End Function

        ''' <summary>Valor de una celda como lo da Excel: Double, String, Boolean, Date o Nothing.</summary>
        Friend Function Leer(celda As ICell, fechas As Boolean) As Object
            If celda Is Nothing Then Return Nothing
            Dim tipo = celda.CellType
            If tipo = CellType.Formula Then
                Try
                    celda.Sheet.Workbook.GetCreationHelper().CreateFormulaEvaluator().EvaluateFormulaCell(celda)
                Catch
                End Try
                tipo = celda.CachedFormulaResultType
            End If
            Select Case tipo
                Case CellType.Numeric
                    If fechas AndAlso DateUtil.IsCellDateFormatted(celda) Then Return celda.DateCellValue
                    Return celda.NumericCellValue
                Case CellType.String
                    Return celda.StringCellValue
                Case CellType.Boolean
                    Return celda.BooleanCellValue
                Case CellType.Error
                    ' Error cells give NPOI's error code as an Integer, which differs from the
                    ' error values Excel returns.
                    Return CInt(celda.ErrorCellValue)
                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>Escribe como Excel: "=..." es fórmula, "" o Nothing vacían la celda.</summary>
        Friend Sub Escribir(celda As ICell, v As Object, libro As Workbook)
            If TypeOf v Is Range Then v = DirectCast(v, Range).Value
            If v Is Nothing OrElse TypeOf v Is DBNull Then
                celda.SetBlank()
                Return
            End If
            Select Case True
                Case TypeOf v Is String
                    Dim s = CStr(v)
                    If s = "" Then
                        celda.SetBlank()
                    ElseIf s.StartsWith("=") AndAlso s.Length > 1 Then
                        Try
                            celda.SetCellFormula(s.Substring(1))
                        Catch
                            ' A formula NPOI cannot parse is kept as text, whereas Excel raises an
                            ' error.
                            celda.SetCellValue(s)
                        End Try
                    Else
                        ' Text is stored as given, so "123" stays a string, whereas Excel converts
                        ' such a value to a number or date as if it were typed into the cell.
                        celda.SetCellValue(s)
                    End If
                Case TypeOf v Is Boolean
                    celda.SetCellValue(CBool(v))
                Case TypeOf v Is Date
                    celda.SetCellValue(CDate(v))
                    If Not DateUtil.IsCellDateFormatted(celda) Then
                        ' Dates get a fixed dd/mm/yyyy format here, rather than the system short
                        ' date format that Excel applies.
                        celda.CellStyle = libro.EstiloDerivado(celda.CellStyle, "fecha", Sub(st) st.DataFormat = libro.Libro.CreateDataFormat().GetFormat("dd/mm/yyyy"))
                    End If
                Case TypeOf v Is Byte, TypeOf v Is Short, TypeOf v Is Integer, TypeOf v Is Long, TypeOf v Is Single,
                     TypeOf v Is Double, TypeOf v Is Decimal, TypeOf v Is SByte, TypeOf v Is UShort, TypeOf v Is UInteger, TypeOf v Is ULong
                    celda.SetCellValue(Convert.ToDouble(v, CultureInfo.InvariantCulture))
                Case Else
                    celda.SetCellValue(Convert.ToString(v, CultureInfo.CurrentCulture))
            End Select
        End Sub

        ''' <summary>Texto mostrado de la celda (formato numérico aplicado).</summary>
        Friend Function Texto(celda As ICell) As String
            If celda Is Nothing Then Return ""
            Dim ev = celda.Sheet.Workbook.GetCreationHelper().CreateFormulaEvaluator()
            Try
                Return New DataFormatter(CultureInfo.CurrentCulture).FormatCellValue(celda, ev)
            Catch
                Return Convert.ToString(Leer(celda, True), CultureInfo.CurrentCulture)
            End Try
        End Function

        ''' <summary>Color de Excel (BGR de RGB()) a bytes R, G, B.</summary>
        Friend Function ABytes(color As Object) As Byte()
            Dim v = CLng(color) And &HFFFFFFL
            Return New Byte() {CByte(v And &HFF), CByte((v >> 8) And &HFF), CByte((v >> 16) And &HFF)}
        End Function

        Friend Function AColorExcel(rgb As Byte()) As Integer
            If rgb Is Nothing OrElse rgb.Length < 3 Then Return 0
            Return rgb(0) Or (CInt(rgb(1)) << 8) Or (CInt(rgb(2)) << 16)
        End Function

        ''' <summary>Índice de paleta más cercano (para .xls y formatos condicionales).</summary>
        Friend Function IndicePaleta(libro As IWorkbook, rgb As Byte()) As Short
            Dim hs = TryCast(libro, HSSFWorkbook)
            If hs IsNot Nothing Then
                Dim c = hs.GetCustomPalette().FindSimilarColor(rgb(0), rgb(1), rgb(2))
                If c IsNot Nothing Then Return c.Indexed
            End If
            Dim mejor As Short = IndexedColors.Black.Index, dist = Integer.MaxValue
            For Each par In NPOI.HSSF.Util.HSSFColor.GetIndexHash()
                Dim t = par.Value.GetTriplet()
                Dim d = (t(0) - rgb(0)) ^ 2 + (t(1) - rgb(1)) ^ 2 + (t(2) - rgb(2)) ^ 2
                If d < dist Then dist = CInt(d) : mejor = CShort(par.Key)
            Next
            Return mejor
        End Function

        Friend Sub GuardarLibro(libro As Workbook, ruta As String, formato As Integer)
            Dim dir = Path.GetDirectoryName(ruta)
            If dir <> "" AndAlso Not Directory.Exists(dir) Then
                Throw New System.Runtime.InteropServices.COMException("No se puede acceder a '" & ruta & "'.", &H800A03EC)
            End If
            If formato = XlFileFormat.xlCSV OrElse formato = XlFileFormat.xlCSVUTF8 Then
                GuardarCsv(If(libro.HojaActiva, libro.Hoja(libro.Libro.GetSheetAt(0))), ruta, formato = XlFileFormat.xlCSVUTF8)
                Return
            End If
            ' Every format code other than the two CSV ones and xlWorkbookNormal is written as
            ' .xlsx, whereas Excel writes the format asked for.
            Dim quiereXls = (formato = XlFileFormat.xlWorkbookNormal)
            Dim destino As IWorkbook = libro.Libro
            If quiereXls <> libro.EsXls Then
                ' Cambio de formato: las hojas se copian a un libro del otro tipo.
                destino = If(quiereXls, CType(New HSSFWorkbook(), IWorkbook), New XSSFWorkbook())
                For i = 0 To libro.Libro.NumberOfSheets - 1
                    Dim s = libro.Libro.GetSheetAt(i)
                    CopiarHoja(s, destino.CreateSheet(s.SheetName))
                Next
            End If
            Try
                ' Las fórmulas se guardan con su resultado calculado, como hace Excel.
                destino.GetCreationHelper().CreateFormulaEvaluator().EvaluateAll()
            Catch
            End Try
            Using fs As New FileStream(ruta, FileMode.Create, FileAccess.Write)
                destino.Write(fs)
            End Using
        End Sub

        ''' <summary>Copia valores, fórmulas, estilos (si se puede), combinadas, anchos y altos a otra hoja.</summary>
        Friend Sub CopiarHoja(origen As ISheet, destino As ISheet)
            ' Only cells, styles, row heights, hidden rows and columns, widths and merged regions
            ' are copied, whereas Excel's sheet copy also brings page setup, pictures and
            ' conditional formats.
            Dim estilos As New Dictionary(Of Short, ICellStyle)
            Dim maxCol = 0
            For f = origen.FirstRowNum To origen.LastRowNum
                Dim fo = origen.GetRow(f)
                If fo Is Nothing Then Continue For
                Dim fd = destino.CreateRow(f)
                If fo.IsFormatted OrElse fo.Height <> origen.DefaultRowHeight Then fd.Height = fo.Height
                fd.ZeroHeight = fo.ZeroHeight
                For Each co In fo.Cells
                    Dim cd = fd.CreateCell(co.ColumnIndex)
                    maxCol = Math.Max(maxCol, co.ColumnIndex)
                    CopiarCelda(co, cd, True, True, estilos)
                Next
            Next
            For c = 0 To maxCol
                destino.SetColumnWidth(c, origen.GetColumnWidth(c))
                destino.SetColumnHidden(c, origen.IsColumnHidden(c))
            Next
            For Each region In origen.MergedRegions
                destino.AddMergedRegion(region.Copy())
            Next
        End Sub

        Friend Sub CopiarCelda(co As ICell, cd As ICell, valores As Boolean, formatos As Boolean, estilos As Dictionary(Of Short, ICellStyle), Optional dFilas As Integer = 0, Optional dCols As Integer = 0)
            If formatos Then
                If co.Sheet.Workbook Is cd.Sheet.Workbook Then
                    cd.CellStyle = co.CellStyle
                Else
                    Dim st As ICellStyle = Nothing
                    If Not estilos.TryGetValue(co.CellStyle.Index, st) Then
                        st = cd.Sheet.Workbook.CreateCellStyle()
                        Try
                            st.CloneStyleFrom(co.CellStyle)
                        Catch
                            ' Entre .xls y .xlsx NPOI no clona el estilo completo.
                            st.DataFormat = cd.Sheet.Workbook.CreateDataFormat().GetFormat(co.CellStyle.GetDataFormatString())
                            st.Alignment = co.CellStyle.Alignment
                            st.WrapText = co.CellStyle.WrapText
                        End Try
                        estilos(co.CellStyle.Index) = st
                    End If
                    cd.CellStyle = st
                End If
            End If
            If Not valores Then Return
            Select Case co.CellType
                Case CellType.Formula
                    Try
                        cd.SetCellFormula(DesplazarFormula(co.CellFormula, dFilas, dCols))
                    Catch
                        cd.SetCellValue(Texto(co))
                    End Try
                Case CellType.Numeric : cd.SetCellValue(co.NumericCellValue)
                Case CellType.String : cd.SetCellValue(co.StringCellValue)
                Case CellType.Boolean : cd.SetCellValue(co.BooleanCellValue)
                Case Else : cd.SetBlank()
            End Select
        End Sub

        Private ReadOnly ReRef As New Regex("(?<![A-Za-z_\d\.])(\$?)([A-Z]{1,3})(\$?)(\d+)(?![\d\(A-Za-z_])")

        ''' <summary>Mueve las referencias relativas de una fórmula, como Excel al copiar.</summary>
        Friend Function DesplazarFormula(formula As String, dFilas As Integer, dCols As Integer) As String
            If dFilas = 0 AndAlso dCols = 0 Then Return formula
            Return ReRef.Replace(formula, Function(m)
                                              Dim col = m.Groups(2).Value, fila = CInt(m.Groups(4).Value)
                                              ' A relative reference moved past row 1 or column A
                                              ' is clamped there, whereas Excel turns it into
                                              ' #REF!.
                                              If m.Groups(1).Value = "" Then col = LetraColumna(Math.Max(1, NumeroColumna(col) + dCols))
                                              If m.Groups(3).Value = "" Then fila = Math.Max(1, fila + dFilas)
                                              Return m.Groups(1).Value & col & m.Groups(3).Value & fila
                                          End Function)
        End Function

        Private Sub GuardarCsv(hoja As Worksheet, ruta As String, utf8 As Boolean)
            Dim sb As New StringBuilder()
            Dim s = hoja.Hoja
            Dim ultimaCol = hoja.UltimaColumnaUsada()
            For f = 0 To s.LastRowNum
                Dim fila = s.GetRow(f)
                Dim campos As New List(Of String)
                For c = 0 To ultimaCol - 1
                    Dim t = Texto(fila?.GetCell(c))
                    If t.IndexOfAny(New Char() {","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then t = """" & t.Replace("""", """""") & """"
                    campos.Add(t)
                Next
                sb.Append(String.Join(",", campos)).Append(ControlChars.CrLf)
            Next
            File.WriteAllText(ruta, sb.ToString(), If(utf8, CType(New UTF8Encoding(True), Encoding), Encoding.GetEncoding(1252)))
        End Sub

    End Module

End Namespace
