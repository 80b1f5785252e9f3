' Builds a welding book delivery workbook from the first table of a dataset. It writes an embedded
' template to a fixed folder, opens it through Excel interop and fills the "WB" sheet. The sheet
' gets the client name, fraction and date formats, every table value in one block starting at row
' 6, borders, page setup and a label in the first column. The result is saved under the given file
' name. The Finally block closes the workbook and quits Excel whether or not an exception
' occurred.
Imports System.Data.OleDb
Imports System.IO
Imports System.Runtime.InteropServices
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports NPOI
Imports Microsoft.Office.Interop.Excel
Partial Public Class Formatos_Excel

    Public Sub excel_welding_book_completo(nombre_archivo As String, ds_ As DataSet) ''''Genera el Excel de Entrega de Welding Book
        Dim dt_e As DataTable

        dt_e = ds_.Tables(0)

        Dim c As New Consultas(_asunto, _auth_id, _id_cliente)

        Dim id_cliente As String

        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim app_excel As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim libro_excel As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim hoja_excel As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        ' Looks up the client name linked to the current matter through the contract table; it is
        ' later written to cell X2.
        id_cliente = f.Consulta_string("SELECT c.cliente FROM clientes as c 
LEFT JOIN DodoM_contrato_cliente as d on d.id_cliente=c.id_cliente and f_eliminar IS NULL WHERE d.id_asunto = " & _asunto & ";", "cliente")

        Try

            '''''''Inicia Excel
            app_excel = New Microsoft.Office.Interop.Excel.Application()
            ' Keeps Excel from blocking on prompts, such as SaveAs replacing an existing file of
            ' the same name.
            app_excel.DisplayAlerts = False


            Dim bytesIncrustado() As Byte = My.Resources.weldingbook_limpio
            ' Rewrites the template on every run, so nothing from a previous run carries over; the
            ' folder must already exist.
            File.WriteAllBytes("C:\Solvirel_dodom\Control_Calidad\Welding_Book\weldingbook_limpio.xlsx", bytesIncrustado)

            libro_excel = app_excel.Workbooks.Open("C:\Solvirel_dodom\Control_Calidad\Welding_Book\weldingbook_limpio.xlsx")

            hoja_excel = DirectCast(libro_excel.Worksheets("WB"), Microsoft.Office.Interop.Excel.Worksheet)
            hoja_excel.Activate()

            hoja_excel.Cells(2, "X").Value = id_cliente
            hoja_excel.Cells(2, "X").VerticalAlignment = XlVAlign.xlVAlignCenter  '''centra en alineación vertical
            ' Set before the data is written so that column AB displays as day-month-year.
            hoja_excel.Columns("AB").NumberFormat = "dd-MM-yyyy"


            For i = 0 To dt_e.Columns.Count - 1

                ' Any column whose name contains Pulg or Diam in either case shows as a fraction:
                ' 0.75 appears as 3/4. Index i becomes i+1 because sheet columns are 1-based and
                ' the data starts at column A. For 10 rows the range is rows 6 to 15.
                If dt_e.Columns(i).ColumnName.Contains("Pulg") Or dt_e.Columns(i).ColumnName.Contains("pulg") Or dt_e.Columns(i).ColumnName.Contains("Diam") Or dt_e.Columns(i).ColumnName.Contains("diam") Then

                    Dim columnLetter As String = ExcelColName(i + 1)
                    hoja_excel.Range(columnLetter & "6", columnLetter & (dt_e.Rows.Count + 5).ToString).NumberFormat = "# ?/?"

                End If

            Next


            ' VB array bounds are upper indexes, so the array is one row and one column larger
            ' than the table; those extra slots stay Nothing.
            Dim matrizData(dt_e.Rows.Count, dt_e.Columns.Count) As Object

            For columna As Integer = 0 To dt_e.Columns.Count - 1

                For fila As Integer = 0 To dt_e.Rows.Count - 1


                    ' Filled column by column; the module helper converts each DataRow value into
                    ' what Excel receives.
                    matrizData(fila, columna) = ObtenerValorCeldaExcel(dt_e.Rows(fila), dt_e.Columns(columna)) '''''ObtenerValorCeldaExcel esta en el module

                Next

            Next

            Dim letra_columna As String = String.Empty

            letra_columna = "CO" ''''hasta donde llega la tabla de arriba no contienen formulas

            Dim rango As String


            ' With 10 rows the range is A6:CO15, and one Value2 assignment writes the whole block
            ' in a single interop call instead of one call per cell.
            rango = String.Format("A6:{0}{1}", letra_columna, dt_e.Rows.Count + 5)
            hoja_excel = DirectCast(libro_excel.Sheets("WB"), Microsoft.Office.Interop.Excel.Worksheet)
            hoja_excel.Range(rango).Value2 = matrizData


            With hoja_excel.Range(rango).Borders '''''Pone bordes a toda la tabla
                .LineStyle = XlLineStyle.xlContinuous
                .Weight = XlBorderWeight.xlThin
                .Color = Color.Black.ToArgb
            End With
            hoja_excel.Range(rango).Columns.AutoFit() '''''Ajusta table al contenido
            ''''''''''''''''''''''''''''''''''''''''''''''''''''
            ''''''''''''''''''''''''''''''''''''''''''''''''''''


            letra_columna = "CO"
            Dim range As String


            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            range = String.Format("A1:{0}{1}", letra_columna, dt_e.Rows.Count + 5)
            ' The print area starts at row 1 so the header rows above the data are included.
            hoja_excel.PageSetup.PrintArea = range

            hoja_excel.PageSetup.Orientation = XlPageOrientation.xlLandscape
            hoja_excel.PageSetup.PaperSize = XlPaperSize.xlPaperA3
            ' Zoom must be False for FitToPagesWide and FitToPagesTall to apply, which puts the
            ' whole area on one landscape A3 page.
            hoja_excel.PageSetup.Zoom = False
            hoja_excel.PageSetup.FitToPagesWide = 1
            hoja_excel.PageSetup.FitToPagesTall = 1


            hoja_excel.PageSetup.LeftMargin = app_excel.InchesToPoints(0.5)
            hoja_excel.PageSetup.RightMargin = app_excel.InchesToPoints(0.5)
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''


            ' // Obtenemos la primera columna
            Dim primera_Columna As Microsoft.Office.Interop.Excel.Range
            Dim colunma_area As String
            Dim ruta_archivo_excel As String
            Dim ruta_archivo_pdf As String

            ruta_archivo_excel = "C:\Solvirel_dodom\Control_Calidad\Welding_Book\" & nombre_archivo
            colunma_area = String.Format("A6:A{0}", dt_e.Rows.Count + 5)
            primera_Columna = hoja_excel.Range(colunma_area)
            ' Overwrites column A of every data row with the text before the first underscore of
            ' the file name, so "WB01_final" gives "WB01".
            primera_Columna.Value = nombre_archivo.Split("_")(0)


            ruta_archivo_pdf = ruta_archivo_excel & ".pdf"

            If libro_excel IsNot Nothing Then
                ' Setting the reference to Nothing keeps the Finally block from closing the
                ' workbook a second time.
                libro_excel.SaveAs(ruta_archivo_excel, Microsoft.Office.Interop.Excel.XlFileFormat.xlOpenXMLWorkbook)
                libro_excel.Close()
                libro_excel = Nothing


            End If

        Catch ex As Exception

            ' The error is only shown, not rethrown, so the caller cannot tell that the workbook
            ' was not saved.
            Console.WriteLine("Excepcion: " & ex.Message)
            MsgBox("Excepcion: " & ex.Message)
        Finally
            hoja_excel = Nothing
            If libro_excel IsNot Nothing Then
                libro_excel.Close()
                libro_excel = Nothing
            End If
            If app_excel IsNot Nothing Then
                ' DisplayAlerts is restored before Quit, and the application object is released so
                ' the Excel process can end.
                app_excel.DisplayAlerts = True
                app_excel.Quit()
                If Marshal.IsComObject(app_excel) Then Marshal.ReleaseComObject(app_excel)
                app_excel = Nothing
            End If
        End Try

    End Sub

End Class
