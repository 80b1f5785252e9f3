' Updates a batch of rows while keeping a copy of their previous state, and also provides a query
' helper that runs off the UI thread. update_manteniendo_historico pulls the ids out of the
' incoming hashtables and duplicates the matching rows with INSERT ... SELECT. It then reads the
' current rows and hands the records to returning_update_multiple, which writes them all as one
' multi-row INSERT ... ON DUPLICATE KEY UPDATE. Both steps use RETURNING to collect ids, and each
' method's Finally writes a row to DodoM_log with the SQL run and those ids, even after an error.
' Consulta_datatableAsync fills a DataTable on a worker thread with its own connection.
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ProgressBar
Imports MySqlConnector
Imports JalnoVio.CLS

Partial Public Class Funciones

    ''' <summary>
    ''' Returns a DataSet with "Historicos" (ids returned by the copy) and "Actualizados" (ids
    ''' returned by the upsert), or Nothing if either step fails. The copy runs first so the old
    ''' values are stored before any record is overwritten.
    ''' </summary>
    Public Async Function update_manteniendo_historico(lista_hsh As List(Of Hashtable), tabla As String, campo_id As String, procedimiento As String) As Task(Of DataSet)
        Dim lista_ids As New List(Of String)

        ' Each record contributes at most one id, because a Hashtable key is unique. Records
        ' without the campo_id key add nothing, and two records with the same id add it twice.
        For k As Integer = 0 To lista_hsh.Count - 1
            Dim registro As New Hashtable
            registro = lista_hsh(k)

            For Each obj In registro
                Dim item As DictionaryEntry = obj
                If item.Key = campo_id Then
                    lista_ids.Add(item.Value)
                End If
            Next
        Next

        ' This check sits outside the Try, so an empty id list reaches the caller as an exception,
        ' with no message box and no log row.
        If lista_ids.Count = 0 Then
            Throw New Exception("No se han recibido IDs para actualizar.")
        End If

        ' Each id is escaped and wrapped in single quotes, and a Nothing id becomes an empty
        ' string; ids 5 and 7 give '5','7' for the IN lists below.
        Dim ids_to_update As String = String.Join(",", lista_ids.Select(Function(id) "'" & MySqlHelper.EscapeString(If(id, "")) & "'"))
        Dim sql1 As String = ""
        Dim sql2 As String = ""
        Dim ds As DataSet = New DataSet

        Try
            Dim campos_insert As String = string_campos_schema(tabla, campo_id)

            ' The timestamp is formatted once, so every copied row gets the same value.
            Dim ahora As String = "'" & Format(Now(), "yyyy-MM-dd HH:mm:ss") & "'"
            ' Any `e_eliminar` and `f_eliminar` entries are replaced only on the SELECT side, by
            ' _auth_id and the timestamp. The copies therefore carry this user and time in those
            ' two columns, while every other column keeps the source value.
            sql1 = "INSERT INTO " & tabla & " (" & campos_insert & ") " &
            "SELECT " & campos_insert.Replace("`e_eliminar`", _auth_id).Replace("`f_eliminar`", ahora) & " FROM " & tabla &
            " WHERE " & campo_id & " IN (" & ids_to_update & ") RETURNING " & campo_id & ";"

            Dim dt_historico As New DataTable
            dt_historico = Await ejecutar_sql_multiple(sql1)
            dt_historico.TableName = "Historicos"
            ds.Tables.Add(dt_historico)

            sql2 = "SELECT " & campo_id & ", " & campos_insert &
                " FROM " & tabla & " WHERE " & campo_id & " IN (" & ids_to_update & ");"

            Dim dt_antes = Consulta_datatable(sql2)

            Dim dt_update = Await returning_update_multiple(lista_hsh, tabla, campo_id, dt_antes, procedimiento)
            ' When the upsert fails this returns Nothing, but the Finally still runs and logs the
            ' history ids that were already written.
            If dt_update Is Nothing Then Return Nothing
            dt_update.TableName = "Actualizados"
            ' A copy is added because dt_update already belongs to the DataSet inside
            ' returning_update_multiple, and a DataTable can belong to only one DataSet at a time.
            ds.Tables.Add(dt_update.Copy)

            Return ds
        Catch ex As Exception
            ' Single quotes in the SQL and the message become double quotes so they cannot end the
            ' string literals of the log insert. sql2 is still empty if the failure happened
            ' before it was built.
            MsgBox("Excepcion: " & ex.Message)
            ejecutar_insert("INSERT INTO cptcn_log (descripcion, ex, e_crear, f_crear) VALUES (" &
        "'" & (sql1 & " | " & sql2).Replace("'", Chr(34)) & "', '" & ex.Message.Replace("'", Chr(34)) & "', " & _auth_id & ", Now())")
            Return Nothing
        Finally
            ' The Finally runs after a success, after the early Return Nothing and after the
            ' Catch. Its own Try discards any logging error, so the method's result or message
            ' handling is kept.
            Try
                Dim campos_historicos As String = ""
                Dim campos_actualizados As String = ""

                ' Each table's ids are joined with commas (rows 12 and 13 give 12,13); a table
                ' that is missing leaves an empty string.
                If ds.Tables.Contains("Historicos") Then
                    campos_historicos = String.Join(",", ds.Tables("Historicos").AsEnumerable().
                    Select(Function(r) r.Item(campo_id).ToString()))
                End If

                If ds.Tables.Contains("Actualizados") Then
                    campos_actualizados = String.Join(",", ds.Tables("Actualizados").AsEnumerable().
                    Select(Function(r) r.Item(campo_id).ToString()))
                End If

                Dim sql_log As String = "INSERT INTO DodoM_log (procedimiento, tabla, consultas, historicos, actualizados, e_crear, f_crear) 
                VALUES ('" & procedimiento & "', '" & tabla & "', '" & (sql1 & " | " & sql2).Replace("'", Chr(34)) &
            "', '" & campos_historicos & "', '" & campos_actualizados & "', " & _auth_id & ", Now());"

                ejecutar_insert(sql_log)

            Catch ex As Exception

            End Try
        End Try
    End Function

    ''' <summary>
    ''' Turns each record into one VALUES tuple, runs them all in a single statement, and returns
    ''' the RETURNING ids, or Nothing on error.
    ''' </summary>
    Public Async Function returning_update_multiple(lista_hsh As List(Of Hashtable), tabla As String, campo_id As String, tabla_vbu As DataTable, procedimiento As String) As Task(Of DataTable)
        Dim sql_update As String = ""

        Dim DT As New DataTable
        Dim ds As DataSet = New DataSet

        Try
            Dim campos_cabeceras As New Hashtable
            Dim campos_valores As New Hashtable
            Dim new_blq As New List(Of Hashtable)

            ' Holds the column types of the table; they are passed to valores_after together with
            ' campos_valores, which stays empty.
            campos_cabeceras = data_type_schema(tabla)

            Dim new_values As New Hashtable

            Dim cabeceras As New List(Of String)
            Dim cabeceras_str As String = ""
            Dim cabeceras_update As New List(Of String)
            Dim cabeceras_update_str As String = ""

            Dim valores_blq As New List(Of String)
            Dim bloque As String = ""
            Dim bloques As New List(Of String)

            For i As Integer = 0 To lista_hsh.Count - 1
                new_values = lista_hsh(i)

                ' valores_after yields one hashtable per column, read here through its "campo"
                ' (column name) and "new" (value) keys.
                new_blq = valores_after(campos_cabeceras, campos_valores, new_values, "update")

                ' Column names come from the first record only, so every later record must yield
                ' the same columns in the same order or its tuple will not line up with the
                ' header.
                If i = 0 Then
                    For j = 0 To new_blq.Count - 1
                        Dim registro As New Hashtable
                        registro = new_blq(j)
                        For Each obj In registro
                            Dim item As DictionaryEntry = obj
                            If item.Key = "campo" Then
                                cabeceras.Add("`" & item.Value & "`")
                                ' Each column is set to VALUES(col), so when a key clashes the
                                ' stored row takes the incoming values.
                                cabeceras_update.Add(" `" & item.Value & "` = VALUES(`" & item.Value & "`)")
                            End If
                        Next
                    Next

                    cabeceras_str = String.Join(", ", cabeceras)
                    cabeceras_update_str = String.Join(", ", cabeceras_update)
                End If

                For j = 0 To new_blq.Count - 1
                    Dim registro As New Hashtable
                    registro = new_blq(j)
                    For Each obj In registro
                        Dim item As DictionaryEntry = obj
                        If item.Key = "new" Then
                            ' Values are joined without any added quoting, so each one must
                            ' already be a complete SQL literal.
                            valores_blq.Add(item.Value)
                        End If
                    Next
                Next

                ' For example, values 7 and 'x' give " (7,'x')". The list is cleared afterwards so
                ' the next record starts empty.
                bloque = " (" & String.Join(",", valores_blq) & ")"
                bloques.Add(bloque)
                valores_blq.Clear()
            Next

            ' With records (1,'a') and (2,'b') and columns id and nombre, this reads INSERT INTO t
            ' (`id`, `nombre`) VALUES (1,'a'), (2,'b') ON DUPLICATE KEY UPDATE `id` =
            ' VALUES(`id`), `nombre` = VALUES(`nombre`) RETURNING id;
            sql_update = "INSERT INTO " & tabla & " (" & cabeceras_str & ") VALUES " &
                    String.Join(",", bloques) & " ON DUPLICATE KEY UPDATE " & cabeceras_update_str & " RETURNING " & campo_id & ";"

            Dim dt_update As New DataTable
            dt_update = Await ejecutar_sql_multiple(sql_update)
            dt_update.TableName = "Update"
            ds.Tables.Add(dt_update)

            Return dt_update

        Catch ex As Exception
            MsgBox("Excepcion: " & ex.Message)
            ejecutar_insert("INSERT INTO cptcn_log (descripcion, ex, e_crear, f_crear) VALUES (" &
            "'" & sql_update.Replace("'", Chr(34)) & "', '" & ex.Message.Replace("'", Chr(34)) & "', " & _auth_id & ", Now())")
            Return Nothing
        Finally
            Try
                Dim campos_update As String = ""

                If ds.Tables.Contains("Update") Then
                    campos_update = String.Join(",", ds.Tables("Update").AsEnumerable().
                    Select(Function(r) r.Item(campo_id).ToString()))
                End If

                ' The historicos column is left empty here; this entry records only the upsert and
                ' its ids.
                Dim sql_log As String = "INSERT INTO DodoM_log (procedimiento, tabla, consultas, historicos, actualizados, e_crear, f_crear) 
                VALUES ('" & procedimiento & "', '" & tabla & "', '" & sql_update.Replace("'", Chr(34)) &
                "', '', '" & campos_update & "', " & _auth_id & ", Now());"

                ejecutar_insert(sql_log)

            Catch ex As Exception

            End Try
        End Try

    End Function

    ''' <summary>
    ''' Runs on the thread pool with a new Conexion per call, which is closed in the Finally. On
    ''' error it logs through RegistrarErrorSql, shows a message box from the worker thread and
    ''' returns whatever DT holds, possibly an empty table.
    ''' </summary>
    Public Async Function Consulta_datatableAsync(sql As String) As Task(Of DataTable)
        ' Opera en un hilo secundario, buscando datos, sin relacion con la UI Thread
        Return Await Task.Run(Function()
                                  Dim DT As New DataTable
                                  Dim cnP As New Conexion(Nothing)
                                  Try
                                      Using adapter = New MySqlDataAdapter(sql, cnP.conexion)
                                          adapter.Fill(DT)
                                      End Using
                                  Catch ex As Exception
                                      RegistrarErrorSql(sql, ex)
                                      MessageBox.Show("Error al consultar: " & ex.Message)
                                  Finally
                                      cnP.CerrarConexion()
                                  End Try
                                  Return DT  ' alimentada la datatable por el adaptador... se "retorna" su valor
                              End Function
                          )
    End Function



    ''' <summary>
    ''' Handler signature that receives the seven Decimal totals in this order.
    ''' </summary>
    Public Delegate Sub TotalesActualizadosEventHandler(total_ejecutado As Decimal, total_certificado As Decimal, certificado_anterior As Decimal, importe_periodo As Decimal, anticipo_amortizado As Decimal, total_a_cobrar As Decimal, total_estimado As Decimal)

End Class
