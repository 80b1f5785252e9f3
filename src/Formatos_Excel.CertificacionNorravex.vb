' Fills an Excel certification template with one work order's header data and its certification
' lines, then saves the result as a new workbook named after the work order code. The template
' stored in the resources is written to a fixed path and opened through Excel automation. The
' header hashtable fills fixed cells, and each line hashtable fills one row, starting at row 15.
' Excel is always shut down in the Finally block, whether or not the save succeeded.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Class Formatos_Excel

    ''' <summary>
    ''' Returns True only when the workbook has been saved. Any exception is shown in a message box
    ''' and on the console, and the method then returns False.
    ''' </summary>
    Public Function generar_certificacion_norravex(ruta As String, lista_datos_ot_certificacion As Hashtable, lista_lineas_certificacion As List(Of Hashtable)) As Boolean
        Dim wb As Excel.Workbook = Nothing
        Dim ws1 As Excel.Worksheet = Nothing
        Dim xlApp As Excel.Application = Nothing
        Dim resultado As Boolean = False
        Dim dt As New Consultas(_asunto, _auth_id, _id_cliente)
        Try
            xlApp = New Excel.Application
            xlApp.DisplayAlerts = False
            ' Workbooks.Open needs a file on disk, so the embedded template bytes are first
            ' written out to this path, overwriting any earlier copy.
            Dim archivoExcel As Byte() = My.Resources.CERTIFICACIONES
            Dim rutaArchivo As String = "C:\Solvirel_dodom\Certificaciones\CERTIFICACIONES.xls" ' Ruta donde se guardará el archivo temporalmente
            File.WriteAllBytes(rutaArchivo, archivoExcel)
            wb = xlApp.Workbooks.Open(rutaArchivo)
            ' An exception is thrown if the template has no "Imputaciones" sheet, and the Catch
            ' block handles it.
            ws1 = wb.Worksheets.Item("Imputaciones")
            ws1.Activate()
            ' Clears any active filter so that all template rows are visible and can be written.
            If ws1.FilterMode Then ws1.ShowAllData()
            Dim empresa As String = ""
            Dim contrato As String = ""
            Dim ot As String = ""
            Dim autorizacion As String = ""
            Dim imputacion As String = ""
            Dim tag As String = ""
            Dim descripcion_ot As String = ""
            Dim f_fin As String = ""
            ' Keys are matched by exact, case-sensitive string comparison. Keys that are not
            ' recognised are ignored, and keys that are missing leave their variable as "".
            For Each valor As DictionaryEntry In lista_datos_ot_certificacion
                If valor.Key = "id_ot" Then
                    Dim id_ot As String = valor.Value
                ElseIf valor.Key = "cod_ot" Then
                    ot = valor.Value
                ElseIf valor.Key = "cod_autorizacion" Then
                    autorizacion = valor.Value
                ElseIf valor.Key = "cod_imputacion" Then
                    imputacion = valor.Value
                ElseIf valor.Key = "contrato" Then
                    contrato = valor.Value
                ElseIf valor.Key = "EMPRESA" Then
                    empresa = valor.Value
                ElseIf valor.Key = "tag" Then
                    tag = valor.Value
                ElseIf valor.Key = "descripcion" Then
                    descripcion_ot = valor.Value
                ElseIf valor.Key = "f_inicio" Then
                    Dim f_inicio As String = valor.Value
                ElseIf valor.Key = "f_fin" Then
                    f_fin = valor.Value
                End If
            Next
            ws1.Range("L7").Value = empresa
            ws1.Range("O9").Value = ot
            ' Optional fields are written only when they are non-empty, so the template's own cell
            ' content stays in place otherwise. L7, O9, D10 and S7 are always written.
            If autorizacion.Length > 0 Then ws1.Range("D8").Value = autorizacion
            If imputacion.Length > 0 Then ws1.Range("D9").Value = imputacion
            ws1.Range("D10").Value = contrato
            If tag.Length > 0 Then ws1.Range("O8").Value = tag
            ' Descriptions longer than 245 characters are cut to 245, e.g. 300 characters gives
            ' Substring(0, Min(299, 245)) and so 245 characters. IIf evaluates both branches, and
            ' the Length > 0 guard keeps the Substring count from going negative.
            If descripcion_ot.Length > 0 Then ws1.Range("F9").Value = IIf(Len(descripcion_ot) > 245, descripcion_ot.ToString.Substring(0, Math.Min(Len(descripcion_ot) - 1, 245)), descripcion_ot)
            ws1.Range("S7").Value = f_fin
            ' D3 gets the company value for every company except "1002".
            If empresa <> "1002" Then ws1.Range("D3").Value = empresa
            ' Certification lines go into consecutive rows starting at row 15.
            Dim num_filas_plantilla As Integer = 15
            Dim num_filas_total As Integer = num_filas_plantilla + lista_lineas_certificacion.Count
            ' These are declared outside the loop, so a line that lacks a key or holds DBNull for
            ' it reuses the value from the previous line. Only the very first line falls back to
            ' "".
            Dim imput, autor, linea, partida, descripcion_partida, unidad, cantidad, precio_u, hh_static As String
            imput = ""
            autor = ""
            linea = ""
            partida = ""
            descripcion_partida = ""
            unidad = ""
            cantidad = ""
            precio_u = ""
            hh_static = ""
            For h As Integer = 0 To lista_lineas_certificacion.Count - 1
                Dim linea_certificacion As Hashtable
                linea_certificacion = New Hashtable
                linea_certificacion = lista_lineas_certificacion(h)
                ' Unlike the header, each value is checked for DBNull before it is converted to
                ' String.
                For Each valor As DictionaryEntry In linea_certificacion
                    If valor.Key = "linea_imputacion" Then
                        If Not IsDBNull(valor.Value) Then
                            imput = valor.Value
                        End If
                    ElseIf valor.Key = "linea_autorizacion" Then
                        If Not IsDBNull(valor.Value) Then
                            autor = valor.Value
                        End If
                    ElseIf valor.Key = "linea" Then
                        If Not IsDBNull(valor.Value) Then
                            linea = valor.Value
                        End If
                    ElseIf valor.Key = "partida" Then
                        If Not IsDBNull(valor.Value) Then
                            partida = valor.Value
                        End If
                    ElseIf valor.Key = "descripcion" Then
                        If Not IsDBNull(valor.Value) Then
                            descripcion_partida = valor.Value
                        End If
                    ElseIf valor.Key = "unidad" Then
                        If Not IsDBNull(valor.Value) Then
                            unidad = valor.Value
                        End If
                    ElseIf valor.Key = "cantidad" Then
                        If Not IsDBNull(valor.Value) Then
                            cantidad = valor.Value
                        End If
                    ElseIf valor.Key = "precio_unitario" Then
                        If Not IsDBNull(valor.Value) Then
                            precio_u = valor.Value
                        End If
                    ElseIf valor.Key = "horas_hombre" Then
                        If Not IsDBNull(valor.Value) Then
                            hh_static = valor.Value
                        End If
                    End If
                Next
                If imput.Length > 0 Then
                    ' Commas are replaced with dots in every text value before it is written to a
                    ' cell.
                    ws1.Cells(num_filas_plantilla, "B").Value = imput.Replace(",", ".")
                End If
                If autor.Length > 0 Then
                    ws1.Cells(num_filas_plantilla, "C").Value = autor.Replace(",", ".")
                End If
                If linea.Length > 0 Then
                    ws1.Cells(num_filas_plantilla, "D").Value = linea.Replace(",", ".")
                End If
                If partida.Length > 0 Then
                    ws1.Cells(num_filas_plantilla, "E").Value = partida.Replace(",", ".")
                End If
                If descripcion_partida.Length > 0 Then
                    ws1.Cells(num_filas_plantilla, "F").Value = descripcion_partida.Replace(",", ".")
                End If
                If unidad.Length > 0 Then
                    ws1.Cells(num_filas_plantilla, "M").Value = unidad.Replace(",", ".")
                End If
                ' Every row repeats the work order code in column N.
                ws1.Cells(num_filas_plantilla, "N").Value = ot
                If cantidad.Length > 0 Then
                    ws1.Cells(num_filas_plantilla, "P").Value = cantidad.Replace(",", ".")
                End If
                If precio_u.Length > 0 Then
                    ws1.Cells(num_filas_plantilla, "Q").Value = precio_u.Replace(",", ".")
                End If
                If precio_u.Length > 0 Then
                    ' Column R is P times Q, read back from the cells just written, and is stored
                    ' as text formatted with "N". For example, 3 and 10 give "30.00" (or "30,00",
                    ' depending on the current culture).
                    ws1.Cells(num_filas_plantilla, "R").Value = Format(ws1.Cells(num_filas_plantilla, "P").Value * ws1.Cells(num_filas_plantilla, "Q").Value, "N")
                End If
                ' Man-hours are written only on the first data row, row 15, even when later lines
                ' supply a value.
                If hh_static.Length > 0 And num_filas_plantilla = 15 Then
                    ws1.Cells(num_filas_plantilla, "S").Value = hh_static.Replace(",", ".")
                End If
                ' Moves down to the next output row for the next line.
                num_filas_plantilla = num_filas_plantilla + 1
            Next

            ws1.Activate()
            'Aquí guardamos los cambios
            If wb IsNot Nothing Then
                Dim ot_nombre As String = ot
                ' The file name is ruta followed directly by the OT code, so ruta needs its own
                ' trailing separator. The workbook is saved in Open XML format.
                wb.SaveAs(ruta & ot_nombre, Excel.XlFileFormat.xlOpenXMLWorkbook, Type.Missing, Type.Missing, False, False, Excel.XlSaveAsAccessMode.xlNoChange, Excel.XlSaveConflictResolution.xlLocalSessionChanges, Type.Missing, Type.Missing, Reflection.Missing.Value, Reflection.Missing.Value)
                wb.Close()
                ' Setting wb to Nothing after closing keeps the Finally block from closing the
                ' workbook a second time.
                wb = Nothing
            End If
            ' This is reached only when filling and saving all finished without an exception.
            resultado = True
        Catch exc As Exception
            resultado = False
            Console.WriteLine("Excepcion: " & exc.Message)
            MsgBox("Excepcion: " & exc.Message)
        Finally
            ws1 = Nothing
            ' On the error path the workbook is still open here, so it is closed before Excel
            ' quits.
            If wb IsNot Nothing Then
                wb.Close()
                wb = Nothing
            End If
            If xlApp IsNot Nothing Then
                ' Alerts are restored, and then Excel is quit and its COM object released, so that
                ' the Excel process can end.
                xlApp.DisplayAlerts = True
                xlApp.Quit()
                If Marshal.IsComObject(xlApp) Then Marshal.ReleaseComObject(xlApp)
                xlApp = Nothing
            End If
        End Try
        Return resultado
    End Function

End Class
