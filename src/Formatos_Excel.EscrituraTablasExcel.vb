Imports System.Globalization
Imports System.Reflection
Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Class Formatos_Excel

    ''' <summary>Recorre zonas, escribe cabecera en primera columna e invoca a <see cref="EscribirTablaDesglosePivotExcel"/>.</summary>
    Private Function EscribirDesglosePorZonaEnHoja(
        xlHoja As Excel.Worksheet,
        filaInicio As Integer,
        desglosePorZona As List(Of KeyValuePair(Of String, DataTable)),
        ByRef indiceTabla As Integer,
        prefijoNombreTabla As String) As Integer
        Dim filaActual = filaInicio
        If desglosePorZona Is Nothing Then
            Return filaActual
        End If
        For Each kvp In desglosePorZona
            ' Zones with no table or no rows are skipped and do not advance indiceTabla.
            If kvp.Value Is Nothing OrElse kvp.Value.Rows.Count = 0 Then Continue For
            indiceTabla += 1
            xlHoja.Cells(filaActual, 1) = "Zona de trabajo: " & kvp.Key
            ' The merge spans three columns, matching the width of the breakdown table below it.
            Dim rTitulo = xlHoja.Range(xlHoja.Cells(filaActual, 1), xlHoja.Cells(filaActual, 3))
            rTitulo.Merge()
            rTitulo.Font.Bold = True
            rTitulo.Font.Size = 11
            rTitulo.Font.Color = RGB(255, 255, 255)
            rTitulo.Interior.Color = RGB(84, 130, 53)
            rTitulo.HorizontalAlignment = Excel.XlHAlign.xlHAlignLeft
            rTitulo.VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
            rTitulo.RowHeight = 22
            Dim filaTitulosDesglose = filaActual + 1
            ' The breakdown returns the first row after its table; adding 2 leaves two blank rows
            ' before the next zone.
            filaActual = EscribirTablaDesglosePivotExcel(xlHoja, kvp.Value, filaTitulosDesglose, 1) + 2
        Next
        Return filaActual
    End Function

    ''' <summary>
    ''' A column counts as a date when its name contains "fecha", whatever its data type, so its
    ''' text values get parsed as dates.
    ''' </summary>
    Private Shared Function EsColumnaFechaExcel(col As DataColumn) As Boolean
        If col Is Nothing Then Return False
        If col.DataType Is GetType(Date) OrElse col.DataType Is GetType(DateTime) Then Return True
        ' Tolerar tablas compuestas donde el esquema propagó tipo anterior pero el nombre
        ' de la columna indica fecha (por ejemplo "fecha alta", "fecha de baja sop", etc.).
        Return col.ColumnName.IndexOf("fecha", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' This is a substring match on the column name, so any name containing "pulg" or "diam"
    ''' qualifies.
    ''' </summary>
    Private Shared Function EsColumnaPulgODiamExcel(col As DataColumn) As Boolean
        If col Is Nothing OrElse String.IsNullOrEmpty(col.ColumnName) Then Return False
        Return col.ColumnName.IndexOf("pulg", StringComparison.OrdinalIgnoreCase) >= 0 OrElse col.ColumnName.IndexOf("diam", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Normaliza un valor antes de escribirlo en Excel vía Interop.
    ''' El Interop exige tipos primitivos compatibles con VBScript/COM (string, double, bool, DateTime, null).
    ''' Cualquier tipo "extraño" suele venir del conector MySqlConnector (MySqlDateTime, MySqlDecimal, MySqlString, Guid...) y se convierte aquí.
    ''' </summary>
    Private Shared Function NormalizarValorParaExcel(valor As Object, Optional col As DataColumn = Nothing) As Object
        ' Null and DBNull become Nothing, which leaves the cell empty.
        If valor Is Nothing OrElse TypeOf valor Is DBNull Then Return Nothing

        Try
            ' ===== Tipos nativos .NET =====
            If TypeOf valor Is Date Then
                Return FechaAExcelOa(CDate(valor))
            ElseIf TypeOf valor Is DateTimeOffset Then
                Return FechaAExcelOa(CType(valor, DateTimeOffset).DateTime)
            End If

            Dim t = valor.GetType()
            Dim tn = t.Name

            ' The connector type is matched by name and reached through reflection, so this file
            ' does not reference the connector's types directly.
            If String.Equals(tn, "MySqlDateTime", StringComparison.Ordinal) Then
                ' MySqlDateTime puede ser "0000-00-00" → IsValidDateTime = False.
                ' En ese caso devolvemos Nothing (celda vacía) para que Excel no rompa con FQ_Err_InvalidDBValue.
                Try
                    Dim propValida As PropertyInfo = t.GetProperty("IsValidDateTime")
                    If propValida IsNot Nothing Then
                        Dim esValida As Boolean = CBool(propValida.GetValue(valor, Nothing))
                        If Not esValida Then Return Nothing
                    End If
                    ' Only the parameterless GetDateTime overload is used. If it is missing, or
                    ' does not return a Date, the cell ends up empty.
                    Dim miGetDateTime As MethodInfo = t.GetMethod("GetDateTime", Type.EmptyTypes)
                    If miGetDateTime IsNot Nothing Then
                        Dim dt = miGetDateTime.Invoke(valor, Nothing)
                        If TypeOf dt Is Date Then Return FechaAExcelOa(CType(dt, Date))
                    End If
                Catch
                    Return Nothing
                End Try
                Return Nothing
            End If

            ' Any type whose name contains "Decimal" lands here, including System.Decimal. If
            ' conversion fails, the cell is left empty rather than written as text.
            If String.Equals(tn, "MySqlDecimal", StringComparison.Ordinal) OrElse tn.IndexOf("Decimal", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Try
                    Return Convert.ToDouble(valor, CultureInfo.InvariantCulture)
                Catch
                    Return Nothing
                End Try
            End If

            ' Bool
            If TypeOf valor Is Boolean Then Return If(CBool(valor), 1.0R, 0.0R)

            ' String (incluyendo MySqlString / MySqlGuid / MySqlBinary si llega como texto)
            If TypeOf valor Is String Then
                Dim s = CType(valor, String)
                ' Por columna: si la columna es fecha, forzar a DateTime para que Excel detecte tipo fecha y no meta el campo en el Grupo de ESO del Pivot.
                If col IsNot Nothing AndAlso EsColumnaFechaExcel(col) Then
                    Dim raw = s.Trim()
                    ' Values starting with "0000" are zero dates from the database and become
                    ' empty cells.
                    If raw.Length = 0 OrElse raw.StartsWith("0000", StringComparison.Ordinal) Then
                        Return Nothing
                    End If
                    Dim dt As Date
                    ' The current culture is tried first and the invariant culture second, so an
                    ' ambiguous text such as "03/04" follows the current culture.
                    If DateTime.TryParse(raw, CultureInfo.CurrentCulture, DateTimeStyles.None, dt) _
                        OrElse DateTime.TryParse(raw, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
                        Return FechaAExcelOa(dt)
                    End If
                    Return Nothing
                End If
                ' Inch and diameter columns get a number or nothing. Text that cannot be parsed is
                ' dropped rather than written as text.
                If col IsNot Nothing AndAlso EsColumnaPulgODiamExcel(col) Then
                    Return TextoADoubleExcelONothing(s)
                End If
                ' NUL characters are stripped before the string is handed to Excel.
                If s.IndexOf(ChrW(0)) >= 0 Then s = s.Replace(ChrW(0), "")
                Return s
            End If

            ' Char
            If TypeOf valor Is Char Then Return CType(valor, Char).ToString()

            ' Guid
            If TypeOf valor Is Guid Then
                Dim g = CType(valor, Guid)
                Return g.ToString()
            End If

            ' TimeSpan
            If TypeOf valor Is TimeSpan Then
                Dim ts = CType(valor, TimeSpan)
                Return ts.ToString()
            End If

            ' Binary / BLOB (byte[]) → Excel no admite directo; devolvemos Nothing para no corromper celdas.
            If TypeOf valor Is Byte() Then Return Nothing

            ' Tipos numéricos nativos (incluye decimal)
            If TypeOf valor Is Byte OrElse TypeOf valor Is SByte OrElse
               TypeOf valor Is Int16 OrElse TypeOf valor Is UInt16 OrElse
               TypeOf valor Is Int32 OrElse TypeOf valor Is UInt32 OrElse
               TypeOf valor Is Int64 OrElse TypeOf valor Is UInt64 OrElse
               TypeOf valor Is Decimal OrElse TypeOf valor Is Single OrElse TypeOf valor Is Double Then
                Return Convert.ToDouble(valor, CultureInfo.InvariantCulture)
            End If

            ' Enum
            If t.IsEnum Then Return Convert.ToDouble(Convert.ToInt64(valor, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture)

            ' Fallback: para cualquier otro tipo, probar como fecha si la columna es de fecha; si no, conversión por defecto.
            If col IsNot Nothing AndAlso EsColumnaFechaExcel(col) Then
                Dim s = Convert.ToString(valor, CultureInfo.InvariantCulture).Trim()
                If String.IsNullOrWhiteSpace(s) OrElse s.StartsWith("0000", StringComparison.Ordinal) Then Return Nothing
                Dim dt2 As Date
                If DateTime.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.None, dt2) _
                    OrElse DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, dt2) Then
                    Return FechaAExcelOa(dt2)
                End If
                Return Nothing
            End If
            If col IsNot Nothing AndAlso EsColumnaPulgODiamExcel(col) Then
                Return TextoADoubleExcelONothing(Convert.ToString(valor, CultureInfo.InvariantCulture))
            End If
            Dim st = Convert.ToString(valor, CultureInfo.InvariantCulture)
            If st Is Nothing Then Return Nothing
            If st.IndexOf(ChrW(0)) >= 0 Then st = st.Replace(ChrW(0), "")
            Return st
        Catch
            Try
                Return Convert.ToString(valor, CultureInfo.InvariantCulture)
            Catch
                Return Nothing
            End Try
        End Try
    End Function

    Private Shared Function FechaAExcelOa(fecha As DateTime) As Object
        ' Excel solo soporta 1900-01-01 a 9999-12-31. Fuera de rango rompería la conversión (error 0x8002000E en Interop).
        If fecha.Year < 1900 OrElse fecha.Year > 9999 Then Return Nothing
        Try
            ' Only the date part is kept, so the result is a whole day number with no time.
            Return fecha.Date.ToOADate()
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>Convierte un string a Double para Excel (admite &quot;9/16&quot; como división 9÷16, &quot;1 1/2&quot; como 1,5 y &quot;18,5&quot; con coma). Si no se puede, devuelve Nothing.</summary>
    Private Shared Function TextoADoubleExcelONothing(texto As String) As Object
        If String.IsNullOrWhiteSpace(texto) Then Return Nothing
        ' The comma becomes a decimal point, so "18,5" gives 18.5.
        Dim t = texto.Trim().Replace(","c, "."c)
        Dim d As Double
        If Double.TryParse(t, NumberStyles.Any, CultureInfo.InvariantCulture, d) Then Return d
        Dim idx = t.IndexOf("/"c)
        Dim n As Double
        Dim den As Double
        ' This needs a numerator before the slash and a nonzero denominator. For example, "9/16"
        ' gives 0.5625, while "9/0" and "/16" give Nothing.
        If idx > 0 AndAlso idx < t.Length - 1 AndAlso Double.TryParse(t.Substring(0, idx).Trim(), NumberStyles.Any, CultureInfo.InvariantCulture, n) AndAlso Double.TryParse(t.Substring(idx + 1).Trim(), NumberStyles.Any, CultureInfo.InvariantCulture, den) AndAlso den <> 0 Then Return n / den
        Dim mixta = ParseFraccionPulgadasTexto(t)
        If mixta.HasValue Then Return CDbl(mixta.Value)
        Return Nothing
    End Function

    ''' <summary>Obtiene el valor de una celda de DataRow ya normalizado para Excel.</summary>
    Private Shared Function ObtenerValorCeldaExcel(r As DataRow, col As DataColumn) As Object
        If r Is Nothing OrElse col Is Nothing OrElse r.IsNull(col) Then Return Nothing
        Return NormalizarValorParaExcel(r(col), col)
    End Function

    ''' <summary>Devuelve el conjunto de tipos presentes en una matriz (para diagnóstico de errores de Interop).</summary>
    Private Shared Function DiagnosticarTiposMatrizExcel(rawdata As Object(,)) As String
        If rawdata Is Nothing Then Return "(null)"
        Dim tipos As New HashSet(Of String)(StringComparer.Ordinal)
        Dim filas As Integer = rawdata.GetLength(0)
        Dim cols As Integer = rawdata.GetLength(1)
        ' Sampling stops after 50000 cells, so a very large matrix may have types beyond the cap
        ' that go unlisted.
        Dim total As Integer = Math.Min(filas * cols, 50000)
        Dim n As Integer = 0
        For i As Integer = 0 To filas - 1
            For j As Integer = 0 To cols - 1
                Dim v = rawdata(i, j)
                If v Is Nothing Then tipos.Add("Nothing") Else tipos.Add(v.GetType().FullName)
                n += 1
                ' Exit For leaves only the inner loop, so the outer check below is needed to stop
                ' once the cap is reached.
                If n >= total Then Exit For
            Next
            If n >= total Then Exit For
        Next
        Return String.Join(", ", tipos.OrderBy(Function(x) x))
    End Function

    ''' <summary>Escribe un DataTable en una hoja Excel: como tabla con estilo si es pequeño, o con cabecera pintada y AutoFilter si es grande.</summary>
    Private Function EscribirDataTableComoTablaExcel(xlHoja As Excel.Worksheet, dt As DataTable, filaInicio As Integer, nombreTabla As String, Optional umbralFilasGrandes As Integer = 4000) As Integer
        If dt Is Nothing OrElse dt.Columns.Count = 0 Then Return filaInicio
        Dim maxRowIdx = dt.Rows.Count
        Dim maxColIdx = dt.Columns.Count
        ' At or above the threshold (4000 by default), no ListObject is created.
        Dim esGrande As Boolean = maxRowIdx >= umbralFilasGrandes
        Dim filaFin = filaInicio + maxRowIdx
        Dim colFin = maxColIdx
        ' Cabeceras
        Dim rawHdr(0, maxColIdx - 1) As Object
        For j As Integer = 0 To maxColIdx - 1
            rawHdr(0, j) = dt.Columns(j).ColumnName
        Next
        Dim rangoHdr = xlHoja.Range(xlHoja.Cells(filaInicio, 1), xlHoja.Cells(filaInicio, maxColIdx))
        rangoHdr.Value2 = rawHdr
        ' Cuerpo
        If maxRowIdx > 0 Then
            ' The body is filled in memory and written in one Value2 call instead of cell by cell.
            Dim rawCuerpo(maxRowIdx - 1, maxColIdx - 1) As Object
            For i As Integer = 0 To maxRowIdx - 1
                Dim r = dt.Rows(i)
                For j As Integer = 0 To maxColIdx - 1
                    rawCuerpo(i, j) = ObtenerValorCeldaExcel(r, dt.Columns(j))
                Next
            Next
            Dim colData = ExcelColName(maxColIdx)
            ' The body spans filaInicio + 1 to filaFin. For example, a header at row 3 with 10
            ' rows gives body rows 4 to 13.
            Dim rangoCuerpoStr = $"A{filaInicio + 1}:{colData}{filaFin}"
            Try
                xlHoja.Range(rangoCuerpoStr).Value2 = rawCuerpo
            Catch ex As Exception
                ' Diagnóstico: tipos presentes en la matriz para detectar el objeto extraño.
                Dim tipos As String = DiagnosticarTiposMatrizExcel(rawCuerpo)
                ' The new exception message carries the range and the types found in the matrix,
                ' and the original exception is kept as the inner one.
                Throw New InvalidOperationException("Value2 " & rangoCuerpoStr & " · tipos en matriz: " & tipos & " · " & ex.Message, ex)
            End Try
            ' Formato de columnas: fechas (dd-mm-yyyy) y pulgadas/diám (0.00) para que Excel no use formato genérico interno.
            For j As Integer = 0 To maxColIdx - 1
                Dim colCar = ExcelColName(j + 1)
                Dim rangoCol As Excel.Range = xlHoja.Range(colCar & (filaInicio + 1).ToString(), colCar & filaFin.ToString())
                If EsColumnaFechaExcel(dt.Columns(j)) Then
                    rangoCol.NumberFormat = "dd-mm-yyyy"
                ElseIf EsColumnaPulgODiamExcel(dt.Columns(j)) Then
                    rangoCol.NumberFormat = "0.00"
                End If
            Next
        End If
        Dim rango = xlHoja.Range(xlHoja.Cells(filaInicio, 1), xlHoja.Cells(filaFin, colFin))
        If esGrande Then
            ' En tablas grandes no se crea ListObject:
            ' pintamos solo la cabecera y activamos el AutoFilter estándar de Excel.
            rangoHdr.Font.Bold = True
            rangoHdr.Interior.Color = RGB(68, 114, 196)
            rangoHdr.Font.Color = RGB(255, 255, 255)
            Try
                ' A sheet holds only one AutoFilter, so any existing one is cleared first.
                If xlHoja.AutoFilterMode Then xlHoja.AutoFilterMode = False
                rango.AutoFilter(Missing.Value, Missing.Value, Excel.XlAutoFilterOperator.xlAnd, Missing.Value, Missing.Value)
            Catch
                ' Si Excel rechaza el filtro lo dejamos sin filtro.
            End Try
            ' Ancho aproximado según la cabecera (evita AutoFit sobre toda la columna, más lento).
            For j As Integer = 0 To maxColIdx - 1
                ' Width is the header length plus 3, clamped to 10..36. A 5-character name gives
                ' 10; a 40-character name gives 36.
                Dim anchoAprox = Math.Min(36, Math.Max(10, dt.Columns(j).ColumnName.Length + 3))
                CType(xlHoja.Columns(j + 1), Excel.Range).ColumnWidth = anchoAprox
            Next
        Else
            ' xlYes treats the first row of the range as the header row.
            Dim ls = xlHoja.ListObjects.Add(Excel.XlListObjectSourceType.xlSrcRange, rango, Missing.Value, Excel.XlYesNoGuess.xlYes)
            ' Table names must be unique within the workbook, so callers have to pass distinct
            ' names.
            ls.Name = nombreTabla
            ls.TableStyle = "TableStyleMedium9"
            ls.Range.Columns.AutoFit()
        End If
        ' The return is the row right after the table, with no blank row added.
        Return filaFin + 1
    End Function

    ''' <summary>
    ''' Escribe una tabla resumen (por Zona o por Motivo de baja) como ListObject formateado.
    ''' La última fila de datos se trata como fila de totales.
    ''' </summary>
    Private Function EscribirTablaResumenZonaExcel(xlHoja As Excel.Worksheet, dt As DataTable, filaInicio As Integer, nombreTabla As String) As Integer
        ' With no columns nothing is written and filaInicio is returned unchanged.
        If dt Is Nothing OrElse dt.Columns.Count = 0 Then Return filaInicio
        ' Cabeceras
        For j As Integer = 0 To dt.Columns.Count - 1
            xlHoja.Cells(filaInicio, j + 1) = dt.Columns(j).ColumnName
        Next
        Dim nRowsData = dt.Rows.Count
        If nRowsData > 0 Then
            Dim rawData(nRowsData - 1, dt.Columns.Count - 1) As Object
            For i As Integer = 0 To nRowsData - 1
                Dim r = dt.Rows(i)
                For j As Integer = 0 To dt.Columns.Count - 1
                    rawData(i, j) = ObtenerValorCeldaExcel(r, dt.Columns(j))
                Next
            Next
            Dim rangoStr As String = $"A{filaInicio + 1}:{ExcelColName(dt.Columns.Count)}{filaInicio + nRowsData}"
            xlHoja.Range(rangoStr).Value2 = rawData
        End If
        ' With zero rows the table consists of the header only, and the styling below is skipped.
        Dim filaFin = filaInicio + nRowsData
        Dim colFin = dt.Columns.Count
        Dim rango = xlHoja.Range(xlHoja.Cells(filaInicio, 1), xlHoja.Cells(filaFin, colFin))
        Dim ls = xlHoja.ListObjects.Add(Excel.XlListObjectSourceType.xlSrcRange, rango, Missing.Value, Excel.XlYesNoGuess.xlYes)
        ls.Name = nombreTabla
        ls.TableStyle = "TableStyleMedium2"
        ls.Range.Columns.AutoFit()
        ' Formato adicional: negrita en la primera columna y en la última fila (TOTAL)
        If nRowsData > 0 Then
            Dim rTot = xlHoja.Range(xlHoja.Cells(filaInicio + 1, 1), xlHoja.Cells(filaInicio + nRowsData, 1))
            rTot.Font.Bold = True
            Dim rFilaTotal = xlHoja.Range(xlHoja.Cells(filaInicio + nRowsData, 1), xlHoja.Cells(filaInicio + nRowsData, colFin))
            rFilaTotal.Font.Bold = True
            rFilaTotal.Interior.Color = RGB(217, 225, 242)
        End If
        Return filaFin + 1
    End Function

    Private Function EscribirTablaDesglosePivotExcel(xlHoja As Excel.Worksheet, dt As DataTable, filaInicio As Integer, colInicio As Integer) As Integer
        ' The table must contain the columns "Etiquetas de fila", "Suma de pulgadas sin sop",
        ' "Suma de pulgadas sop" and "_nivel"; a missing column throws.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return filaInicio
        xlHoja.Cells(filaInicio, colInicio) = "Etiquetas de fila"
        xlHoja.Cells(filaInicio, colInicio + 1) = "Suma de pulgadas sin sop"
        xlHoja.Cells(filaInicio, colInicio + 2) = "Suma de pulgadas sop"
        Dim rCabDesglose = xlHoja.Range(xlHoja.Cells(filaInicio, colInicio), xlHoja.Cells(filaInicio, colInicio + 2))
        rCabDesglose.Font.Bold = True
        rCabDesglose.Font.Color = RGB(255, 255, 255)
        rCabDesglose.Interior.Color = RGB(68, 114, 196)
        rCabDesglose.HorizontalAlignment = Excel.XlHAlign.xlHAlignLeft

        Dim nRows = dt.Rows.Count
        ' Cells are written one at a time here because each row also gets its own styling from its
        ' level.
        For i As Integer = 0 To nRows - 1
            Dim fila = filaInicio + 1 + i
            Dim r = dt.Rows(i)
            xlHoja.Cells(fila, colInicio) = NormalizarValorParaExcel(r("Etiquetas de fila"), dt.Columns("Etiquetas de fila"))
            xlHoja.Cells(fila, colInicio + 1) = NormalizarValorParaExcel(r("Suma de pulgadas sin sop"), dt.Columns("Suma de pulgadas sin sop"))
            xlHoja.Cells(fila, colInicio + 2) = NormalizarValorParaExcel(r("Suma de pulgadas sop"), dt.Columns("Suma de pulgadas sop"))
            ' _nivel must convert to an integer; a null value throws.
            Dim nivel As Integer = Convert.ToInt32(r("_nivel"), CultureInfo.InvariantCulture)
            Dim rFila = xlHoja.Range(xlHoja.Cells(fila, colInicio), xlHoja.Cells(fila, colInicio + 2))
            ' Level -1 is styled as the total row, levels 0 and 1 are bold, and deeper levels stay
            ' plain.
            If nivel = -1 Then
                rFila.Font.Bold = True
                rFila.Interior.Color = RGB(217, 225, 242)
            ElseIf nivel <= 1 Then
                rFila.Font.Bold = True
            End If
            ' Levels 1 and 2 indent by their own number, any other non-negative level gets no
            ' indent, and the total row keeps the default.
            If nivel >= 0 Then CType(xlHoja.Cells(fila, colInicio), Excel.Range).IndentLevel = If(nivel = 2, 2, If(nivel = 1, 1, 0))
        Next
        Dim filaFin = filaInicio + nRows
        ' Only the two sum columns get two-decimal formatting, and the header row is excluded.
        xlHoja.Range(xlHoja.Cells(filaInicio + 1, colInicio + 1), xlHoja.Cells(filaFin, colInicio + 2)).NumberFormat = "0.00"
        xlHoja.Range(xlHoja.Cells(filaInicio, colInicio), xlHoja.Cells(filaFin, colInicio + 2)).Columns.AutoFit()
        Return filaFin + 1
    End Function

End Class
