' Builds two Excel documents from templates embedded as resources, through Office interop. One is
' an economic control summary saved as a workbook, and the other is a production sheet exported as
' PDF. Both methods follow the same path: write the template bytes to a fixed folder, open that
' copy in a new Excel instance with alerts off, fill in cells, then save or export. Cleanup in
' Finally closes any workbook still open and quits Excel, so a failure part way through does not
' leave the Excel process running.
Imports Microsoft.Office.Interop
Partial Public Class Formatos_Excel

    ''' <summary>
    ''' Writes one sheet row per DataTable row; cuenta_asuntos only decides how many template rows
    ''' are added, and it is not checked against the table's row count.
    ''' </summary>
    Public Sub generar_resumen_control_economico(ds_ As DataSet, cuenta_asuntos As Integer)
        Dim dt As DataTable = ds_.Tables(0)

        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim excelApp As Excel.Application = Nothing
        Dim workbook As Excel.Workbook = Nothing
        Dim worksheet As Excel.Worksheet = Nothing

        Try
            ' Crear una nueva instancia de Excel
            excelApp = New Excel.Application()
            ' With alerts off, SaveAs replaces an existing file and Close runs without asking the
            ' user anything.
            excelApp.DisplayAlerts = False

            ' Cargar el archivo de plantilla
            Dim excelData As Byte() = My.Resources.Resumen_C_E
            ' Workbooks.Open needs a file path, so the template is rewritten on every call, and
            ' each run starts from the unmodified template.
            System.IO.File.WriteAllBytes("C:\Solvirel_dodom\Control_Economico\Resumen_C_E.xls", excelData)

            workbook = excelApp.Workbooks.Open("C:\Solvirel_dodom\Control_Economico\Resumen_C_E.xls")
            worksheet = workbook.Worksheets("Resumen C E Parada Pllano 2024")
            worksheet.Activate()

            ' Adds one row for each matter beyond seven. For 10 matters, row = 9 + 3 = 12, so rows
            ' 10:12 are inserted and receive the formulas and number formats of row 8.
            If cuenta_asuntos > 7 Then

                Dim row As Integer = 9 + (cuenta_asuntos - 7)
                worksheet.Range("10:" & row).Insert(Excel.XlDirection.xlDown, Excel.XlInsertFormatOrigin.xlFormatFromRightOrBelow)
                worksheet.Range("8:8").Copy()
                worksheet.Range(("10:" & row)).PasteSpecial(Excel.XlPasteType.xlPasteFormulasAndNumberFormats, Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone, False, False)
                ' Clears the copy marquee so the copied range is not held any longer.
                excelApp.CutCopyMode = False
            End If

            Dim fila As Integer = 4
            Dim col_ini As Integer = 2

            ' Rows are written from row 4 in columns B through K. A column name missing from the
            ' table throws, and the Catch below reports it.
            For Each row As Object In dt.Rows
                worksheet.Cells(fila, col_ini).value = row("asunto")
                worksheet.Cells(fila, col_ini + 1).value = row("cod_contrato")
                worksheet.Cells(fila, col_ini + 2).value = row("oferta")
                worksheet.Cells(fila, col_ini + 3).value = row("descripcion")
                worksheet.Cells(fila, col_ini + 4).value = row("importe contrato")
                worksheet.Cells(fila, col_ini + 5).value = row("importe trabajos")
                worksheet.Cells(fila, col_ini + 6).value = row("importe tnp")
                worksheet.Cells(fila, col_ini + 7).value = row("importe tnp_firmado")
                worksheet.Cells(fila, col_ini + 8).value = row("importe tnp_pte_firma")
                worksheet.Cells(fila, col_ini + 9).value = row("contrato disponible")

                fila = fila + 1
            Next

            ' Appends the current date and time to the title already in F1, then merges F1:L1 into
            ' a single title.
            worksheet.Cells(1, 6).value = worksheet.Cells(1, 6).value & " " & Now.ToString("yyyy-MM-dd HH:mm")
            Dim titleRange As Excel.Range = worksheet.Range("F1:L1")
            titleRange.Font.Bold = True
            titleRange.Merge(True)
            titleRange.Font.Size = 28
            worksheet.Range("F:L").Columns.ColumnWidth = 28

            ' Guardar y cerrar el libro
            If workbook IsNot Nothing Then
                ' The name carries only the date, so a second run on the same day silently
                ' replaces the earlier file. The OpenXML format makes it a .xlsx workbook.
                Dim fileName As String = "Resumen_C_E_" & Now.ToString("yyyy-MM-dd")
                workbook.SaveAs("C:\Solvirel_dodom\Control_Economico\" & fileName, Excel.XlFileFormat.xlOpenXMLWorkbook, Type.Missing, Type.Missing, False, False, Excel.XlSaveAsAccessMode.xlNoChange, Excel.XlSaveConflictResolution.xlLocalSessionChanges, Type.Missing, Type.Missing)

                workbook.Close()
                ' Clearing the reference stops Finally from closing the workbook a second time.
                workbook = Nothing
            End If

            MsgBox("Excel generado correctamente")

        Catch ex As Exception
            ' The error is shown to the user but not rethrown, so the caller cannot tell a failed
            ' run from a successful one.
            Console.WriteLine("Excepcion: " & ex.Message)
            MsgBox("Excepcion: " & ex.Message)
        Finally
            ' Liberar recursos de Excel
            worksheet = Nothing
            ' This only happens when an exception occurred before the save had cleared the
            ' reference.
            If workbook IsNot Nothing Then
                workbook.Close()
                workbook = Nothing
            End If
            If excelApp IsNot Nothing Then
                excelApp.DisplayAlerts = True
                excelApp.Quit()
                ' Releases the runtime wrapper around the Application so Excel can exit. The
                ' workbook and worksheet are only set to Nothing.
                If System.Runtime.InteropServices.Marshal.IsComObject(excelApp) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(excelApp)
                excelApp = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Header values go to fixed cells at the top of the sheet, each entry of lineas becomes one
    ''' row from row 8, and the filled sheet is exported as a PDF named after the header values.
    ''' </summary>
    Public Sub generar_pdf_plantillas(hsh_cabecera As Hashtable, lineas As List(Of Hashtable))
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim excelApp As Excel.Application = Nothing
        Dim workbook As Excel.Workbook = Nothing
        Dim worksheet As Excel.Worksheet = Nothing

        Try
            ' Crear una nueva instancia de Excel
            excelApp = New Excel.Application()
            excelApp.DisplayAlerts = False

            Dim col_ini As Long = 0
            Dim fila_ini As Long = 0

            ' Cargar el archivo de plantilla
            Dim excelData As Byte() = My.Resources.plantilla_produccion
            System.IO.File.WriteAllBytes("C:\Solvirel_dodom\Control_Economico\Plantillas_Produccion\plantilla_produccion.xls", excelData)

            workbook = excelApp.Workbooks.Open("C:\Solvirel_dodom\Control_Economico\Plantillas_Produccion\plantilla_produccion.xls")
            worksheet = workbook.Worksheets("Hoja1")
            worksheet.Activate()


            Dim cod_ot, asunto, ot_tnp, descripcion_ot As String
            ' A DBNull value becomes an empty string, and keys other than these four are ignored.
            ' Each key sets its own variable, so the order in which the Hashtable is enumerated
            ' does not matter.
            For Each kvp As DictionaryEntry In hsh_cabecera
                Select Case kvp.Key

                    Case "cod_ot"
                        cod_ot = IIf(IsDBNull(kvp.Value) = False, kvp.Value, "")
                    Case "asunto"
                        asunto = IIf(IsDBNull(kvp.Value) = False, kvp.Value, "")

                    Case "ot_tnp"
                        ot_tnp = IIf(IsDBNull(kvp.Value) = False, kvp.Value, "")

                    Case "descripcion_ot"
                        descripcion_ot = IIf(IsDBNull(kvp.Value) = False, kvp.Value, "")

                End Select
            Next

            '### OTS
            worksheet.Cells(fila_ini + 1, col_ini + 5).value = asunto
            ' Because fila_ini and col_ini are still 0 here, the offsets are absolute: E1 and G1,
            ' then B3 for the order code and A5 for its description.
            worksheet.Cells(fila_ini + 1, col_ini + 7).value = ot_tnp
            '###TRABAJO OT
            worksheet.Cells(fila_ini + 3, col_ini + 2).value = cod_ot

            worksheet.Cells(fila_ini + 5, col_ini + 1).value = descripcion_ot

            ' Line rows start at row 8 in column A.
            fila_ini = 8
            col_ini = 1

            For Each linea As Hashtable In lineas
                ' The "linea" key goes to column A, and "descripcion" goes to column B, merged
                ' across B:F. Every Hashtable advances the row, even one that has neither key.
                For Each kvp2 As DictionaryEntry In linea
                    Select Case kvp2.Key
                        Case "linea"

                            worksheet.Cells(fila_ini, col_ini).value = kvp2.Value

                        Case "descripcion"

                            worksheet.Cells(fila_ini, col_ini + 1).value = kvp2.Value
                            worksheet.Range("B" & fila_ini & ":" & "F" & fila_ini).Merge(True)


                    End Select


                Next
                fila_ini = fila_ini + 1
            Next

            ' After the loop, fila_ini is one past the last line, so the range also takes in one
            ' empty row. With three lines it is A8:G11, and with none it is A8:G8.
            Dim range As Excel.Range = worksheet.Range("A8:G" & fila_ini)
            range.VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
            range.WrapText = True
            ' Medium borders are drawn between cells and on the left and right edges; the top and
            ' bottom edges keep the template's formatting.
            range.Cells.Borders(Excel.XlBordersIndex.xlInsideHorizontal).LineStyle = Excel.XlLineStyle.xlContinuous
            range.Cells.Borders(Excel.XlBordersIndex.xlInsideHorizontal).Weight = Excel.XlBorderWeight.xlMedium
            range.Cells.Borders(Excel.XlBordersIndex.xlInsideVertical).LineStyle = Excel.XlLineStyle.xlContinuous
            range.Cells.Borders(Excel.XlBordersIndex.xlInsideVertical).Weight = Excel.XlBorderWeight.xlMedium
            range.Cells.Borders(Excel.XlBordersIndex.xlEdgeLeft).LineStyle = Excel.XlLineStyle.xlContinuous
            range.Cells.Borders(Excel.XlBordersIndex.xlEdgeLeft).Weight = Excel.XlBorderWeight.xlMedium
            range.Cells.Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
            range.Cells.Borders(Excel.XlBordersIndex.xlEdgeRight).Weight = Excel.XlBorderWeight.xlMedium

            If workbook IsNot Nothing Then
                ' Slashes are removed from the matter so they cannot act as folder separators in
                ' the output path.
                Dim fileName As String = "P_prod_" & asunto.Replace("/", "") & "_" & ot_tnp & "_" & cod_ot
                ' The final False is OpenAfterPublish, so no viewer opens after the export.
                workbook.ExportAsFixedFormat(Excel.XlFixedFormatType.xlTypePDF, "C:\Solvirel_dodom\Control_Economico\Plantillas_Produccion\" & fileName, Excel.XlFixedFormatQuality.xlQualityMinimum, , , , , False)

                ' The template copy is closed without a prompt, because alerts are still off.
                workbook.Close()
                workbook = Nothing
            End If

        Catch ex As Exception
            Console.WriteLine("Excepcion: " & ex.Message)
            MsgBox("Excepcion: " & ex.Message)
        Finally
            ' Liberar recursos de Excel
            worksheet = Nothing
            If workbook IsNot Nothing Then
                workbook.Close()
                workbook = Nothing
            End If
            If excelApp IsNot Nothing Then
                excelApp.DisplayAlerts = True
                excelApp.Quit()
                If System.Runtime.InteropServices.Marshal.IsComObject(excelApp) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(excelApp)
                excelApp = Nothing
            End If
        End Try
    End Sub

End Class
