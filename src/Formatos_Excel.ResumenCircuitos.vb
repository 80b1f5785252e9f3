' Builds Excel reports through Office COM interop from DataTables. excel_resumen_circuitos fills a
' template workbook taken from resources: it writes one table's rows to the "Resumen" sheet,
' writes a second table with a totals row to the "Pdf" sheet, then saves the workbook and exports
' that sheet as PDF. excel_informe_general writes a table under a header row of its column names
' into an empty resource workbook and saves it under a dated name. Both write the resource bytes
' to a fixed folder, open that copy, and fill the sheet by assigning a 2-D array to Value2 in one
' call. Both quit Excel in Finally.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Excel

Partial Public Class Formatos_Excel
    '-- LISTADO DE CIRCUITOS --'
    Public Sub excel_resumen_circuitos(nombre_archivo As String, ds_ As DataSet, ds_resumen As DataSet)
        Dim consulta As DataTable = ds_.Tables(0)
        Dim resumen As DataTable = ds_resumen.Tables(0)

        Dim class_bd As New Consultas(_asunto, _auth_id, _id_cliente)
        ' Crear nueva aplicación Excel
        Dim app As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim libro As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim hoja_resumen As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim hoja_pdf As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        Try
            app = New Microsoft.Office.Interop.Excel.Application()
            ' Suppresses Excel prompts, so SaveAs overwrites existing files and Close discards
            ' changes without asking. Finally restores the setting before Quit.
            app.DisplayAlerts = False

            ' The embedded template is written to disk on every run, replacing the previous copy,
            ' so each report starts from a clean template.
            Dim byte_libro() As Byte = My.Resources.Informe_Circuito_Prueba_P70
            Dim path_libro As String = "C:\Solvirel_dodom\Control_Calidad\Circuitos\Informes_Circuitos\Informe_Circuito_Prueba_P70.xlsx"
            System.IO.File.WriteAllBytes(path_libro, byte_libro)

            libro = app.Workbooks.Open("C:\Solvirel_dodom\Control_Calidad\Circuitos\Informes_Circuitos\Informe_Circuito_Prueba_P70.xlsx")

            hoja_resumen = libro.Worksheets("Resumen")
            hoja_pdf = libro.Worksheets("Pdf")

            hoja_resumen.Activate()

            Dim fecha As String = Now.ToString("dd-MM-yyyy")

            hoja_resumen.Cells(1, "A").value = fecha

            Dim x_fila As Integer = 5
            ' Example: with 10 rows the range is "5:15". Inserting those 11 rows shifts anything
            ' below row 4 down instead of overwriting it, and the pasted formats make the new rows
            ' look like row 4.
            Dim x_rango As String = String.Format("{0}:{1}", x_fila, consulta.Rows.Count + x_fila)

            hoja_resumen.Rows(x_rango).Insert(XlInsertShiftDirection.xlShiftDown)
            hoja_resumen.Range("4:4").Copy()
            hoja_resumen.Range(x_rango).PasteSpecial(XlPasteType.xlPasteFormats, XlPasteSpecialOperation.xlPasteSpecialOperationNone)

            'voy a integrar el listar 
            Dim LRow As Integer
            Dim LCol As Integer

            'copiamos los datos 
            Dim data(consulta.Rows.Count, consulta.Columns.Count) As Object

            For LCol = 0 To consulta.Columns.Count - 1
                For LRow = 0 To consulta.Rows.Count - 1
                    ' The array is indexed (row, column) to match the sheet layout even though the
                    ' loops run column by column. ObtenerValorCeldaExcel converts each DataRow
                    ' value before it is stored.
                    data(LRow, LCol) = ObtenerValorCeldaExcel(consulta.Rows(LRow), consulta.Columns(LCol))
                Next
            Next LCol

            Dim lastLetterColumn As String = String.Empty
            lastLetterColumn = "AL"
            ' The width is fixed at column AL and the data starts on row 4, the template's first
            ' data row. Example: 10 rows give A4:AL13.
            Dim rango As String = String.Format("A4:{0}{1}", lastLetterColumn, consulta.Rows.Count + 3)

            '-- Copiamos los datos a la tabla
            hoja_resumen = libro.Sheets("Resumen")
            ' One Value2 assignment of the whole array writes every cell in a single COM call
            ' instead of one call per cell.
            hoja_resumen.Range(rango).Value2 = data

            '-- Establecemos el borde a fino
            Dim borde As Borders = hoja_resumen.Range(rango).Borders
            borde.LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous
            borde.Weight = Microsoft.Office.Interop.Excel.XlBorderWeight.xlThin
            borde.Color = Color.Black.ToArgb
            '-- AREA DE IMPRESION --'
            'PDF
            lastLetterColumn = "AL"
            ' The print area runs four rows past the data, so it also covers the rows the
            ' insertion pushed below it. Example: 10 rows give A1:AL17.
            Dim rangoImpresion As String = String.Format("A1:{0}{1}", lastLetterColumn, consulta.Rows.Count + 7)
            hoja_resumen.PageSetup.PrintArea = rangoImpresion
            hoja_resumen.PageSetup.Orientation = XlPageOrientation.xlLandscape
            hoja_resumen.PageSetup.PaperSize = XlPaperSize.xlPaperA3

            Dim path As String = "C:\Solvirel_dodom\Control_Calidad\Circuitos\Informes_Circuitos\" & nombre_archivo

            ''---- Formato Condicional
            '' Definir la regla de formato condicional
            Dim rango_condiciones As Microsoft.Office.Interop.Excel.Range = hoja_resumen.Range("J:J")
            rango_condiciones.FormatConditions.Delete()
            ' Any cell in column J whose value equals 1 is filled green (RGB 0,176,80). Existing
            ' rules on J are deleted first so they don't pile up.
            Dim formato_condicional As FormatCondition = rango_condiciones.FormatConditions.Add(XlFormatConditionType.xlCellValue, XlFormatConditionOperator.xlEqual, "=1")
            formato_condicional.Interior.Color = RGB(0, 176, 80)

            ''---- Congelar Paneles
            hoja_resumen.Range("F4").Select()
            ' FreezePanes acts on the active window's selection, so it depends on Resumen being
            ' active and F4 selected. Rows 1 to 3 and columns A to E stay fixed.
            app.ActiveWindow.FreezePanes = True

            '-- Actividades
            hoja_pdf.Activate()

            x_fila = 4
            ' On this sheet the data starts on row 3, formatted like template row 3. Example: 10
            ' summary rows insert rows "4:11" and fill A3:K12.
            x_rango = String.Format("{0}:{1}", x_fila, resumen.Rows.Count + x_fila - 3)
            hoja_pdf.Rows(x_rango).Insert(XlInsertShiftDirection.xlShiftDown)
            hoja_pdf.Range("3:3").Copy()
            hoja_pdf.Range(x_rango).PasteSpecial(XlPasteType.xlPasteFormats, XlPasteSpecialOperation.xlPasteSpecialOperationNone)

            ' Datos A'

            Dim data_a(resumen.Rows.Count, resumen.Columns.Count) As Object

            For LCol = 0 To resumen.Columns.Count - 1
                For LRow = 0 To resumen.Rows.Count - 1
                    data_a(LRow, LCol) = ObtenerValorCeldaExcel(resumen.Rows(LRow), resumen.Columns(LCol))
                Next
            Next LCol

            lastLetterColumn = String.Empty
            lastLetterColumn = "K"
            rango = String.Format("A3:{0}{1}", lastLetterColumn, resumen.Rows.Count + 2)

            '-- Copiamos los datos a la tabla
            hoja_pdf = libro.Sheets("Pdf")
            hoja_pdf.Range(rango).Value2 = data_a

            ' Obtenemos la última fila con datos
            Dim ultimaFila As Integer = hoja_pdf.Range("A1000").End(Microsoft.Office.Interop.Excel.XlDirection.xlUp).Row

            ' Insertamos los totales debajo de la última fila
            hoja_pdf.Cells(ultimaFila + 1, "A") = "TOTAL"
            ' Each SUM covers row 3 through the last data row, and the totals row sits just below
            ' it. Example: with data ending on row 12, B13 holds =SUM(B3:B12).
            hoja_pdf.Cells(ultimaFila + 1, "B").Formula = String.Format("=SUM(B3:B{0})", ultimaFila)
            hoja_pdf.Cells(ultimaFila + 1, "C").Formula = String.Format("=SUM(C3:C{0})", ultimaFila)
            hoja_pdf.Cells(ultimaFila + 1, "D").Formula = String.Format("=SUM(D3:D{0})", ultimaFila)
            hoja_pdf.Cells(ultimaFila + 1, "E").Formula = String.Format("=SUM(E3:E{0})", ultimaFila)
            hoja_pdf.Cells(ultimaFila + 1, "F").Formula = String.Format("=SUM(F3:F{0})", ultimaFila)
            hoja_pdf.Cells(ultimaFila + 1, "G").Formula = String.Format("=SUM(G3:G{0})", ultimaFila)
            hoja_pdf.Cells(ultimaFila + 1, "H").Formula = String.Format("=SUM(H3:H{0})", ultimaFila)
            hoja_pdf.Cells(ultimaFila + 1, "I").Formula = String.Format("=SUM(I3:I{0})", ultimaFila)
            hoja_pdf.Cells(ultimaFila + 1, "J").Formula = String.Format("=SUM(J3:J{0})", ultimaFila)
            hoja_pdf.Cells(ultimaFila + 1, "K").Formula = String.Format("=SUM(K3:K{0})", ultimaFila)

            ' Resumen is activated again so the workbook is saved with that sheet in front.
            hoja_resumen.Activate()

            Dim path_PDF As String = path & ".pdf"

            '-- Guardamos
            If Not libro Is Nothing Then

                libro.SaveAs(path, XlFileFormat.xlOpenXMLWorkbook, Type.Missing, Type.Missing, False, False, XlSaveAsAccessMode.xlNoChange, XlSaveConflictResolution.xlLocalSessionChanges, Type.Missing, Type.Missing)
                ' Only the Pdf sheet is exported. Its PDF takes the workbook path with ".pdf"
                ' appended.
                hoja_pdf.ExportAsFixedFormat(XlFixedFormatType.xlTypePDF, path_PDF)

                libro.Close()
                ' Setting libro to Nothing keeps Finally from closing it a second time.
                libro = Nothing
            End If

            MsgBox("Excel generado correctamente")

        Catch ex As Exception
            Console.WriteLine("Excepcion: " & ex.Message)
            MsgBox("Excepcion: " & ex.Message)
            ' Return still runs Finally, so Excel is shut down after an error too.
            Return
        Finally
            hoja_resumen = Nothing
            If Not libro Is Nothing Then
                libro.Close()

                libro = Nothing
            End If
            If Not app Is Nothing Then
                app.DisplayAlerts = True
                app.Quit()
                ' Releasing the COM reference lets the Excel process end once Quit has run.
                If Marshal.IsComObject(app) Then Marshal.ReleaseComObject(app)
                app = Nothing
            End If
        End Try
    End Sub
    Public Sub excel_informe_general(consulta As DataTable)
        Dim app As New Microsoft.Office.Interop.Excel.Application()
        Try
            app.DisplayAlerts = False
            Dim libro As Microsoft.Office.Interop.Excel.Workbook = app.Workbooks.Add
            Dim hoja As Microsoft.Office.Interop.Excel.Worksheet = libro.Sheets(1)
            Dim LRow As Integer
            Dim LCol As Integer

            Dim byte_digitaliza As Byte() = My.Resources.LibroVacio
            Dim path_circuitos_previo As String = "C:\Solvirel_dodom\Proyecto_completo\LibroVacio.xlsx"
            ' The empty workbook from resources is written to disk and opened, and libro now
            ' refers to that opened copy.
            File.WriteAllBytes(path_circuitos_previo, byte_digitaliza)

            libro = app.Workbooks.Open("C:\Solvirel_dodom\Proyecto_completo\LibroVacio.xlsx")

            hoja = libro.Sheets(1)
            ' The sheet is renamed so the lookup by name further down finds it.
            hoja.Name = "Hoja1"

            'copiamos los datos 
            Dim data(consulta.Rows.Count, consulta.Columns.Count) As Object

            For LCol = 0 To consulta.Columns.Count - 1
                For LRow = 0 To consulta.Rows.Count - 1
                    data(LRow, LCol) = ObtenerValorCeldaExcel(consulta.Rows(LRow), consulta.Columns(LCol))
                Next
            Next LCol

            Dim lastLetterColumn As String = String.Empty

            ' The letter ExcelColName returns for the column count sets the right edge of the data
            ' range.
            lastLetterColumn = ExcelColName(consulta.Columns.Count)

            ' Crear un objeto de rango
            Dim rango As String = String.Format("A2:{0}{1}", lastLetterColumn, consulta.Rows.Count + 1)

            '-- Copiamos los datos a la tabla
            hoja = libro.Sheets("Hoja1")

            Dim encabezados As Integer = 1
            ' Recorrer todas las columnas y escribir sus nombres en la hoja de cálculo
            For Each columna As DataColumn In consulta.Columns
                ' Cells uses 1-based column numbers, so the counter starts at 1 to put the first
                ' column name in A1.
                hoja.Cells(1, encabezados).Value = columna.ColumnName
                encabezados = encabezados + 1
            Next

            hoja.Range(rango).Value2 = data

            '-- Guardamos
            If Not libro Is Nothing Then
                'Fecha hoy en formato dd-MM-yyyy
                Dim fecha As String = Now.ToString("dd-MM-yyyy")
                ' The date is the only varying part of the name, so a second run on the same day
                ' overwrites that day's file without a prompt.
                libro.SaveAs("C:\Solvirel_dodom\Proyecto_completo\Control_obra_P70_" & fecha, XlFileFormat.xlOpenXMLWorkbook)
                libro.Close()
                libro = Nothing
            End If

            hoja = Nothing
            libro = Nothing
        Finally
            ' This method has no Catch: after Excel is closed here, any exception passes on to the
            ' caller.
            If Not app Is Nothing Then
                app.DisplayAlerts = True
                app.Quit()
                If Marshal.IsComObject(app) Then Marshal.ReleaseComObject(app)
                app = Nothing
            End If
        End Try

    End Sub

End Class
