' Builds a certification workbook through Excel COM automation and reads rows back out of another
' workbook. generar_certificacion_zalreto writes an embedded template to disk and opens it. It
' clones the template sheet once per page list and writes the shared header values into row 5 of
' every sheet. It then fills one detail row per Hashtable from row 15 down, carries a running
' total through cell F40, and saves under ruta plus the cert value. leer_excel turns each data row
' of a Certificaciones sheet into a Hashtable keyed by the row-1 headers, optionally filtered on a
' Contrato column. Each method starts its own Excel instance and quits it in Finally.
Imports System.IO
Imports Microsoft.Office.Interop
Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Class Formatos_Excel

    ''' <summary>
    ''' Returns True only when the workbook was saved; any exception shows a message box and returns
    ''' False. Each inner list of hojas_certificacion becomes one sheet, in order, and each
    ''' Hashtable in it becomes one detail row.
    ''' </summary>
    Public Function generar_certificacion_zalreto(ByVal ruta As String, ByVal lista_datos_certificacion As Hashtable, ByVal hojas_certificacion As List(Of List(Of Hashtable))) As Boolean

        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim resultado As Boolean = False
        Dim miapp As Excel.Application = Nothing
        Dim miLibro As Excel.Workbook = Nothing
        Dim Hoja As Excel.Worksheet = Nothing

        Try

            miapp = New Excel.Application
            miapp.DisplayAlerts = False

            Dim myResources() As Byte = My.Resources.Imputaciones_Formato
            ' The template is rewritten on every call, so any edited copy in that folder is
            ' replaced; if the folder does not exist, WriteAllBytes throws and the method returns
            ' False.
            IO.File.WriteAllBytes("C:\Solvirel_dodom\Certificaciones\Imputaciones Formato.xlsx", myResources)

            miLibro = miapp.Workbooks.Open("C:\Solvirel_dodom\Certificaciones\Imputaciones Formato.xlsx")
            Hoja = miLibro.Worksheets("Imputaciones")
            Hoja.Name = "Imputaciones P-01"


            Dim idx_hoja As Integer = 1
            If hojas_certificacion.Count > 1 Then
                For i As Integer = 2 To hojas_certificacion.Count
                    ' Each copy is inserted right after the original, so 3 page lists give the
                    ' original plus 2 copies; an empty outer list still leaves one sheet.
                    Hoja.Copy(Type.Missing, Hoja)
                Next
            End If

            ' Row 5 is where the shared header values go on every sheet.
            Dim fila As Integer = 5
            Dim contratista As String = ""
            Dim contrato As String = ""
            Dim cert As String = ""
            Dim fecha As String = ""

            ' Only cod_contratista, contrato, cert and f_rev reach the header; a DBNull value
            ' keeps the empty default, and an empty value leaves that template cell untouched.
            For Each datos As DictionaryEntry In lista_datos_certificacion
                If datos.Key = "cod_contratista" Then
                    If IsDBNull(datos.Value) = False Then
                        contratista = datos.Value
                    End If
                ElseIf datos.Key = "contrato" Then
                    If IsDBNull(datos.Value) = False Then
                        contrato = datos.Value
                    End If
                ElseIf datos.Key = "descripcion" Then
                    If IsDBNull(datos.Value) = False Then
                        Dim des As String = datos.Value
                    End If
                ElseIf datos.Key = "id_proceso_seleccion" Then
                    If IsDBNull(datos.Value) = False Then
                        Dim ctp As String = datos.Value
                    End If
                ElseIf datos.Key = "cert" Then
                    If IsDBNull(datos.Value) = False Then
                        cert = datos.Value
                    End If
                ElseIf datos.Key = "f_rev" Then
                    If IsDBNull(datos.Value) = False Then
                        fecha = datos.Value
                    End If
                End If
            Next

            idx_hoja = 1
            ' Sheets are renamed by position (P-01, P-02, and so on), and the page loop below
            ' finds each list's sheet by that name; every sheet in the workbook is renamed and
            ' stamped, not just the copies.
            For Each c As Object In miLibro.Sheets
                Dim nombre As String = "Imputaciones P-" + idx_hoja.ToString("00")
                Hoja = c
                Hoja.Name = nombre
                If contrato.Length > 0 Then
                    Hoja.Cells(fila, "B").Value = contrato
                End If
                If contratista.Length > 0 Then
                    Hoja.Cells(fila, "D").Value = contratista
                End If
                If cert.Length > 0 Then
                    Hoja.Cells(fila, "I").Value = cert
                End If
                If fecha.Length > 0 Then
                    Hoja.Cells(fila, "L").Value = fecha
                End If

                idx_hoja = idx_hoja + 1
            Next

            Dim acum_total As Decimal = 0
            For Each l As List(Of Hashtable) In hojas_certificacion

                ' The 1-based position of the list picks the sheet name, so the third list maps to
                ' Imputaciones P-03; IndexOf returns the first match, so a list instance added
                ' twice targets the same sheet both times.
                Dim idx As Integer = hojas_certificacion.IndexOf(l) + 1

                ' If no sheet has the expected name, Hoja keeps the last sheet the loop visited
                ' and the rows are written there.
                For Each c As Object In miLibro.Sheets
                    Hoja = c
                    If Hoja.Name = "Imputaciones P-" + idx.ToString("00") Then
                        Hoja.Activate()
                        Exit For
                    End If
                Next

                ' Detail rows start at row 15 and move down one row per Hashtable.
                Dim fila_ = 15
                For Each h As Hashtable In l

                    Dim cod_ot As String = ""
                    Dim linea As String = ""
                    Dim cantidad As String = ""
                    Dim precio_u As String = ""
                    Dim importe As String = ""
                    Dim descripcion As String = ""
                    Dim horas As String = ""

                    For Each item_h As DictionaryEntry In h
                        If item_h.Key = "cod_ot" Then
                            If IsDBNull(item_h.Value) = False Then
                                cod_ot = item_h.Value
                            End If
                        ElseIf item_h.Key = "linea" Then
                            If IsDBNull(item_h.Value) = False Then
                                linea = item_h.Value
                            End If
                        ElseIf item_h.Key = "cantidad" Then
                            If IsDBNull(item_h.Value) = False Then
                                cantidad = item_h.Value
                            End If
                        ElseIf item_h.Key = "precio_unitario" Then
                            If IsDBNull(item_h.Value) = False Then
                                precio_u = item_h.Value
                            End If
                        ElseIf item_h.Key = "importe" Then
                            If IsDBNull(item_h.Value) = False Then
                                importe = item_h.Value
                            End If
                        ElseIf item_h.Key = "descripcion" Then
                            If IsDBNull(item_h.Value) = False Then
                                descripcion = item_h.Value
                            End If
                        ElseIf item_h.Key = "horas" Then
                            If IsDBNull(item_h.Value) = False Then
                                horas = item_h.Value
                            End If
                        End If
                    Next

                    If cod_ot.Length > 0 Then
                        Hoja.Cells(fila_, "B").Value = cod_ot
                    End If
                    If linea.Length > 0 Then
                        Hoja.Cells(fila_, "C").Value = linea
                    End If
                    If cantidad.Length > 0 Then
                        ' Decimal.Parse uses the current culture, so "12,5" reads as 12.5 under a
                        ' comma-decimal culture; a non-numeric value throws and the whole call
                        ' returns False.
                        Hoja.Cells(fila_, "D").Value = Math.Round(Decimal.Parse(cantidad), 2)
                    End If
                    If precio_u.Length > 0 Then
                        Hoja.Cells(fila_, "E").Value = Math.Round(Decimal.Parse(precio_u), 2)
                    End If
                    ' When cantidad, precio_unitario and importe are all present, F is recomputed
                    ' as cantidad times price instead of taken from importe: 3 × 12.345 = 37.035,
                    ' which Math.Round stores as 37.04. importe is used only when one of the other
                    ' two is missing, and F stays empty when importe is missing.
                    If importe.Length > 0 AndAlso cantidad.Length > 0 AndAlso precio_u.Length > 0 Then
                        Hoja.Cells(fila_, "F").Value = Math.Round(Decimal.Parse(cantidad) * Decimal.Parse(precio_u), 2)
                    ElseIf importe.Length > 0 Then
                        Hoja.Cells(fila_, "F").Value = Math.Round(Decimal.Parse(importe), 2)
                    End If
                    If descripcion.Length > 0 Then
                        Hoja.Cells(fila_, "G").Value = descripcion
                    End If
                    If horas.Length > 0 Then
                        Hoja.Cells(fila_, "J").Value = horas
                    End If

                    fila_ = fila_ + 1

                Next

                ' GRAN TOTAL
                acum_total = acum_total + Hoja.Cells.Item(40, "F").Value
                ' F40 of each page is added to the running sum and written back, so every page
                ' holds the total of itself and all earlier pages: pages of 100 and 50 leave 100
                ' and 150.
                Hoja.Cells.Item(40, "F").Value = acum_total

            Next

            ' Hoja still refers to the last page's sheet, so only that sheet keeps its F40 grand
            ' total; F40 on every other sheet is cleared.
            Dim n As String = Hoja.Name
            For Each hoja_l As Excel.Worksheet In miLibro.Sheets


                If hoja_l.Name = n Then
                Else
                    acum_total = acum_total + Hoja.Cells.Item(40, "F").Value
                    hoja_l.Cells.Item(40, "F").Value = ""

                End If


            Next

            If miLibro Is Nothing = False Then
                ' Dots in cert become underscores, and the result is appended directly to ruta, so
                ' cert "C.1" saves as ruta followed by "C_1"; ruta must therefore end with a
                ' folder separator.
                Dim pru As String = cert.Replace(".", "_")
                ' With DisplayAlerts off, an existing file of the same name is replaced without a
                ' prompt.
                miLibro.SaveAs(ruta + pru, Excel.XlFileFormat.xlOpenXMLWorkbook, Type.Missing, Type.Missing, False, False, Excel.XlSaveAsAccessMode.xlNoChange, Excel.XlSaveConflictResolution.xlLocalSessionChanges, Type.Missing, Type.Missing)
                miLibro.Close()
                ' Clearing miLibro keeps the Finally block from closing the workbook a second
                ' time.
                miLibro = Nothing
            End If
            resultado = True
        Catch ex As Exception
            resultado = False
            Console.WriteLine("Excepcion: " & ex.Message)
            MsgBox("Excepcion: " & ex.Message)
        Finally
            Hoja = Nothing
            ' A workbook is still open here only when something failed before the save, and with
            ' alerts off no save prompt can block the close.
            If miLibro Is Nothing = False Then
                miLibro.Close()
                miLibro = Nothing
            End If
            If miapp Is Nothing = False Then
                miapp.DisplayAlerts = True
                miapp.Quit()
                ' Releasing the application's COM reference after Quit lets the Excel process
                ' exit.
                If System.Runtime.InteropServices.Marshal.IsComObject(miapp) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(miapp)
                miapp = Nothing
            End If
        End Try

        Return resultado


    End Function

    ''' <summary>
    ''' Errors are only shown, never rethrown, so the caller gets whatever rows were gathered before
    ''' a failure. With an empty contrato, every row is returned with raw cell values; otherwise
    ''' only rows whose Contrato column equals contrato are returned, as trimmed strings.
    ''' </summary>
    Public Function leer_excel(ByVal fichero As String, ByVal contrato As String) As List(Of Hashtable)

        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim miapp As Excel.Application = Nothing
        Dim miLibro As Excel.Workbook = Nothing
        Dim Hoja As Excel.Worksheet = Nothing

        Dim resultado_lista As New List(Of Hashtable)

        Try

            miapp = New Excel.Application
            miapp.DisplayAlerts = False
            miLibro = miapp.Workbooks.Open(fichero)

            Hoja = miLibro.Worksheets("Certificaciones")
            Hoja.Activate()

            ' The last row is found by jumping up from A100000, so column A must be filled on the
            ' last data row. The last column is found by jumping left along the header row from
            ' AAA1.
            Dim ultima_fila As Integer = Hoja.Range("A100000").End(Excel.XlDirection.xlUp).Row()
            Dim ultima_Col As Integer = Hoja.Range("AAA1").End(Excel.XlDirection.xlToLeft).Column

            ' If no header reads Contrato, col_id stays -1 and the first filtered read throws, so
            ' an empty list is returned.
            Dim col_id As Integer = -1
            If contrato.Length > 0 Then
                For i As Integer = 1 To ultima_Col
                    If Hoja.Cells.Item(1, i).value = "Contrato" Then
                        col_id = CType(Hoja.Cells(1, i), Excel.Range).Column
                        Exit For
                    End If
                Next
            End If


            Dim resultado As New DataTable
            For i As Integer = 2 To ultima_fila
                Dim registro As New Hashtable
                If contrato.Length > 0 Then
                    If Hoja.Cells.Item(i, col_id).value = contrato Then
                        For j As Integer = 1 To ultima_Col

                            Dim clave As String = Hoja.Cells.Item(1, j).value
                            ' An empty cell has no value and gives an empty string.
                            Dim valor As String = Convert.ToString(Hoja.Cells.Item(i, j).value).Trim

                            ' Importe is padded to two comma decimals: "12,5" becomes "12,50",
                            ' "12" becomes "12,00", and a blank cell becomes ",00". Values with
                            ' three or more decimals are left as they are.
                            If clave = "Importe" Then
                                If valor.Contains(",") Then
                                    If valor.Split(",")(1).Length = 1 Then
                                        valor = valor + "0"
                                    End If
                                Else
                                    valor = valor + ",00"
                                End If
                            End If
                            ' A blank header gives a Nothing key and a repeated header gives a
                            ' duplicate key; Hashtable.Add throws on either, which ends the read
                            ' at that row.
                            registro.Add(clave, valor)
                        Next
                        resultado_lista.Add(registro)
                    End If
                Else
                    For j As Integer = 1 To ultima_Col
                        ' Unfiltered rows keep Excel's raw values (numbers as Double, blanks as
                        ' Nothing), with no trimming or Importe padding.
                        registro.Add(Hoja.Cells.Item(1, j).value, Hoja.Cells.Item(i, j).value)
                    Next
                    resultado_lista.Add(registro)
                End If
            Next

        Catch ex As Exception
            Console.WriteLine("Excepcion: " & ex.Message)
            MsgBox("Excepcion: " & ex.Message)
        Finally
            Hoja = Nothing
            If miLibro Is Nothing = False Then
                miLibro.Close()
                miLibro = Nothing
            End If
            If miapp Is Nothing = False Then
                miapp.DisplayAlerts = True
                miapp.Quit()
                If System.Runtime.InteropServices.Marshal.IsComObject(miapp) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(miapp)
                miapp = Nothing
            End If
        End Try

        Return resultado_lista

    End Function

End Class
