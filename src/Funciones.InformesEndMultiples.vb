' Registers laboratory reports for the current _asunto in bulk, taking one Hashtable per report
' with a cod_end_informe plus upload, laboratory, date and, optionally, id_hash_file values. Codes
' that already have an active row in gstpr_wm_end_informes only get their upload link rewritten
' through update_insert_select_multiple_tabla. The other codes go into one multi-row INSERT built
' by insert_multiple_tabla_prueba_returning, whose returned primary keys are read back to attach
' three characteristic rows and one upload link to each new report. The Boolean result reflects
' whether the last write step affected rows.
Partial Public Class Funciones

    ''' <summary>
    ''' Each input Hashtable is read for cod_end_informe, id_upload, id_laboratorio, laboratorio,
    ''' f_informe and id_hash_file. An empty list shows a message and leaves through Exit Function,
    ''' so the task completes with the default False.
    ''' </summary>
    Public Async Function crear_nuevo_informe_end_multiple(list_nuevos_informes As List(Of Hashtable), hash_file As Boolean) As Task(Of Boolean)
        Dim estado_informe As Boolean = False
        ' Each insert below overwrites this value, so only the last insert that ran decides
        ' estado_informe.
        Dim respinsert As Integer = -1

        Dim lista_end_informes_bd As String = "gstpr_wm_end_informes"
        Dim hash_end_informe_funcionales_NO_LIMS As New List(Of String)

        Dim list_new_end_informes_funcionales_mult As New List(Of Hashtable)
        Dim list_upd_end_informes_uploads As New List(Of Hashtable)

        Dim lista_datos_caracteristicas As New List(Of Hashtable)

        Dim lista_uploads_informes_laboratorio As New List(Of Hashtable)


        If list_nuevos_informes.Count = 0 Then
            MsgBox("No has seleccionado ningún informe para descargar. Proceso cancelado")
            Exit Function
        End If

        '/
        '| * PASO 1 * Insertamos los informes funcionales en la tabla END_INFORMES
        '\
        '==============================================================================

        '\/ Nos aseguramos que no se inserta el mismo cod_end_informe con los datos duplicados si no existe en la BD
        Dim lista_end_informes_funcionales_cod_mult As New List(Of String)

        ' Codes are gathered in input order, and a code that appears twice is kept twice.
        For Each itm In list_nuevos_informes
            For Each ent As DictionaryEntry In itm
                If ent.Key = "cod_end_informe" Then
                    lista_end_informes_funcionales_cod_mult.Add(ent.Value)
                End If
            Next
        Next

        '\/ Buscamos que ID_UPLOAD_INFORME se ha creado para el cod_end_informe que debemos crear.
        ' Buscamos en cada item de la lista el id_upload y el cod_end_informe
        Dim dt_end_informes_mult_uploads As New DataTable
        Dim lista_id_end_informes_mult_uploads_existentes As New List(Of String)
        If lista_end_informes_funcionales_cod_mult.Count > 0 Then
            ' Backslashes and single quotes are doubled so each code fits inside its quoted
            ' literal. The LEFT JOIN returns a report that has no active upload row with a NULL
            ' id_upload_informe instead of dropping it.
            dt_end_informes_mult_uploads = Consulta_datatable("SELECT i.cod_end_informe, l.id_upload_informe 
FROM gstpr_wm_end_informes as i
LEFT JOIN wm_uploads_informes_laboratorio as l on l.id_end_informe=i.id_end_informe and l.f_eliminar IS NULL
WHERE i.f_eliminar IS NULL AND i.cod_end_informe IN ('" & String.Join("', '", lista_end_informes_funcionales_cod_mult.Select(Function(cod) If(cod, "").Replace("\", "\\").Replace("'", "''"))) & "') AND i.id_asunto = " & _asunto & ";")
        End If

        '\/ Actualizamos cada fila del datatables con su ID_UPLOAD_INFORME correspondiente del
        'datatable dt_end_informes_mult_uploads
        Dim hash_end_informes_uploads_upd As Hashtable
        If dt_end_informes_mult_uploads.Rows.Count > 0 Then
            For Each fila_informe In dt_end_informes_mult_uploads.Rows
                Dim id_upload As Integer = -1
                ' If several input items share the code, the last one's id_upload wins; if none
                ' matches, -1 is kept.
                For Each itm In list_nuevos_informes
                    If itm("cod_end_informe") = fila_informe("cod_end_informe") Then
                        id_upload = itm("id_upload")
                    End If
                Next

                Dim param As New Hashtable
                With param
                    ' This can be DBNull when the report exists but the LEFT JOIN found no active
                    ' upload row.
                    .Add("id_upload_informe", fila_informe("id_upload_informe"))
                    .Add("id_upload", id_upload)
                    .Add("e_crear", _auth_id)
                    .Add("f_crear", Now())
                End With
                hash_end_informes_uploads_upd = param
                list_upd_end_informes_uploads.Add(hash_end_informes_uploads_upd)
                ' Marking the code as existing keeps the next loop from inserting it again. With
                ' input codes A and B where only A exists, A ends up in the update list and B in
                ' the insert list.
                lista_id_end_informes_mult_uploads_existentes.Add(fila_informe("cod_end_informe"))
            Next
        End If


        'Para el resto de informes seguimos añadiendo de forma masiva
        Dim hash_end_info_mult As Hashtable
        Dim lista_informes_nuevos_cod As New List(Of String)
        For Each hahs_mult In list_nuevos_informes
            If lista_id_end_informes_mult_uploads_existentes.Contains(hahs_mult("cod_end_informe")) = False Then
                '===>
                hash_end_info_mult = New Hashtable() From {
                    {"cod_end_informe", hahs_mult("cod_end_informe")},
                    {"id_asunto", _asunto},
                    {"e_crear", _auth_id},
                    {"f_crear", Now()}
                  }
                list_new_end_informes_funcionales_mult.Add(hash_end_info_mult)
                lista_informes_nuevos_cod.Add(hahs_mult("cod_end_informe"))
                '======================================================================    
            End If
        Next

        Dim dt_end_informes_reales_multiple As New DataTable

        If list_new_end_informes_funcionales_mult.Count <> 0 Then
            ' On failure the helper returns an empty DataTable, so the loops below add no
            ' characteristics or upload links for the new codes.
            dt_end_informes_reales_multiple = Await insert_multiple_tabla_prueba_returning(list_new_end_informes_funcionales_mult, lista_end_informes_bd)
        End If

        '\/ Aunque lista_id_end_informes_mult_uploads_existentes siempre estara vacio por ser la primera vez que se hace
        '/\ la importación, ya esta programado su funcionamiento en caso de volver a descargar los informes que ya se hubiesen
        'descargado, simpre y cuando todavia no se hayan gestionado
        Dim cod_end_informes_nuevo_mul As New List(Of String)
        For Each fila In dt_end_informes_reales_multiple.Rows
            ' The column is read as id_end_informe, which matches what RETURNING gives back when
            ' that is the table's primary key.
            cod_end_informes_nuevo_mul.Add(fila("id_end_informe"))
        Next

        'Consulta para recuperar todos los id_end_informes de la tabla gstpr_wm_end_informes creados
        '/\ a partir de los codigos de los informes funcionales, cod_end_informe
        '\/ Relacionamos cada cod_end_informe con su id_end_informe para crear los correspondientes hash
        'en la tabla datos_caracteristicas
        Dim dt_informes_funcionales_cod_id As New DataTable
        If cod_end_informes_nuevo_mul.Count > 0 Then
            ' The ids are joined without quotes, as numbers.
            dt_informes_funcionales_cod_id = Consulta_datatable("SELECT i.id_end_informe, i.cod_end_informe FROM gstpr_wm_end_informes as i
WHERE i.f_eliminar IS NULL AND i.id_end_informe IN (" & String.Join(",", cod_end_informes_nuevo_mul) & ")")
        End If

        For Each informe_v In dt_informes_funcionales_cod_id.Rows
            ' Only codes inserted in this call get characteristic rows; existing codes were
            ' already handled through the update list.
            If lista_informes_nuevos_cod.Contains(informe_v("cod_end_informe")) = True Then
                For Each informe In list_nuevos_informes
                    If informe("cod_end_informe") = informe_v("cod_end_informe") Then
                        '========================================================

                        '\/ Se carga en la tabla de datos_caracteristicas el codigo, el laboratorio y la fecha del informe
                        '/\

                        Dim hash As Hashtable


                        '\/ ID_CARACTERISTICA = 89 es el CODIGO DEL INFORME
                        For i = 89 To 91
                            ' The three passes give each matching input item three rows. 89 stores
                            ' the report code with the new id as id_valor, 90 stores the item's
                            ' laboratory pair, and 91 stores f_informe with id_valor 0. One new
                            ' report therefore yields 3 rows here plus 1 upload link.
                            Select Case i
                                Case 89
                                    hash = New Hashtable From {
                                    {"id_end_informe", informe_v("id_end_informe")},
                                    {"id_caracteristica", i},
                                    {"id_valor", informe_v("id_end_informe")},
                                    {"valor", informe_v("cod_end_informe")},
                                    {"e_crear", _auth_id},
                                    {"f_crear", Now()}
                                   }
                                    lista_datos_caracteristicas.Add(hash)
                                Case 90
                                    hash = New Hashtable From {
                                    {"id_end_informe", informe_v("id_end_informe")},
                                    {"id_caracteristica", i},
                                    {"id_valor", informe("id_laboratorio")},
                                    {"valor", informe("laboratorio")},
                                    {"e_crear", _auth_id},
                                    {"f_crear", Now()}
                                   }
                                    lista_datos_caracteristicas.Add(hash)
                                Case 91
                                    hash = New Hashtable From {
                                   {"id_end_informe", informe_v("id_end_informe")},
                                   {"id_caracteristica", i},
                                   {"id_valor", 0},
                                   {"valor", informe("f_informe")},
                                   {"e_crear", _auth_id},
                                   {"f_crear", Now()}
                                  }
                                    lista_datos_caracteristicas.Add(hash)
                            End Select
                        Next

                        ' This table uses id_empleado_creacion and fh_creacion as its audit
                        ' columns, not e_crear and f_crear.
                        hash = New Hashtable From {
                            {"id_end_informe", informe_v("id_end_informe")},
                            {"id_upload", informe("id_upload")},
                            {"id_empleado_creacion", _auth_id},
                            {"fh_creacion", Now()}
                           }

                        lista_uploads_informes_laboratorio.Add(hash)
                        '========================================================
                    End If
                Next
            End If
        Next

        If lista_datos_caracteristicas.Count <> 0 Then
            respinsert = insert_multiple_tabla(lista_datos_caracteristicas, "gstpr_wm_datos_caracteristicas_end_informe")
        End If

        '========================================
        '\/ Tratamos la tabla wm_uploads_informes_laboratorio

        If lista_uploads_informes_laboratorio.Count <> 0 Then
            ' This overwrites respinsert from the characteristics insert, so when both lists have
            ' rows only this insert's result counts.
            respinsert = insert_multiple_tabla(lista_uploads_informes_laboratorio, "wm_uploads_informes_laboratorio")
        End If

        If respinsert > 0 Then
            estado_informe = True
        End If

        Dim respuesta_update As New DataTable

        If list_upd_end_informes_uploads.Count <> 0 Then
            ' The update list is keyed on id_upload_informe and runs after the inserts. It can set
            ' estado_informe to True, but it never sets it back to False.
            respinsert = update_insert_select_multiple_tabla(list_upd_end_informes_uploads, "wm_uploads_informes_laboratorio", "id_upload_informe")
            If respinsert > 0 Then
                estado_informe = True
            End If
        End If

        ' Any status from the steps above is discarded here, so with hash_file True the result
        ' depends only on the UPDATE below.
        If hash_file = True Then
            estado_informe = False
            Dim id_hash_file_lista As New List(Of String)
            For Each hahs_mult In list_nuevos_informes
                For Each ent As DictionaryEntry In hahs_mult
                    If ent.Key = "id_hash_file" Then
                        ' Items without an id_hash_file key add nothing to the list.
                        id_hash_file_lista.Add(ent.Value)
                    End If
                Next
            Next

            Dim resp As Integer = 0

            ' Escaping matches the earlier IN list. An affected-row count above zero is the only
            ' way to return True in this branch.
            resp = ejecutar_update("UPDATE DodoM_mail_uids_email_hash_files SET is_gestionado = '1' WHERE id_hash_file IN ('" & String.Join("', '", id_hash_file_lista.Select(Function(id) If(id, "").Replace("\", "\\").Replace("'", "''"))) & "');")
            If resp > 0 Then
                estado_informe = True
            End If
        End If

        Return estado_informe

    End Function

    ''' <summary>
    ''' Builds a single INSERT … VALUES (…), (…) … RETURNING statement from lista_hsh and returns
    ''' the primary key values of the inserted rows. The caller must pass a non-empty list whose
    ''' Hashtables all map to the same columns.
    ''' </summary>
    Async Function insert_multiple_tabla_prueba_returning(lista_hsh As List(Of Hashtable), tabla As String) As Task(Of DataTable)
        Dim dt_result As New DataTable
        Dim sqlInsert As String = Nothing
        Dim hashTabla As New Hashtable()
        Dim m_hash_relacion As New Hashtable
        Dim lista_sql As New List(Of Hashtable)
        'get de la tabla donde se va a realizar las modificaciones
        hashTabla = data_type_schema(tabla)

        Dim multiple_columns_values_sql As String = Nothing

        Dim values As String = Nothing
        'recorremos tantos hash como datos tengamos en la lista_hash

        Dim str_col As String = Nothing

        Dim lista_values As New List(Of String)

        For j = 0 To lista_hsh.Count - 1

            Dim myHash = New Hashtable
            myHash = lista_hsh(j)


            ' Each Hashtable in lista_sql describes one column: its name under "campo" and its
            ' SQL-ready value under "new".
            lista_sql = valores_after(hashTabla, m_hash_relacion, myHash, "insert")

            ' Columns are taken from the first Hashtable only, so later Hashtables must produce
            ' the same columns in the same order or the values shift.
            If j = 0 Then
                'Solo Una vez, el primer elemento de la lista jj=0 obtenemos las columnas
                For jj = 0 To lista_sql.Count - 1

                    Dim hash_tipos_campo_ajeno_l As New Hashtable
                    hash_tipos_campo_ajeno_l = lista_sql(jj)
                    Dim campo As String = Nothing
                    For Each ent As DictionaryEntry In hash_tipos_campo_ajeno_l
                        Select Case ent.Key
                            Case "campo"
                                campo = ent.Value
                        End Select
                    Next
                    '\/ Confeccionamos la lista de las columnas de la tabla, solo una vez,
                    ' porque el orden es el mismo para todas las inserciones de los diferentes hash de la lista
                    str_col = "`" & campo & "`" & ", " & str_col
                Next
            End If

            '\/ Confeccionamos las filas de valores, VALUES (fila1), (fila2), (fila3)
            For jj = 0 To lista_sql.Count - 1

                Dim hash_tipos_campo_ajeno_l As New Hashtable
                hash_tipos_campo_ajeno_l = lista_sql(jj)

                Dim new_val As String = Nothing

                For Each ent As DictionaryEntry In hash_tipos_campo_ajeno_l
                    Select Case ent.Key
                        Case "new"
                            new_val = ent.Value
                    End Select
                Next
                'Concatenamos para confeccionar los values ('ssss', val2, val3..),('ssss', val2, val3..)...
                multiple_columns_values_sql = new_val & ", " & multiple_columns_values_sql
            Next
            ' The trailing ", " is dropped inside the parentheses and added back after them to
            ' separate rows. The row also reads "(1, 'x'), ".
            multiple_columns_values_sql = "(" & multiple_columns_values_sql.Substring(0, multiple_columns_values_sql.Length - 2) & "), "
            '--------
            lista_values.Add(multiple_columns_values_sql)
            ' Cleared so the next Hashtable starts its own row.
            multiple_columns_values_sql = Nothing
        Next

        ' With an empty lista_hsh, str_col is still Nothing and this Substring throws, which is
        ' why the caller checks the list count first.
        str_col = str_col.Substring(0, str_col.Length - 2)
        values = ""
        For Each itm In lista_values
            values = values & itm
        Next

        ' Removes the separator after the last row.
        values = values.Substring(0, values.Length - 2)

        Dim str_primary_key As String = Nothing

        ' The primary key column is looked up in the intranet schema and named in the RETURNING
        ' clause.
        str_primary_key = Consulta_string("SELECT COLUMN_NAME FROM information_schema.COLUMNS WHERE TABLE_SCHEMA='intranet' and COLUMN_KEY = 'PRI' and TABLE_NAME = '" & tabla & "'", "COLUMN_NAME")

        Dim pk_query As New DataTable

        Try
            ' The RETURNING clause makes ejecutar_sql_multiple return one row per inserted record,
            ' holding its key.
            sqlInsert = "INSERT INTO " & tabla & " (" & str_col & ") VALUES " & values & " RETURNING " & str_primary_key & ";"
            dt_result = Await ejecutar_sql_multiple(sqlInsert)
        Catch ex As Exception
            MsgBox("Excepcion: " & ex.Message)
            ' Single quotes are replaced with double quotes so the statement and the error text
            ' fit in the log literals. After logging, the empty dt_result is returned.
            ejecutar_insert("INSERT INTO cptcn_log (descripcion, ex, e_crear, f_crear) VALUES ('" & If(sqlInsert, "").Replace("\", "\\").Replace("'", """") & "', '" & ex.Message.Replace("\", "\\").Replace("'", """") & "', " & _auth_id & ", Now())")
        End Try
        Return dt_result
    End Function


End Class
