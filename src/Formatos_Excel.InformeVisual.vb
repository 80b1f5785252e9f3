' Fills an Excel visual-inspection template with report header data and a list of isometrics, then
' exports it as a PDF. The template is written from embedded resource bytes to a fixed path and
' opened through Excel interop. When more than 24 isometrics must be listed, the first block of
' rows is copied downward once for each extra page. Isometrics are written 24 per block, a page
' break is placed at each block boundary, and the workbook is exported to PDF and closed unsaved
' before the COM objects are released and Excel quits.
Imports Microsoft.Office.Interop
Imports System.Data.SqlClient
Imports System.IO
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Drawing.Printing
Imports System.Data.SqlTypes

Partial Public Class Formatos_Excel

    ''' <summary>
    ''' Returns the PDF path, or "" if no workbook was opened; rutaSalida is joined to fichero by
    ''' plain concatenation, so it must already end with a path separator.
    ''' </summary>
    Public Function excel_informe_visual(ByVal fichero As String, ByVal hsh_datos As Hashtable, ByVal rutaSalida As String) As String
        Dim bytes As Byte() = My.Resources.Resources.formato_IV
        ' The template is rewritten on every call, and WriteAllBytes throws if the fixed folder
        ' does not exist.
        File.WriteAllBytes("C:\Solvirel_dodom\Control_Calidad\Inspeccion_Visual\formato_IV.xlsx", bytes)
        Dim fichero_Excel As String = "C:\Solvirel_dodom\Control_Calidad\Inspeccion_Visual\formato_IV.xlsx"
        Dim libro As String = "informe"
        Dim salida As String = ""

        Dim objetoExcel As New Excel.Application
        Dim objetoLibroTrabajo As Excel.Workbook = objetoExcel.Workbooks.Open(fichero_Excel)
        Dim objetoHojaTrabajo As Excel.Worksheet = objetoLibroTrabajo.Sheets(libro)

        ' filasBloque is the row height of one printed page block, used as the copy height, the
        ' row step between pages and the page-break spacing.
        Dim filasBloque As Integer = HvoRemesaFilasBloqueContinuacion
        Dim plano As String = ""
        Dim asunto As String = ""
        Dim categoria As String = ""
        Dim wps As String = ""
        Dim material As String = ""
        Dim nombre_abreviado As String = ""
        Dim cod_circuito As String = ""
        Dim cod_end_informe As String = ""
        Dim isos_en_nuevo_informe As New List(Of String)

        ' Only the listed keys are read and missing keys keep their defaults; DBNull text values
        ' become "", and "isos_en_nuevo_informe" is expected to hold a List(Of String).
        For Each myDE As DictionaryEntry In hsh_datos
            If myDE.Key = "plano" Then
                plano = IIf(Not IsDBNull(myDE.Value), myDE.Value, "")
            ElseIf myDE.Key = "asunto" Then
                asunto = IIf(Not IsDBNull(myDE.Value), myDE.Value, "")
            ElseIf myDE.Key = "categoria" Then
                categoria = IIf(Not IsDBNull(myDE.Value), myDE.Value, "")
            ElseIf myDE.Key = "wps" Then
                wps = IIf(Not IsDBNull(myDE.Value), myDE.Value, "")
            ElseIf myDE.Key = "material" Then
                material = IIf(Not IsDBNull(myDE.Value), myDE.Value, "")
            ElseIf myDE.Key = "nombre_abreviado" Then
                nombre_abreviado = IIf(Not IsDBNull(myDE.Value), myDE.Value, "")
            ElseIf myDE.Key = "cod_circuito" Then
                cod_circuito = IIf(Not IsDBNull(myDE.Value), myDE.Value, "")
            ElseIf myDE.Key = "cod_end_informe" Then
                cod_end_informe = IIf(Not IsDBNull(myDE.Value), myDE.Value, "")
            ElseIf myDE.Key = "isos_en_nuevo_informe" Then
                isos_en_nuevo_informe = IIf(Not IsDBNull(myDE.Value), myDE.Value, "")

            End If
        Next
        objetoHojaTrabajo.Cells(2, "D") = plano
        objetoHojaTrabajo.Cells(2, "G") = asunto
        objetoHojaTrabajo.Cells(2, "I") = cod_end_informe
        objetoHojaTrabajo.Cells(3, "I") = nombre_abreviado
        objetoHojaTrabajo.Cells(4, "C") = "Tuberia " & cod_circuito & " Cat. " & categoria
        objetoHojaTrabajo.Cells(5, "C") = material
        objetoHojaTrabajo.Cells(6, "C") = wps
        objetoHojaTrabajo.Cells(46, "A") = "En Puertollano a " & Now.Day & " de " & MonthName(Now.Month) & " de " & Now.Year

        ' One page per 24 isometrics, rounded up: 50 isometrics give Ceiling(50/24) = 3 blocks.
        Dim numHojasQueOcupanLoLlenado As Integer = Math.Ceiling(isos_en_nuevo_informe.Count / 24)
        Dim rango As String
        If isos_en_nuevo_informe.Count > 24 Then
            ' The copies include the header cells already filled above, so every extra page
            ' repeats the header; the first copy lands at row 49 and each later one filasBloque
            ' rows further down.
            Dim numBloquesOrigen As Integer = 49
            For i As Integer = 2 To numHojasQueOcupanLoLlenado
                rango = String.Format("A1:{0}{1}", "J", filasBloque)
                objetoHojaTrabajo.Range(rango).Copy()
                objetoHojaTrabajo.Cells(numBloquesOrigen, "A").PasteSpecial(Excel.XlPasteType.xlPasteAll)
                numBloquesOrigen = numBloquesOrigen + filasBloque

            Next
        End If
        ' Isometric rows start at row 14 of the page, 24 to a page (rows 14 to 37); after the
        ' last row of a page the next isometric goes to row 14 of the next block.
        Dim i2 As Integer = 14
        Dim hojaActual As Integer = 1
        For Each iso As String In isos_en_nuevo_informe
            objetoHojaTrabajo.Cells(i2, "A") = iso.ToString
            ' The 24th row of page n is 37 + filasBloque*(n-1); after it, i2 jumps to row 14 of
            ' the next block, so the 24th isometric goes to row 37 and the 25th to row 14 +
            ' filasBloque.
            If (i2 >= (13 + 24) + filasBloque * (hojaActual - 1)) Then
                hojaActual = hojaActual + 1
                i2 = i2 + filasBloque - 23
            Else
                i2 = i2 + 1
            End If
        Next
        ' Existing breaks are cleared so that only the block-boundary breaks added below apply.
        objetoHojaTrabajo.ResetAllPageBreaks()
        Dim ultima_fila As Integer = filasBloque * numHojasQueOcupanLoLlenado
        Dim rng As String = String.Format("A1:{0}{1}", "J", ultima_fila)

        objetoHojaTrabajo.PageSetup.PrintArea = rng
        objetoHojaTrabajo.PageSetup.Orientation = Excel.XlPageOrientation.xlPortrait
        objetoHojaTrabajo.PageSetup.PaperSize = Excel.XlPaperSize.xlPaperA4
        ' With 3 blocks, breaks fall at filasBloque+1 and 2*filasBloque+1, and the bound
        ' ultima_fila adds none after the last block.
        For j As Integer = (1 + filasBloque) To ultima_fila Step filasBloque
            objetoHojaTrabajo.HPageBreaks.Add(objetoHojaTrabajo.Range("A" & j))
        Next

        Dim rutaFichero As String = rutaSalida & fichero & ".pdf"
        If Not objetoLibroTrabajo Is Nothing Then
            objetoLibroTrabajo.ExportAsFixedFormat(Type:=Excel.XlFixedFormatType.xlTypePDF, Filename:=rutaFichero)
            ' Closing without saving discards the filled-in cells, so the template file is left as
            ' it was written.
            objetoLibroTrabajo.Close(SaveChanges:=False)
            salida = rutaFichero
        End If

        ' Sheet and workbook references are released before Quit, and the application reference
        ' after it, so the Excel process is not kept alive by live COM references.
        If Runtime.InteropServices.Marshal.IsComObject(objetoHojaTrabajo) Then Runtime.InteropServices.Marshal.ReleaseComObject(objetoHojaTrabajo)
        If Runtime.InteropServices.Marshal.IsComObject(objetoLibroTrabajo) Then Runtime.InteropServices.Marshal.ReleaseComObject(objetoLibroTrabajo)
        objetoExcel.Quit()
        If Runtime.InteropServices.Marshal.IsComObject(objetoExcel) Then Runtime.InteropServices.Marshal.ReleaseComObject(objetoExcel)

        objetoLibroTrabajo = Nothing
        objetoHojaTrabajo = Nothing
        objetoExcel = Nothing

        Return salida
    End Function

    ''' <summary>
    ''' Both paths default to "" rather than Nothing.
    ''' </summary>
    Public Class ResultadoCheckListBridas
        Public Property RutaXlsx As String = ""
        Public Property RutaPdf As String = ""
    End Class

End Class
