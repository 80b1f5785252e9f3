Imports Microsoft.Office.Interop

Partial Public Class Formatos_Excel

    'FORMATOS PARA EXCEL DE LA PARADA


    Public Sub excel_resumen_produccion(ruta As String, nombre_archivo As String, l As List(Of DataSet), l_totales As List(Of DataSet), l_totales_unidad As List(Of DataSet), avance_tipo_equipo As List(Of DataSet), ds_horas_administracion As DataSet, moi_ As Decimal, mod_ As Decimal, avance_teorico As Decimal)

        Dim con As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim fun As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim excel_application As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim worksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        Try
            Dim archivo As Byte()
            excel_application = New Microsoft.Office.Interop.Excel.Application()

            ' With alerts off, SaveAs replaces an existing file of the same name without asking.
            excel_application.DisplayAlerts = False

            archivo = My.Resources.Resumen_parada
            ' ruta is concatenated directly, so it must end with a path separator. The template
            ' copy is rewritten on every run.
            System.IO.File.WriteAllBytes(ruta & "Resumen_parada.xlsx", archivo)


            workbook = excel_application.Workbooks.Open(ruta & "Resumen_parada.xlsx")

            worksheet = workbook.Worksheets("RESUMEN")
            worksheet.Activate()

            ' Clears any saved filter so that every template row is visible in the output.
            If worksheet.FilterMode Then
                worksheet.ShowAllData()
            End If

            worksheet.Cells(1, 22).Value = Now.Date.ToShortDateString & " - " & Now.ToShortTimeString

            Dim id_equipo As Integer = -1
            For Each ds As DataSet In l
                ' Each DataSetName must hold the team type id after its first underscore. A name
                ' without one raises an exception, and the Catch below then ends the whole run.
                id_equipo = CInt(ds.DataSetName.Split("_")(1))

                Dim dt As New DataTable
                dt = ds.Tables(0)

                ' Team types 14 and 18 share one block starting at row 48, with a jump to row 63.
                ' Every other type takes its rows from primera_fila and fila_total.
                If id_equipo <> 14 And id_equipo <> 18 Then

                    ' Team types mapped to 0 have no block in the template. Excel rejects row 0,
                    ' so such an id stops the run in the Catch.
                    Dim fila As Integer = primera_fila(id_equipo)

                    ' Recorremos la tabla
                    Dim cod_antiguo As String = ""
                    For Each dr In dt.Rows


                        If cod_antiguo <> "" Then
                            ' Rows must arrive grouped by cod_unidad, because each change of unit
                            ' moves down exactly one row. The column is 4 + orden, so orden 3 goes
                            ' to column 7.
                            If Not cod_antiguo = dr("cod_unidad") Then fila += 1 ' en el caso que no es la primera fila y se ha cambiado de unidad hay que pasar de fila
                        End If

                        'Recuperar desde el DataSet la fila y columna donde se escribira
                        Dim col As Integer = 4 + Integer.Parse(dr("orden"))
                        worksheet.Cells(fila, col).Value() = dr("avance")

                        'recogemos el cod_unidad para comprobar si se cambia de unidad al pasar de fila
                        cod_antiguo = dr("cod_unidad")
                    Next

                    ' Escribimos los totales por equipo
                    Dim col_s As Integer

                    ' After this loop col_s is one column past the last total written. For
                    ' example, a last orden of 10 writes column 14 and leaves col_s at 15. Unit
                    ' totals go there and weekly progress goes one column further. With no
                    ' matching totals, col_s stays 0.
                    For Each ds_t As DataSet In l_totales

                        Dim fila_t As Integer = fila_total(id_equipo)
                        Dim id_equipo_t = CDbl(ds_t.DataSetName.Split("_")(1))

                        If id_equipo_t = id_equipo Then

                            Dim dt_t As New DataTable
                            dt_t = ds_t.Tables(0)

                            For Each dr_t In dt_t.Rows
                                'Recuperar desde el DataSet la fila y columna donde se escribira
                                Dim col_t As Integer = 4 + Integer.Parse(dr_t("orden"))
                                worksheet.Cells(fila_t, col_t).Value() = dr_t("avance")

                                col_s = col_t + 1
                            Next

                            ' Only the first dataset whose id matches is used.
                            Exit For
                        End If

                    Next

                    ' Escribimos los totales por unidad
                    For Each ds_t As DataSet In l_totales_unidad
                        Dim id_equipo_t = CDbl(ds_t.DataSetName.Split("_")(1))

                        If id_equipo_t = id_equipo Then

                            ' Unit totals restart at the block's first row and take one row per
                            ' table row. They must come in the same unit order as the detail rows
                            ' so they line up.
                            fila = primera_fila(id_equipo)

                            Dim dt_t As New DataTable
                            dt_t = ds_t.Tables(0)

                            For Each dr_t In dt_t.Rows
                                'Recuperar desde el DataSet la fila y columna donde se escribira

                                worksheet.Cells(fila, col_s).Value() = dr_t("avance")

                                fila += 1
                            Next
                            ' Weekly progress goes in the column right after the unit totals.
                            col_s += 1
                            Exit For
                        End If

                    Next

                    'ESCRIBIR RESUMEN SEMANAL
                    For Each ds_t As DataSet In avance_tipo_equipo
                        Dim id_equipo_t = CDbl(ds_t.DataSetName.Split("_")(1))

                        If id_equipo_t = id_equipo Then
                            fila = primera_fila(id_equipo)

                            Dim dt_t As New DataTable
                            dt_t = ds_t.Tables(0)

                            'Recuperar desde el DataSet la fila y columna donde se escribira
                            For Each dr_t In dt_t.Rows
                                worksheet.Cells(fila, col_s).Value() = dr_t("avance")
                                fila += 1

                            Next

                            Exit For
                        End If


                    Next

                Else
                    'ID 14 y 18
                    ' PONEMOS A CERO LA VARIABLE GLOBAL
                    Dim fila As Integer = 48
                    ' fila starts at the first row of the shared block and only moves forward,
                    ' except for the single jump to row 63.
                    Dim cod_antiguo As String = ""
                    Dim id_equipo_antiguo As String = ""

                    Dim filas_blanco As Integer = 0

                    ' Recorremos la tabla
                    For Each dr In dt.Rows


                        If cod_antiguo <> "" Then
                            If Not cod_antiguo = dr("cod_unidad") Then fila += 1 ' en el caso que no es la primera fila y se ha cambiado de unidad hay que pasar de fila

                            ' A change of team type adds one more row. A row that changes both
                            ' unit and type therefore moves down two.
                            If id_equipo_antiguo <> dr("id_tipo_equipo").ToString Then fila += 1

                        End If

                        'recogemos el cod_unidad para comprobar si se cambia de unidad al pasar de fila
                        cod_antiguo = dr("cod_unidad")
                        ' The first NF3 row jumps to row 63 once, and filas_blanco records that
                        ' the jump is done. Later NF3 rows keep counting from there.
                        If cod_antiguo = "NF3" And filas_blanco = 0 Then
                            fila = 63
                            filas_blanco = 1
                        End If

                        'Recuperar desde el DataSet la fila y columna donde se escribira
                        Dim col As Integer = 4 + Integer.Parse(dr("orden"))
                        worksheet.Cells(fila, col).Value() = dr("avance")

                        id_equipo_antiguo = dr("id_tipo_equipo")
                    Next

                    ' Escribimos los totales por equipo
                    cod_antiguo = ""
                    id_equipo_antiguo = ""

                    filas_blanco = 0
                    ' Team totals for types 14 and 18 always go on row 50.
                    fila = 50

                    Dim col_s As Integer

                    For Each ds_t As DataSet In l_totales
                        Dim id_equipo_t = CDbl(ds_t.DataSetName.Split("_")(1))

                        If id_equipo_t = id_equipo Then

                            Dim dt_t As New DataTable
                            dt_t = ds_t.Tables(0)

                            For Each dr_t In dt_t.Rows
                                'Recuperar desde el DataSet la fila y columna donde se escribira
                                Dim col_t As Integer = 4 + Integer.Parse(dr_t("orden"))
                                worksheet.Cells(fila, col_t).Value() = dr_t("avance")

                                col_s = col_t + 1
                            Next
                            Exit For
                        End If

                    Next

                    ' Escribimos los totales por unidad
                    cod_antiguo = ""
                    ' This starts at 47 because the first row always differs from the empty
                    ' cod_antiguo and moves to 48 before writing. Each new unit then skips a row:
                    ' unit A is written at 48, unit B at 50.
                    fila = 47
                    filas_blanco = 0
                    For Each ds_t As DataSet In l_totales_unidad
                        Dim id_equipo_t = CDbl(ds_t.DataSetName.Split("_")(1))

                        If id_equipo_t = id_equipo Then

                            Dim dt_t As New DataTable
                            dt_t = ds_t.Tables(0)

                            For Each dr_t In dt_t.Rows
                                'Recuperar desde el DataSet la fila y columna donde se escribira
                                If Not cod_antiguo = dr_t("cod_unidad") Then fila += 1
                                cod_antiguo = dr_t("cod_unidad")
                                If cod_antiguo = "NF3" And filas_blanco = 0 Then
                                    fila = 63
                                    filas_blanco = 1
                                End If

                                worksheet.Cells(fila, col_s).Value() = dr_t("avance")
                                fila += 1
                            Next
                            col_s += 1

                            Exit For
                        End If

                    Next

                    'ESCRIBIR RESUMEN SEMANAL
                    For Each ds_t As DataSet In avance_tipo_equipo
                        Dim id_equipo_t = CDbl(ds_t.DataSetName.Split("_")(1))

                        If id_equipo_t = id_equipo Then
                            ' Weekly progress starts again at row 48, takes one row per table row,
                            ' and has no NF3 jump.
                            fila = 48

                            Dim dt_t As New DataTable
                            dt_t = ds_t.Tables(0)

                            'Recuperar desde el DataSet la fila y columna donde se escribira
                            For Each dr_t In dt_t.Rows
                                worksheet.Cells(fila, col_s).Value() = dr_t("avance")
                                fila += 1

                            Next

                            Exit For
                        End If


                    Next

                End If

            Next


            ' RECUPERAMOS LAS HORAS DE ADMINISTRACION

            Dim dt_admin As New DataTable
            dt_admin = ds_horas_administracion.Tables(0)
            For Each dr_ha In dt_admin.Rows
                ' Every row writes the same two cells, so only the last row of the table remains.
                worksheet.Cells(208, 13).Value = dr_ha("horas_ejecutadas_y_aceptadas")
                worksheet.Cells(210, 13).Value = dr_ha("horas_ejecutadas_pendientes_de_aceptar")
            Next


            ' mod_ and moi_ appear in both rows 204 and 200 of the template.
            worksheet.Cells(204, 13).Value = mod_
            worksheet.Cells(204, 18).Value = moi_

            worksheet.Cells(200, 13).Value = mod_
            worksheet.Cells(200, 18).Value = moi_


            worksheet.Cells(217, 15).Value = avance_teorico

            worksheet.Activate()
            ' Guardamos el workbook en el directorio
            If Not (workbook Is Nothing) Then
                ' The result is saved as .xlsx under nombre_archivo. The template copy stays in
                ' ruta.
                workbook.SaveAs(ruta & nombre_archivo, Microsoft.Office.Interop.Excel.XlFileFormat.xlOpenXMLWorkbook)
            End If

            MsgBox("Excel generado correctamente")


        Catch ex As Exception

            ' Failures are only shown to the user and not rethrown, so the caller cannot tell
            ' success from failure.
            Console.WriteLine("Excepcion: " & ex.Message)
            MsgBox("Excepcion: " & ex.Message)

        Finally
            If Not (worksheet Is Nothing) Then
                If System.Runtime.InteropServices.Marshal.IsComObject(worksheet) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(worksheet)
            End If
            worksheet = Nothing

            If Not (workbook Is Nothing) Then
                ' On success the workbook was already saved. On failure, closing with alerts off
                ' discards the partial changes.
                workbook.Close()
                If System.Runtime.InteropServices.Marshal.IsComObject(workbook) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(workbook)
                workbook = Nothing
            End If

            If Not (excel_application Is Nothing) Then
                excel_application.DisplayAlerts = True
                ' Quitting and releasing the application keeps a hidden Excel process from staying
                ' alive after each run.
                excel_application.Quit()
                If System.Runtime.InteropServices.Marshal.IsComObject(excel_application) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(excel_application)
                excel_application = Nothing
            End If

        End Try


    End Sub
    ''' <summary>
    ''' Returns the first template row of each team type's block. 0 means that type has no block.
    ''' </summary>
    Public Function primera_fila(id_equipo As Integer) As Integer
        Dim fila As Integer = 0

        Select Case id_equipo
            Case 1 ' COLAS
                fila = 4
            Case 2 ' CUERPO bajo
                fila = 11
            Case 3 ' EXTRADOS
                fila = 28
            Case 4 ' RASPADOR
                fila = 0
            Case 5 ' QM
                fila = 0
            Case 6 ' PED
                fila = 18
            Case 7 ' CALDERERIA
                fila = 0
            Case 8 ' PESTANOS
                fila = 0
            Case 9 ' MASILLADO
                fila = 0
            Case 10 ' ENCOLADO
                fila = 23
            Case 11 ' RESANADO
                fila = 0
            Case 12 ' LIJADO
                fila = 0
            Case 13 ' APAREJADO
                fila = 0
            Case 14 ' PREPARACION SUPERFICIE
                fila = 0
            Case 15 ' PINTURA
                fila = 33
            Case 16 ' PULIDO INTERIOR CRISOL
                fila = 40
            Case 17 ' Varios Extra Limpieza
                fila = 44
            Case 18 ' IMAGEN
                fila = 0
        End Select

        Return fila
    End Function
    ''' <summary>
    ''' Returns the template row for each team type's totals. 0 means that type has no totals row.
    ''' </summary>
    Public Function fila_total(id_equipo As Integer) As Integer
        Dim fila As Integer = 0

        Select Case id_equipo
            Case 1 ' COLAS
                fila = 8
            Case 2 ' CUERPO bajo
                fila = 15
            Case 3 ' EXTRADOS
                fila = 30
            Case 4 ' RASPADOR
                fila = 0
            Case 5 ' QM
                fila = 0
            Case 6 ' PED
                fila = 20
            Case 7 ' CALDERERIA
                fila = 0
            Case 8 ' PESTANOS
                fila = 0
            Case 9 ' MASILLADO
                fila = 0
            Case 10 ' ENCOLADO
                fila = 25
            Case 11 ' RESANADO
                fila = 0
            Case 12 ' LIJADO
                fila = 0
            Case 13 ' APAREJADO
                fila = 0
            Case 14 ' PREPARACION SUPERFICIE
                fila = 0
            Case 15 ' PINTURA
                fila = 37
            Case 16 ' PULIDO INTERIOR CRISOL
                fila = 41
            Case 17 ' Varios Extra Limpieza
                fila = 45
            Case 18 ' IMAGEN
                fila = 0
        End Select

        Return fila
    End Function

End Class
