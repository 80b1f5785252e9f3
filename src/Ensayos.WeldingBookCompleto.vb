' Partial class of the Ensayos form that holds two state classes for building welding book
' workbooks. EstadoWeldingBookCompleto carries the scope (modo and the unit, isometric and circuit
' ids), the output flags and the shared helpers. Its one method loads the joint structure, joint
' details and inspection rows. It merges them into a single joint table keyed on id_union, lays
' out fixed columns and then columns for each inspection type, and passes the result to
' Formatos_Excel. Every field it reads (funciones, contenedor, formulario, the flags) must be set
' before the call. EstadoResumenEnd only declares tables, the helper and the form reference.
Partial Public Class Ensayos
    Inherits Form

    Partial Friend NotInheritable Class EstadoWeldingBookCompleto

        ''' <summary>
        ''' Overwritten by the method with the structure query result; only its five key columns go
        ''' on into dt_uniones.
        ''' </summary>
        Public dt_estructura As DataTable
        Public funciones As Funciones
        ''' <summary>
        ''' Read by the Select Case at the end with cases 0 to 3; any other value runs every query
        ''' and merge but writes no file.
        ''' </summary>
        Public modo As Integer
        Public id_unidad As Integer
        Public id_iso As Integer
        Public id_circuito As Integer
        ''' <summary>
        ''' Starts as the five-column projection of dt_estructura, gains the fixed and
        ''' per-inspection columns, and is what gets exported.
        ''' </summary>
        Public dt_uniones As DataTable
        Public solvirel As Boolean
        ''' <summary>
        ''' Must be a live instance before the call. The first loop stores one list per id_end in
        ''' it, and the merge loop reads them back by the same key.
        ''' </summary>
        Public contenedor As ContenedorDeListas
        ''' <summary>
        ''' When True, only rows whose Ubicacion is 'FW', 'GW' or an empty string are exported, as a
        ''' new table.
        ''' </summary>
        Public solo_campo As Boolean
        ''' <summary>
        ''' Colons are turned into underscores before it goes into the full-book file name; the
        ''' per-isometric and per-circuit names do not use it.
        ''' </summary>
        Public sufijo As String
        ''' <summary>
        ''' Only checked when modo is 1 or 3, where True switches from one full workbook to the
        ''' individual output path.
        ''' </summary>
        Public individuales As Boolean
        ''' <summary>
        ''' Supplies asunto_ for the queries, texto_asunto for file names, and _auth_id and
        ''' id_cliente_ for Formatos_Excel.
        ''' </summary>
        Public formulario As Ensayos

        ''' <summary>
        ''' Builds one table of joints with welding and inspection data, then writes a full workbook
        ''' or reduced ones depending on modo, solo_campo and individuales. modo is also passed into
        ''' the query below, so the rows loaded already depend on the scope chosen.
        ''' </summary>
        Friend Async Function generar_excel_welding_book_completo() As Task
            ' All three scope ids are passed whatever modo is.
            dt_estructura = Await funciones.Consulta_datatableAsync(funciones.consulta_estructura_mediciones_proyecto(formulario.asunto_, 1, 1, 0, 0, 1, modo, id_unidad, id_iso, id_circuito))
            Dim lista_campos_all As New List(Of String)({"id_union", "UNIDAD", "ISOMETRICO", "cod_union", "revision"})

            ' id_union survives this projection because every later merge matches rows on it.
            dt_uniones = funciones.FiltrarColumnasDataTable(dt_estructura, lista_campos_all)

            Dim dt_union_welding_book As New DataTable
            ' Joint details are requested for the whole asunto, with no unit, isometric or circuit
            ' argument.
            dt_union_welding_book = Await funciones.Consulta_datatableAsync(funciones.consulta_datos_union_welding_book(formulario.asunto_))

            Dim dt_weldingbook As New DataTable
            ' solvirel is passed to the welding book query. The same result feeds both the
            ' per-type split below and the general merges.
            dt_weldingbook = Await funciones.Consulta_datatableAsync(funciones.consulta_weldingbook(formulario.asunto_, solvirel))

            Dim dt_end As New DataTable
            ' orden_wm sets the order of inspection types. That order decides both the column
            ' layout and the merge order later on, because both loops walk dt_end.Rows.
            dt_end = funciones.Consulta_datatable("SELECT id_end FROM gstpr_wm_end ORDER BY orden_wm")

            ' Welding book rows are split by inspection type and stored in contenedor under id_end. The
            ' merge loop below reads them back from there.
            For Each row As Object In dt_end.Rows
                Dim id_end As Integer = row("id_end")
                Dim filas_control As New List(Of Hashtable)
                Dim dt_control As New DataTable
                ' For id_end 3 the filter expression is "id_end = 3", so dt_control holds only
                ' that type's rows.
                dt_control = funciones.FiltrarDataTable(dt_weldingbook, "id_end = " & id_end)
                filas_control = funciones.crear_list_of_hashtable_desde_datatable(dt_control)
                contenedor.AgregarLista(id_end, filas_control)

            Next


            ' Columns.Add with only a name creates String columns. All 32 are added before the
            ' merges below update dt_uniones.
            dt_uniones.Columns.Add("ASUNTO")
            dt_uniones.Columns.Add("ORDEN_TRABAJO")
            dt_uniones.Columns.Add("CIRCUITO")
            dt_uniones.Columns.Add("CATEGORIA")
            dt_uniones.Columns.Add("PRESION_PRUEBA")
            dt_uniones.Columns.Add("LINEA")
            dt_uniones.Columns.Add("P&ID")
            dt_uniones.Columns.Add("DIAMETRO_PRINCIPAL")
            dt_uniones.Columns.Add("SERVICIO")
            dt_uniones.Columns.Add("N_LINEA")
            dt_uniones.Columns.Add("HOJA")
            dt_uniones.Columns.Add("ESPECIFICACION")
            dt_uniones.Columns.Add("TIPO_MATERIAL2")
            dt_uniones.Columns.Add("TRAMO")
            dt_uniones.Columns.Add("WPS")
            dt_uniones.Columns.Add("F_FABRICACION")
            dt_uniones.Columns.Add("F_SOLDADO")
            dt_uniones.Columns.Add("TUBERO")
            dt_uniones.Columns.Add("SOLDADOR1")
            dt_uniones.Columns.Add("SOLDADOR2")
            dt_uniones.Columns.Add("DESCR_MATERIAL1")
            dt_uniones.Columns.Add("COLADA1")
            dt_uniones.Columns.Add("DESCR_MATERIAL2")
            dt_uniones.Columns.Add("COLADA2")
            dt_uniones.Columns.Add("DESCR_MATERIALAPORTE")
            dt_uniones.Columns.Add("COLADAAPORTE")
            dt_uniones.Columns.Add("tipo_union")
            dt_uniones.Columns.Add("diametro")
            dt_uniones.Columns.Add("schedule")
            dt_uniones.Columns.Add("Ubicacion")
            dt_uniones.Columns.Add("tie_in")
            dt_uniones.Columns.Add("material")


            Dim lista_hashtables_welding_book As New List(Of Hashtable)
            lista_hashtables_welding_book = funciones.crear_list_of_hashtable_desde_datatable(dt_union_welding_book)
            ' The detail rows go in first, matched on id_union, with -1 as the last argument where
            ' the per-type merge later passes id_end.
            dt_uniones = funciones.ActualizarDataTableDesdeLista(dt_uniones, lista_hashtables_welding_book, "id_union", -1)
            Dim listHashtables As New List(Of Hashtable)
            listHashtables = funciones.crear_list_of_hashtable_desde_datatable(dt_weldingbook)
            ' The full welding book rows are merged the same way, again with -1.
            dt_uniones = funciones.ActualizarDataTableDesdeLista(dt_uniones, listHashtables, "id_union", -1)
            Dim listHashtables1 As New List(Of Hashtable)
            listHashtables1 = funciones.crear_list_of_hashtable_desde_datatable(dt_weldingbook)
            dt_uniones = funciones.ActualizarDataTableDesdeLista(dt_uniones, listHashtables1, "id_union", -1)

            ' Each SetOrdinal moves one column and shifts the rest. Applying them in ascending
            ' order from 0 to 35 leaves exactly these 36 columns in report order, with anything
            ' else after index 35.
            dt_uniones.Columns("ASUNTO").SetOrdinal(0)
            dt_uniones.Columns("ORDEN_TRABAJO").SetOrdinal(1)
            dt_uniones.Columns("UNIDAD").SetOrdinal(2)
            dt_uniones.Columns("CIRCUITO").SetOrdinal(3)
            dt_uniones.Columns("CATEGORIA").SetOrdinal(4)
            dt_uniones.Columns("PRESION_PRUEBA").SetOrdinal(5)
            dt_uniones.Columns("ISOMETRICO").SetOrdinal(6)
            dt_uniones.Columns("LINEA").SetOrdinal(7)
            dt_uniones.Columns("P&ID").SetOrdinal(8)
            dt_uniones.Columns("DIAMETRO_PRINCIPAL").SetOrdinal(9)
            dt_uniones.Columns("SERVICIO").SetOrdinal(10)
            dt_uniones.Columns("N_LINEA").SetOrdinal(11)
            dt_uniones.Columns("HOJA").SetOrdinal(12)
            dt_uniones.Columns("revision").SetOrdinal(13)
            dt_uniones.Columns("ESPECIFICACION").SetOrdinal(14)
            dt_uniones.Columns("material").SetOrdinal(15)
            dt_uniones.Columns("TIPO_MATERIAL2").SetOrdinal(16)
            dt_uniones.Columns("TRAMO").SetOrdinal(17)
            dt_uniones.Columns("cod_union").SetOrdinal(18)
            dt_uniones.Columns("tipo_union").SetOrdinal(19)
            dt_uniones.Columns("diametro").SetOrdinal(20)
            dt_uniones.Columns("schedule").SetOrdinal(21)
            dt_uniones.Columns("Ubicacion").SetOrdinal(22)
            dt_uniones.Columns("tie_in").SetOrdinal(23)
            dt_uniones.Columns("WPS").SetOrdinal(24)
            dt_uniones.Columns("F_FABRICACION").SetOrdinal(25)
            dt_uniones.Columns("TUBERO").SetOrdinal(26)
            dt_uniones.Columns("F_SOLDADO").SetOrdinal(27)
            dt_uniones.Columns("SOLDADOR1").SetOrdinal(28)
            dt_uniones.Columns("SOLDADOR2").SetOrdinal(29)
            dt_uniones.Columns("DESCR_MATERIAL1").SetOrdinal(30)
            dt_uniones.Columns("COLADA1").SetOrdinal(31)
            dt_uniones.Columns("DESCR_MATERIAL2").SetOrdinal(32)
            dt_uniones.Columns("COLADA2").SetOrdinal(33)
            dt_uniones.Columns("DESCR_MATERIALAPORTE").SetOrdinal(34)
            dt_uniones.Columns("COLADAAPORTE").SetOrdinal(35)
            ' Worked case, assuming the merges add no columns: 5 original plus 32 added gives 37,
            ' so this is 36. id_union, the only column not placed above, sits at index 36. Each
            ' new column is inserted there and pushes id_union one step further right, so it stays
            ' last.
            Dim columnas_actuales As Integer = dt_uniones.Columns.Count - 1
            For Each row1 As Object In dt_end.Rows
                Dim id_end As Integer = row1("id_end")
                ' Column sets depend on the type. 1 gets FECHA1 and INFORME1. 3 gets nine columns,
                ' including both PLACAS_A3 and PLACAS_Aa3. 4 gets seven. 14 gets none. Any other
                ' id, such as 5, gets REQ5, FECHA5 and INFORME5. A name that already exists makes
                ' Columns.Add throw DuplicateNameException.
                If id_end = 1 Then
                    dt_uniones.Columns.Add("FECHA" & id_end)
                    dt_uniones.Columns("FECHA" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1

                    dt_uniones.Columns.Add("INFORME" & id_end)
                    dt_uniones.Columns("INFORME" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1

                ElseIf id_end = 3 Then
                    dt_uniones.Columns.Add("PLACAS" & id_end)
                    dt_uniones.Columns("PLACAS" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1

                    dt_uniones.Columns.Add("PLACAS_A" & id_end)
                    dt_uniones.Columns("PLACAS_A" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1

                    dt_uniones.Columns.Add("REQ" & id_end)
                    dt_uniones.Columns("REQ" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1

                    dt_uniones.Columns.Add("FECHA" & id_end)
                    dt_uniones.Columns("FECHA" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1

                    dt_uniones.Columns.Add("INFORME" & id_end)
                    dt_uniones.Columns("INFORME" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1

                    dt_uniones.Columns.Add("PLACAS_Aa" & id_end)
                    dt_uniones.Columns("PLACAS_Aa" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1

                    dt_uniones.Columns.Add("PLACAS_R" & id_end)
                    dt_uniones.Columns("PLACAS_R" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1

                    dt_uniones.Columns.Add("PLACAS_RF" & id_end)
                    dt_uniones.Columns("PLACAS_RF" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1

                    dt_uniones.Columns.Add("sectores" & id_end)
                    dt_uniones.Columns("sectores" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1


                ElseIf id_end = 4 Then
                    dt_uniones.Columns.Add("REQ" & id_end)
                    dt_uniones.Columns("REQ" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1
                    dt_uniones.Columns.Add("FECHA" & id_end)
                    dt_uniones.Columns("FECHA" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1

                    dt_uniones.Columns.Add("INFORME" & id_end)
                    dt_uniones.Columns("INFORME" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1

                    dt_uniones.Columns.Add("PLACAS_A" & id_end)
                    dt_uniones.Columns("PLACAS_A" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1

                    dt_uniones.Columns.Add("PLACAS_R" & id_end)
                    dt_uniones.Columns("PLACAS_R" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1

                    dt_uniones.Columns.Add("PLACAS_RF" & id_end)
                    dt_uniones.Columns("PLACAS_RF" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1

                    dt_uniones.Columns.Add("sectores" & id_end)
                    dt_uniones.Columns("sectores" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1

                ElseIf id_end = 14 Then

                Else
                    ' Reached for every id_end other than 1, 3, 4 and 14. The id_end 14 branch
                    ' above adds nothing, so that type gets no columns of its own.
                    dt_uniones.Columns.Add("REQ" & id_end)
                    dt_uniones.Columns("REQ" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1
                    dt_uniones.Columns.Add("FECHA" & id_end)
                    dt_uniones.Columns("FECHA" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1
                    dt_uniones.Columns.Add("INFORME" & id_end)
                    dt_uniones.Columns("INFORME" & id_end).SetOrdinal(columnas_actuales) : columnas_actuales = columnas_actuales + 1
                End If
            Next

            ' The empty list created here is replaced on each pass by the list stored for that
            ' id_end.
            Dim lista_hash_welding_book As New List(Of Hashtable)
            For Each rw As Object In dt_end.Rows
                Dim id_end As Integer = rw("id_end")

                lista_hash_welding_book = contenedor.ObtenerLista(id_end)
                ' Unlike the general merges, the inspection type's id_end is passed, once per type
                ' in orden_wm order.
                dt_uniones = funciones.ActualizarDataTableDesdeLista(dt_uniones, lista_hash_welding_book, "id_union", id_end)

            Next

            Dim dt_isombre As New DataTable
            If solo_campo = True Then
                ' ToTable returns a new table, so dt_uniones itself keeps every row.
                With New DataView(dt_uniones)
                    .RowFilter = "Ubicacion = 'FW' OR Ubicacion = 'GW' OR Ubicacion = ''"
                    dt_isombre = .ToTable
                End With
            End If

            ' With texto_asunto "A/1" and sufijo "x:y", the name is
            ' "A-1x_y_Welding_Book_General_Obra_" followed by today's date as dd-MM-yyyy.
            Dim nombre_excel As String = formulario.texto_asunto.Replace("/", "-") & sufijo.Replace(":", "_") & "_Welding_Book_General_Obra_" & Now.ToString("dd-MM-yyyy")

            Dim ds_enviar As New DataSet
            If solo_campo = True Then
                ' ds_enviar always holds exactly one table, either the filtered copy or dt_uniones
                ' itself.
                ds_enviar.Tables.Add(dt_isombre)
            Else
                ds_enviar.Tables.Add(dt_uniones)
            End If

            ' A single Formatos_Excel instance serves every branch, including each pass of the
            ' per-isometric loop.
            Dim excel As New Formatos_Excel(formulario.asunto_, formulario._auth_id, formulario.id_cliente_)


            ' modo chooses the output. 0 writes the whole job. 1 writes per isometric of contract
            ' unit id_unidad when individuales is set. 2 writes isometric id_iso. 3 writes circuit
            ' id_circuito when individuales is set.
            Select Case modo
                Case 0

                    ' One workbook, named as built above, from whichever table ds_enviar holds.
                    excel.excel_welding_book_completo(nombre_excel, ds_enviar)

                    Exit Select
                Case 1
                    If individuales = False Then
                        excel.excel_welding_book_completo(nombre_excel, ds_enviar)
                    Else
                        ' Starts at -1. If no isometric of the unit has matching rows, no file is
                        ' written, the value stays -1 and the error message is shown.
                        Dim resultado_welding_book As Integer = -1
                        Dim hubo_error_welding_book As Boolean = False

                        Dim dt_isometricos As New DataTable
                        ' Only isometrics of the unit whose f_eliminar is NULL are listed.
                        dt_isometricos = funciones.Consulta_datatable("SELECT id_isometrico FROM gstpr_wm_isometricos WHERE f_eliminar IS NULL AND id_contrato_unidad = " & id_unidad & ";")
                        For Each row As Object In dt_isometricos.Rows
                            Dim dr_ As Object = row
                            Dim ds_Iso As New DataSet
                            ' Each isometric costs one more query to fetch its code. That code
                            ' names the file and filters the rows.
                            Dim cod_ As String = funciones.Consulta_string("SELECT cod_isometrico FROM gstpr_wm_isometricos WHERE id_isometrico = " & dr_("id_isometrico"), "cod_isometrico")

                            nombre_excel = formulario.texto_asunto.Replace("/", "-") & "_" & cod_ & "_" & Now.ToString("dd-MM-yyyy")
                            ' Rows are kept where ISOMETRICO equals the code. The check below
                            ' reads Tables(0), the single table ds_enviar carries.
                            ds_Iso = funciones.FiltrarDataSetPorCampo(ds_enviar, "ISOMETRICO", cod_)


                            If ds_Iso.Tables(0).Rows.Count > 0 Then
                                ' This loop passes 0 as the third argument, while modos 2 and 3
                                ' pass 1.
                                resultado_welding_book = excel.excel_welding_book_reducido(nombre_excel, ds_Iso, 0)
                                ' Once any isometric returns something other than 1, the flag
                                ' stays True for the rest of the loop.
                                If resultado_welding_book <> 1 Then hubo_error_welding_book = True
                            End If

                        Next
                        ' Success needs the last written isometric to return 1 and no earlier one
                        ' to have failed.
                        If resultado_welding_book = 1 AndAlso Not hubo_error_welding_book Then
                            MsgBox("Excel generado correctamente")
                        Else
                            MsgBox("Se ha producido un error.")
                        End If
                    End If

                    Exit Select

                Case 2
                    ' The isometric code replaces the suffix and the general part of the file
                    ' name.
                    Dim nombre_ As String = funciones.Consulta_string("SELECT cod_isometrico FROM gstpr_wm_isometricos WHERE id_isometrico = " & id_iso, "cod_isometrico")
                    nombre_excel = formulario.texto_asunto.Replace("/", "-") & "_" & nombre_ & "_" & Now.ToString("dd-MM-yyyy")
                    ' The return value is not checked here and no message is shown.
                    excel.excel_welding_book_reducido(nombre_excel, ds_enviar, 1)

                    Exit Select
                Case 3
                    If individuales = False Then
                        excel.excel_welding_book_completo(nombre_excel, ds_enviar)
                    Else
                        Dim ds_Iso As New DataSet
                        ' Despite the variable name, this is the circuit code read from
                        ' gstpr_wm_circuitos.
                        Dim cod_isometrico As String = funciones.Consulta_string("SELECT cod_circuito FROM gstpr_wm_circuitos WHERE id_circuito = " & id_circuito, "cod_circuito")

                        ' The file name uses the circuit code in the same place the isometric code
                        ' takes in the other branches.
                        nombre_excel = formulario.texto_asunto.Replace("/", "-") & "_" & cod_isometrico & "_" & Now.ToString("dd-MM-yyyy")
                        ds_Iso = funciones.FiltrarDataSetPorCampo(ds_enviar, "CIRCUITO", cod_isometrico)

                        excel.excel_welding_book_reducido(nombre_excel, ds_enviar, 1)


                    End If


                    Exit Select

            End Select

        End Function
    End Class
    Partial Friend NotInheritable Class EstadoResumenEnd
        Public dt_generar_welding_book_enhilo As DataTable

        Public dt_resumen_end As DataTable

        ''' <summary>
        ''' Same helper type and form back-reference as in EstadoWeldingBookCompleto, and likewise
        ''' set by the caller.
        ''' </summary>
        Public funciones As Funciones

        Public formulario As Ensayos


    End Class
End Class
