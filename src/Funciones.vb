' Shared helpers for a Windows Forms front end backed by MySQL. Each database helper opens its own
' Conexion, runs SQL that the caller has already built, and closes the connection in a Finally
' block. Reads come back as a DataTable, a DataSet or a single string. Failed reads are logged to
' telemetry under a short signature made of the SQL verb and table name. The generic insert and
' update helpers combine a table's column types (cached across all instances under one lock), the
' row's current values and a DataTable of new values into per-field entries, and they write to the
' database only when some entry is flagged as changed. The file also has a recursive search of the
' control tree.
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports MySqlConnector
Partial Public Class Funciones
    ''' <summary>
    ''' Fields set by the first constructor and used by the log inserts below, which concatenate
    ''' _auth_id unquoted as the e_crear value.
    ''' </summary>
    Public _auth_id As String
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    Public _asunto As Integer
    Public _id_cliente As Integer

    Public todosEmpleados As New List(Of String)

    ' Flag para saber si ya estamos actualizando (evita ciclos)
    Private _actualizando As Boolean = False

    ' Campo que indica el orden del combobox, para tomar (ver si es 0 (service))
    Public orden As Integer = 0

    Public Sub New(asunto As String,
                    auth_id As String,
                    id_cliente As String)
        ' _asunto and _id_cliente are Integer but receive String arguments, so this relies on
        ' implicit conversion; a non-numeric string throws InvalidCastException here.
        Me._asunto = asunto
        Me._auth_id = auth_id
        Me._id_cliente = id_cliente
    End Sub

    Public Sub New(todosEmpleados As List(Of String))
        ' The list is kept by reference, so changes the caller makes to it later are visible
        ' through this instance.
        Me.todosEmpleados = todosEmpleados
    End Sub


    ' Función genérica que busca controles de un tipo específico dentro de cualquier contenedor
    Public Function ObtenerControles(Of T As Control)(contenedor As Control) As List(Of T)
        ' Depth-first search: each child is tested and then searched itself, so a match comes
        ' before its own descendants. The container passed in is never included. Example: a Form
        ' holding a Panel that holds a TextBox gives one TextBox for T = TextBox.
        Dim controles As New List(Of T)()

        For Each ctrl As Control In contenedor.Controls
            If TypeOf ctrl Is T Then
                controles.Add(DirectCast(ctrl, T))
            End If

            ' Buscar recursivamente en los controles hijos
            controles.AddRange(ObtenerControles(Of T)(ctrl))
        Next

        Return controles
    End Function

    Public Function Consulta_datatable(ByVal sql As String) As DataTable
        ' Default overload uses a 30-second command timeout and shows a message box if the query
        ' fails.
        Return Consulta_datatable(sql, 30)
    End Function

    Public Function Consulta_datatable(ByVal sql As String, commandTimeoutSegundos As Integer) As DataTable
        ' Shows errors to the user; Consulta_datatable_sin_aviso is the silent variant that still
        ' records telemetry.
        Return Consulta_datatable_interna(sql, commandTimeoutSegundos, True)
    End Function

    Public Function Consulta_datatable_sin_aviso(ByVal sql As String, Optional commandTimeoutSegundos As Integer = 30) As DataTable
        Return Consulta_datatable_interna(sql, commandTimeoutSegundos, False)
    End Function

    ''' <summary>
    ''' Returns Nothing on any failure and a filled table on success, so callers must check for
    ''' Nothing before reading rows. Both outcomes record nothing but telemetry for the error path.
    ''' </summary>
    Private Function Consulta_datatable_interna(ByVal sql As String, commandTimeoutSegundos As Integer, mostrarError As Boolean) As DataTable
        Dim dt As New DataTable
        Dim objConexion As New Conexion

        Try
            If Not objConexion.IsOpen Then
                objConexion.AbrirConexion(True)
            End If

            Using da As New MySqlDataAdapter(sql, objConexion.conexion)
                da.SelectCommand.CommandTimeout = commandTimeoutSegundos     ' por defecto 30 s
                da.Fill(dt)
            End Using
        Catch ex As Exception
            RegistrarErrorSql(sql, ex)
            If mostrarError Then
                MessageBox.Show("Error al consultar: " & ex.Message)
            End If
            ' The Finally block still runs after this Return, so the connection is closed on both
            ' paths.
            Return Nothing
        Finally
            objConexion.CerrarConexion()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Registra en telemetría el error de una consulta, con una firma del
    ''' operador SQL y la tabla, y el contexto del fallo.
    ''' </summary>
    Private Shared Sub RegistrarErrorSql(ByVal sql As String, ByVal ex As Exception)
        Try
            ' Telemetry failures are swallowed by the surrounding Try so logging can never replace
            ' the original query error.
            Dim firma As String = FirmaSqlError(sql)
            ' The event name groups incidents by signature, e.g. "sql.error.select.cptcn", while
            ' the free-text context carries the detail.
            TelemetriaUi.Registrar("sql.error." & firma, 0, Nothing, Nothing, Nothing, Nothing, Nothing, ContextoErrorSql(sql, ex))
        Catch
        End Try
    End Sub

    ''' <summary>Firma estable tipo "select.cptcn" o "update.visto_por_resto" para
    ''' agrupar incidentes.</summary>
    Private Shared Function FirmaSqlError(ByVal sql As String) As String
        ' Null or blank SQL gets the fixed signature "desconocido" instead of throwing.
        If String.IsNullOrWhiteSpace(sql) Then Return "desconocido"
        ' Primer token = UPDATE/SELECT/DELETE/INSERT.
        Dim tokens() As String = sql.Split(New Char() {" "c, CChar(vbTab), CChar(vbCr), CChar(vbLf), "("c, ")"c, ","c, ";"c},
                                            StringSplitOptions.RemoveEmptyEntries)
        If tokens.Length = 0 Then Return "desconocido"
        ' Splitting on spaces, tabs, line breaks, parentheses, commas and semicolons means the
        ' first token is the verb even when the SQL starts with a newline.
        Dim operador As String = tokens(0).ToLowerInvariant()
        ' Tabla tras FROM / INTO / UPDATE (case-insensitive). Sin comillas invertidas.
        Dim tabla As String = ""
        ' The loop stops one token short of the end because a keyword needs a following token to
        ' name the table. Example: "UPDATE `visto_por_resto` SET x=1" matches UPDATE at index 0,
        ' takes "visto_por_resto" and gives "update.visto_por_resto".
        For i As Integer = 0 To tokens.Length - 2
            Dim t As String = tokens(i).ToUpperInvariant()
            If t = "FROM" OrElse t = "INTO" OrElse t = "UPDATE" Then
                tabla = tokens(i + 1).Trim("`"c).ToLowerInvariant()
                Exit For
            End If
        Next
        ' When no FROM, INTO or UPDATE keyword is found, e.g. for a CALL, the signature is only
        ' the verb.
        Dim firma As String = If(tabla = "", operador, operador & "." & tabla)
        ' Sanitizar a letras, dígitos, "_" y "." y truncar a 60 chars.
        Dim sb As New Text.StringBuilder
        For Each ch As Char In firma
            If Char.IsLetterOrDigit(ch) OrElse ch = "_"c OrElse ch = "."c Then sb.Append(ch)
        Next
        ' Characters such as "=" or "@" left from unusual tokens are dropped above, and the result
        ' is capped at 60 characters.
        Return RecortarSql(sb.ToString(), 60)
    End Function

    ''' <summary>Mezcla el mensaje recortado de MySQL con un fragmento del SQL
    ''' alrededor del primer "IN ()". Si no hay IN vacío, simplemente captura el SQL truncado.</summary>
    Private Shared Function ContextoErrorSql(ByVal sql As String, ByVal ex As Exception) As String
        ' The exception message is flattened to one line and cut to 90 characters before the SQL
        ' part is appended.
        Dim msgRaw As String = RecortarSql(If(ex Is Nothing, "", ex.Message).Replace(vbCr, " ").Replace(vbLf, " "), 90)
        ' Collapsing every whitespace run to one space lets the IN pattern and the 100/150
        ' character window below work on multi-line SQL.
        Dim sqlNorm As String = System.Text.RegularExpressions.Regex.Replace(If(sql, ""), "\s+", " ").Trim()
        Dim m As Match = System.Text.RegularExpressions.Regex.Match(sqlNorm, "IN\s*\(\s*\)", RegexOptions.IgnoreCase)
        Dim sqlCtx As String
        If m.Success Then
            ' The window starts up to 100 characters before the empty "IN ()" and spans at most
            ' 150 characters. Example: a match at index 40 gives ini = 0 and the first 150
            ' characters; a match at index 300 gives characters 200 to 349.
            Dim ini As Integer = Math.Max(0, m.Index - 100)
            sqlCtx = "IN vacío » " & sqlNorm.Substring(ini, Math.Min(150, sqlNorm.Length - ini))
        Else
            sqlCtx = sqlNorm
        End If
        ' The whole context string is capped at 255 characters, so long SQL is cut from the end.
        Return RecortarSql(msgRaw & " | " & sqlCtx, 255)
    End Function

    ''' <summary>
    ''' Null becomes an empty string; otherwise the string is cut to at most maxLen characters from
    ''' the start.
    ''' </summary>
    Private Shared Function RecortarSql(ByVal v As String, ByVal maxLen As Integer) As String
        If v Is Nothing Then Return ""
        If v.Length <= maxLen Then Return v
        Return v.Substring(0, maxLen)
    End Function

    ''' <summary>
    ''' Parameterised variant. Unlike Consulta_datatable, a failure here records no telemetry and
    ''' still returns the DataTable (empty or partly filled), never Nothing.
    ''' </summary>
    Public Function Consulta_datatable_p(ByVal sql As String, parametros As List(Of MySqlParameter)) As DataTable
        Dim dt As New DataTable
        Dim objConexion As New Conexion

        Try
            If Not objConexion.IsOpen Then
                objConexion.AbrirConexion(True)
            End If


            ' Each supplied MySqlParameter is attached to this command as is; a null list runs the
            ' SQL without parameters.
            Using comando As New MySqlCommand(sql, objConexion.conexion)
                If parametros IsNot Nothing Then
                    For Each p In parametros
                        comando.Parameters.Add(p)
                    Next
                End If

                Using da As New MySqlDataAdapter(comando)
                    da.Fill(dt)
                End Using
            End Using


        Catch ex As Exception
            MessageBox.Show("Error en la consulta: " & ex.Message)
        Finally
            objConexion.CerrarConexion()
        End Try

        ' Callers can't tell an empty result from a failed query by the return value alone.
        Return dt
    End Function

    ''' <summary>
    ''' Has no Catch, so a failing query propagates to the caller after the Finally block closes the
    ''' reader and the connection.
    ''' </summary>
    Public Function Consulta_string(ByVal sql As String, ByVal campo As String) As String
        Dim resultado As String = ""
        Dim objConexion As New Conexion
        Dim data2 As MySqlDataReader = Nothing
        Dim myData As MySqlDataAdapter = Nothing
        Try
            If Not objConexion.IsOpen Then
                objConexion.AbrirConexion(True)
            End If

            myData = New MySqlDataAdapter(sql, objConexion.conexion)
            ' Rows are read through Conexion.Consulta on the connection opened above.
            data2 = objConexion.Consulta(sql)
            If Not data2.HasRows Then
                Return ""
            End If

            ' Every row is read and each non-null value overwrites the previous one, so the last
            ' non-null value of the column wins; "" comes back for no rows or all nulls.
            While data2.Read
                If Not IsDBNull(data2(campo)) Then
                    resultado = data2(campo)
                End If
            End While
        Finally
            If data2 IsNot Nothing Then data2.Close()
            If myData IsNot Nothing Then myData.Dispose()
            objConexion.CerrarConexion()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Runs a stored procedure with a fixed set of ten named parameters and returns every result
    ''' set it produces, one DataTable per result set in the DataSet.
    ''' </summary>
    Public Function Ejecutar_Cronograma(
    ByVal procedimiento As String,
    ByVal asunto As Integer,
    ByVal fechaIni As Date,
    ByVal fechaFin As Date,
    ByVal ratioSpool As Double,
    ByVal ratioSoportes As Double,
    ByVal tipoPeriodo As String,
    ByVal tipoSoporte As String,
    ByVal continuidad As String,
    ByVal soportes_tramo As String,
    ByVal zona_liberada As String
) As DataSet

        Dim ds As New DataSet()
        Dim objConexion As New Conexion()

        ' The SET SESSION commands below run on the same connection as the procedure call, which
        ' is why they take effect for it; they must stay before the call.
        Try
            If Not objConexion.IsOpen Then
                objConexion.AbrirConexion(True)
            End If

            ' Los GROUP_CONCAT del SP se truncan con el group_concat_max_len por
            ' defecto; subimos el máximo a @@max_allowed_packet para la sesión.
            Using cmdGcml As New MySqlCommand("SET SESSION group_concat_max_len = @@max_allowed_packet;", objConexion.conexion)
                cmdGcml.ExecuteNonQuery()
            End Using

            ' --- Desactivamos las notas y relajamos el strict mode en la sesión,
            ' --- para que los valores de fecha incorrectos (MySQL errno 1292)
            ' --- no interrumpan los inserts del SP.
            Using cmdNotes As New MySqlCommand("SET SESSION sql_notes = 0;", objConexion.conexion)
                cmdNotes.ExecuteNonQuery()
            End Using
            Using cmdStrict As New MySqlCommand("SET SESSION sql_mode = REPLACE(REPLACE(@@SESSION.sql_mode,'STRICT_TRANS_TABLES',''),'STRICT_ALL_TABLES','');", objConexion.conexion)
                cmdStrict.ExecuteNonQuery()
            End Using

            ' --- Ejecuta el SP con los parámetros adaptados ---
            Using comando As New MySqlCommand(procedimiento, objConexion.conexion)
                ' Large loads need more than the 30-second default used by the query helpers.
                comando.CommandTimeout = 300 ' 5 minutos (SPs pueden tardar en cargas grandes)
                comando.CommandType = CommandType.StoredProcedure

                ' --- Parámetros seguros ---
                comando.Parameters.AddWithValue("@p_asunto", asunto)
                comando.Parameters.AddWithValue("@p_fecha_inicio", fechaIni)
                comando.Parameters.AddWithValue("@p_fecha_fin", fechaFin)
                comando.Parameters.AddWithValue("@p_ratio_spool", ratioSpool)
                comando.Parameters.AddWithValue("@p_ratio_soportes", ratioSoportes)
                comando.Parameters.AddWithValue("@p_tipo_periodo", tipoPeriodo)
                comando.Parameters.AddWithValue("@p_tipo_soporte", tipoSoporte)
                comando.Parameters.AddWithValue("@p_continuidad", continuidad)
                comando.Parameters.AddWithValue("@p_soportes_en_tramo", soportes_tramo) ' usar variable adaptada
                comando.Parameters.AddWithValue("@p_zona_liberada", zona_liberada)

                ' --- Ejecuta con adaptador ---
                Using da As New MySqlDataAdapter(comando)
                    ' On failure the message box is shown and the DataSet is returned as it
                    ' stands, possibly with no tables, so callers should check Tables.Count.
                    da.Fill(ds)
                End Using
            End Using

        Catch ex As Exception
            MessageBox.Show("Error ejecutando SP cronograma: " & ex.Message)
        Finally
            objConexion.CerrarConexion()
        End Try

        Return ds
    End Function


    ''' <summary>
    ''' accion chooses the column: 1 compares against id_asunto and 2 against asunto. The value is
    ''' escaped with MySqlHelper.EscapeString and null becomes an empty string.
    ''' </summary>
    Public Function existe_asunto(ByVal accion As Integer, ByVal asunto As String) As Boolean
        Dim res As Boolean = False

        Dim condicion As String
        If accion = 1 Then
            condicion = " id_asunto = '" & MySqlHelper.EscapeString(If(asunto, "")) & "'"
        ElseIf accion = 2 Then
            condicion = " asunto = '" & MySqlHelper.EscapeString(If(asunto, "")) & "'"
        End If

        Dim objConexion As New Conexion
        Dim data2 As MySqlDataReader = Nothing
        Dim myData As MySqlDataAdapter = Nothing
        Try
            If Not objConexion.IsOpen Then
                objConexion.AbrirConexion(True)
            End If

            Dim sql As String = "SELECT id_asunto FROM asuntos WHERE " & condicion
            myData = New MySqlDataAdapter(sql, objConexion.conexion)
            ' Only the presence of at least one row matters; no values are read.
            data2 = objConexion.Consulta(sql)
            If data2.HasRows Then
                res = True
            End If
        Finally
            If data2 IsNot Nothing Then data2.Close()
            If myData IsNot Nothing Then myData.Dispose()
            objConexion.CerrarConexion()
        End Try

        Return res
    End Function


    ''' <summary>
    ''' Runs an INSERT and returns the generated id by sending SELECT LAST_INSERT_ID() in the same
    ''' batch on the same connection. It returns -1 when no row comes back, and exceptions
    ''' propagate. sql must be non-empty because its last character is read.
    ''' </summary>
    Public Function ejecutar_insert(ByVal sql As String) As Integer
        Dim res As Integer = -1

        Dim objConexion As New Conexion
        Dim data2 As MySqlDataReader = Nothing
        Dim myData As MySqlDataAdapter = Nothing
        Try
            If Not objConexion.IsOpen Then
                objConexion.AbrirConexion(True)
            End If

            ' Example: "INSERT INTO t (a) VALUES (1)" becomes "INSERT INTO t (a) VALUES (1);
            ' SELECT LAST_INSERT_ID()", and a statement already ending in ";" only gets " SELECT
            ' LAST_INSERT_ID()".
            If sql.Substring(sql.Length - 1, 1) = ";" Then
                sql &= " SELECT LAST_INSERT_ID()"
            Else
                sql &= "; SELECT LAST_INSERT_ID()"
            End If

            myData = New MySqlDataAdapter(sql, objConexion.conexion)
            data2 = objConexion.Consulta(sql)
            ' The reader is read to the end and the last non-null LAST_INSERT_ID() value is kept.
            If Not data2.HasRows Then
                res = -1
            Else
                While data2.Read
                    If Not IsDBNull(data2("LAST_INSERT_ID()")) Then
                        res = data2("LAST_INSERT_ID()")
                    End If
                End While
            End If
        Finally
            If data2 IsNot Nothing Then data2.Close()
            If myData IsNot Nothing Then myData.Dispose()
            objConexion.CerrarConexion()
        End Try
        Return res
    End Function

    Public Function ejecutar_insert_para_multiples(ByVal sql As String) As Integer
        ' Trailing blanks and semicolons are dropped, so ejecutar_insert appends
        ' "; SELECT LAST_INSERT_ID()" to the bare statement.
        Return ejecutar_insert(sql.TrimEnd().TrimEnd(";"c))
    End Function

    ''' <summary>
    ''' Returns whatever Conexion.ManipuladorDatos reports for the statement.
    ''' </summary>
    Public Function ejecutar_update(ByVal sql As String) As Integer
        Dim filas As Integer = 0

        Dim objConexion As New Conexion
        Try
            If Not objConexion.IsOpen Then
                objConexion.AbrirConexion(True)
            End If

            filas = objConexion.ManipuladorDatos(sql)

        Catch ex As Exception
            ' The error is rethrown unchanged; the Try exists so the Finally block always closes
            ' the connection.
            Throw
        Finally
            objConexion.CerrarConexion()
        End Try
        Return filas
    End Function

    ''' <summary>
    ''' Builds an INSERT from the entries produced by valores_after in "insert" mode, with an empty
    ''' before-table. Each entry is a Hashtable with keys "campo", "new" and "cambio". It returns
    ''' the new id, or -1 if no id row came back; it returns 0 when nothing changed, and also 0 if
    ''' the insert threw.
    ''' </summary>
    Public Function insert_tabla(ByVal dt As DataTable, ByVal tabla As String) As Integer
        Dim data_type_schema As New Hashtable
        Dim valores_before As New Hashtable
        Dim valores_news As New Hashtable
        Dim lista_valores_after As New List(Of Hashtable)

        'Obtenemos los data_type_schema de la tabla
        data_type_schema = Me.data_type_schema(tabla)

        'Obtenemos los valores new
        valores_news = Me.valores_news(dt)

        'Obtenemos los valores after
        lista_valores_after = Me.valores_after(data_type_schema, valores_before, valores_news, "insert")

        'Instrucciones insert y campos y valores para el insert
        Dim instruccion_insert As String = Nothing
        Dim campos_insert As String = Nothing
        Dim valores_insert As String = Nothing
        Dim hay_cambios_insert As Boolean = False


        ' The insert happens only if at least one entry has "cambio" equal to "True".
        For i As Integer = 0 To lista_valores_after.Count - 1
            Dim dt_temporal As New Hashtable
            dt_temporal = lista_valores_after(i)
            For Each de As DictionaryEntry In dt_temporal
                ' Hashtable values are Object, so these comparisons use late-bound string
                ' comparison.
                If de.Key = "cambio" Then
                    If de.Value = "True" Then
                        hay_cambios_insert = True
                    End If
                End If
            Next
        Next

        If hay_cambios_insert Then
            Dim campo_new As String = Nothing
            Dim valor_new As String = Nothing

            'Construimos los campos y los valores para el insert
            For i As Integer = 0 To lista_valores_after.Count - 1
                ' Every entry goes into the statement, changed or not, and its "new" value is
                ' concatenated as is, so valores_after must already supply SQL-ready literals.
                Dim dt_temporal As New Hashtable
                dt_temporal = lista_valores_after(i)

                campo_new = Nothing
                valor_new = Nothing

                For Each de As DictionaryEntry In dt_temporal
                    If de.Key = "campo" Then
                        campo_new = de.Value
                    ElseIf de.Key = "new" Then
                        valor_new = de.Value
                    End If
                Next

                ' Prepending keeps field names and values in the same, reversed order. Example:
                ' entries a=1 then b='x' give "b, a, " and "'x', 1, ", trimmed below to "b, a" and
                ' "'x', 1".
                campos_insert = campo_new & ", " & campos_insert
                valores_insert = valor_new & ", " & valores_insert
            Next
            ' Removes the trailing ", " left by the last prepend.
            campos_insert = campos_insert.Substring(0, campos_insert.Length - 2)
            valores_insert = valores_insert.Substring(0, valores_insert.Length - 2)

            'Ejecutamos el insert
            Dim id As Integer

            Try
                instruccion_insert = "INSERT INTO " & tabla & " (" & campos_insert & ")" & " VALUES (" & valores_insert & ")"
                id = Me.ejecutar_insert(instruccion_insert)
            Catch ex As Exception
                ' The failed statement and message are logged to cptcn_log with single quotes
                ' turned into double quotes and then escaped, and _auth_id is used as e_crear.
                MsgBox("Excepcion: " & ex.Message)
                'INSERTAMOS EN EL LOG, para ello escapamos por si hubiera comillas en el sql del error
                Me.ejecutar_insert("INSERT INTO cptcn_log (descripcion, ex, e_crear, f_crear) VALUES ('" & MySqlHelper.EscapeString(If(instruccion_insert, "").Replace("'", Chr(34))) & "', '" & MySqlHelper.EscapeString(ex.Message.Replace("'", Chr(34))) & "', " & Me._auth_id & ", Now())")

            End Try

            ' If the insert threw, id still holds its default 0.
            Return id

        End If
        ' Nothing converts to 0 for an Integer result.
        Return Nothing
    End Function


    ''' <summary>
    ''' Same pipeline as insert_tabla, but the before-values are read from the current row
    ''' identified by campo_id = id. It returns id after a successful UPDATE, or 0 when nothing
    ''' changed or the update failed.
    ''' </summary>
    Public Function update_tabla(ByVal dt As DataTable, ByVal tabla As String, ByVal campo_id As String, ByVal id As Integer) As Integer
        Dim data_type_schema As New Hashtable
        Dim valores_before_update As New Hashtable
        Dim valores_news As New Hashtable
        Dim lista_valores_after As New List(Of Hashtable)

        'Obtenemos los data_type_schema de la tabla
        data_type_schema = Me.data_type_schema(tabla)

        'Obtenemos los valores before del visto PARA UPDAtES, para saber los valores actuales, para registrar en el log
        valores_before_update = Me.valores_before_update(tabla, campo_id, id)

        'Obtenemos los valores new
        valores_news = Me.valores_news(dt)

        'Obtenemos los valores after
        lista_valores_after = Me.valores_after(data_type_schema, valores_before_update, valores_news, "update")

        'Instrucciones update y campos y valores nuevos para el update
        Dim instruccion_update As String = Nothing
        Dim campos_update As String = Nothing
        Dim valores_update As String = Nothing
        Dim hay_cambios As Boolean = False

        'Detectamos si hay al menos un cambio
        For i As Integer = 0 To lista_valores_after.Count - 1
            Dim dt_temporal As New Hashtable
            dt_temporal = lista_valores_after(i)
            For Each de As DictionaryEntry In dt_temporal
                If de.Key = "cambio" Then
                    If de.Value = "True" Then
                        hay_cambios = True
                    End If
                End If
            Next
        Next

        ' Once any field is flagged as changed, the SET list includes every entry, not only the
        ' changed ones.
        If hay_cambios = True Then
            Dim campo_new As String = Nothing
            Dim valor_new As String = Nothing

            'Construimos los campos y los valores para el update
            For i As Integer = 0 To lista_valores_after.Count - 1
                Dim dt_temporal As New Hashtable
                dt_temporal = lista_valores_after(i)

                campo_new = Nothing
                valor_new = Nothing

                For Each de As DictionaryEntry In dt_temporal
                    If de.Key = "campo" Then
                        campo_new = de.Value
                    ElseIf de.Key = "new" Then
                        valor_new = de.Value
                    End If
                Next

                ' Example: entries a=1 and b='x' give "a = 1, b = 'x', ", and the last ", " is
                ' removed below.
                campos_update = campo_new & " = " & valor_new & ", "
                valores_update = valores_update & campos_update
            Next
            valores_update = valores_update.Substring(0, valores_update.Length - 2)

            'Ejecutamos el update
            Try
                ' id is numeric and concatenated unquoted, so campo_id must be a numeric key
                ' column.
                instruccion_update = "UPDATE " & tabla & " SET " & valores_update & " WHERE " & campo_id & " = " & id
                Me.ejecutar_update(instruccion_update)
                Return id
            Catch ex As Exception

                ' Logged to cptcn_log the same way as insert_tabla, then execution falls through
                ' to Return 0.
                MsgBox("Excepcion: " & ex.Message)
                'INSERTAMOS EN EL LOG, para ello escapamos por si hubiera comillas en el sql del error
                Me.ejecutar_insert("INSERT INTO cptcn_log (descripcion, ex, e_crear, f_crear) VALUES ('" & MySqlHelper.EscapeString(If(instruccion_update, "").Replace("'", Chr(34))) & "', '" & MySqlHelper.EscapeString(ex.Message.Replace("'", Chr(34))) & "', " & Me._auth_id & ", Now())")


            End Try

        End If
        ' 0 means either no change or a failed update, so the two cases can't be told apart from
        ' the result.
        Return 0
    End Function

    ''' <summary>
    ''' Keeps the old row's values by copying the row with INSERT ... SELECT before updating it. The
    ''' copy gets a new id and is stamped with f_eliminar and e_eliminar, and the row with the
    ''' original id receives the new values and keeps its id.
    ''' </summary>
    Public Function update_insert_select_tabla(ByVal dt As DataTable, ByVal tabla As String, ByVal campo_id As String, ByVal id As Integer) As Integer
        Dim data_type_schema As New Hashtable
        Dim valores_before_update As New Hashtable
        Dim valores_news As New Hashtable
        Dim lista_valores_after As New List(Of Hashtable)

        'Obtenemos los data_type_schema de la tabla
        data_type_schema = Me.data_type_schema(tabla)

        'Obtenemos los valores before del visto PARA UPDAtES, para saber los valores actuales, para registrar en el log
        valores_before_update = Me.valores_before_update(tabla, campo_id, id)

        'Obtenemos los valores new
        valores_news = Me.valores_news(dt)

        'Obtenemos los valores after
        lista_valores_after = Me.valores_after(data_type_schema, valores_before_update, valores_news, "update")

        'Instrucciones update y campos y valores nuevos para el update
        Dim instruccion_update As String = Nothing
        Dim campos_update As String = Nothing
        Dim valores_update As String = Nothing
        Dim hay_cambios As Boolean = False

        'Detectamos si hay al menos un cambio
        For i As Integer = 0 To lista_valores_after.Count - 1
            Dim dt_temporal As New Hashtable
            dt_temporal = lista_valores_after(i)
            For Each de As DictionaryEntry In dt_temporal
                If de.Key = "cambio" Then
                    If de.Value = "True" Then
                        hay_cambios = True
                        ' Exit For leaves only the inner loop over the entry's keys; the outer
                        ' loop keeps scanning, which doesn't change the result once hay_cambios is
                        ' True.
                        Exit For
                    End If
                End If
            Next
        Next

        If hay_cambios = True Then
            Dim campo_new As String = Nothing
            Dim valor_new As String = Nothing

            'Construimos los campos y los valores para el update
            For i As Integer = 0 To lista_valores_after.Count - 1
                Dim dt_temporal As New Hashtable
                dt_temporal = lista_valores_after(i)

                campo_new = Nothing
                valor_new = Nothing

                For Each de As DictionaryEntry In dt_temporal
                    If de.Key = "campo" Then
                        campo_new = de.Value
                    ElseIf de.Key = "new" Then
                        valor_new = de.Value
                    End If
                Next

                campos_update = campo_new & " = " & valor_new & ", "
                valores_update = valores_update & campos_update
            Next
            ' Same comma-separated SET list as update_tabla, with the trailing ", " removed.
            valores_update = valores_update.Substring(0, valores_update.Length - 2)

            'Ejecutamos el update
            Try
                'insertamos
                Dim string_campos As String = string_campos_schema(tabla, campo_id)
                ' The column list comes from string_campos_schema and is used on both sides, so
                ' the copy takes exactly those columns from the current row.
                instruccion_update = "INSERT INTO " & tabla & " (" & string_campos & ") SELECT " & string_campos & " FROM " & tabla & " WHERE " & campo_id & " = " & id
                Dim id2 As Integer
                ' id2 is the id of the copied row, read through LAST_INSERT_ID().
                id2 = Me.ejecutar_insert(instruccion_update)

                'eliminamos el id anterior del TRAFICO INICIAL
                instruccion_update = "UPDATE " & tabla & " SET f_eliminar = Now(), e_eliminar = " & Me._auth_id & " WHERE " & campo_id & " = " & id2
                ' The deletion stamp goes on the copy (id2), not on the row being edited.
                Me.ejecutar_update(instruccion_update)

                'Actualizamos el nuevo
                instruccion_update = "UPDATE " & tabla & " SET " & valores_update & " WHERE " & campo_id & " = " & id
                ' The new values are applied to the original id only after the copy exists, so the
                ' previous values survive in the stamped copy.
                Me.ejecutar_update(instruccion_update)
                Return id
            Catch ex As Exception

                MsgBox("Excepcion: " & ex.Message)
                'INSERTAMOS EN EL LOG, para ello escapamos por si hubiera comillas en el sql del error
                Me.ejecutar_insert("INSERT INTO cptcn_log (descripcion, ex, e_crear, f_crear) VALUES ('" & MySqlHelper.EscapeString(If(instruccion_update, "").Replace("'", Chr(34))) & "', '" & MySqlHelper.EscapeString(ex.Message.Replace("'", Chr(34))) & "', " & Me._auth_id & ", Now())")
                ' Any failure in the three steps returns 0, and steps that already ran are not
                ' undone.
                Return 0
            End Try

        End If
        Return 0
    End Function

    ''' <summary>
    ''' Column-name to DATA_TYPE maps for each table, shared by all instances and matched
    ''' case-insensitively by table name.
    ''' </summary>
    Private Shared ReadOnly _cacheDataTypeSchema As New Dictionary(Of String, Hashtable)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' String cache keyed case-insensitively by table name, guarded by the same lock as the type
    ''' cache.
    ''' </summary>
    Private Shared ReadOnly _cacheStringCamposSchema As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' One lock object guards both caches.
    ''' </summary>
    Private Shared ReadOnly _schemaCacheLock As New Object()

    ''' <summary>
    ''' Returns column name to MySQL DATA_TYPE for a table in the intranet schema, from the cache
    ''' when present.
    ''' </summary>
    Public Function data_type_schema(ByVal tabla As String) As Hashtable
        SyncLock _schemaCacheLock
            Dim cacheado As Hashtable = Nothing
            ' The lock is held only for the lookup, so two callers missing at once may both query,
            ' and the last one to store wins with an equivalent map.
            If _cacheDataTypeSchema.TryGetValue(tabla, cacheado) Then
                Return cacheado
            End If
        End SyncLock

        Dim dt As New DataTable
        ' The table name is escaped and put inside a string literal; an unknown table gives zero
        ' rows.
        dt = Me.Consulta_datatable("SELECT COLUMN_NAME, DATA_TYPE FROM information_schema.COLUMNS WHERE TABLE_SCHEMA='intranet' and TABLE_NAME = '" & MySqlHelper.EscapeString(If(tabla, "")) & "'")
        ' A failed query returns an empty map that is not cached, so the next call tries again. An
        ' unknown table, by contrast, caches an empty map.
        If dt Is Nothing Then
            Return New Hashtable
        End If

        Dim ht As New Hashtable
        For Each dr As DataRow In dt.Rows
            ' Column names are unique within one table of one schema, so Add does not meet
            ' duplicate keys here.
            ht.Add(dr("COLUMN_NAME"), dr("DATA_TYPE"))
        Next

        ' Later callers get this same Hashtable instance, so a caller that modifies the result
        ' changes the cached copy.
        SyncLock _schemaCacheLock
            _cacheDataTypeSchema(tabla) = ht
        End SyncLock

        Return ht

    End Function

    ' Evento personalizado
    Public Event TotalesActualizados As TotalesActualizadosEventHandler

    ' Constantes de color para indicar la lupa activa en la cabecera de columna
    Private Shared ReadOnly ColorCabeceraAutoFilterActiva As Color = Color.FromArgb(255, 228, 155)
    ''' <summary>
    ''' Normal header colour that the highlight colour above is paired with.
    ''' </summary>
    Private Shared ReadOnly ColorCabeceraAutoFilterNormal As Color = SystemColors.Control

    ''' <summary>
    ''' Set of DataGridView instances kept by this class, shared by all instances.
    ''' </summary>
    Private Shared ReadOnly GridsResaltadoCabecerasAutoFilter As New HashSet(Of DataGridView)

End Class
