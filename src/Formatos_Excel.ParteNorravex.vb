Imports System.IO
Imports System.Reflection
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Partial Public Class Formatos_Excel
    ''' <summary>
    ''' Returns True only when every workbook was saved; any exception is shown in a message box and
    ''' gives False, and the Finally block closes the workbook and Excel in either case.
    ''' </summary>
    Public Function generar_parte_norravex_NUEVO(ByVal ruta As String, ByVal hsh_parte As Hashtable, ByVal lista_ot_parte As List(Of Hashtable), ByVal lista_empleados_parte As List(Of Hashtable), ByVal lista_horas_empleados_parte As List(Of Hashtable), ByVal mostrar_improductivos As Boolean) As Boolean
        Dim retorno As Boolean = False
        Dim xApp As Excel.Application = Nothing
        Dim oWB As Workbook = Nothing

        Try
            xApp = New Excel.Application()
            ' Alerts are off so SaveAs replaces an existing file of the same name without
            ' prompting; screen updating and events are off while cells are written and are
            ' restored in Finally.
            xApp.DisplayAlerts = False
            xApp.ScreenUpdating = False
            xApp.EnableEvents = False

            ' Counter appended to each saved file name; it starts at 1 and grows by one for every
            ' twenty-order workbook.
            Dim parte_supervisor As Integer = 1

            ' =============================================
            ' NUEVO: DICCIONARIO PARA ACCESO RÁPIDO A HORAS
            ' =============================================
            Dim diccionario_horas As New Dictionary(Of String, Hashtable)

            ' Llenar el diccionario recorriendo la lista UNA SOLA VEZ
            For Each hsh_horas_empleado As Hashtable In lista_horas_empleados_parte
                Dim dni As String = ValorSeguro(hsh_horas_empleado, "DNI")
                Dim id_ot As String = ValorSeguro(hsh_horas_empleado, "id_ot")

                ' Rows without a DNI or an order id are skipped; for a repeated order and DNI pair
                ' only the first row is kept, so later duplicates never reach the sheet.
                If dni <> "" AndAlso id_ot <> "" Then
                    ' Crear clave única OT+DNI
                    Dim clave As String = id_ot & "|" & dni
                    If Not diccionario_horas.ContainsKey(clave) Then
                        diccionario_horas.Add(clave, hsh_horas_empleado)
                    End If
                End If
            Next

            ' load the excel template
            Dim bytes As Byte() = My.Resources.Plantilla_Carga_Horas
            Dim path_fichero As String = "C:\Solvirel_dodom\Partes_trabajo\Plantilla_Carga_Horas.xls"
            ' The template is written to disk because Excel opens workbooks from a file; if the
            ' directory does not exist, WriteAllBytes throws and the function returns False.
            File.WriteAllBytes(path_fichero, bytes)
            oWB = xApp.Workbooks.Open(path_fichero)

            Dim oSheet_Personal As Worksheet = Nothing
            oSheet_Personal = oWB.Worksheets("Personal")

            oSheet_Personal.Range("G3").Value = ValorSeguro(hsh_parte, "fecha")
            oSheet_Personal.Range("H3").Value = ValorSeguro(hsh_parte, "SUPERVISOR")
            oSheet_Personal.Range("A3").Value = ValorSeguro(hsh_parte, "cod_contrato")
            oSheet_Personal.Range("B3").Value = ValorSeguro(hsh_parte, "EMPRESA")
            ' Column D gets the company code only when it differs from "1002"; for that code D3
            ' keeps the template content.
            If ValorSeguro(hsh_parte, "EMPRESA") <> "1002" Then oSheet_Personal.Range("D3").Value = ValorSeguro(hsh_parte, "EMPRESA")

            ' ESCRIBIMOS LOS EMPLEADOS EN PERSONAL
            Dim fila As Integer = 8
            ' Employees are written one per row from row 8, in list order; the row after the last
            ' one is left in fila.
            For Each hsh_empleado As Hashtable In lista_empleados_parte
                oSheet_Personal.Cells(fila, 1).Value = ValorSeguro(hsh_empleado, "NOMBRE")
                oSheet_Personal.Cells(fila, 2).Value = ValorSeguro(hsh_empleado, "DNI")
                oSheet_Personal.Cells(fila, 3).Value = ValorSeguro(hsh_empleado, "GRABAR")
                oSheet_Personal.Cells(fila, 4).Value = ValorSeguro(hsh_empleado, "CATEG.")
                oSheet_Personal.Cells(fila, 5).Value = ValorSeguro(hsh_empleado, "inicio")
                oSheet_Personal.Cells(fila, 6).Value = ValorSeguro(hsh_empleado, "fin")
                fila = fila + 1
            Next

            ' Calcular columnas donde van los empleados
            Dim columnas_destino As Integer = fila - 1

            ' RECORREMOS LAS OT
            Dim parte_OT As Integer = 1
            ' Each order fills the sheet named OT plus its position in the current workbook, OT1
            ' to OT20, and a missing sheet raises an error that ends the run. Hours are matched
            ' for rows 8 through the last employee row on Personal, e.g. rows 8 to 12 for five
            ' employees, or no rows when the list is empty.
            For Each hsh_OT As Hashtable In lista_ot_parte
                Dim id_ot As String = ValorSeguro(hsh_OT, "id_ot")
                Dim hoja As String = "OT" & parte_OT
                Dim oSheet_OT As Worksheet = Nothing
                oSheet_OT = oWB.Worksheets(hoja)
                oSheet_OT.Range("M2").Value = ValorSeguro(hsh_OT, "terminado")
                oSheet_OT.Range("H2").Value = ValorSeguro(hsh_OT, "ST")
                oSheet_OT.Range("H3").Value = ValorSeguro(hsh_OT, "descripcion")

                ' =============================================
                ' NUEVO: USAR DICCIONARIO EN LUGAR DE LINQ
                ' =============================================
                For columnas As Integer = 8 To columnas_destino

                    ' Obtener DNI de la celda (optimizado)
                    Dim dniEnCelda As String = If(oSheet_OT.Cells(columnas, "B").Value Is Nothing,
                                                  "",
                                                  oSheet_OT.Cells(columnas, "B").Value.ToString())

                    ' Buscar horas en el diccionario (acceso instantáneo)
                    Dim claveBusqueda As String = id_ot & "|" & dniEnCelda
                    ' The DNI read from column B of the OT sheet, joined with the order id, must
                    ' match a dictionary key exactly; a row with no DNI or no hours entry is left
                    ' untouched.
                    If diccionario_horas.ContainsKey(claveBusqueda) Then
                        Dim hsh_horas_empleado As Hashtable = diccionario_horas(claveBusqueda)

                        ' Escribir horas
                        oSheet_OT.Cells(columnas, "G").Value = ValorSeguro(hsh_horas_empleado, "hcl_N").Replace(",", ".")
                        ' Hour values are written with commas turned into dots, so "7,5" becomes
                        ' "7.5"; missing values become empty strings.
                        oSheet_OT.Cells(columnas, "H").Value = ValorSeguro(hsh_horas_empleado, "hcl_E").Replace(",", ".")
                        oSheet_OT.Cells(columnas, "I").Value = ValorSeguro(hsh_horas_empleado, "Tipo_HE").Replace(",", ".")
                        oSheet_OT.Cells(columnas, "J").Value = ValorSeguro(hsh_horas_empleado, "hcl_fuera").Replace(",", ".")

                        ' Unproductive hours in K and their loss code in M are written only when
                        ' requested; otherwise those cells keep the template content.
                        If mostrar_improductivos Then
                            oSheet_OT.Cells(columnas, "K").Value = ValorSeguro(hsh_horas_empleado, "hcl_improd").Replace(",", ".")
                            oSheet_OT.Cells(columnas, "M").Value = ValorSeguro(hsh_horas_empleado, "COD_PERDIDAS")
                        End If
                    End If
                Next

                parte_OT = parte_OT + 1
                ' parte_OT reaches 21 after twenty orders, so each workbook holds at most twenty
                ' OT sheets. With 45 orders the first two files get 20 each and the last gets 5,
                ' saved with counters 1, 2 and 3.
                If parte_OT Mod 21 = 0 Then
                    Me.GuardarLibro(oWB, ruta, hsh_parte, parte_supervisor)
                    parte_supervisor = parte_supervisor + 1
                    parte_OT = 1

                    ' After SaveAs the open workbook refers to the saved file, so the template
                    ' path can be overwritten with a clean copy before the next workbook is opened
                    ' from it.
                    File.WriteAllBytes(path_fichero, bytes)
                    oWB.Close(False)
                    oWB = xApp.Workbooks.Open(path_fichero)
                    oSheet_Personal = oWB.Worksheets("Personal")
                    ' Header and employee rows are written again because each new workbook starts
                    ' from the blank template.
                    oSheet_Personal.Range("G3").Value = ValorSeguro(hsh_parte, "fecha")
                    oSheet_Personal.Range("H3").Value = ValorSeguro(hsh_parte, "SUPERVISOR")
                    oSheet_Personal.Range("A3").Value = ValorSeguro(hsh_parte, "cod_contrato")
                    oSheet_Personal.Range("B3").Value = ValorSeguro(hsh_parte, "EMPRESA")
                    If ValorSeguro(hsh_parte, "EMPRESA") <> "1002" Then oSheet_Personal.Range("D3").Value = ValorSeguro(hsh_parte, "EMPRESA")

                    fila = 8
                    For Each hsh_empleado As Hashtable In lista_empleados_parte
                        oSheet_Personal.Cells(fila, 1).Value = ValorSeguro(hsh_empleado, "NOMBRE")
                        oSheet_Personal.Cells(fila, 2).Value = ValorSeguro(hsh_empleado, "DNI")
                        oSheet_Personal.Cells(fila, 3).Value = ValorSeguro(hsh_empleado, "GRABAR")
                        oSheet_Personal.Cells(fila, 4).Value = ValorSeguro(hsh_empleado, "CATEG.")
                        oSheet_Personal.Cells(fila, 5).Value = ValorSeguro(hsh_empleado, "inicio")
                        oSheet_Personal.Cells(fila, 6).Value = ValorSeguro(hsh_empleado, "fin")
                        fila = fila + 1
                    Next
                End If
            Next

            'Guardamos el fichero
            Me.GuardarLibro(oWB, ruta, hsh_parte, parte_supervisor)
            ' Reached only after the last save succeeds; that workbook holds the orders since the
            ' last split.
            retorno = True

        Catch ex As Exception
            MsgBox("Excepcion: " & ex.Message)
            retorno = False
        Finally
            ' Cerrar workbook
            If oWB IsNot Nothing Then
                ' Every successful run has already saved this workbook, so it is closed without
                ' saving; after an error the unsaved changes are dropped.
                oWB.Close(False)
                oWB = Nothing
            End If

            ' Cerrar Excel
            If xApp IsNot Nothing Then
                ' Restoring the settings has its own Try so that a failure there does not skip
                ' Quit and the COM release below.
                Try
                    xApp.EnableEvents = True
                    xApp.ScreenUpdating = True
                Catch
                End Try

                xApp.Quit()
                ' Releasing the COM reference drops the runtime's hold on the Excel instance after
                ' Quit.
                If System.Runtime.InteropServices.Marshal.IsComObject(xApp) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(xApp)
                xApp = Nothing
            End If
        End Try

        Return retorno
    End Function

    ''' <summary>
    ''' Returns the trimmed text of a key, or an empty string when the table is Nothing or the key
    ''' is missing, Nothing or DBNull, so callers can compare and call Replace without null checks.
    ''' </summary>
    Private Function ValorSeguro(ByVal hsh As Hashtable, ByVal clave As String) As String
        If hsh Is Nothing Then Return ""
        If hsh.ContainsKey(clave) AndAlso hsh(clave) IsNot Nothing AndAlso Not IsDBNull(hsh(clave)) Then
            Return hsh(clave).ToString().Trim()
        End If
        Return ""
    End Function

    Private Sub GuardarLibro(ByVal wb As Workbook, ByVal ruta As String, ByVal hsh_parte As Hashtable, ByVal parte_supervisor As Integer)
        ' Name is the contract code with slashes turned into underscores, then supervisor,
        ' company, date and counter, joined by hyphens; contract "A/7" with counter 2 gives a name
        ' starting "A_7-" and ending "-2.xls".
        Dim str_nombre_fichero As String = ValorSeguro(hsh_parte, "cod_contrato").Replace("/", "_") & "-" & ValorSeguro(hsh_parte, "SUPERVISOR") & "-" & ValorSeguro(hsh_parte, "EMPRESA") & "-" & ValorSeguro(hsh_parte, "fecha") & "-" & parte_supervisor & ".xls"
        ' Splitting on invalid file-name characters and concatenating the pieces removes them, so
        ' slashes or colons left in the date or other fields disappear rather than making the save
        ' fail.
        str_nombre_fichero = String.Concat(str_nombre_fichero.Split(Path.GetInvalidFileNameChars()))
        Dim str_archivo As String = Path.Combine(ruta, str_nombre_fichero)
        ' xlWorkbookNormal saves in the older .xls workbook format that matches the extension;
        ' with alerts off, an existing file of that name is replaced.
        wb.SaveAs(str_archivo, XlFileFormat.xlWorkbookNormal, Type.Missing, Type.Missing, False, False, XlSaveAsAccessMode.xlNoChange, XlSaveConflictResolution.xlLocalSessionChanges, Type.Missing, Type.Missing)
    End Sub
End Class
