' Both functions write the embedded LISTA_DE_LINEAS workbook resource to a fixed path and open it
' through Excel automation. They pick rows of sheet "HD-A-0200.02" by the values in columns 26 and
' 31 and export the result as a PDF under C:\Gestor_Documental\Descargas.
' excel_filtrar_lineas_norravex2 copies the header block and the matching rows into a new workbook
' and returns the full PDF path. excel_filtrar_lineas_norravex applies autofilters to the template
' sheet itself and returns only the file name, or an "Error: " message. Each call starts and quits
' its own Excel instance and releases the COM objects it holds.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports System.IO
Imports System.Data.OleDb
Imports Forms = System.Windows.Forms
Partial Public Class Formatos_Excel


#Region "EXCEL NORRAVEX"


    Public Function excel_filtrar_lineas_norravex2(linea As String, especificacion As String) As String

        Dim bytes1 = My.Resources.LISTA_DE_LINEAS
        ' The template is rewritten from the resource on every call, so edits made to the file on
        ' disk do not survive. Its folder must already exist, because only the downloads folder is
        ' created later.
        System.IO.File.WriteAllBytes("C:\Solvirel_dodom\Control_Calidad\Circuitos\LISTA_DE_LINEAS.xlsx", bytes1)

        Dim ruta_plantilla As String = "C:\Solvirel_dodom\Control_Calidad\Circuitos\LISTA_DE_LINEAS.xlsx"
        Dim hoja_plantilla As String = "HD-A-0200.02"
        Dim ruta_descargas As String = "C:\Gestor_Documental\Descargas\lineas_circuito_"
        Dim nombre_documento As String = ""

        'Crea objeto de Excel
        Dim objetoExcel As Microsoft.Office.Interop.Excel.Application =
            New Microsoft.Office.Interop.Excel.Application()

        'Abre el Workbook 
        Dim librosTrabajo As Microsoft.Office.Interop.Excel.Workbook =
            objetoExcel.Workbooks.Open(ruta_plantilla)
        Dim hojaCalculos As Microsoft.Office.Interop.Excel.Worksheet =
            librosTrabajo.Sheets.Item(hoja_plantilla)

        Dim workbookl As Microsoft.Office.Interop.Excel.Workbook =
            objetoExcel.Workbooks.Add
        Dim worksheet1 As Microsoft.Office.Interop.Excel.Worksheet =
                workbookl.Sheets.Item(1)

        ' Output rows start at 21, right below the 20 header rows. After the loop, count is one
        ' past the last row written.
        Dim count As Integer = 21
        ' Finds the last used row by jumping up from the bottom of column A, like Ctrl+Up. Rows
        ' whose column A is blank below that point are never scanned.
        Dim filas_plantilla As Integer = hojaCalculos.Cells(hojaCalculos.Rows.Count, 1).End(Microsoft.Office.Interop.Excel.XlDirection.xlUp).Row
        Dim columnas_plantilla As Integer = hojaCalculos.Cells(1, hojaCalculos.Columns.Count).End(Microsoft.Office.Interop.Excel.XlDirection.xlToLeft).Column


        ' Rows 1 to 20 are copied through the clipboard with their formatting, unlike the data
        ' rows below.
        hojaCalculos.Range("A1:EG20").Copy()
        worksheet1.Range("A1:EG20").PasteSpecial(XlPasteType.xlPasteAll)

        For fila = 21 To filas_plantilla

            'valida cargo
            Dim linea_recorre As String = Convert.ToString(hojaCalculos.Cells(fila, 26).Value)
            Dim especificacion_recorre As String = Convert.ToString(hojaCalculos.Cells(fila, 31).Value)
            ' The line test is a substring check on the passed string. With linea "L-10,L-11" and
            ' cell Z "L-11", the row matches, and so would "L-1". The specification must equal
            ' column AE exactly.
            If (linea.Contains(linea_recorre) AndAlso especificacion_recorre = especificacion) Then

                For columna = 1 To columnas_plantilla
                    ' Only values are copied, so data rows lose the template's formatting.
                    worksheet1.Cells(count, columna).Value = hojaCalculos.Cells(fila, columna).Value
                Next
                count += 1
            End If

        Next

        ' The area covers rows up to count. With 3 matches, count ends at 24, so the area is
        ' "A1:EG24", one row past the last data row.
        Dim area As String = String.Format("A1:{0}{1}", "EG", count)

        worksheet1.PageSetup.PrintArea = area
        worksheet1.PageSetup.Orientation = XlPageOrientation.xlLandscape
        worksheet1.PageSetup.PaperSize = XlPaperSize.xlPaperA4

        ' The file name is built from linea itself, so characters that are invalid in file names
        ' make the export fail.
        Dim exportFileNamePDF As String = ruta_descargas & linea & ".pdf"
        System.IO.Directory.CreateDirectory("C:\Gestor_Documental\Descargas\")


        If Not (workbookl Is Nothing) Then
            'Exportamos a formato PDF
            workbookl.ExportAsFixedFormat(Microsoft.Office.Interop.Excel.XlFixedFormatType.xlTypePDF, exportFileNamePDF)

            'Cerramos el libro
            workbookl.Close(False)
            ' Because this is set to Nothing, the release below skips the workbook object.
            workbookl = Nothing

            nombre_documento = exportFileNamePDF

        End If


        If System.Runtime.InteropServices.Marshal.IsComObject(worksheet1) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(worksheet1)
        If workbookl IsNot Nothing Then
            If System.Runtime.InteropServices.Marshal.IsComObject(workbookl) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(workbookl)
        End If
        If System.Runtime.InteropServices.Marshal.IsComObject(hojaCalculos) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(hojaCalculos)
        If System.Runtime.InteropServices.Marshal.IsComObject(librosTrabajo) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(librosTrabajo)
        objetoExcel.Quit()
        If System.Runtime.InteropServices.Marshal.IsComObject(objetoExcel) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objetoExcel)


        Return nombre_documento

    End Function

    ''' <summary>
    ''' Works in place on the template sheet instead of building a copy. Each list entry is one
    ''' exact value to show.
    ''' </summary>
    Public Function excel_filtrar_lineas_norravex(ByVal linea As List(Of String), ByVal especificacion As List(Of String), ByVal cod_circuito As String) As String
        Dim nombre_documento As String = ""
        Dim ruta_plantilla As String = "C:\Solvirel_dodom\Control_Calidad\Circuitos\LISTA_DE_LINEAS.xlsx"
        Dim hoja_plantilla As String = "HD-A-0200.02"
        ' This is the full export path, while only the bare file name is returned.
        Dim ruta_descargas As String = "C:\Gestor_Documental\Descargas\lineas_circuito_" & cod_circuito & ".pdf"


        Dim bytes1 = My.Resources.LISTA_DE_LINEAS
        System.IO.File.WriteAllBytes(ruta_plantilla, bytes1)

        Dim objetoExcel As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim libroTrabajo As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim hojaCalculos As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim rangoFiltro As Microsoft.Office.Interop.Excel.Range = Nothing

        Try
            objetoExcel = New Microsoft.Office.Interop.Excel.Application()
            libroTrabajo = objetoExcel.Workbooks.Open(ruta_plantilla)
            hojaCalculos = CType(libroTrabajo.Sheets.Item(hoja_plantilla), Microsoft.Office.Interop.Excel.Worksheet)

            ' The range is fixed at rows 20 to 1364 and columns A to EH. Row 20 acts as the filter
            ' header, and rows after 1364 are left outside the filter.
            Dim fila_inicial As Integer = 20
            Dim fila_final As Integer = 1364
            Dim columna_revision As Integer = 26
            Dim columna_especificacion As Integer = 31

            ' Crear rango de datos
            rangoFiltro = hojaCalculos.Range($"A{fila_inicial}:EH{fila_final}")

            ' Aplicar autofiltro incluyendo la fila de encabezados
            rangoFiltro.AutoFilter(Field:=columna_revision, Criteria1:=linea.ToArray, Operator:=Microsoft.Office.Interop.Excel.XlAutoFilterOperator.xlFilterValues)
            ' The column 26 filter is always applied. The column 31 filter is added only for a
            ' non-empty list, so an empty list shows every specification of the chosen lines.
            If especificacion.Count > 0 Then
                rangoFiltro.AutoFilter(Field:=columna_especificacion, Criteria1:=especificacion.ToArray, Operator:=Microsoft.Office.Interop.Excel.XlAutoFilterOperator.xlFilterValues)
            End If

            System.IO.Directory.CreateDirectory("C:\Gestor_Documental\Descargas\")
            ' Exporting the sheet prints only visible rows, so the rows hidden by the filter do
            ' not appear in the PDF.
            hojaCalculos.ExportAsFixedFormat(Microsoft.Office.Interop.Excel.XlFixedFormatType.xlTypePDF, ruta_descargas)

            nombre_documento = "lineas_circuito_" & cod_circuito & ".pdf"


        Catch ex As Exception
            ' Failures are returned as text rather than thrown, so callers must tell the "Error: "
            ' prefix apart from a file name.
            nombre_documento = "Error: " & ex.Message
        Finally
            ' Liberar objetos COM

            If libroTrabajo IsNot Nothing Then
                ' Closing without saving discards the filters applied to the template.
                libroTrabajo.Close(False)
                If System.Runtime.InteropServices.Marshal.IsComObject(libroTrabajo) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(libroTrabajo)
            End If
            If hojaCalculos IsNot Nothing Then
                If System.Runtime.InteropServices.Marshal.IsComObject(hojaCalculos) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(hojaCalculos)
            End If
            If rangoFiltro IsNot Nothing Then
                If System.Runtime.InteropServices.Marshal.IsComObject(rangoFiltro) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(rangoFiltro)
            End If
            If objetoExcel IsNot Nothing Then
                objetoExcel.Quit()
                If System.Runtime.InteropServices.Marshal.IsComObject(objetoExcel) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objetoExcel)
            End If

            libroTrabajo = Nothing
            hojaCalculos = Nothing
            objetoExcel = Nothing
            rangoFiltro = Nothing

            ' Collecting and waiting for finalizers clears wrappers from intermediate COM
            ' references, such as the Sheets collection, so the Excel process can exit.
            GC.Collect()
            GC.WaitForPendingFinalizers()

        End Try
        Return nombre_documento

    End Function


#End Region

End Class
