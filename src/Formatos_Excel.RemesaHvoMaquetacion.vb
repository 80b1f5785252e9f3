' Lays out a remittance worksheet through Excel interop, and reads text and DataTable rows to feed
' it. Small converters parse inch fractions, drop repeated union rows, shorten observation text
' and map between column letters and 1-based indexes. Row arithmetic places each page's grid and
' footer, and those rows drive the continuation copies and the print area. Column math drives the
' header, footer and SPOOL reshaping. Continuation pages copy whatever page one's grid and footer
' hold at call time, so edits to page one made afterwards do not reach later pages.
Imports Microsoft.Office.Interop.Excel
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel

Partial Public Class Formatos_Excel

    Private Shared Function ParseFraccionPulgadasTexto(texto As String) As Decimal?
        ' Concatenating with "" turns Nothing into an empty string. Hyphens become spaces so that
        ' "1-1/2" fits the mixed-number pattern.
        Dim t As String = (texto & "").Trim().Replace("-"c, " "c)
        If t = "" Then Return Nothing
        ' A mixed number such as "1 1/2" gives 1 + 1/2 = 1.5. A plain whole number like "2" or a
        ' decimal like "1.5" matches neither pattern and returns Nothing.
        Dim m = System.Text.RegularExpressions.Regex.Match(t, "^(\d+)\s+(\d+)/(\d+)$")
        If m.Success Then
            Dim ent As Decimal = Decimal.Parse(m.Groups(1).Value, System.Globalization.CultureInfo.InvariantCulture)
            Dim num As Decimal = Decimal.Parse(m.Groups(2).Value, System.Globalization.CultureInfo.InvariantCulture)
            Dim den As Decimal = Decimal.Parse(m.Groups(3).Value, System.Globalization.CultureInfo.InvariantCulture)
            ' A zero denominator yields Nothing instead of a division error.
            If den = 0 Then Return Nothing
            Return ent + (num / den)
        End If
        ' A bare fraction such as "3/4" gives 0.75.
        m = System.Text.RegularExpressions.Regex.Match(t, "^(\d+)/(\d+)$")
        If m.Success Then
            Dim num As Decimal = Decimal.Parse(m.Groups(1).Value, System.Globalization.CultureInfo.InvariantCulture)
            Dim den As Decimal = Decimal.Parse(m.Groups(2).Value, System.Globalization.CultureInfo.InvariantCulture)
            If den = 0 Then Return Nothing
            Return num / den
        End If
        Return Nothing
    End Function

    Private Shared Function FiltrarUnionesUnicasHvo(dt As DataTable) As DataTable
        ' The input table itself, not a copy, comes back when it is Nothing, empty or lacks
        ' id_union.
        If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse Not dt.Columns.Contains("id_union") Then Return dt
        ' Clone copies only the schema, and ImportRow then adds each first occurrence in the
        ' original order.
        Dim out As DataTable = dt.Clone()
        Dim seen As New HashSet(Of String)(System.StringComparer.Ordinal)
        For Each row As DataRow In dt.Rows
            ' DBNull ids become "", so every row with an empty id collapses into one.
            Dim id As String = row("id_union").ToString()
            If seen.Add(id) Then
                out.ImportRow(row)
            End If
        Next
        Return out
    End Function

    ''' <summary>Alinea obs_union como en la hoja: sin prefijo " - " y vacío cuando es un guion suelto.</summary>
    Private Shared Function TruncObsHvoRemesa(valor As String) As String
        ' Only a leading "- " with its space is removed, so " - abc" becomes "abc" while "-abc"
        ' stays as it is. The result is capped at 120 characters.
        If String.IsNullOrWhiteSpace(valor) Then Return ""
        Dim t As String = valor.Trim()
        If t.StartsWith("- ", System.StringComparison.Ordinal) Then t = t.Substring(2).Trim()
        If t = "-" Then Return ""
        If t.Length <= 120 Then Return t
        Return t.Substring(0, 120)
    End Function

    ''' <summary>
    ''' Fila donde empieza el grid de una página (1-based). Desde la pág. 2 cada bloque ocupa 48 filas:
    ''' 44 de grid y 4 de pie.
    ''' </summary>
    Private Shared Function HvoRemesaFilaInicioDatosPagina(numPagina As Integer) As Integer
        ' Page one uses its own start row. Later pages start at row 67 and step by the block size,
        ' so if the block is 48 rows, page 3 starts at 115.
        If numPagina <= 1 Then Return HvoRemesaFilaInicioDatos
        Return 67 + (numPagina - 2) * HvoRemesaFilasBloqueContinuacion
    End Function

    Private Shared Function HvoRemesaFilaInicioPiePagina(numPagina As Integer) As Integer
        If numPagina <= 1 Then Return HvoRemesaFilaPieInicio
        ' The footer sits right after the grid rows of its page.
        Return HvoRemesaFilaInicioDatosPagina(numPagina) + HvoRemesaFilasGridPorPagina
    End Function

    Private Shared Function HvoRemesaUltimaFilaImpresion(numPaginas As Integer) As Integer
        ' A single page always ends at row 66.
        If numPaginas <= 1 Then Return 66
        ' Última fila del pie de la última página (firmas).
        Return HvoRemesaFilaInicioPiePagina(numPaginas) + 4 - 1
    End Function

#Region "Matematica letras columnas"
    Private Shared Function HvoColLetter(zeroBasedIndex As Integer) As String
        ' The index is shifted to 1-based and written in bijective base 26, which has no zero
        ' digit. Index 27 gives n=28, then remainder 1 gives "B" and n=1 gives "A", for "AB".
        ' Negative input returns "".
        Dim n As Integer = zeroBasedIndex + 1
        Dim s As String = ""
        Do While n > 0
            Dim resto As Integer = (n - 1) Mod 26
            s = Chr(Asc("A"c) + resto) & s
            n = (n - 1) \ 26
        Loop
        Return s
    End Function

    Private Shared Function HvoColIndex(colLetter As String) As Integer
        ' Inverse of HvoColLetter but 1-based: "A" gives 1 and "AB" gives 28. Characters other
        ' than letters are skipped, and blank input gives 0.
        If String.IsNullOrWhiteSpace(colLetter) Then Return 0
        Dim idx As Integer = 0
        For Each ch As Char In colLetter.Trim().ToUpperInvariant()
            If ch >= "A"c AndAlso ch <= "Z"c Then idx = idx * 26 + (Asc(ch) - Asc("A"c) + 1)
        Next
        Return idx
    End Function

    ''' <summary>Valor de encabezado por fila: misma columna final del cuerpo.</summary>
    Private Shared Function HvoRemesaColValorEncabezado(colFin As String) As String
        If String.IsNullOrWhiteSpace(colFin) Then Return "I"
        Return colFin.Trim().ToUpperInvariant()
    End Function

    ''' <summary>Etiqueta del encabezado = columna anterior a la del valor (fecha / observación), misma fila.</summary>
    Private Shared Function HvoRemesaColEtiquetaEncabezado(colFin As String) As String
        ' Two is subtracted because HvoColIndex is 1-based and HvoColLetter is 0-based. For "K",
        ' index 11 becomes HvoColLetter(9), which is "J".
        Dim idxValor = HvoColIndex(HvoRemesaColValorEncabezado(colFin))
        ' A value in column A, or an unreadable letter with index 0, falls back to "A".
        If idxValor <= 1 Then Return "A"
        Return HvoColLetter(idxValor - 2)
    End Function
#End Region

#Region "Ordenacion columnas, copiar cabecera"

    ''' <summary>
    ''' Ajusta la cabecera (filas 1..16) al ancho del cuerpo: desplaza H:I a la columna de la fecha, copia F13 y G15,
    ''' extiende el formato de la columna G y el borde derecho; después extiende los merges del pie.
    ''' </summary>
    Private Shared Sub HvoRemesaCuadrarEncabezadoConCuerpo(xlHoja As Microsoft.Office.Interop.Excel.Worksheet, colFin As String)
        If xlHoja Is Nothing OrElse String.IsNullOrWhiteSpace(colFin) Then Return
        Dim cf As String = colFin.Trim().ToUpperInvariant()
        Dim idxI As Integer = HvoColIndex("I")
        Dim idxFin As Integer = HvoColIndex(cf)
        If idxFin <= idxI Then
            HvoRemesaExtenderMergePie(xlHoja, cf, HvoRemesaFilaPieInicio)
            Return
        End If
        Dim extra As Integer = idxFin - idxI
        Dim f1 As Integer = 1
        Dim fEnc As Integer = HvoRemesaFilaMarcoFin
        ' The offsets are 0-based from H (7), I (8), F (5) and G (6), each moved right by the
        ' extra columns. For "K", extra is 2, giving date J, observation K, F13 copied to H and
        ' G15 copied to I.
        Dim fechaHdr As String = HvoColLetter(7 + extra)
        Dim obsHdr As String = HvoColLetter(8 + extra)
        Dim otxHdr As String = HvoColLetter(5 + extra)
        Dim clkHdr As String = HvoColLetter(6 + extra)
        Dim borderStyle, borderWeight, borderColor As Object
        Try
            ' The right border of I1 is read before pasting so it can be reapplied at the new
            ' right edge.
            Dim rangeRef As Microsoft.Office.Interop.Excel.Range = xlHoja.Range("I" & f1.ToString())
            borderStyle = rangeRef.Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeRight).LineStyle
            borderWeight = rangeRef.Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeRight).Weight
            borderColor = rangeRef.Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeRight).Color
            xlHoja.Range("H" & f1 & ":I" & fEnc).Copy()
            xlHoja.Range(fechaHdr & f1.ToString()).PasteSpecial(Microsoft.Office.Interop.Excel.XlPasteType.xlPasteAll, Microsoft.Office.Interop.Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone)
            ' Clears from H up to the column before the pasted date, capped at I. For "K" that is
            ' H:I. For "J" the date lands in I, so only H is cleared.
            xlHoja.Range("H" & f1 & ":" & HvoColLetter(Math.Min(idxI, HvoColIndex(fechaHdr) - 1) - 1) & fEnc).ClearContents()
            xlHoja.Range("F13").Copy(xlHoja.Range(otxHdr & "13"))
            xlHoja.Range("G15").Copy(xlHoja.Range(clkHdr & "15"))
            ' Setting CutCopyMode to 0 cancels Excel's copy marquee between copy rounds.
            xlHoja.Application.CutCopyMode = 0
            Dim mergeBase As Microsoft.Office.Interop.Excel.Range = xlHoja.Range("G" & f1 & ":G" & fEnc)
            Dim idxH As Integer = HvoColIndex("H")
            Dim idxFechaLeft As Integer = HvoColIndex(fechaHdr)
            ' Each column from H up to the one before the date receives column G's formats. j is
            ' 1-based, so j - 1 turns it into a 0-based letter.
            For j As Integer = idxH To idxFechaLeft - 1
                Dim colDest As String = HvoColLetter(j - 1)
                mergeBase.Copy()
                xlHoja.Range(colDest & f1.ToString()).PasteSpecial(Microsoft.Office.Interop.Excel.XlPasteType.xlPasteFormats, Microsoft.Office.Interop.Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone)
            Next
            xlHoja.Application.CutCopyMode = 0
            ' The original cells are cleared only after their content has been copied to the
            ' shifted columns.
            xlHoja.Range("F13").ClearContents()
            xlHoja.Range("G15").ClearContents()
            Dim bordeExt = xlHoja.Range(obsHdr & f1 & ":" & obsHdr & fEnc).Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeRight)
            bordeExt.LineStyle = borderStyle
            bordeExt.Weight = borderWeight
            bordeExt.Color = borderColor
            ' Pie/Firma
            HvoRemesaExtenderMergePie(xlHoja, cf, HvoRemesaFilaPieInicio)
        Catch
        End Try
    End Sub

    ''' <summary>Merges Pie.</summary>
    Private Shared Sub HvoRemesaExtenderMergePie(xlHoja As Microsoft.Office.Interop.Excel.Worksheet, colFin As String, filaPieInicio As Integer)
        If xlHoja Is Nothing OrElse String.IsNullOrWhiteSpace(colFin) Then Return
        If HvoColIndex(colFin) <= HvoColIndex("J") Then Return
        Try
            Dim pieFila1 As Integer = filaPieInicio
            Dim pieFila2 As Integer = filaPieInicio + 1
            Dim pieFila3 As Integer = filaPieInicio + 2
            Dim pieFila4 As Integer = filaPieInicio + 3
            Dim colFirma As String = "J"
            ' The footer has two merged bands of two rows each. The old A:J merge is removed
            ' before the wider A:colFin merge is applied.
            Dim rng1 = xlHoja.Range("A" & pieFila1 & ":" & colFirma & pieFila2)
            If CBool(rng1.MergeCells) Then rng1.UnMerge()
            xlHoja.Range("A" & pieFila1 & ":" & colFin & pieFila2).Merge()
            Dim rng2 = xlHoja.Range("A" & pieFila3 & ":" & colFirma & pieFila4)
            If CBool(rng2.MergeCells) Then rng2.UnMerge()
            xlHoja.Range("A" & pieFila3 & ":" & colFin & pieFila4).Merge()
        Catch
            ' Silent — no bloquea el flujo si fallara el merge dinámico
        End Try
    End Sub

    ''' <summary>
    ''' Inserta la columna SPOOL en C desplazando el bloque C:J del grid una columna a la derecha.
    ''' </summary>
    Private Shared Sub HvoRemesaInsertarColumnaSpool(xlHoja As Microsoft.Office.Interop.Excel.Worksheet)
        If xlHoja Is Nothing Then Return
        Try
            Dim fila = HvoRemesaFilaCabeceraFin
            Dim filaFinGrid As Integer = HvoRemesaFilaFinGrid
            ' Pasting C:J one column right copies values and formats into D:K, so the grid ends
            ' one column further right.
            xlHoja.Range("C" & fila & ":J" & filaFinGrid).Copy()
            xlHoja.Range("D" & fila.ToString()).PasteSpecial(Microsoft.Office.Interop.Excel.XlPasteType.xlPasteAll, Microsoft.Office.Interop.Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone)
            xlHoja.Application.CutCopyMode = 0
            ' Column C keeps its pasted formats, but its data rows are cleared, leaving only the
            ' SPOOL heading.
            xlHoja.Range("C" & fila.ToString()).Value2 = "SPOOL"
            xlHoja.Columns("C").ColumnWidth = 12
            xlHoja.Range("C" & HvoRemesaFilaInicioDatos & ":C" & filaFinGrid).ClearContents()
        Catch
        End Try
    End Sub

    ''' <summary>Devuelve True si hay más de un inspector en el conjunto de datos (coma en la cadena o DISTINCT &gt; 1).</summary>
    Private Shared Function HvoRemesaTieneVariosInspectores(dt As DataTable, nombresRemesa As String) As Boolean
        ' A comma in the names string is enough to report several inspectors.
        If Not String.IsNullOrWhiteSpace(nombresRemesa) AndAlso nombresRemesa.IndexOf(","c) >= 0 Then Return True
        If dt Is Nothing OrElse Not dt.Columns.Contains("nombre_inspector_union") Then Return False
        ' Empty names are skipped and case is ignored. The scan stops as soon as a second distinct
        ' name appears, and a missing column gives False.
        Dim uniques As New HashSet(Of String)(System.StringComparer.OrdinalIgnoreCase)
        For Each r As DataRow In dt.Rows
            Dim v As String = CeldaDt(r, "nombre_inspector_union")
            If v <> "" Then
                uniques.Add(v)
                If uniques.Count > 1 Then Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>Copia el bloque fijo A19:(colFin)62 y el pie A63:(colFin)66 a cada página de continuación y añade su salto de página.</summary>
    Private Shared Sub HvoRemesaPrepararBloquesContinuacion(xlHoja As Microsoft.Office.Interop.Excel.Worksheet, numPaginas As Integer, Optional colFin As String = "K")
        If xlHoja Is Nothing OrElse numPaginas <= 1 Then Return
        Dim colF As String = If(String.IsNullOrWhiteSpace(colFin), "K", colFin.Trim())
        ' Manual breaks are reset first so repeated runs do not pile up breaks.
        xlHoja.ResetAllPageBreaks()
        Dim bloqueDatosFijo As Microsoft.Office.Interop.Excel.Range = xlHoja.Range("A" & HvoRemesaFilaInicioDatos & ":" & colF & HvoRemesaFilaFinGrid)
        ' The source is always page one's grid and its footer up to row 66.
        Dim bloquePieFijo As Microsoft.Office.Interop.Excel.Range = xlHoja.Range("A" & HvoRemesaFilaPieInicio & ":" & colF & 66)
        For numPag = 2 To numPaginas
            Dim filaInicioDatos As Integer = HvoRemesaFilaInicioDatosPagina(numPag)
            Dim filaInicioPie As Integer = HvoRemesaFilaInicioPiePagina(numPag)
            bloqueDatosFijo.Copy()
            xlHoja.Range("A" & filaInicioDatos.ToString()).PasteSpecial(Microsoft.Office.Interop.Excel.XlPasteType.xlPasteAll, Microsoft.Office.Interop.Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone)
            bloquePieFijo.Copy()
            xlHoja.Range("A" & filaInicioPie.ToString()).PasteSpecial(Microsoft.Office.Interop.Excel.XlPasteType.xlPasteAll, Microsoft.Office.Interop.Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone)
            ' A manual break above each continuation grid starts that page on a new printed sheet.
            xlHoja.HPageBreaks.Add(xlHoja.Range("A" & filaInicioDatos.ToString()))
        Next
        xlHoja.Application.CutCopyMode = 0
    End Sub

    ''' <summary>Imprimir hojas y area de impresion.</summary>
    Private Shared Sub HvoRemesaConfigurarImpresion(xlHoja As Microsoft.Office.Interop.Excel.Worksheet, numPaginas As Integer, codRemesa As String, Optional tamanoPapel As Microsoft.Office.Interop.Excel.XlPaperSize = Microsoft.Office.Interop.Excel.XlPaperSize.xlPaperA3, Optional colFinImpresion As String = "K")
        If xlHoja Is Nothing Then Return
        ' For three pages the print area ends at page 3's footer start plus 3.
        Dim ultimaFilaImpresion As Integer = HvoRemesaUltimaFilaImpresion(numPaginas)
        Dim colFinPA As String = If(String.IsNullOrWhiteSpace(colFinImpresion), "K", colFinImpresion.Trim())
        Dim xlApp As Microsoft.Office.Interop.Excel.Application = xlHoja.Application
        Try
            ' With PrintCommunication off, the PageSetup changes are sent to the printer in one
            ' batch. The Finally block turns it back on even if a setting fails.
            xlApp.PrintCommunication = False
        Catch
        End Try
        Try
            xlHoja.PageSetup.PrintArea = "A1:" & colFinPA & ultimaFilaImpresion.ToString()
            ' Header rows repeat at the top of every printed page.
            xlHoja.PageSetup.PrintTitleRows = "$1:$" & HvoRemesaFilaCabeceraFin.ToString()
            xlHoja.PageSetup.Orientation = Microsoft.Office.Interop.Excel.XlPageOrientation.xlPortrait
            xlHoja.PageSetup.PaperSize = tamanoPapel
            ' Zoom must be False for the FitToPages settings to apply. The width fits one page,
            ' and FitToPagesTall = False lets the height run over as many pages as needed.
            xlHoja.PageSetup.Zoom = False
            xlHoja.PageSetup.FitToPagesWide = 1
            xlHoja.PageSetup.FitToPagesTall = False
            xlHoja.PageSetup.CenterHorizontally = True
            xlHoja.PageSetup.RightHeader = codRemesa
            ' &P and &N are Excel codes for the current page number and the total page count.
            xlHoja.PageSetup.RightFooter = "Página &P de &N"
        Finally
            Try
                xlApp.PrintCommunication = True
            Catch
            End Try
        End Try
    End Sub

#End Region

End Class
