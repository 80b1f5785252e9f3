Partial Public Class Ensayos
    Inherits Form

    Partial Friend NotInheritable Class adx

        Public jat As DataTable
        Public jau As Funciones
        Public jav As Integer
        Public jaw As Integer
        Public jax As Integer
        Public jay As Integer
        Public jaz As DataTable
        Public jba As Boolean
        Public jbb As ContenedorDeListas
        Public jbc As Boolean
        Public jbd As String
        Public jbe As Boolean
        Public jbf As Ensayos

        ''' <summary>
        ''' Builds one table of joints with welding and inspection data, then writes a full workbook
        ''' or reduced ones depending on jav, jbc and jbe. jav is also passed into the query below,
        ''' so the rows loaded already depend on the scope chosen.
        ''' </summary>
        Friend Async Function generar_excel_welding_book_completo() As Task
            jat = Await jau.Consulta_datatableAsync(jau.consulta_estructura_mediciones_proyecto(jbf.asunto_, 1, 1, 0, 0, 1, jav, jaw, jax, jay))
            Dim lista_campos_all As New List(Of String)({"id_union", "UNIDAD", "ISOMETRICO", "cod_union", "revision"})

            ' Only these five columns are kept from the joint list. id_union is the key every
            ' later merge matches on.
            jaz = jau.FiltrarColumnasDataTable(jat, lista_campos_all)

            Dim dt_union_welding_book As New DataTable
            dt_union_welding_book = Await jau.Consulta_datatableAsync(jau.consulta_datos_union_welding_book(jbf.asunto_))

            Dim dt_weldingbook As New DataTable
            dt_weldingbook = Await jau.Consulta_datatableAsync(jau.consulta_weldingbook(jbf.asunto_, jba))

            Dim dt_end As New DataTable
            ' The orden_wm order drives all three loops over dt_end. It decides both the order of
            ' the inspection column groups and the merge order.
            dt_end = jau.Consulta_datatable("SELECT id_end FROM gstpr_wm_end ORDER BY orden_wm")

            ' Welding book rows are split by inspection type and stored in jbb under id_end. The
            ' merge loop below reads them back from there.
            For Each row As Object In dt_end.Rows
                Dim id_end As Integer = row("id_end")
                Dim filas_control As New List(Of Hashtable)
                Dim dt_control As New DataTable
                dt_control = jau.FiltrarDataTable(dt_weldingbook, "id_end = " & id_end)
                filas_control = jau.crear_list_of_hashtable_desde_datatable(dt_control)
                jbb.AgregarLista(id_end, filas_control)

            Next


            ' These columns are added as empty String columns so the merges below have target
            ' columns to fill.
            jaz.Columns.Add("ASUNTO")
            jaz.Columns.Add("ORDEN_TRABAJO")
            jaz.Columns.Add("CIRCUITO")
            jaz.Columns.Add("CATEGORIA")
            jaz.Columns.Add("PRESION_PRUEBA")
            jaz.Columns.Add("LINEA")
            jaz.Columns.Add("P&ID")
            jaz.Columns.Add("DIAMETRO_PRINCIPAL")
            jaz.Columns.Add("SERVICIO")
            jaz.Columns.Add("N_LINEA")
            jaz.Columns.Add("HOJA")
            jaz.Columns.Add("ESPECIFICACION")
            jaz.Columns.Add("TIPO_MATERIAL2")
            jaz.Columns.Add("TRAMO")
            jaz.Columns.Add("WPS")
            jaz.Columns.Add("F_FABRICACION")
            jaz.Columns.Add("F_SOLDADO")
            jaz.Columns.Add("TUBERO")
            jaz.Columns.Add("SOLDADOR1")
            jaz.Columns.Add("SOLDADOR2")
            jaz.Columns.Add("DESCR_MATERIAL1")
            jaz.Columns.Add("COLADA1")
            jaz.Columns.Add("DESCR_MATERIAL2")
            jaz.Columns.Add("COLADA2")
            jaz.Columns.Add("DESCR_MATERIALAPORTE")
            jaz.Columns.Add("COLADAAPORTE")
            jaz.Columns.Add("tipo_union")
            jaz.Columns.Add("diametro")
            jaz.Columns.Add("schedule")
            jaz.Columns.Add("Ubicacion")
            jaz.Columns.Add("tie_in")
            jaz.Columns.Add("material")


            Dim lista_hashtables_welding_book As New List(Of Hashtable)
            lista_hashtables_welding_book = jau.crear_list_of_hashtable_desde_datatable(dt_union_welding_book)
            ' The last argument is -1 here, while the per-inspection merge below passes id_end.
            jaz = jau.ActualizarDataTableDesdeLista(jaz, lista_hashtables_welding_book, "id_union", -1)
            Dim listHashtables As New List(Of Hashtable)
            listHashtables = jau.crear_list_of_hashtable_desde_datatable(dt_weldingbook)
            jaz = jau.ActualizarDataTableDesdeLista(jaz, listHashtables, "id_union", -1)
            Dim listHashtables1 As New List(Of Hashtable)
            listHashtables1 = jau.crear_list_of_hashtable_desde_datatable(dt_weldingbook)
            jaz = jau.ActualizarDataTableDesdeLista(jaz, listHashtables1, "id_union", -1)

            ' SetOrdinal shifts the other columns, so positions are applied in ascending order
            ' 0-35 to keep each earlier placement. Columns not listed here, such as id_union, stay
            ' after position 35.
            jaz.Columns("ASUNTO").SetOrdinal(0)
            jaz.Columns("ORDEN_TRABAJO").SetOrdinal(1)
            jaz.Columns("UNIDAD").SetOrdinal(2)
            jaz.Columns("CIRCUITO").SetOrdinal(3)
            jaz.Columns("CATEGORIA").SetOrdinal(4)
            jaz.Columns("PRESION_PRUEBA").SetOrdinal(5)
            jaz.Columns("ISOMETRICO").SetOrdinal(6)
            jaz.Columns("LINEA").SetOrdinal(7)
            jaz.Columns("P&ID").SetOrdinal(8)
            jaz.Columns("DIAMETRO_PRINCIPAL").SetOrdinal(9)
            jaz.Columns("SERVICIO").SetOrdinal(10)
            jaz.Columns("N_LINEA").SetOrdinal(11)
            jaz.Columns("HOJA").SetOrdinal(12)
            jaz.Columns("revision").SetOrdinal(13)
            jaz.Columns("ESPECIFICACION").SetOrdinal(14)
            jaz.Columns("material").SetOrdinal(15)
            jaz.Columns("TIPO_MATERIAL2").SetOrdinal(16)
            jaz.Columns("TRAMO").SetOrdinal(17)
            jaz.Columns("cod_union").SetOrdinal(18)
            jaz.Columns("tipo_union").SetOrdinal(19)
            jaz.Columns("diametro").SetOrdinal(20)
            jaz.Columns("schedule").SetOrdinal(21)
            jaz.Columns("Ubicacion").SetOrdinal(22)
            jaz.Columns("tie_in").SetOrdinal(23)
            jaz.Columns("WPS").SetOrdinal(24)
            jaz.Columns("F_FABRICACION").SetOrdinal(25)
            jaz.Columns("TUBERO").SetOrdinal(26)
            jaz.Columns("F_SOLDADO").SetOrdinal(27)
            jaz.Columns("SOLDADOR1").SetOrdinal(28)
            jaz.Columns("SOLDADOR2").SetOrdinal(29)
            jaz.Columns("DESCR_MATERIAL1").SetOrdinal(30)
            jaz.Columns("COLADA1").SetOrdinal(31)
            jaz.Columns("DESCR_MATERIAL2").SetOrdinal(32)
            jaz.Columns("COLADA2").SetOrdinal(33)
            jaz.Columns("DESCR_MATERIALAPORTE").SetOrdinal(34)
            jaz.Columns("COLADAAPORTE").SetOrdinal(35)
            ' New inspection columns are inserted just before the column that is last at this
            ' point, so that column ends up after all of them. Example: with 37 columns (0-36)
            ' this starts at 36. FECHA1 goes to 36 and the old last column moves to 37. INFORME1
            ' then goes to 37 and the old last column moves to 38.
            Dim columnas_actuales As Integer = jaz.Columns.Count - 1
            For Each row1 As Object In dt_end.Rows
                Dim id_end As Integer = row1("id_end")
                ' Each inspection type gets its own column set, named with id_end as a suffix
                ' (REQ3, FECHA3). The same id_end is passed to the merge loop below. Type 1 gets
                ' only FECHA and INFORME, types 3 and 4 also get plate and sector columns, and
                ' type 14 gets none.
                If id_end = 1 Then
                    jaz.Columns.Add("FECHA" & id_end)
                    jaz.Columns("FECHA" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1

                    jaz.Columns.Add("INFORME" & id_end)
                    jaz.Columns("INFORME" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1

                ElseIf id_end = 3 Then
                    jaz.Columns.Add("PLACAS" & id_end)
                    jaz.Columns("PLACAS" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1

                    jaz.Columns.Add("PLACAS_A" & id_end)
                    jaz.Columns("PLACAS_A" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1

                    jaz.Columns.Add("REQ" & id_end)
                    jaz.Columns("REQ" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1

                    jaz.Columns.Add("FECHA" & id_end)
                    jaz.Columns("FECHA" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1

                    jaz.Columns.Add("INFORME" & id_end)
                    jaz.Columns("INFORME" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1

                    jaz.Columns.Add("PLACAS_Aa" & id_end)
                    jaz.Columns("PLACAS_Aa" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1

                    jaz.Columns.Add("PLACAS_R" & id_end)
                    jaz.Columns("PLACAS_R" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1

                    jaz.Columns.Add("PLACAS_RF" & id_end)
                    jaz.Columns("PLACAS_RF" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1

                    jaz.Columns.Add("sectores" & id_end)
                    jaz.Columns("sectores" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1


                ElseIf id_end = 4 Then
                    jaz.Columns.Add("REQ" & id_end)
                    jaz.Columns("REQ" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1
                    jaz.Columns.Add("FECHA" & id_end)
                    jaz.Columns("FECHA" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1

                    jaz.Columns.Add("INFORME" & id_end)
                    jaz.Columns("INFORME" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1

                    jaz.Columns.Add("PLACAS_A" & id_end)
                    jaz.Columns("PLACAS_A" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1

                    jaz.Columns.Add("PLACAS_R" & id_end)
                    jaz.Columns("PLACAS_R" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1

                    jaz.Columns.Add("PLACAS_RF" & id_end)
                    jaz.Columns("PLACAS_RF" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1

                    jaz.Columns.Add("sectores" & id_end)
                    jaz.Columns("sectores" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1

                ElseIf id_end = 14 Then

                Else
                    jaz.Columns.Add("REQ" & id_end)
                    jaz.Columns("REQ" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1
                    jaz.Columns.Add("FECHA" & id_end)
                    jaz.Columns("FECHA" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1
                    jaz.Columns.Add("INFORME" & id_end)
                    jaz.Columns("INFORME" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1
                End If
            Next

            Dim lista_hash_welding_book As New List(Of Hashtable)
            For Each rw As Object In dt_end.Rows
                Dim id_end As Integer = rw("id_end")

                lista_hash_welding_book = jbb.ObtenerLista(id_end)
                jaz = jau.ActualizarDataTableDesdeLista(jaz, lista_hash_welding_book, "id_union", id_end)

            Next

            Dim dt_isombre As New DataTable
            ' Only rows whose Ubicacion is FW, GW or an empty string are kept. A DBNull Ubicacion
            ' does not match '' and is dropped.
            If jbc = True Then
                With New DataView(jaz)
                    .RowFilter = "Ubicacion = 'FW' OR Ubicacion = 'GW' OR Ubicacion = ''"
                    dt_isombre = .ToTable
                End With
            End If

            ' "/" and ":" are replaced because Windows file names cannot contain them. The date
            ' uses dashes for the same reason.
            Dim nombre_excel As String = jbf.texto_asunto.Replace("/", "-") & jbd.Replace(":", "_") & "_Welding_Book_General_Obra_" & Now.ToString("dd-MM-yyyy")

            Dim ds_enviar As New DataSet
            If jbc = True Then
                ' ds_enviar always holds exactly one table, either the filtered copy or jaz
                ' itself.
                ds_enviar.Tables.Add(dt_isombre)
            Else
                ds_enviar.Tables.Add(jaz)
            End If

            Dim excel As New Formatos_Excel(jbf.asunto_, jbf._auth_id, jbf.id_cliente_)


            ' jav chooses the output. 0 writes the whole job. 1 writes per isometric of contract
            ' unit jaw when jbe is set. 2 writes isometric jax. 3 writes circuit jay when jbe is
            ' set.
            Select Case jav
                Case 0

                    excel.excel_welding_book_completo(nombre_excel, ds_enviar)

                    Exit Select
                Case 1
                    If jbe = False Then
                        excel.excel_welding_book_completo(nombre_excel, ds_enviar)
                    Else
                        Dim resultado_welding_book As Integer = -1
                        Dim hubo_error_welding_book As Boolean = False

                        Dim dt_isometricos As New DataTable
                        ' Isometrics with f_eliminar set are skipped.
                        dt_isometricos = jau.Consulta_datatable("SELECT id_isometrico FROM gstpr_wm_isometricos WHERE f_eliminar IS NULL AND id_contrato_unidad = " & jaw & ";")
                        For Each row As Object In dt_isometricos.Rows
                            Dim dr_ As Object = row
                            Dim ds_Iso As New DataSet
                            Dim cod_ As String = jau.Consulta_string("SELECT cod_isometrico FROM gstpr_wm_isometricos WHERE id_isometrico = " & dr_("id_isometrico"), "cod_isometrico")

                            nombre_excel = jbf.texto_asunto.Replace("/", "-") & "_" & cod_ & "_" & Now.ToString("dd-MM-yyyy")
                            ds_Iso = jau.FiltrarDataSetPorCampo(ds_enviar, "ISOMETRICO", cod_)


                            ' An isometric with no joints produces no file.
                            If ds_Iso.Tables(0).Rows.Count > 0 Then
                                resultado_welding_book = excel.excel_welding_book_reducido(nombre_excel, ds_Iso, 0)
                                If resultado_welding_book <> 1 Then hubo_error_welding_book = True
                            End If

                        Next
                        ' If no isometric had rows, resultado_welding_book stays -1 and the error
                        ' message is shown.
                        If resultado_welding_book = 1 AndAlso Not hubo_error_welding_book Then
                            MsgBox("Excel generado correctamente")
                        Else
                            MsgBox("Se ha producido un error.")
                        End If
                    End If

                    Exit Select

                Case 2
                    Dim nombre_ As String = jau.Consulta_string("SELECT cod_isometrico FROM gstpr_wm_isometricos WHERE id_isometrico = " & jax, "cod_isometrico")
                    nombre_excel = jbf.texto_asunto.Replace("/", "-") & "_" & nombre_ & "_" & Now.ToString("dd-MM-yyyy")
                    excel.excel_welding_book_reducido(nombre_excel, ds_enviar, 1)

                    Exit Select
                Case 3
                    If jbe = False Then
                        excel.excel_welding_book_completo(nombre_excel, ds_enviar)
                    Else
                        Dim ds_Iso As New DataSet
                        Dim cod_isometrico As String = jau.Consulta_string("SELECT cod_circuito FROM gstpr_wm_circuitos WHERE id_circuito = " & jay, "cod_circuito")

                        nombre_excel = jbf.texto_asunto.Replace("/", "-") & "_" & cod_isometrico & "_" & Now.ToString("dd-MM-yyyy")
                        ds_Iso = jau.FiltrarDataSetPorCampo(ds_enviar, "CIRCUITO", cod_isometrico)

                        excel.excel_welding_book_reducido(nombre_excel, ds_enviar, 1)


                    End If


                    Exit Select

            End Select

        End Function
    End Class
    Partial Friend NotInheritable Class ady
        Public dt_generar_welding_book_enhilo As DataTable

        Public jbh As DataTable

        Public jbi As Funciones

        Public jbj As Ensayos


    End Class
End Class
