' Fills Excel templates from DataSets through Office interop and saves each as a workbook plus a
' PDF of the main sheet. The remittance routine fills the END's sheet from table 0 and adds a
' "Resumen" sheet holding table 1 as a styled Excel table. The flange checklist routine writes an
' embedded template to disk and inserts formatted rows to fit the data. It then repeats a header
' block every 20 rows with page breaks and returns the paths it produced. Both routines read
' header values from the first data row before starting Excel, then quit and release the Excel
' instance in Finally whether or not the work succeeded.
Imports Microsoft.Office.Interop.Excel
Imports System.IO
Partial Public Class Formatos_Excel
    Private Sub excel_remesa_end_oca(ByVal nombre_archivo As String, ByVal ds_ As DataSet)
        Dim dt As DataTable = ds_.Tables(0)
        Dim dt_tracking As DataTable = ds_.Tables(1)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim app As Application = Nothing
        Dim wb As Workbook = Nothing
        Dim ws As Worksheet = Nothing
        Dim ws_end_solvirel As Worksheet = CType(New Worksheet, Worksheet)
        Dim asunto As String = ""
        Dim appt_dater As String = ""
        Dim cod_ubic As String = ""
        Dim fil As Integer = 0
        ' Runs exactly once and reads header values from the first row only. An empty table throws
        ' here, before the Try, so the exception reaches the caller.
        Do While fil <= 0
            asunto = dt.AsEnumerable()(0)("asunto").ToString
            appt_dater = DateTime.Parse(dt.AsEnumerable()(0)("fecha_end").ToString)
            cod_ubic = dt.AsEnumerable()(0)("cod_ubicacion").ToString

            fil += 1
        Loop
        Try
            app = New Application ' Instancia de excel
            app.DisplayAlerts = False
            Dim file_name As String = EndRemesaPlantillaConsultas.DesplegarPlantillaOca()
            wb = app.Workbooks.Open(file_name) ' Abriendo libro
            ws = CType(wb.Worksheets("END's"), Worksheet)
            ws.Activate()

            Dim i, ii As Integer
            ' The array has one spare row and 12 columns (indices 0 to 11, A to L). Data column 7
            ' onward fills column A onward, and the written range takes only dt.Rows.Count rows.
            Dim values(dt.Rows.Count, 11) ' Va a almacenar valores que van a parar a excel
            i = 7
            While i <= HvoRemesaFilaCabeceraFin
                ii = 0
                While ii <= (dt.Rows.Count - 1)
                    Dim colMeta As DataColumn = If(i < dt.Columns.Count, dt.Columns(i), Nothing)
                    values(ii, i - 7) = NormalizarValorParaExcel(dt.Rows(ii).Item(i), colMeta)
                    ii = ii + 1
                End While

                i = i + 1
            End While
            Dim endCol As String = String.Empty
            endCol = "L"
            ' With 3 rows this gives A6:L8.
            Dim rangeDat As String = String.Format("A6:{0}{1}", endCol, (dt.Rows.Count + 5)) ' General. El + 5 se debe a los encabezados
            ws = CType(wb.Sheets("END's"), Worksheet)
            ws.Range(rangeDat).Value2 = values 'ahora mi hoja dispone de las columnas de 1 sola vez
            ' Weekday and WeekdayName both count Sunday as day 1, so the G3 cell gets the full day
            ' name of the date.
            ws.Range("G3").Value2 = WeekdayName(Weekday(appt_dater), False, FirstDayOfWeek.Sunday)

            ws.Range("C3").Value2 = asunto
            ws.Range("E3").Value2 = DateTime.Parse(appt_dater).ToString("yyyy-MM-dd")
            ws.Range("K3").Value2 = cod_ubic
            '--------
            Dim rango_range As String = String.Format("A1:{0}{1}", endCol, (dt.Rows.Count + 5))
            ' The print area starts at row 1 so the header cells in row 3 are printed with the
            ' data.
            ws.PageSetup.PrintArea = rango_range
            ws.PageSetup.Orientation = XlPageOrientation.xlLandscape
            ws.PageSetup.PaperSize = XlPaperSize.xlPaperA4
            Dim ruta_final As String = System.IO.Path.Combine(EndRemesaPlantillaConsultas.AsegurarDirectorioRemesas(), nombre_archivo)
            ' ".pdf" is appended to the whole name, so a name such as "X" produces "X.pdf" next to
            ' the workbook.
            Dim ruta_final_pdf As String = ruta_final & ".pdf"
            ws.PageSetup.RightHeader = nombre_archivo
            ' &P and &N are Excel header codes for the current page number and the total page
            ' count.
            ws.PageSetup.RightFooter = "Página &P de &N"
            '----
            ws_end_solvirel = CType(wb.Sheets.Add(, , , ), Worksheet)
            ws_end_solvirel.Name = "Resumen"
            ws_end_solvirel.Activate()
            ' Almacena el nombre de la columnas
            For col_tracking As Integer = 0 To (dt_tracking.Columns.Count - 1)
                ws_end_solvirel.Cells(1, (col_tracking + 1)) = dt_tracking.Columns(col_tracking).ColumnName
            Next
            '----- excel Avanzado 
            Dim values_tracking(dt_tracking.Rows.Count, dt_tracking.Columns.Count)
            i = 0
            ii = 0
            While i <= dt_tracking.Columns.Count - 1
                ii = 0
                While ii <= dt_tracking.Rows.Count - 1
                    values_tracking(ii, i) = ObtenerValorCeldaExcel(dt_tracking.Rows(ii), dt_tracking.Columns(i))
                    ii = ii + 1
                End While

                i = i + 1
            End While
            Dim rangeDat_tracking As String = String.Format("A2:H{0}", (dt_tracking.Rows.Count + 1))
            ws_end_solvirel.Range(rangeDat_tracking).Value2 = values_tracking 'ahora mi hoja dispone de las columnas de 1 sola vez
            '----
            Dim rowCount As Integer = dt_tracking.Rows.Count + 1
            Dim colCount As Integer = dt_tracking.Columns.Count
            ' The range spans the header row plus every data row. xlYes makes Excel treat row 1 as
            ' the table's column names.
            Dim rngO As Microsoft.Office.Interop.Excel.Range = ws_end_solvirel.Range(ws_end_solvirel.Cells(1, 1), ws_end_solvirel.Cells(rowCount, colCount))
            Dim tableO As Microsoft.Office.Interop.Excel.ListObject = ws_end_solvirel.ListObjects.Add(Microsoft.Office.Interop.Excel.XlListObjectSourceType.xlSrcRange, rngO, , Microsoft.Office.Interop.Excel.XlYesNoGuess.xlYes)
            tableO.Name = "resumen"
            tableO.TableStyle = "TableStyleMedium9"
            rngO.Columns.AutoFit()
            '----
            ws.Activate()
            ws.Range("A6").Select()
            '----  
            If Not wb Is Nothing Then
                wb.SaveAs(ruta_final, XlFileFormat.xlOpenXMLWorkbook, Type.Missing, Type.Missing, False, False, XlSaveAsAccessMode.xlNoChange, XlSaveConflictResolution.xlLocalSessionChanges, Type.Missing, Type.Missing)
                ' Only the END's sheet is exported, using the print area, orientation, paper size
                ' and header/footer set above.
                ws.ExportAsFixedFormat(XlFixedFormatType.xlTypePDF, ruta_final_pdf)
                wb.Close()
                ' Clearing wb here keeps the Finally block from closing the workbook a second
                ' time.
                wb = Nothing
            End If
            MsgBox("Excel generado correctamente")
        Catch ex As Exception
            ' Errors are shown and swallowed, so the caller cannot tell success from failure.
            Console.WriteLine("Excepcion: " & ex.Message)
            MsgBox("Excepcion: " & ex.Message)
        Finally
            ws = Nothing

            If Not wb Is Nothing Then
                wb.Close()
                wb = Nothing
            End If
            If Not app Is Nothing Then
                app.DisplayAlerts = True
                app.Quit()
                If Runtime.InteropServices.Marshal.IsComObject(app) Then Runtime.InteropServices.Marshal.ReleaseComObject(app)
                app = Nothing
            End If
        End Try
    End Sub
#Region "BRIDAS"
    ''' <summary>
    ''' Calls the returning overload with messages enabled and discards its result.
    ''' </summary>
    Public Sub excel_check_list_bridas(ByVal nombre_archivo As String, ByVal ds_ As DataSet)
        excel_check_list_bridas(nombre_archivo, ds_, False)
    End Sub
    ''' <summary>
    ''' Returns a ResultadoCheckListBridas whose paths are filled only for files found on disk after
    ''' saving. When an exception occurs, the object comes back without them. Setting silencioso
    ''' suppresses both message boxes.
    ''' </summary>
    Public Function excel_check_list_bridas(ByVal nombre_archivo As String, ByVal ds_ As DataSet, ByVal silencioso As Boolean) As ResultadoCheckListBridas
        Dim resultado As New ResultadoCheckListBridas
        Dim dt As DataTable = ds_.Tables(0)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim app As Application = Nothing
        Dim wb As Workbook = Nothing
        Dim ws As Worksheet = Nothing
        Dim appt_dater As String = ""
        Dim n_unidad As String = ""
        Dim tie_in As String = ""
        Dim fil As Integer = 0
        Do While fil <= 0
            appt_dater = DateTime.Parse(dt.AsEnumerable()(0)("f_chkl").ToString)
            n_unidad = dt.AsEnumerable()(0)("n_unidad").ToString
            tie_in = dt.AsEnumerable()(0)("tie_in").ToString
            fil += 1
        Loop
        Try
            app = New Application ' Instancia de excel
            app.DisplayAlerts = False

            Dim Size As Long = 0
            Dim ImageAsBytes As Byte() = My.Resources.Resources.Check_list_control_aprietes
            ' The embedded template overwrites the previous copy on every run. If the folder is
            ' missing, the write throws inside the Try.
            System.IO.File.WriteAllBytes("C:\Solvirel_dodom\Control_Calidad\Uniones_Bridadas\Check_list_control_aprietes.xlsx", ImageAsBytes)

            Dim file_name As String = "C:\Solvirel_dodom\Control_Calidad\Uniones_Bridadas\Check_list_control_aprietes.xlsx"
            wb = app.Workbooks.Open(file_name) ' Abriendo libro
            ws = CType(wb.Worksheets("Hoja1"), Worksheet)
            ws.Activate()
            'CHEQUEO INICIO
            Dim start_row As Integer = 9
            ' The range "9:(count+9)" spans count+1 rows. With 5 data rows, rows 9 to 14 are
            ' inserted and the template rows below shift down.
            Dim rango_insert_Excel As String = String.Format("{0}:{1}", start_row, (dt.Rows.Count + start_row))
            ws.Rows(rango_insert_Excel).Insert(XlInsertShiftDirection.xlShiftDown)
            ws.Range("8:8").Copy()
            ' Only formats from template row 8 are pasted, so the new rows look like the first
            ' data row and stay empty until values are written.
            ws.Range(rango_insert_Excel).PasteSpecial(XlPasteType.xlPasteFormats, XlPasteSpecialOperation.xlPasteSpecialOperationNone)
            'CHEQUEO FIN
            Dim i, ii As Integer
            ' Positions 0 to 22 hold 23 columns, and the first 23 DataTable columns by position
            ' map to A through W.
            Dim values(dt.Rows.Count, 22) ' Va a almacenar valores que van a parar a excel
            i = 0
            While i <= 22
                ii = 0
                While ii <= (dt.Rows.Count - 1)
                    Dim colMeta As DataColumn = If(i < dt.Columns.Count, dt.Columns(i), Nothing)
                    values(ii, i) = NormalizarValorParaExcel(dt.Rows(ii).Item(i), colMeta)
                    ii = ii + 1
                End While

                i = i + 1
            End While
            Dim endCol As String = String.Empty
            endCol = ExcelColName(23)
            ' ExcelColName(23) is "W". With 10 rows this gives A8:W17, starting on template row 8.
            Dim rangeDat As String = String.Format("A8:{0}{1}", endCol, (dt.Rows.Count + 7))
            ws.Range(rangeDat).Value2 = values 'ahora mi hoja dispone de las columnas de 1 sola vez
            ws.Range("Z3").Value2 = tie_in
            ws.Range("Z4").Value2 = n_unidad
            ws.Range("BY1").Value2 = nombre_archivo
            ws.Range("Z5").Value2 = DateTime.Parse(appt_dater).ToString("yyyy-MM-dd")

            ws.PageSetup.RightHeader = nombre_archivo
            ws.PageSetup.RightFooter = "Página &P de &N"
            '----
            Dim ruta_final As String = ""
            ' Contains is case-sensitive, so only a lowercase "ddcc" in the name sends the files
            ' to the circuits folder.
            If nombre_archivo.Contains("ddcc") Then
                ruta_final = "C:\Solvirel_dodom\Control_Calidad\Circuitos\Check_list_ddcc\" + nombre_archivo
            Else
                ruta_final = "C:\Solvirel_dodom\Control_Calidad\Uniones_Bridadas\" + nombre_archivo
            End If

            '----
            Dim range_copy_insert As String = "BA1:CB8"
            Dim rows_to_copy As Integer = 8
            Dim rows_to_insert As Integer = 20
            ' Size is the last non-empty row in column A plus 7, searching up from row 100000.
            Size = CType(ws.Range("A100000").End(Microsoft.Office.Interop.Excel.XlDirection.xlUp).Row + 7, Long)
            ' Example: last row 30 gives Size 37 and two passes, inserting at rows 20 and 41 with
            ' page breaks at 28 and 49. Each later insertion point is 21 rows after the previous
            ' one.
            For x As Integer = 1 To Math.Ceiling(Size / rows_to_insert)
                Dim y1 As Integer = x * rows_to_insert + (x - 1)

                ' The BA1:CB8 block is put on the clipboard right before each row insert.
                ws.Range(range_copy_insert).Copy()
                ws.Rows(y1).Insert(XlInsertShiftDirection.xlShiftDown)
                ws.HPageBreaks.Add(ws.Rows(y1 + rows_to_copy))
            Next

            ' ExcelColName(28) is "AB", so the print area runs from A1 to column AB of the new
            ' last row in column A, counted after the inserts.
            endCol = ExcelColName(28)
            Size = CType(ws.Range("A100000").End(Microsoft.Office.Interop.Excel.XlDirection.xlUp).Row, Long)
            Dim rango_range As String = String.Format("A1:{0}{1}", endCol, Size)
            ws.PageSetup.PrintArea = rango_range
            ws.PageSetup.Orientation = XlPageOrientation.xlLandscape
            ws.PageSetup.PaperSize = XlPaperSize.xlPaperA4
            ' Every row from the first data row to the last used row is set to the same height,
            ' including the inserted block rows.
            ws.Rows(String.Format("8:{0}", Size)).Rowheight = 35.25
            Dim ruta_final_pdf As String = ruta_final & ".pdf"
            '----  
            If Not wb Is Nothing Then
                wb.SaveAs(ruta_final, XlFileFormat.xlOpenXMLWorkbook, Type.Missing, Type.Missing, False, False, XlSaveAsAccessMode.xlNoChange, XlSaveConflictResolution.xlLocalSessionChanges, Type.Missing, Type.Missing)
                ws.ExportAsFixedFormat(XlFixedFormatType.xlTypePDF, ruta_final_pdf)
                wb.Close()
                wb = Nothing
            End If
            ' The saved file may have ".xlsx" added to ruta_final or match it exactly. The checks
            ' report whichever exists, preferring the suffixed name.
            resultado.RutaXlsx = ruta_final & ".xlsx"
            If Not System.IO.File.Exists(resultado.RutaXlsx) AndAlso System.IO.File.Exists(ruta_final) Then
                resultado.RutaXlsx = ruta_final
            End If
            If System.IO.File.Exists(ruta_final_pdf) Then
                resultado.RutaPdf = ruta_final_pdf
            End If
            If Not silencioso Then
                MsgBox("Excel generado correctamente")
            End If
        Catch ex As Exception
            Console.WriteLine("Excepcion: " & ex.Message)
            If Not silencioso Then
                MsgBox("Excepcion: " & ex.Message)
            End If
        Finally
            ws = Nothing
            If Not wb Is Nothing Then
                wb.Close()
                wb = Nothing
            End If
            If Not app Is Nothing Then
                app.DisplayAlerts = True
                app.Quit()
                If Runtime.InteropServices.Marshal.IsComObject(app) Then Runtime.InteropServices.Marshal.ReleaseComObject(app)
                app = Nothing
            End If
        End Try
        Return resultado
    End Function
    ''' <summary>
    ''' Builds column letters from a 1-based index. Values 1 to 26 map straight to A to Z, and
    ''' larger ones become two letters, so the highest result is "ZZ" for 702.
    ''' </summary>
    Public Function ExcelColName(ByVal Col As Integer) As String

        If Col < 0 And Col > 256 Then
            MsgBox("Invalid Argument", MsgBoxStyle.Critical)
            Return vbNullString
        ElseIf Col <= 26 Then
            Return Chr(Col + 64)
        Else
            Dim i, r As Short
            ' A remainder of 0 means the last letter is Z, so r becomes 26 and the first letter is
            ' moved back by one. Example: 52 gives i=2, r=0, adjusted to i=1, r=26, which is "AZ".
            ' 28 gives "AB".
            r = Col Mod 26
            i = Col \ 26
            If r = 0 Then r = 26 : i -= 1
            Return Chr(i + 64) & Chr(r + 64)
        End If

    End Function
#End Region


End Class
