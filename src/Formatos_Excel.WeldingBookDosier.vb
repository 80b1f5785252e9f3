' Builds a welding book PDF from the first table of a DataSet by filling an Excel template through
' COM automation. The template is written from an embedded resource to a fixed folder and opened,
' the client name from a database query goes into the header, and the table rows are written from
' row 6 down as one block. The sheet then gets borders, A3 landscape one-page printing, fixed
' hidden columns, and hiding of column groups that received no data. Column A is stamped with a
' prefix of the file name, the sheet is exported to PDF, and Excel is closed and released in every
' case.
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices

Partial Public Class Formatos_Excel

    Public Sub excel_welding_book_completo_para_dosier(nombre_archivo As String, ds_ As DataSet)
        Dim dt = ds_.Tables(0)

        Dim Consultar As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)

        'CREAMOS EL FICHERO EXCEL
        Dim oExcel As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim oBooks As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        ' Looks up the client name for the current _asunto through the contract table, counting
        ' only rows whose f_eliminar is null. It runs before the Try, so an error here reaches the
        ' caller instead of the message box below.
        Dim cliente_wp = f.Consulta_string("SELECT c.cliente FROM clientes as c 
LEFT JOIN DodoM_contrato_cliente as d on d.id_cliente=c.id_cliente and f_eliminar IS NULL WHERE d.id_asunto = " & _asunto & ";", "cliente")

        Try
            'Abrimos una nueva hoja excel
            oExcel = New Microsoft.Office.Interop.Excel.Application
            oExcel.DisplayAlerts = False
            'Abrimos el libro modelo de Welding Book
            Dim Bytes As Byte() = My.Resources.weldingbook_limpio
            ' Rewrites the template copy on every run, so each export starts from the clean
            ' resource. WriteAllBytes does not create folders, so the Welding_Book directory must
            ' already exist or the Catch reports the error.
            File.WriteAllBytes("C:\Solvirel_dodom\Control_Calidad\Welding_Book\weldingbook_limpio.xlsx", Bytes)
            ' The workbook is opened from the file just written, and everything below edits only
            ' this in-memory copy. The xlsx itself is never saved.
            oBooks = oExcel.Workbooks.Open("C:\Solvirel_dodom\Control_Calidad\Welding_Book\weldingbook_limpio.xlsx")

            oSheet = oBooks.Worksheets.Item("WB")
            oSheet.Activate()

            ' X2 is a header cell of the template, above the data block that starts at row 6.
            oSheet.Cells(2, "X").Value = cliente_wp
            oSheet.Cells(2, "X").VerticalAlignment = XlVAlign.xlVAlignCenter

            'cambio el formato de las celdas para poner cualquier cosa
            oSheet.Columns("AB").NumberFormat = "dd-MM-yyyy"

            ' Fraction format, so a value such as 1.5 displays as "1 1/2".
            oSheet.Columns("U").NumberFormat = "# ?/?"
            'copiamos todo el datatable
            Dim i, j As Integer
            ' Builds a 2-D array so the whole table goes to Excel in one Range assignment instead
            ' of one COM call per cell.
            Dim data(dt.Rows.Count, dt.Columns.Count) As Object
            For i = 0 To dt.Columns.Count - 1
                For j = 0 To dt.Rows.Count - 1
                    ' Table row j goes to array row j, which lands on sheet row j + 6.
                    data(j, i) = ObtenerValorCeldaExcel(dt.Rows(j), dt.Columns(i))
                Next
            Next

            'ahora calculo el rango maximo de columnas
            Dim columna As String = String.Empty

            columna = "CO"

            ' With 10 table rows this gives A6:CO15, since the data begins under the five template
            ' header rows.
            Dim rango1 As String = String.Format("A6:{0}{1}", columna, dt.Rows.Count + 5)

            oSheet = oBooks.Sheets("WB")
            oSheet.Range(rango1).Value2 = data

            'agrego el formato a los bordes
            With oSheet.Range(rango1).Borders
                .LineStyle = XlLineStyle.xlContinuous
                .Weight = XlBorderWeight.xlThin
                .Color = System.Drawing.Color.Black.ToArgb()
            End With


            'sizeo las celdas
            oSheet.Range(rango1).Columns.AutoFit()

            'agrego el area imprimible desde la columna A hasta la columna CO
            columna = "CO"

            ' Starts at A1 so the template header rows print together with the data. With 10 rows
            ' the print area is A1:CO15.
            Dim rangoPrintArea As String = String.Format("A1:{0}{1}", columna, dt.Rows.Count + 5)
            oSheet.PageSetup.PrintArea = rangoPrintArea


            'se pone horizontal
            oSheet.PageSetup.Orientation = XlPageOrientation.xlLandscape
            oSheet.PageSetup.PaperSize = XlPaperSize.xlPaperA3
            ' Zoom must be False for FitToPagesWide and FitToPagesTall to apply, which squeezes
            ' the whole area onto one A3 page.
            oSheet.PageSetup.Zoom = False
            oSheet.PageSetup.FitToPagesWide = 1
            oSheet.PageSetup.FitToPagesTall = 1

            ' Establecer márgenes a 0.5 pulgadas
            oSheet.PageSetup.LeftMargin = oExcel.InchesToPoints(0.5)
            oSheet.PageSetup.RightMargin = oExcel.InchesToPoints(0.5)


            'les pongo invisible las columnas que no se muestran
            oSheet.Columns("B:B").EntireColumn.Hidden = True
            ' These columns are hidden whatever the data holds. Hidden columns are also left out
            ' of the PDF.
            oSheet.Columns("I:K").EntireColumn.Hidden = True
            oSheet.Columns("Q:R").EntireColumn.Hidden = True
            oSheet.Columns("Z:AA").EntireColumn.Hidden = True
            oSheet.Columns("AD:AH").EntireColumn.Hidden = True
            oSheet.Columns("AJ:AJ").EntireColumn.Hidden = True

            Dim rangoVerificar As Microsoft.Office.Interop.Excel.Range

            rangoVerificar = oSheet.Range($"AK6:AL{dt.Rows.Count + 5}")
            ' CountA counts the non-empty cells in the data rows only, so header text in rows 1 to
            ' 5 does not keep a group visible. It runs after the data write, so it reflects this
            ' export's values.
            Dim countDataValues As Double = oExcel.WorksheetFunction.CountA(rangoVerificar)
            If countDataValues = 0 Then
                ' The pair is hidden only when every data cell in AK:AL is empty. Each block below
                ' repeats this check for its own column group, up to CM:CO.
                oSheet.Columns("AK:AL").EntireColumn.Hidden = True
            End If

            rangoVerificar = oSheet.Range($"AM6:AO{dt.Rows.Count + 5}")
            countDataValues = oExcel.WorksheetFunction.CountA(rangoVerificar)
            If countDataValues = 0 Then
                oSheet.Columns("AM:AO").EntireColumn.Hidden = True
            End If


            rangoVerificar = oSheet.Range($"AR6:AX{dt.Rows.Count + 5}")
            countDataValues = oExcel.WorksheetFunction.CountA(rangoVerificar)
            If countDataValues = 0 Then
                oSheet.Columns("AR:AX").EntireColumn.Hidden = True
            End If

            rangoVerificar = oSheet.Range($"AY6:BA{dt.Rows.Count + 5}")
            countDataValues = oExcel.WorksheetFunction.CountA(rangoVerificar)
            If countDataValues = 0 Then
                oSheet.Columns("AY:BA").EntireColumn.Hidden = True
            End If

            rangoVerificar = oSheet.Range($"BB6:BH{dt.Rows.Count + 5}")
            countDataValues = oExcel.WorksheetFunction.CountA(rangoVerificar)
            If countDataValues = 0 Then
                oSheet.Columns("BB:BH").EntireColumn.Hidden = True
            End If

            rangoVerificar = oSheet.Range($"BI6:BK{dt.Rows.Count + 5}")
            countDataValues = oExcel.WorksheetFunction.CountA(rangoVerificar)
            If countDataValues = 0 Then
                oSheet.Columns("BI:BK").EntireColumn.Hidden = True
            End If

            rangoVerificar = oSheet.Range($"BL6:BN{dt.Rows.Count + 5}")
            countDataValues = oExcel.WorksheetFunction.CountA(rangoVerificar)
            If countDataValues = 0 Then
                oSheet.Columns("BL:BN").EntireColumn.Hidden = True
            End If

            rangoVerificar = oSheet.Range($"BO6:BQ{dt.Rows.Count + 5}")
            countDataValues = oExcel.WorksheetFunction.CountA(rangoVerificar)
            If countDataValues = 0 Then
                oSheet.Columns("BO:BQ").EntireColumn.Hidden = True
            End If

            rangoVerificar = oSheet.Range($"BR6:BT{dt.Rows.Count + 5}")
            countDataValues = oExcel.WorksheetFunction.CountA(rangoVerificar)
            If countDataValues = 0 Then
                oSheet.Columns("BR:BT").EntireColumn.Hidden = True
            End If

            rangoVerificar = oSheet.Range($"BU6:BW{dt.Rows.Count + 5}")
            countDataValues = oExcel.WorksheetFunction.CountA(rangoVerificar)
            If countDataValues = 0 Then
                oSheet.Columns("BU:BW").EntireColumn.Hidden = True
            End If

            rangoVerificar = oSheet.Range($"BX6:BZ{dt.Rows.Count + 5}")
            countDataValues = oExcel.WorksheetFunction.CountA(rangoVerificar)
            If countDataValues = 0 Then
                oSheet.Columns("BX:BZ").EntireColumn.Hidden = True
            End If

            rangoVerificar = oSheet.Range($"CA6:CC{dt.Rows.Count + 5}")
            countDataValues = oExcel.WorksheetFunction.CountA(rangoVerificar)
            If countDataValues = 0 Then
                oSheet.Columns("CA:CC").EntireColumn.Hidden = True
            End If

            rangoVerificar = oSheet.Range($"CD6:CF{dt.Rows.Count + 5}")
            countDataValues = oExcel.WorksheetFunction.CountA(rangoVerificar)
            If countDataValues = 0 Then
                oSheet.Columns("CD:CF").EntireColumn.Hidden = True
            End If

            rangoVerificar = oSheet.Range($"CG6:CI{dt.Rows.Count + 5}")
            countDataValues = oExcel.WorksheetFunction.CountA(rangoVerificar)
            If countDataValues = 0 Then
                oSheet.Columns("CG:CI").EntireColumn.Hidden = True
            End If

            rangoVerificar = oSheet.Range($"CJ6:CL{dt.Rows.Count + 5}")
            countDataValues = oExcel.WorksheetFunction.CountA(rangoVerificar)
            If countDataValues = 0 Then
                oSheet.Columns("CJ:CL").EntireColumn.Hidden = True
            End If

            rangoVerificar = oSheet.Range($"CM6:CO{dt.Rows.Count + 5}")
            countDataValues = oExcel.WorksheetFunction.CountA(rangoVerificar)
            If countDataValues = 0 Then
                oSheet.Columns("CM:CO").EntireColumn.Hidden = True
            End If


            ' The Excel file is not saved to this path. It only serves as the base of the PDF
            ' name.
            Dim ruta_excel_final = "C:\Solvirel_dodom\Control_Calidad\Welding_Book\" & nombre_archivo

            'antes de imprimir, pongo el numero
            Dim cadena = $"A6:A{dt.Rows.Count + 5}"
            ' Overwrites column A of every data row with the text before the first underscore of
            ' the file name. For example, "1234_WB" gives "1234", and a name with no underscore is
            ' used whole.
            oSheet.Range(cadena).Value = nombre_archivo.Split("_"c)(0)

            ' For "1234_WB" the PDF is written as Welding_Book\1234_WB.pdf.
            Dim ruta_pdf As String = ruta_excel_final & ".pdf"
            If Not oBooks Is Nothing Then
                ' Only the active WB sheet is exported, using the print area and page setup set
                ' above.
                oSheet.ExportAsFixedFormat(Type:=XlFixedFormatType.xlTypePDF, Filename:=ruta_pdf)
                ' Because DisplayAlerts was set to False, closing the changed workbook raises no
                ' save prompt, and the edits are discarded.
                oBooks.Close()
                ' Clearing the reference stops the Finally block from closing the workbook a
                ' second time.
                oBooks = Nothing
            End If
        Catch ex As Exception
            Console.WriteLine("Excepcion: " & ex.Message)
            ' The error is shown to the user and not rethrown, so the caller gets no sign that the
            ' PDF was not produced.
            MsgBox("Excepcion: " & ex.Message)
        Finally
            oSheet = Nothing
            ' Closes the workbook only when an exception came before the normal close.
            If Not oBooks Is Nothing Then
                oBooks.Close()
                oBooks = Nothing
            End If
            If Not oExcel Is Nothing Then
                oExcel.DisplayAlerts = True
                ' Quits the Excel instance this method started, both on success and after an
                ' error, before its COM reference is released.
                oExcel.Quit()
                If Marshal.IsComObject(oExcel) Then Marshal.ReleaseComObject(oExcel)
                oExcel = Nothing
            End If
        End Try
    End Sub

End Class
