' Stand-in for Microsoft.Office.Interop.Excel (no registry serves the Office PIA): Range and its
' formatting objects (Font, Interior, Borders, Border, FormatConditions), acting on NPOI cells.
' Item is the default member and returns Object, as in the PIA, so ws.Cells(r, c).X is late-bound.
Imports System.Runtime.InteropServices
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports NPOI.XSSF.UserModel

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>
    ''' Imitates Excel's Range and its Font, Interior, Borders, Border and FormatConditions objects
    ''' on top of an NPOI sheet. Each Range holds 1-based corner rows and columns plus a kind
    ''' (cells, rows or columns), and every read or write becomes NPOI cell, row, style,
    ''' merged-region or conditional-formatting calls, creating rows and cells as needed. Formatting
    ''' setters go through AplicarEstilo, which swaps each cell's style for one the workbook derives
    ''' under a text key; Font and Border use that same step. Whole-row and whole-column ranges are
    ''' cut down to the sheet's used area before they are walked.
    ''' </summary>
    Friend Enum TipoRango
        Celdas
        Filas
        Columnas
    End Enum

    Friend Enum Lado
        Izquierda
        Derecha
        Arriba
        Abajo
    End Enum

    Public Class Range
        Implements IEnumerable

        Friend ReadOnly Hoja As Worksheet
        Friend ReadOnly F1, C1, F2, C2 As Integer
        Friend ReadOnly Tipo As TipoRango

        Friend Sub New(hoja As Worksheet, f1 As Integer, c1 As Integer, f2 As Integer, c2 As Integer, tipo As TipoRango)
            Me.Hoja = hoja
            Me.F1 = f1 : Me.C1 = c1 : Me.F2 = f2 : Me.C2 = c2
            Me.Tipo = tipo
        End Sub

        Private ReadOnly Property S As ISheet
            Get
                Return Hoja.Hoja
            End Get
        End Property

        Private ReadOnly Property App As Application
            Get
                Return Hoja.Libro.App
            End Get
        End Property

        ' Los rangos de filas o columnas enteras se recorren solo hasta donde la hoja tiene datos.
        Private ReadOnly Property FilaFinUsada As Integer
            Get
                ' Unlike Excel, where an entire column's Value is a full-height array, whole-row
                ' and whole-column ranges here stop at the last used row (and ColFinUsada at the
                ' last used column), so reads, writes and formatting only reach the used area.
                Return If(F2 >= Hoja.MaxFilas, Math.Max(F1, S.LastRowNum + 1), F2)
            End Get
        End Property

        Private ReadOnly Property ColFinUsada As Integer
            Get
                Return If(C2 >= Hoja.MaxColumnas, Math.Max(C1, Hoja.UltimaColumnaUsada()), C2)
            End Get
        End Property

        Friend Function Celda(f As Integer, c As Integer, crear As Boolean) As ICell
            Dim r = S.GetRow(f - 1)
            If r Is Nothing Then
                If Not crear Then Return Nothing
                r = S.CreateRow(f - 1)
            End If
            Dim x = r.GetCell(c - 1)
            If x Is Nothing AndAlso crear Then
                x = r.CreateCell(c - 1)
                ' Una celda nueva toma el estilo de su fila o de su columna, como en Excel.
                Dim st = If(r.RowStyle, S.GetColumnStyle(c - 1))
                If st IsNot Nothing Then x.CellStyle = st
            End If
            Return x
        End Function

        Friend Iterator Function CeldasExistentes() As IEnumerable(Of ICell)
            For f = F1 To FilaFinUsada
                Dim r = S.GetRow(f - 1)
                If r Is Nothing Then Continue For
                For c = C1 To Math.Min(ColFinUsada, r.LastCellNum)
                    Dim x = r.GetCell(c - 1)
                    If x IsNot Nothing Then Yield x
                Next
            Next
        End Function

        Private Iterator Function CeldasCreadas() As IEnumerable(Of ICell)
            For f = F1 To FilaFinUsada
                For c = C1 To ColFinUsada
                    Yield Celda(f, c, True)
                Next
            Next
        End Function

        ''' <summary>Celda, fila o columna relativa al rango; en Rows/Columns, la fila o columna n-ésima o "5:9", "C", "B:D".</summary>
        Default Public Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Object
            Get
                Return Elemento(RowIndex, Motor.SinValor(ColumnIndex))
            End Get
            Set(value As Object)
                Elemento(RowIndex, Motor.SinValor(ColumnIndex)).Value = value
            End Set
        End Property

        Private Function Elemento(fila As Object, col As Object) As Range
            If col IsNot Nothing Then
                Dim f = F1 + CInt(fila) - 1, c = C1 + Motor.Columna(col) - 1
                Return New Range(Hoja, f, c, f, c, TipoRango.Celdas)
            End If
            Select Case Tipo
                Case TipoRango.Filas
                    If TypeOf fila Is String Then
                        Dim t = CStr(fila)
                        If Not t.Contains(":") Then t &= ":" & t
                        Return Motor.Analizar(Hoja, t)
                    End If
                    Dim f = F1 + CInt(fila) - 1
                    Return New Range(Hoja, f, C1, f, C2, TipoRango.Filas)
                Case TipoRango.Columnas
                    If TypeOf fila Is String AndAlso Not IsNumeric(fila) Then
                        Dim t = CStr(fila)
                        If Not t.Contains(":") Then t &= ":" & t
                        Return Motor.Analizar(Hoja, t)
                    End If
                    Dim c = C1 + CInt(fila) - 1
                    Return New Range(Hoja, F1, c, F2, c, TipoRango.Columnas)
                Case Else
                    If TypeOf fila Is String AndAlso Not IsNumeric(fila) Then Return Motor.Analizar(Hoja, CStr(fila))
                    Dim n = CInt(fila) - 1, ancho = C2 - C1 + 1
                    Dim fc = F1 + n \ ancho, cc = C1 + n Mod ancho
                    Return New Range(Hoja, fc, cc, fc, cc, TipoRango.Celdas)
            End Select
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim l As New List(Of Range)
            Select Case Tipo
                Case TipoRango.Filas
                    For f = F1 To FilaFinUsada : l.Add(New Range(Hoja, f, C1, f, C2, TipoRango.Filas)) : Next
                Case TipoRango.Columnas
                    For c = C1 To ColFinUsada : l.Add(New Range(Hoja, F1, c, F2, c, TipoRango.Columnas)) : Next
                Case Else
                    For f = F1 To FilaFinUsada
                        For c = C1 To ColFinUsada : l.Add(New Range(Hoja, f, c, f, c, TipoRango.Celdas)) : Next
                    Next
            End Select
            Return l.GetEnumerator()
        End Function

        '---------------------------------------------------------------- valores

        ''' <summary>Valor de la celda, o matriz Object(1 To filas, 1 To columnas) si hay varias.</summary>
        Public Property Value As Object
            Get
                Return Valores(True)
            End Get
            Set(value As Object)
                PonerValores(value)
            End Set
        End Property

        ''' <summary>Como Value, pero las fechas como número de serie.</summary>
        Public Property Value2 As Object
            Get
                Return Valores(False)
            End Get
            Set(value As Object)
                PonerValores(value)
            End Set
        End Property

        Private Function Valores(fechas As Boolean) As Object
            If F1 = FilaFinUsada AndAlso C1 = ColFinUsada Then Return Motor.Leer(Celda(F1, C1, False), fechas)
            Dim nf = FilaFinUsada - F1 + 1, nc = ColFinUsada - C1 + 1
            Dim m = Array.CreateInstance(GetType(Object), New Integer() {nf, nc}, New Integer() {1, 1})
            For f = 1 To nf
                For c = 1 To nc
                    m.SetValue(Motor.Leer(Celda(F1 + f - 1, C1 + c - 1, False), fechas), f, c)
                Next
            Next
            Return m
        End Function

        Private Sub PonerValores(v As Object)
            Dim a = TryCast(v, Array)
            If a IsNot Nothing AndAlso a.Rank = 2 Then
                For i = 0 To a.GetLength(0) - 1
                    For j = 0 To a.GetLength(1) - 1
                        ' The whole 2-D array is written from the top-left cell whatever the
                        ' range's size; Excel fills exactly the range, cutting the array or
                        ' padding with #N/A.
                        Motor.Escribir(Celda(F1 + i, C1 + j, True), a.GetValue(a.GetLowerBound(0) + i, a.GetLowerBound(1) + j), Hoja.Libro)
                    Next
                Next
            ElseIf a IsNot Nothing AndAlso Not TypeOf v Is String Then
                ' A 1-D array goes into the first row only, one cell per element from the first
                ' column, even past the range's width; Excel writes it into every row of the
                ' range.
                For j = 0 To a.Length - 1
                    Motor.Escribir(Celda(F1, C1 + j, True), a.GetValue(a.GetLowerBound(0) + j), Hoja.Libro)
                Next
            Else
                For Each x In CeldasCreadas()
                    Motor.Escribir(x, v, Hoja.Libro)
                Next
            End If
        End Sub

        Public Property Formula As Object
            Get
                Dim x = Celda(F1, C1, False)
                ' Only the top-left cell is read here; Excel returns an array of formulas for a
                ' multi-cell range.
                If x IsNot Nothing AndAlso x.CellType = CellType.Formula Then Return "=" & x.CellFormula
                Return If(Convert.ToString(Motor.Leer(x, False), Globalization.CultureInfo.InvariantCulture), "")
            End Get
            Set(value As Object)
                PonerValores(value)
            End Set
        End Property

        Public ReadOnly Property Text As Object
            Get
                Return Motor.Texto(Celda(F1, C1, False))
            End Get
        End Property

        Public Sub ClearContents()
            For Each x In CeldasExistentes().ToList()
                x.SetBlank()
            Next
        End Sub

        '---------------------------------------------------------------- posición

        Public ReadOnly Property Row As Integer
            Get
                Return F1
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return C1
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Select Case Tipo
                    Case TipoRango.Filas : Return F2 - F1 + 1
                    Case TipoRango.Columnas : Return C2 - C1 + 1
                    Case Else : Return (F2 - F1 + 1) * (C2 - C1 + 1)
                End Select
            End Get
        End Property

        Public ReadOnly Property Address(Optional RowAbsolute As Object = Nothing, Optional ColumnAbsolute As Object = Nothing) As String
            Get
                ' RowAbsolute and ColumnAbsolute are ignored, so the address is always absolute;
                ' Excel gives relative parts when they are False.
                Dim a = "$" & Motor.LetraColumna(C1) & "$" & F1
                If F1 = F2 AndAlso C1 = C2 Then Return a
                Return a & ":$" & Motor.LetraColumna(C2) & "$" & F2
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Hoja, F1, C1, F2, C2, TipoRango.Celdas)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Hoja, F1, C1, F2, C2, TipoRango.Filas)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Hoja, F1, C1, F2, C2, TipoRango.Columnas)
            End Get
        End Property

        Public ReadOnly Property EntireColumn As Range
            Get
                Return New Range(Hoja, 1, C1, Hoja.MaxFilas, C2, TipoRango.Columnas)
            End Get
        End Property

        Public ReadOnly Property EntireRow As Range
            Get
                Return New Range(Hoja, F1, 1, F2, Hoja.MaxColumnas, TipoRango.Filas)
            End Get
        End Property

        Public ReadOnly Property Offset(Optional RowOffset As Object = Nothing, Optional ColumnOffset As Object = Nothing) As Range
            Get
                Dim df = If(Motor.SinValor(RowOffset) Is Nothing, 0, CInt(RowOffset)), dc = If(Motor.SinValor(ColumnOffset) Is Nothing, 0, CInt(ColumnOffset))
                Return New Range(Hoja, F1 + df, C1 + dc, F2 + df, C2 + dc, Tipo)
            End Get
        End Property

        ''' <summary>Distancia en puntos desde el borde izquierdo de la hoja.</summary>
        Public ReadOnly Property Left As Double
            Get
                Dim x = 0.0
                For c = 0 To C1 - 2 : x += S.GetColumnWidthInPixels(c) * 0.75 : Next
                Return x
            End Get
        End Property

        Public ReadOnly Property Top As Double
            Get
                Dim y = 0.0
                For f = 0 To F1 - 2
                    Dim r = S.GetRow(f)
                    y += If(r Is Nothing, S.DefaultRowHeightInPoints, r.HeightInPoints)
                Next
                Return y
            End Get
        End Property

        ''' <summary>Ctrl+flecha desde la primera celda: hasta el final del bloque con datos o el siguiente dato.</summary>
        Public ReadOnly Property [End](Direction As XlDirection) As Range
            Get
                Dim df = 0, dc = 0
                Select Case Direction
                    Case XlDirection.xlUp : df = -1
                    Case XlDirection.xlDown : df = 1
                    Case XlDirection.xlToLeft : dc = -1
                    Case Else : dc = 1
                End Select
                Dim f = F1, c = C1
                Dim maxF = Hoja.MaxFilas, maxC = Hoja.MaxColumnas
                ' Más allá de la última fila o columna usada todo está vacío: se salta hasta ahí.
                If df = -1 AndAlso f > S.LastRowNum + 2 Then f = S.LastRowNum + 2
                If dc = -1 Then
                    Dim r = S.GetRow(f - 1)
                    Dim ult = If(r Is Nothing, 0, CInt(r.LastCellNum))
                    If c > ult + 1 Then c = ult + 1
                End If
                Dim lleno = Function(ff As Integer, cc As Integer) Motor.Leer(Celda(ff, cc, False), False) IsNot Nothing
                Dim dentro = Function(ff As Integer, cc As Integer) ff >= 1 AndAlso ff <= maxF AndAlso cc >= 1 AndAlso cc <= maxC
                If Not dentro(f + df, c + dc) Then Return New Range(Hoja, f, c, f, c, TipoRango.Celdas)
                If lleno(f, c) AndAlso lleno(f + df, c + dc) Then
                    Do While dentro(f + df, c + dc) AndAlso lleno(f + df, c + dc)
                        f += df : c += dc
                    Loop
                Else
                    Do
                        f += df : c += dc
                    Loop While dentro(f + df, c + dc) AndAlso Not lleno(f, c) AndAlso
                               Not (df = 1 AndAlso f > S.LastRowNum + 1) AndAlso Not (dc = 1 AndAlso c > Hoja.UltimaColumnaUsada())
                    If df = 1 AndAlso Not lleno(f, c) Then f = maxF
                    If dc = 1 AndAlso Not lleno(f, c) Then c = maxC
                End If
                Return New Range(Hoja, f, c, f, c, TipoRango.Celdas)
            End Get
        End Property

        Public Function [Select]() As Object
            Hoja.Activate()
            ' Only the top-left cell is kept as the selection; Excel selects the whole range.
            Hoja.SelFila = F1 : Hoja.SelColumna = C1
            Return True
        End Function

        '---------------------------------------------------------------- copiar, pegar, insertar

        Public Function Copy(Optional Destination As Object = Nothing) As Object
            Dim destino = TryCast(Motor.SinValor(Destination), Range)
            If destino IsNot Nothing Then
                CopiarEn(destino, XlPasteType.xlPasteAll)
            Else
                ' Without a destination the range is only kept in App.Portapapeles and nothing
                ' reaches the system clipboard, unlike Excel's Copy.
                App.Portapapeles = Me
            End If
            Return True
        End Function

        Public Function PasteSpecial(Optional Paste As XlPasteType = XlPasteType.xlPasteAll, Optional Operation As XlPasteSpecialOperation = XlPasteSpecialOperation.xlPasteSpecialOperationNone,
                                     Optional SkipBlanks As Object = Nothing, Optional Transpose As Object = Nothing) As Object
            ' Operation, SkipBlanks and Transpose are ignored here; Excel honours them.
            If App.Portapapeles Is Nothing Then Throw New COMException("No hay nada copiado.", &H800A03EC)
            App.Portapapeles.CopiarEn(Me, Paste)
            Return True
        End Function

        ''' <summary>Copia este rango sobre la esquina de <paramref name="destino"/>.</summary>
        Friend Sub CopiarEn(destino As Range, modo As XlPasteType)
            ' Only xlPasteFormats turns values off and only xlPasteFormulasAndNumberFormats turns
            ' formats off, so every other paste type, xlPasteValues among them, passes both flags
            ' on; Excel's xlPasteValues pastes no formats.
            Dim valores = modo <> XlPasteType.xlPasteFormats
            Dim formatos = modo <> XlPasteType.xlPasteFormulasAndNumberFormats
            Dim df = destino.F1 - F1, dc = destino.C1 - C1
            Dim estilos As New Dictionary(Of Short, ICellStyle)
            ' Se toma una foto del origen, por si se solapa con el destino.
            Dim origen = CeldasExistentes().Select(Function(x) New With {.F = x.RowIndex + 1, .C = x.ColumnIndex + 1, .X = x}).ToList()
            For Each o In origen
                Dim cd = destino.Celda(o.F + df, o.C + dc, True)
                If modo = XlPasteType.xlPasteFormulasAndNumberFormats Then
                    cd.CellStyle = destino.Hoja.Libro.EstiloDerivado(cd.CellStyle, "nf:" & o.X.CellStyle.GetDataFormatString(),
                                                                     Sub(st) st.DataFormat = destino.Hoja.Libro.Libro.CreateDataFormat().GetFormat(o.X.CellStyle.GetDataFormatString()))
                End If
                Motor.CopiarCelda(o.X, cd, valores, formatos, estilos, df, dc)
            Next
            If Tipo = TipoRango.Filas AndAlso formatos Then
                For f = F1 To FilaFinUsada
                    Dim r = S.GetRow(f - 1)
                    If r Is Nothing Then Continue For
                    Dim rd = If(destino.S.GetRow(f - 1 + df), destino.S.CreateRow(f - 1 + df))
                    rd.Height = r.Height
                Next
            End If
            If formatos Then
                For Each region In S.MergedRegions.ToList()
                    If region.FirstRow >= F1 - 1 AndAlso region.LastRow <= FilaFinUsada - 1 AndAlso region.FirstColumn >= C1 - 1 AndAlso region.LastColumn <= ColFinUsada - 1 Then
                        Dim nueva = New CellRangeAddress(region.FirstRow + df, region.LastRow + df, region.FirstColumn + dc, region.LastColumn + dc)
                        destino.QuitarCombinadas(nueva)
                        destino.S.AddMergedRegion(nueva)
                    End If
                Next
            End If
        End Sub

        ''' <summary>Inserta filas (o columnas) desplazando las de abajo (o a la derecha). Con una copia pendiente inserta las celdas copiadas.</summary>
        Public Function Insert(Optional Shift As Object = Nothing, Optional CopyOrigin As Object = Nothing) As Object
            Dim copiado = App.Portapapeles
            Dim columnas = (Tipo = TipoRango.Columnas) OrElse (Tipo = TipoRango.Celdas AndAlso Motor.SinValor(Shift) IsNot Nothing AndAlso CInt(Shift) = XlDirection.xlToRight)
            If columnas Then
                Dim n = If(copiado IsNot Nothing AndAlso copiado.Tipo = TipoRango.Columnas, copiado.C2 - copiado.C1 + 1, C2 - C1 + 1)
                ' Cells are moved in every row of the sheet, even for a cell range with xlToRight;
                ' Excel moves only the range's rows.
                DesplazarColumnas(C1, n)
                If copiado IsNot Nothing AndAlso copiado.Tipo = TipoRango.Columnas Then
                    Dim desde = If(copiado.Hoja Is Hoja AndAlso copiado.C1 >= C1, copiado.Offset(0, n), copiado)
                    desde.CopiarEn(New Range(Hoja, 1, C1, Hoja.MaxFilas, C1 + n - 1, TipoRango.Columnas), XlPasteType.xlPasteAll)
                End If
                Return True
            End If
            Dim nf = If(copiado IsNot Nothing, copiado.F2 - copiado.F1 + 1, F2 - F1 + 1)
            If copiado IsNot Nothing AndAlso copiado.Tipo <> TipoRango.Filas Then nf = copiado.FilaFinUsada - copiado.F1 + 1
            If F1 - 1 <= S.LastRowNum Then
                ' NPOI pierde al desplazar las combinadas de las filas movidas: se quitan y se vuelven a poner desplazadas.
                Dim movidas As New List(Of CellRangeAddress)
                For i = S.NumMergedRegions - 1 To 0 Step -1
                    Dim m = S.GetMergedRegion(i)
                    If m.FirstRow >= F1 - 1 Then movidas.Add(m) : S.RemoveMergedRegion(i)
                Next
                ' Whole sheet rows are shifted even for a cell range; Excel's xlShiftDown on cells
                ' moves only the range's columns.
                S.ShiftRows(F1 - 1, S.LastRowNum, nf, True, False)
                For Each m In movidas
                    S.AddMergedRegion(New CellRangeAddress(m.FirstRow + nf, m.LastRow + nf, m.FirstColumn, m.LastColumn))
                Next
            End If
            If copiado IsNot Nothing Then
                Dim desde = If(copiado.Hoja Is Hoja AndAlso copiado.F1 >= F1, copiado.Offset(nf, 0), copiado)
                desde.CopiarEn(New Range(Hoja, F1, desde.C1, F1 + nf - 1, desde.C2, desde.Tipo), XlPasteType.xlPasteAll)
                Return True
            End If
            ' Formato de la fila de arriba (por defecto) o de la de abajo.
            Dim abajo = Motor.SinValor(CopyOrigin) IsNot Nothing AndAlso CInt(CopyOrigin) = XlInsertFormatOrigin.xlFormatFromRightOrBelow
            Dim modelo = S.GetRow(If(abajo, F1 - 1 + nf, F1 - 2))
            If modelo Is Nothing OrElse F1 - 2 < 0 AndAlso Not abajo Then Return True
            For f = F1 - 1 To F1 - 2 + nf
                Dim r = If(S.GetRow(f), S.CreateRow(f))
                r.Height = modelo.Height
                For Each x In modelo.Cells
                    Dim cd = If(r.GetCell(x.ColumnIndex), r.CreateCell(x.ColumnIndex))
                    cd.CellStyle = x.CellStyle
                Next
            Next
            Return True
        End Function

        Private Sub DesplazarColumnas(desde As Integer, n As Integer)
            Dim estilos As New Dictionary(Of Short, ICellStyle)
            For f = S.FirstRowNum To S.LastRowNum
                Dim r = S.GetRow(f)
                If r Is Nothing Then Continue For
                For c = r.LastCellNum - 1 To desde - 1 Step -1
                    Dim x = r.GetCell(c)
                    If x Is Nothing Then Continue For
                    Dim nueva = If(r.GetCell(c + n), r.CreateCell(c + n))
                    Motor.CopiarCelda(x, nueva, True, True, estilos, 0, n)
                    r.RemoveCell(x)
                Next
            Next
            Dim ult = Hoja.UltimaColumnaUsada()
            For c = ult - 1 To desde - 1 + n Step -1
                S.SetColumnWidth(c, S.GetColumnWidth(c - n))
            Next
            For i = S.NumMergedRegions - 1 To 0 Step -1
                Dim m = S.GetMergedRegion(i)
                If m.FirstColumn >= desde - 1 Then
                    S.RemoveMergedRegion(i)
                    S.AddMergedRegion(New CellRangeAddress(m.FirstRow, m.LastRow, m.FirstColumn + n, m.LastColumn + n))
                End If
            Next
        End Sub

        '---------------------------------------------------------------- combinar

        Friend Sub QuitarCombinadas(zona As CellRangeAddress)
            For i = S.NumMergedRegions - 1 To 0 Step -1
                If S.GetMergedRegion(i).Intersects(zona) Then S.RemoveMergedRegion(i)
            Next
        End Sub

        Private ReadOnly Property Zona As CellRangeAddress
            Get
                Return New CellRangeAddress(F1 - 1, FilaFinUsada - 1, C1 - 1, ColFinUsada - 1)
            End Get
        End Property

        Public Sub Merge(Optional Across As Object = Nothing)
            QuitarCombinadas(Zona)
            If Motor.SinValor(Across) IsNot Nothing AndAlso CBool(Across) Then
                If C2 > C1 Then
                    For f = F1 To FilaFinUsada
                        S.AddMergedRegion(New CellRangeAddress(f - 1, f - 1, C1 - 1, ColFinUsada - 1))
                    Next
                End If
            ElseIf F1 <> FilaFinUsada OrElse C1 <> ColFinUsada Then
                S.AddMergedRegion(Zona)
            End If
        End Sub

        Public Sub UnMerge()
            QuitarCombinadas(Zona)
        End Sub

        Public Property MergeCells As Object
            Get
                Return S.MergedRegions.Any(Function(m) m.IsInRange(F1 - 1, C1 - 1))
            End Get
            Set(value As Object)
                If CBool(value) Then Merge() Else UnMerge()
            End Set
        End Property

        '---------------------------------------------------------------- formato

        Friend Sub AplicarEstilo(clave As String, cambio As Action(Of ICellStyle))
            For Each x In CeldasCreadas()
                x.CellStyle = Hoja.Libro.EstiloDerivado(x.CellStyle, clave, cambio)
            Next
        End Sub

        Friend ReadOnly Property EstiloPrimera As ICellStyle
            Get
                Dim x = Celda(F1, C1, False)
                Return If(x Is Nothing, Hoja.Libro.Libro.GetCellStyleAt(0), x.CellStyle)
            End Get
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return New Font(Me)
            End Get
        End Property

        Public ReadOnly Property Interior As Interior
            Get
                Return New Interior(Function() Motor.AColorExcel(ColorRelleno(EstiloPrimera)),
                                    Sub(v) AplicarEstilo("fill:" & CLng(v), Sub(st) PonerRelleno(st, Motor.ABytes(v))))
            End Get
        End Property

        Private Function ColorRelleno(st As ICellStyle) As Byte()
            Dim x = TryCast(st, XSSFCellStyle)
            If x IsNot Nothing Then Return x.FillForegroundXSSFColor?.RGB
            Dim c = NPOI.HSSF.Util.HSSFColor.GetIndexHash()
            Dim col As NPOI.HSSF.Util.HSSFColor = Nothing
            If c.TryGetValue(st.FillForegroundColor, col) Then Return col.RGB
            Return Nothing
        End Function

        Private Sub PonerRelleno(st As ICellStyle, rgb As Byte())
            st.FillPattern = FillPattern.SolidForeground
            Dim x = TryCast(st, XSSFCellStyle)
            If x IsNot Nothing Then
                x.SetFillForegroundColor(New XSSFColor(rgb))
            Else
                st.FillForegroundColor = Motor.IndicePaleta(Hoja.Libro.Libro, rgb)
            End If
        End Sub

        Public ReadOnly Property Borders As Borders
            Get
                Return New Borders(Me)
            End Get
        End Property

        Public Function BorderAround2(Optional LineStyle As Object = Nothing, Optional Weight As XlBorderWeight = XlBorderWeight.xlThin,
                                      Optional ColorIndex As Object = Nothing, Optional Color As Object = Nothing, Optional ThemeColor As Object = Nothing) As Object
            ' ColorIndex, Color and ThemeColor are ignored; Excel colours the border with them.
            Dim estilo = Border.EstiloNpoi(If(Motor.SinValor(LineStyle), 1), Weight)
            For Each x In CeldasCreadas().ToList()
                Dim f = x.RowIndex + 1, c = x.ColumnIndex + 1
                If c = C1 Then x.CellStyle = Hoja.Libro.EstiloDerivado(x.CellStyle, "bl:" & estilo, Sub(st) st.BorderLeft = estilo)
                If c = ColFinUsada Then x.CellStyle = Hoja.Libro.EstiloDerivado(x.CellStyle, "br:" & estilo, Sub(st) st.BorderRight = estilo)
                If f = F1 Then x.CellStyle = Hoja.Libro.EstiloDerivado(x.CellStyle, "bt:" & estilo, Sub(st) st.BorderTop = estilo)
                If f = FilaFinUsada Then x.CellStyle = Hoja.Libro.EstiloDerivado(x.CellStyle, "bb:" & estilo, Sub(st) st.BorderBottom = estilo)
            Next
            Return True
        End Function

        ''' <summary>Lados de cada celda a los que llega un índice de borde (0 = todos).</summary>
        Friend Iterator Function LadosDe(indice As Integer) As IEnumerable(Of Tuple(Of ICell, Lado))
            Dim fFin = FilaFinUsada, cFin = ColFinUsada
            For Each x In CeldasCreadas().ToList()
                Dim f = x.RowIndex + 1, c = x.ColumnIndex + 1
                ' Diagonal border indexes match no case here, so Borders for the diagonals change
                ' nothing; Excel draws diagonal lines.
                Select Case indice
                    Case 0
                        For Each l In {Lado.Izquierda, Lado.Derecha, Lado.Arriba, Lado.Abajo}
                            Yield Tuple.Create(x, l)
                        Next
                    Case XlBordersIndex.xlEdgeLeft
                        If c = C1 Then Yield Tuple.Create(x, Lado.Izquierda)
                    Case XlBordersIndex.xlEdgeRight
                        If c = cFin Then Yield Tuple.Create(x, Lado.Derecha)
                    Case 8 ' xlEdgeTop
                        If f = F1 Then Yield Tuple.Create(x, Lado.Arriba)
                    Case 9 ' xlEdgeBottom
                        If f = fFin Then Yield Tuple.Create(x, Lado.Abajo)
                    Case XlBordersIndex.xlInsideVertical
                        If c < cFin Then Yield Tuple.Create(x, Lado.Derecha)
                        If c > C1 Then Yield Tuple.Create(x, Lado.Izquierda)
                    Case XlBordersIndex.xlInsideHorizontal
                        If f < fFin Then Yield Tuple.Create(x, Lado.Abajo)
                        If f > F1 Then Yield Tuple.Create(x, Lado.Arriba)
                End Select
            Next
        End Function

        Public Property HorizontalAlignment As Object
            Get
                Select Case EstiloPrimera.Alignment
                    Case NPOI.SS.UserModel.HorizontalAlignment.Center : Return XlHAlign.xlHAlignCenter
                    Case NPOI.SS.UserModel.HorizontalAlignment.Left : Return XlHAlign.xlHAlignLeft
                    Case NPOI.SS.UserModel.HorizontalAlignment.Right : Return -4152
                    Case Else : Return 1
                End Select
            End Get
            Set(value As Object)
                Dim a As NPOI.SS.UserModel.HorizontalAlignment
                ' Only center, left, right and center across selection are told apart; any other
                ' XlHAlign value, such as justify, is stored as General, while Excel applies it.
                ' The getter above also reports center across selection as 1.
                Select Case CInt(value)
                    Case XlHAlign.xlHAlignCenter : a = NPOI.SS.UserModel.HorizontalAlignment.Center
                    Case XlHAlign.xlHAlignLeft : a = NPOI.SS.UserModel.HorizontalAlignment.Left
                    Case -4152 : a = NPOI.SS.UserModel.HorizontalAlignment.Right
                    Case 7 : a = NPOI.SS.UserModel.HorizontalAlignment.CenterSelection
                    Case Else : a = NPOI.SS.UserModel.HorizontalAlignment.General
                End Select
                AplicarEstilo("ha:" & a, Sub(st) st.Alignment = a)
            End Set
        End Property

        Public Property VerticalAlignment As Object
            Get
                Select Case EstiloPrimera.VerticalAlignment
                    Case NPOI.SS.UserModel.VerticalAlignment.Center : Return XlVAlign.xlVAlignCenter
                    Case NPOI.SS.UserModel.VerticalAlignment.Top : Return -4160
                    Case Else : Return -4107
                End Select
            End Get
            Set(value As Object)
                Dim a As NPOI.SS.UserModel.VerticalAlignment
                ' Any other value, such as justify or distributed, is stored as Bottom here; Excel
                ' applies it.
                Select Case CInt(value)
                    Case XlVAlign.xlVAlignCenter : a = NPOI.SS.UserModel.VerticalAlignment.Center
                    Case -4160 : a = NPOI.SS.UserModel.VerticalAlignment.Top
                    Case Else : a = NPOI.SS.UserModel.VerticalAlignment.Bottom
                End Select
                AplicarEstilo("va:" & a, Sub(st) st.VerticalAlignment = a)
            End Set
        End Property

        Public Property WrapText As Object
            Get
                Return EstiloPrimera.WrapText
            End Get
            Set(value As Object)
                Dim b = CBool(value)
                AplicarEstilo("wrap:" & b, Sub(st) st.WrapText = b)
            End Set
        End Property

        Public Property NumberFormat As Object
            Get
                Return EstiloPrimera.GetDataFormatString()
            End Get
            Set(value As Object)
                Dim fmt = CStr(value)
                AplicarEstilo("nf:" & fmt, Sub(st) st.DataFormat = Hoja.Libro.Libro.CreateDataFormat().GetFormat(fmt))
            End Set
        End Property

        Public Property IndentLevel As Object
            Get
                Return CInt(EstiloPrimera.Indention)
            End Get
            Set(value As Object)
                Dim n = CShort(value)
                AplicarEstilo("ind:" & n, Sub(st) st.Indention = n)
            End Set
        End Property

        ''' <summary>Ancho en caracteres; en todas las columnas de la hoja es el ancho por defecto.</summary>
        Public Property ColumnWidth As Object
            Get
                Return S.GetColumnWidth(C1 - 1) / 256.0
            End Get
            Set(value As Object)
                Dim w = CDbl(value)
                If C1 = 1 AndAlso C2 >= Hoja.MaxColumnas Then S.DefaultColumnWidth = w
                For c = C1 To ColFinUsada
                    S.SetColumnWidth(c - 1, CInt(Math.Min(255, w) * 256))
                Next
            End Set
        End Property

        Public Property RowHeight As Object
            Get
                Dim r = S.GetRow(F1 - 1)
                Return If(r Is Nothing, S.DefaultRowHeightInPoints, r.HeightInPoints)
            End Get
            Set(value As Object)
                Dim h = CSng(value)
                If F1 = 1 AndAlso F2 >= Hoja.MaxFilas Then S.DefaultRowHeightInPoints = h
                For f = F1 To FilaFinUsada
                    Dim r = If(S.GetRow(f - 1), S.CreateRow(f - 1))
                    r.HeightInPoints = h
                Next
            End Set
        End Property

        ''' <summary>Columnas (en rangos de columnas) o filas ocultas.</summary>
        Public Property Hidden As Object
            Get
                If Tipo = TipoRango.Columnas Then Return S.IsColumnHidden(C1 - 1)
                Dim r = S.GetRow(F1 - 1)
                Return r IsNot Nothing AndAlso r.ZeroHeight
            End Get
            Set(value As Object)
                Dim b = CBool(value)
                If Tipo = TipoRango.Columnas Then
                    For c = C1 To C2 : S.SetColumnHidden(c - 1, b) : Next
                Else
                    For f = F1 To FilaFinUsada
                        Dim r = If(S.GetRow(f - 1), S.CreateRow(f - 1))
                        r.ZeroHeight = b
                    Next
                End If
            End Set
        End Property

        ''' <summary>Columnas: ancho según el texto más largo; filas: alto automático.</summary>
        Public Function AutoFit() As Object
            If Tipo = TipoRango.Filas Then
                For f = F1 To FilaFinUsada
                    Dim r = S.GetRow(f - 1)
                    If r IsNot Nothing Then r.Height = -1
                Next
                Return True
            End If
            ' The width is estimated from the longest line's character count plus two, not
            ' measured with the cell's font as Excel does.
            For c = C1 To ColFinUsada
                Dim maxLen = 0
                For f = If(Tipo = TipoRango.Columnas AndAlso F1 = 1, Math.Max(0, S.FirstRowNum) + 1, F1) To FilaFinUsada
                    Dim x = Celda(f, c, False)
                    If x Is Nothing Then Continue For
                    For Each linea In Motor.Texto(x).Split(ControlChars.Lf)
                        maxLen = Math.Max(maxLen, linea.Length)
                    Next
                Next
                If maxLen > 0 Then S.SetColumnWidth(c - 1, Math.Min(255, maxLen + 2) * 256)
            Next
            Return True
        End Function

        ''' <summary>Autofiltro: sin campo lo activa o lo quita; con campo y valores oculta las filas que no los tienen.</summary>
        Public Function AutoFilter(Optional Field As Object = Nothing, Optional Criteria1 As Object = Nothing, Optional [Operator] As XlAutoFilterOperator = XlAutoFilterOperator.xlAnd,
                                   Optional Criteria2 As Object = Nothing, Optional VisibleDropDown As Object = Nothing) As Object
            ' Operator, Criteria2 and VisibleDropDown are ignored, and criteria are matched as
            ' exact text after a leading "=" is dropped, so comparisons such as ">10" or wildcards
            ' are not evaluated as in Excel.
            Field = Motor.SinValor(Field) : Criteria1 = Motor.SinValor(Criteria1)
            If Field Is Nothing AndAlso Hoja.FiltroRango IsNot Nothing Then
                Hoja.AutoFilterMode = False
                Return True
            End If
            If Hoja.FiltroRango Is Nothing Then
                Hoja.FiltroRango = New CellRangeAddress(F1 - 1, FilaFinUsada - 1, C1 - 1, ColFinUsada - 1)
                S.SetAutoFilter(Hoja.FiltroRango)
            End If
            If Field Is Nothing Then Return True
            Dim campo = CInt(Field)
            If Criteria1 Is Nothing Then
                Hoja.Criterios.Remove(campo)
            Else
                Dim valores As New HashSet(Of String)
                Dim lista = If(TypeOf Criteria1 Is String OrElse Not TypeOf Criteria1 Is IEnumerable, New Object() {Criteria1}, CType(Criteria1, IEnumerable).Cast(Of Object)())
                For Each v In lista
                    Dim t = Convert.ToString(v, Globalization.CultureInfo.CurrentCulture)
                    If t.StartsWith("=") Then t = t.Substring(1)
                    valores.Add(t.Trim())
                Next
                Hoja.Criterios(campo) = valores
            End If
            Hoja.AplicarFiltro()
            Return True
        End Function

        Public ReadOnly Property FormatConditions As FormatConditions
            Get
                Return New FormatConditions(Me)
            End Get
        End Property
    End Class

    Public Class Font
        Private ReadOnly _r As Range

        Friend Sub New(r As Range)
            _r = r
        End Sub

        Private ReadOnly Property Actual As IFont
            Get
                Return _r.EstiloPrimera.GetFont(_r.Hoja.Libro.Libro)
            End Get
        End Property

        Private Sub Cambiar(clave As String, cambio As Action(Of IFont))
            Dim wb = _r.Hoja.Libro.Libro
            _r.AplicarEstilo("font:" & clave, Sub(st)
                                                   Dim base = st.GetFont(wb)
                                                   Dim f = wb.CreateFont()
                                                   f.FontName = base.FontName : f.FontHeight = base.FontHeight : f.IsBold = base.IsBold
                                                   f.IsItalic = base.IsItalic : f.Color = base.Color : f.Underline = base.Underline
                                                   Dim xb = TryCast(base, XSSFFont)
                                                   If xb IsNot Nothing AndAlso xb.GetXSSFColor() IsNot Nothing Then DirectCast(f, XSSFFont).SetColor(xb.GetXSSFColor())
                                                   cambio(f)
                                                   st.SetFont(f)
                                               End Sub)
        End Sub

        Public Property Bold As Object
            Get
                Return Actual.IsBold
            End Get
            Set(value As Object)
                Dim b = CBool(value)
                Cambiar("b" & b, Sub(f) f.IsBold = b)
            End Set
        End Property

        Public Property Italic As Object
            Get
                Return Actual.IsItalic
            End Get
            Set(value As Object)
                Dim b = CBool(value)
                Cambiar("i" & b, Sub(f) f.IsItalic = b)
            End Set
        End Property

        Public Property Size As Object
            Get
                Return Actual.FontHeightInPoints
            End Get
            Set(value As Object)
                Dim t = CDbl(value)
                Cambiar("s" & t, Sub(f) f.FontHeightInPoints = t)
            End Set
        End Property

        Public Property Color As Object
            Get
                Dim x = TryCast(Actual, XSSFFont)
                ' Fonts without an XSSF colour, such as HSSF palette fonts, read as 0 here; Excel
                ' reports their actual colour.
                Return If(x IsNot Nothing AndAlso x.GetXSSFColor() IsNot Nothing, Motor.AColorExcel(x.GetXSSFColor().RGB), 0)
            End Get
            Set(value As Object)
                Dim rgb = Motor.ABytes(value)
                Dim wb = _r.Hoja.Libro.Libro
                Cambiar("c" & CLng(value), Sub(f)
                                                Dim x = TryCast(f, XSSFFont)
                                                If x IsNot Nothing Then x.SetColor(New XSSFColor(rgb)) Else f.Color = Motor.IndicePaleta(wb, rgb)
                                            End Sub)
            End Set
        End Property
    End Class

    ''' <summary>Relleno de un rango o de un formato condicional.</summary>
    Public Class Interior
        Private ReadOnly _leer As Func(Of Object)
        Private ReadOnly _poner As Action(Of Object)

        Friend Sub New(leer As Func(Of Object), poner As Action(Of Object))
            _leer = leer : _poner = poner
        End Sub

        Public Property Color As Object
            Get
                Return _leer()
            End Get
            Set(value As Object)
                ' Como el marshaling COM hacia Office, un System.Drawing.Color llega como OLE_COLOR (BGR).
                If value IsNot Nothing AndAlso value.GetType().FullName = "System.Drawing.Color" Then value = CInt(value.R) Or (CInt(value.G) << 8) Or (CInt(value.B) << 16)
                _poner(value)
            End Set
        End Property
    End Class

    Public Class Borders
        Private ReadOnly _todos As Border

        Friend Sub New(r As Range)
            _todos = New Border(r, 0)
        End Sub

        Default Public ReadOnly Property Item(Index As XlBordersIndex) As Border
            Get
                Return New Border(_todos.R, CInt(Index))
            End Get
        End Property

        Public Property LineStyle As Object
            Get
                Return _todos.LineStyle
            End Get
            Set(value As Object)
                _todos.LineStyle = value
            End Set
        End Property

        Public Property Weight As Object
            Get
                Return _todos.Weight
            End Get
            Set(value As Object)
                _todos.Weight = value
            End Set
        End Property

        Public Property Color As Object
            Get
                Return _todos.Color
            End Get
            Set(value As Object)
                _todos.Color = value
            End Set
        End Property
    End Class

    Public Class Border
        Friend ReadOnly R As Range
        Private ReadOnly _indice As Integer

        Friend Sub New(r As Range, indice As Integer)
            Me.R = r : _indice = indice
        End Sub

        Friend Shared Function EstiloNpoi(lineStyle As Object, weight As Object) As BorderStyle
            If CInt(lineStyle) = -4142 Then Return BorderStyle.None
            Select Case CInt(weight)
                Case XlBorderWeight.xlMedium : Return BorderStyle.Medium
                Case 4 : Return BorderStyle.Thick
                Case 1 : Return BorderStyle.Hair
                Case Else : Return BorderStyle.Thin
            End Select
        End Function

        Private Shared Function LeerLado(st As ICellStyle, l As Lado) As BorderStyle
            Select Case l
                Case Lado.Izquierda : Return st.BorderLeft
                Case Lado.Derecha : Return st.BorderRight
                Case Lado.Arriba : Return st.BorderTop
                Case Else : Return st.BorderBottom
            End Select
        End Function

        Private Shared Sub PonerLado(st As ICellStyle, l As Lado, b As BorderStyle)
            Select Case l
                Case Lado.Izquierda : st.BorderLeft = b
                Case Lado.Derecha : st.BorderRight = b
                Case Lado.Arriba : st.BorderTop = b
                Case Else : st.BorderBottom = b
            End Select
        End Sub

        Private Function Primero() As Tuple(Of ICell, Lado)
            Return R.LadosDe(_indice).FirstOrDefault()
        End Function

        Private Sub Cambiar(clave As String, cambio As Action(Of ICellStyle, Lado))
            For Each t In R.LadosDe(_indice).ToList()
                Dim l = t.Item2
                t.Item1.CellStyle = R.Hoja.Libro.EstiloDerivado(t.Item1.CellStyle, "brd" & l & ":" & clave, Sub(st) cambio(st, l))
            Next
        End Sub

        Public Property LineStyle As Object
            Get
                Dim p = Primero()
                ' Any drawn border reads as xlContinuous, and the setter only knows none versus
                ' drawn (thin when absent), so dash, dot or double styles are not applied; Excel
                ' supports them.
                Return If(p Is Nothing OrElse LeerLado(p.Item1.CellStyle, p.Item2) = BorderStyle.None, -4142, CInt(XlLineStyle.xlContinuous))
            End Get
            Set(value As Object)
                Dim ninguno = CInt(value) = -4142
                Cambiar("ls" & CInt(value), Sub(st, l)
                                                 If ninguno Then
                                                     PonerLado(st, l, BorderStyle.None)
                                                 ElseIf LeerLado(st, l) = BorderStyle.None Then
                                                     PonerLado(st, l, BorderStyle.Thin)
                                                 End If
                                             End Sub)
            End Set
        End Property

        Public Property Weight As Object
            Get
                Dim p = Primero()
                If p Is Nothing Then Return CInt(XlBorderWeight.xlThin)
                Select Case LeerLado(p.Item1.CellStyle, p.Item2)
                    Case BorderStyle.Medium : Return CInt(XlBorderWeight.xlMedium)
                    Case BorderStyle.Thick : Return 4
                    Case BorderStyle.Hair : Return 1
                    Case Else : Return CInt(XlBorderWeight.xlThin)
                End Select
            End Get
            Set(value As Object)
                Dim b = EstiloNpoi(1, value)
                Cambiar("w" & CInt(value), Sub(st, l) PonerLado(st, l, b))
            End Set
        End Property

        Public Property Color As Object
            Get
                Dim p = Primero()
                Dim x = TryCast(p?.Item1.CellStyle, XSSFCellStyle)
                ' HSSF styles always read as 0 here; Excel reports the actual border colour.
                If x Is Nothing Then Return 0
                Dim borde = If(p.Item2 = Lado.Izquierda, NPOI.XSSF.UserModel.Extensions.BorderSide.LEFT,
                           If(p.Item2 = Lado.Derecha, NPOI.XSSF.UserModel.Extensions.BorderSide.RIGHT,
                           If(p.Item2 = Lado.Arriba, NPOI.XSSF.UserModel.Extensions.BorderSide.TOP, NPOI.XSSF.UserModel.Extensions.BorderSide.BOTTOM)))
                Dim c = x.GetBorderColor(borde)
                Return If(c Is Nothing, 0, Motor.AColorExcel(c.RGB))
            End Get
            Set(value As Object)
                Dim rgb = Motor.ABytes(value)
                Dim wb = R.Hoja.Libro.Libro
                Cambiar("c" & CLng(value), Sub(st, l)
                                                Dim x = TryCast(st, XSSFCellStyle)
                                                If x IsNot Nothing Then
                                                    Dim c = New XSSFColor(rgb)
                                                    Select Case l
                                                        Case Lado.Izquierda : x.SetLeftBorderColor(c)
                                                        Case Lado.Derecha : x.SetRightBorderColor(c)
                                                        Case Lado.Arriba : x.SetTopBorderColor(c)
                                                        Case Else : x.SetBottomBorderColor(c)
                                                    End Select
                                                Else
                                                    Dim i = Motor.IndicePaleta(wb, rgb)
                                                    Select Case l
                                                        Case Lado.Izquierda : st.LeftBorderColor = i
                                                        Case Lado.Derecha : st.RightBorderColor = i
                                                        Case Lado.Arriba : st.TopBorderColor = i
                                                        Case Else : st.BottomBorderColor = i
                                                    End Select
                                                End If
                                            End Sub)
            End Set
        End Property
    End Class

    Public Class FormatConditions
        Private ReadOnly _r As Range

        Friend Sub New(r As Range)
            _r = r
        End Sub

        Private ReadOnly Property Region As CellRangeAddress
            Get
                Return New CellRangeAddress(_r.F1 - 1, _r.F2 - 1, _r.C1 - 1, _r.C2 - 1)
            End Get
        End Property

        ''' <summary>Regla "valor de la celda" (operador con los números de Excel, que son los de NPOI); toma efecto al poner Interior.Color.</summary>
        Public Function Add(Type As XlFormatConditionType, Optional [Operator] As Object = Nothing, Optional Formula1 As Object = Nothing, Optional Formula2 As Object = Nothing) As FormatCondition
            ' Type is ignored, so every rule is a cell-value comparison; Formula2 is ignored too,
            ' so xlBetween and xlNotBetween get no upper bound, unlike Excel.
            Dim f1 = Convert.ToString(Motor.SinValor(Formula1), Globalization.CultureInfo.InvariantCulture)
            If f1.StartsWith("=") Then
                f1 = f1.Substring(1)
            ElseIf Not IsNumeric(f1) Then
                f1 = """" & f1 & """"
            End If
            Return New FormatCondition(_r.Hoja, Region, CType(CInt(If(Motor.SinValor([Operator]), 3)), ComparisonOperator), f1)
        End Function

        Public Sub Delete()
            Dim scf = _r.Hoja.Hoja.SheetConditionalFormatting
            For i = scf.NumConditionalFormattings - 1 To 0 Step -1
                If scf.GetConditionalFormattingAt(i).GetFormattingRanges().Any(Function(x) x.Intersects(Region)) Then scf.RemoveConditionalFormatting(i)
            Next
        End Sub
    End Class

    Public Class FormatCondition
        Private ReadOnly _h As Worksheet
        Private ReadOnly _region As CellRangeAddress
        Private ReadOnly _op As ComparisonOperator
        Private ReadOnly _formula As String
        Private _color As Object = 0

        Friend Sub New(h As Worksheet, region As CellRangeAddress, op As ComparisonOperator, formula As String)
            _h = h : _region = region : _op = op : _formula = formula
        End Sub

        Public ReadOnly Property Interior As Interior
            Get
                Return New Interior(Function() _color, AddressOf Poner)
            End Get
        End Property

        Private Sub Poner(color As Object)
            _color = color
            Dim scf = _h.Hoja.SheetConditionalFormatting
            ' Each Interior.Color assignment adds another rule; Excel changes the existing
            ' condition's fill.
            Dim regla = scf.CreateConditionalFormattingRule(_op, _formula)
            Dim relleno = regla.CreatePatternFormatting()
            relleno.FillBackgroundColor = Motor.IndicePaleta(_h.Libro.Libro, Motor.ABytes(color))
            relleno.FillPattern = FillPattern.SolidForeground
            scf.AddConditionalFormatting(New CellRangeAddress() {_region}, regla)
        End Sub
    End Class

End Namespace
