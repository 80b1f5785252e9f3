' Reads and writes the three chat tables for one employee inside one asunto, with every method
' Shared and every call opening and closing its own database connection. The participant row links
' the pieces: conversation lists, message loads, sending and marking read all join on it with
' f_abandonar IS NULL, so a participant who has left drops out of every query at once.
' CargarConversaciones counts unread messages against id_ultimo_leido, which MarcarLeida moves
' forward, and CrearConversacionAsync writes that mark as 0 for each new participant. The read
' methods let database errors escape to the caller, while the write methods catch them and return
' the message text, with an empty string meaning success.
Imports MySqlConnector

''' <summary>
''' Comunicaciones internas de «Mi actividad»: conversaciones (1-1 o de grupo) entre empleados
''' con acceso a JalnoVio, por asunto, y sus mensajes.
'''
''' Tablas propias: DodoM_chat_conversacion, DodoM_chat_participante y DodoM_chat_mensaje.
''' Cada participante guarda el último mensaje que ha leído (id_ultimo_leido) y, si sale del
''' hilo, la fecha en que lo dejó (f_abandonar): desde entonces ya no lo ve ni recibe nada.
''' </summary>
Public NotInheritable Class MiActividadChatConsultas

    ''' <summary>
    ''' The SQL in the methods below spells these table names out literally, so these constants are
    ''' only passed as parameters to the availability check in TablasChatDisponibles.
    ''' </summary>
    Public Const TablaConversacion As String = "DodoM_chat_conversacion"
    Public Const TablaParticipante As String = "DodoM_chat_participante"
    Public Const TablaMensaje As String = "DodoM_chat_mensaje"
    ''' <summary>
    ''' ValidarMensaje measures this limit on the trimmed text, and longer messages are rejected
    ''' rather than cut.
    ''' </summary>
    Public Const MaxTextoMensaje As Integer = 4000
    ''' <summary>
    ''' A longer group title is cut to this length in CrearConversacionAsync rather than rejected.
    ''' </summary>
    Public Const MaxTitulo As Integer = 120

    ''' <summary>
    ''' Every member is Shared, so the private constructor keeps the class from being instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Una conversación de la lista, vista por el empleado que la consulta.</summary>
    Public NotInheritable Class ConversacionItem
        Public Property Id As Integer
        ''' <summary>
        ''' CargarConversaciones fills this from the title, the other participants or a fixed
        ''' notice, in that order.
        ''' </summary>
        Public Property Nombre As String = ""
        Public Property EsGrupo As Boolean
        ''' <summary>Nombres de los demás participantes activos, separados por comas.</summary>
        Public Property Otros As String = ""
        Public Property UltimoTexto As String = ""
        ''' <summary>
        ''' Stays Nothing when the conversation has no messages yet.
        ''' </summary>
        Public Property FUltimoMensaje As Date?
        ''' <summary>
        ''' Counts messages from other senders whose id is above the employee's id_ultimo_leido; the
        ''' employee's own messages never count.
        ''' </summary>
        Public Property NoLeidos As Integer

        ''' <summary>
        ''' List controls display items through ToString, so a bound list shows the conversation
        ''' name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Nombre
        End Function
    End Class

    ''' <summary>Un mensaje de una conversación.</summary>
    Public NotInheritable Class MensajeItem
        Public Property Id As Integer
        ''' <summary>
        ''' The sender's employee code exactly as stored in e_crear.
        ''' </summary>
        Public Property ECrear As String = ""
        Public Property NombreEmisor As String = ""
        ''' <summary>
        ''' True when the sender code equals the requesting employee's code, compared without regard
        ''' to case.
        ''' </summary>
        Public Property Propio As Boolean
        Public Property Texto As String = ""
        Public Property Referencia As String = ""
        Public Property FCrear As Date?
    End Class

    ' Nombre «apellidos, nombre» del empleado (o vacío si no existe).
    Private Shared Function SqlNombreEmpleado(ByVal aliasEmp As String) As String
        ' The alias is pasted into the SQL text, so pass only a fixed table alias. With apellidos
        ' 'Ruiz' and nombre 'Ana' the expression yields 'Ruiz, Ana'; an empty nombre yields
        ' 'Ruiz', and a missing employee row through a LEFT JOIN yields ''.
        Return "TRIM(CONCAT(IFNULL(" & aliasEmp & ".apellidos, ''), " &
            "CASE WHEN IFNULL(" & aliasEmp & ".nombre, '') <> '' THEN CONCAT(', ', " & aliasEmp & ".nombre) ELSE '' END))"
    End Function

    ''' <summary>True si las tres tablas del chat existen en la base de datos.</summary>
    Public Shared Function TablasChatDisponibles(ByVal funciones As Funciones) As Boolean
        ' The funciones argument is only tested for Nothing here; the query itself runs through
        ' Ejecutar's own connection.
        If funciones Is Nothing Then Return False
        Try
            Dim dt As DataTable = Ejecutar(
                "SELECT COUNT(*) AS n FROM information_schema.TABLES " &
                "WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME IN (@t1, @t2, @t3)",
                Sub(cmd)
                    cmd.Parameters.AddWithValue("@t1", TablaConversacion)
                    cmd.Parameters.AddWithValue("@t2", TablaParticipante)
                    cmd.Parameters.AddWithValue("@t3", TablaMensaje)
                End Sub)
            ' The count reaches 3 only when all three tables exist in the current schema, and any
            ' exception, including a failed connection, is reported as False.
            Return dt.Rows.Count > 0 AndAlso Convert.ToInt32(dt.Rows(0)("n"), Globalization.CultureInfo.InvariantCulture) = 3
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Conversaciones del asunto en las que el empleado sigue participando, la de actividad más
    ''' reciente primero. Los errores de la consulta llegan al llamador.
    ''' </summary>
    Public Shared Function CargarConversaciones(ByVal funciones As Funciones, ByVal idAsunto As Integer,
            ByVal codEmpleado As String) As List(Of ConversacionItem)
        Dim lista As New List(Of ConversacionItem)
        Dim cod As String = If(codEmpleado, "").Trim()
        ' Invalid input returns an empty list without touching the database.
        If funciones Is Nothing OrElse idAsunto <= 0 OrElse cod = "" Then Return lista

        ' The INNER JOIN on p limits rows to conversations where the employee is still active. The
        ' otros subquery names the other active participants, falling back to their code when no
        ' employee row matches. um is the message with the highest id, and sorting uses its date
        ' or, with no messages, the conversation's creation date. Example: with id_ultimo_leido
        ' 10, messages 11 and 12 from others and 13 from the employee give no_leidos 2.
        Dim sql As String =
            "SELECT c.id_conversacion, IFNULL(c.titulo, '') AS titulo, IFNULL(c.es_grupo, 0) AS es_grupo, c.f_crear," & vbCrLf &
            "       (SELECT GROUP_CONCAT(CASE WHEN " & SqlNombreEmpleado("e") & " <> '' THEN " & SqlNombreEmpleado("e") & " ELSE o.cod_empleado END" & vbCrLf &
            "                            ORDER BY e.apellidos, e.nombre SEPARATOR ', ')" & vbCrLf &
            "          FROM DodoM_chat_participante o" & vbCrLf &
            "          LEFT JOIN empleados e ON e.cod_empleado = o.cod_empleado" & vbCrLf &
            "         WHERE o.id_conversacion = c.id_conversacion AND o.f_abandonar IS NULL AND o.cod_empleado <> @cod) AS otros," & vbCrLf &
            "       um.texto AS ultimo_texto, um.f_crear AS f_ultimo," & vbCrLf &
            "       (SELECT COUNT(*) FROM DodoM_chat_mensaje m" & vbCrLf &
            "         WHERE m.id_conversacion = c.id_conversacion AND m.id_mensaje > p.id_ultimo_leido" & vbCrLf &
            "           AND m.e_crear <> @cod) AS no_leidos" & vbCrLf &
            "FROM DodoM_chat_conversacion c" & vbCrLf &
            "INNER JOIN DodoM_chat_participante p" & vbCrLf &
            "        ON p.id_conversacion = c.id_conversacion AND p.cod_empleado = @cod AND p.f_abandonar IS NULL" & vbCrLf &
            "LEFT JOIN DodoM_chat_mensaje um ON um.id_mensaje = (" & vbCrLf &
            "        SELECT MAX(m2.id_mensaje) FROM DodoM_chat_mensaje m2 WHERE m2.id_conversacion = c.id_conversacion)" & vbCrLf &
            "WHERE c.id_asunto = @a" & vbCrLf &
            "ORDER BY COALESCE(um.f_crear, c.f_crear) DESC, c.id_conversacion DESC"

        Dim dt As DataTable = Ejecutar(sql,
            Sub(cmd)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                cmd.Parameters.AddWithValue("@cod", cod)
            End Sub)

        For Each row As DataRow In dt.Rows
            Dim item As New ConversacionItem With {
                .Id = Convert.ToInt32(row("id_conversacion"), Globalization.CultureInfo.InvariantCulture),
                .EsGrupo = Convert.ToInt32(row("es_grupo"), Globalization.CultureInfo.InvariantCulture) <> 0,
                .Otros = Texto(row("otros")),
                .UltimoTexto = Texto(row("ultimo_texto")).Replace(vbCr, " ").Replace(vbLf, " "),
                .FUltimoMensaje = Fecha(row("f_ultimo")),
                .NoLeidos = Convert.ToInt32(row("no_leidos"), Globalization.CultureInfo.InvariantCulture)
            }
            ' El título manda; sin él, los demás participantes, y si ya no queda nadie, el aviso.
            Dim titulo As String = Texto(row("titulo"))
            item.Nombre = If(titulo <> "", titulo, If(item.Otros <> "", item.Otros, "(sin más participantes)"))
            lista.Add(item)
        Next
        Return lista
    End Function

    ''' <summary>
    ''' Los últimos <paramref name="maximo"/> mensajes de la conversación, del más antiguo al más
    ''' reciente. Vacía si el empleado no participa (o ya salió) de ella.
    ''' </summary>
    Public Shared Function CargarMensajes(ByVal funciones As Funciones, ByVal idConversacion As Integer,
            ByVal codEmpleado As String, ByVal maximo As Integer) As List(Of MensajeItem)
        Dim lista As New List(Of MensajeItem)
        Dim cod As String = If(codEmpleado, "").Trim()
        If funciones Is Nothing OrElse idConversacion <= 0 OrElse cod = "" Then Return lista
        ' A zero or negative limit falls back to 300 messages.
        If maximo <= 0 Then maximo = 300

        ' The inner query keeps the newest rows by descending id and the outer query turns them
        ' back to ascending order; the participant join returns no rows when the employee is not
        ' an active member.
        Dim sql As String =
            "SELECT x.* FROM (" & vbCrLf &
            "  SELECT m.id_mensaje, m.e_crear, m.texto, IFNULL(m.referencia, '') AS referencia, m.f_crear," & vbCrLf &
            "         " & SqlNombreEmpleado("e") & " AS nombre_emisor" & vbCrLf &
            "  FROM DodoM_chat_mensaje m" & vbCrLf &
            "  INNER JOIN DodoM_chat_participante p" & vbCrLf &
            "          ON p.id_conversacion = m.id_conversacion AND p.cod_empleado = @cod AND p.f_abandonar IS NULL" & vbCrLf &
            "  LEFT JOIN empleados e ON e.cod_empleado = m.e_crear" & vbCrLf &
            "  WHERE m.id_conversacion = @c" & vbCrLf &
            "  ORDER BY m.id_mensaje DESC LIMIT @max) x" & vbCrLf &
            "ORDER BY x.id_mensaje ASC"

        Dim dt As DataTable = Ejecutar(sql,
            Sub(cmd)
                cmd.Parameters.AddWithValue("@c", idConversacion)
                cmd.Parameters.AddWithValue("@cod", cod)
                cmd.Parameters.AddWithValue("@max", maximo)
            End Sub)

        For Each row As DataRow In dt.Rows
            Dim emisor As String = Texto(row("e_crear"))
            Dim nombre As String = Texto(row("nombre_emisor"))
            lista.Add(New MensajeItem With {
                .Id = Convert.ToInt32(row("id_mensaje"), Globalization.CultureInfo.InvariantCulture),
                .ECrear = emisor,
                .NombreEmisor = If(nombre = "", emisor, nombre),
                .Propio = String.Equals(emisor, cod, StringComparison.OrdinalIgnoreCase),
                .Texto = Texto(row("texto")),
                .Referencia = Texto(row("referencia")),
                .FCrear = Fecha(row("f_crear"))
            })
        Next
        Return lista
    End Function

    ''' <summary>Deja leída la conversación hasta su último mensaje. Vacío si fue bien; si no, el error.</summary>
    Public Shared Function MarcarLeida(ByVal funciones As Funciones, ByVal idConversacion As Integer,
            ByVal codEmpleado As String) As String
        Dim cod As String = If(codEmpleado, "").Trim()
        ' Validation failures are returned as text, matching the error contract, instead of being
        ' thrown.
        If funciones Is Nothing OrElse idConversacion <= 0 OrElse cod = "" Then Return "Conversación no válida."
        Try
            ' GREATEST keeps the mark from going back if an older load arrives late.
            EjecutarNoConsulta(
                "UPDATE DodoM_chat_participante p SET p.id_ultimo_leido = GREATEST(p.id_ultimo_leido, " &
                "IFNULL((SELECT MAX(m.id_mensaje) FROM DodoM_chat_mensaje m WHERE m.id_conversacion = @c), 0)) " &
                "WHERE p.id_conversacion = @c AND p.cod_empleado = @cod AND p.f_abandonar IS NULL",
                Sub(cmd)
                    cmd.Parameters.AddWithValue("@c", idConversacion)
                    cmd.Parameters.AddWithValue("@cod", cod)
                End Sub)
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>Sale del hilo: deja de verlo y de recibir sus mensajes. Vacío si fue bien; si no, el error.</summary>
    Public Shared Function AbandonarConversacion(ByVal funciones As Funciones, ByVal idConversacion As Integer,
            ByVal codEmpleado As String) As String
        Dim cod As String = If(codEmpleado, "").Trim()
        If funciones Is Nothing OrElse idConversacion <= 0 OrElse cod = "" Then Return "Conversación no válida."
        Try
            ' The affected-row count tells an actual exit apart from a call for someone who had
            ' already left or never joined.
            Dim n As Integer = EjecutarNoConsulta(
                "UPDATE DodoM_chat_participante SET f_abandonar = NOW() " &
                "WHERE id_conversacion = @c AND cod_empleado = @cod AND f_abandonar IS NULL",
                Sub(cmd)
                    cmd.Parameters.AddWithValue("@c", idConversacion)
                    cmd.Parameters.AddWithValue("@cod", cod)
                End Sub)
            If n = 0 Then Return "Ya no participa en esta conversación."
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>Vacío si el texto se puede enviar; si no, el motivo.</summary>
    Public Shared Function ValidarMensaje(ByVal texto As String) As String
        ' Leading and trailing spaces are ignored, so whitespace-only text counts as empty and the
        ' length check applies to the trimmed text.
        Dim txt As String = If(texto, "").Trim()
        If txt = "" Then Return "Escriba un mensaje."
        If txt.Length > MaxTextoMensaje Then
            Return "El mensaje no puede superar " & MaxTextoMensaje.ToString(Globalization.CultureInfo.InvariantCulture) & " caracteres."
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Guarda un mensaje del empleado en la conversación. Vacío si fue bien; si no, el error.
    ''' Solo puede escribir quien sigue participando en ella.
    ''' </summary>
    Public Shared Async Function EnviarAsync(ByVal funciones As Funciones, ByVal idConversacion As Integer,
            ByVal codEmpleado As String, ByVal texto As String, ByVal referencia As String) As Task(Of String)
        ' Validation runs first, so an invalid text is reported even when the conversation
        ' arguments are also invalid.
        Dim msg As String = ValidarMensaje(texto)
        If msg <> "" Then Return msg
        Dim cod As String = If(codEmpleado, "").Trim()
        If funciones Is Nothing OrElse idConversacion <= 0 OrElse cod = "" Then Return "Conversación no válida."
        Dim ref As String = MiActividadTareasConsultas.AjustarReferencia(referencia)

        ' Uses its own connection rather than EjecutarNoConsulta so the insert can be awaited
        ' asynchronously.
        Dim c As New Conexion(Nothing)
        Try
            c.AbrirConexion(False)
            If Not c.IsOpen() Then Return "No se pudo abrir la base de datos. " & c.UltimoFalloAbrirConexion
            ' INSERT … SELECT writes nothing when the sender is no longer an active participant.
            Using cmd As New MySqlCommand(
                "INSERT INTO DodoM_chat_mensaje (id_conversacion, e_crear, f_crear, texto, referencia) " &
                "SELECT p.id_conversacion, p.cod_empleado, NOW(), @t, @r FROM DodoM_chat_participante p " &
                "WHERE p.id_conversacion = @c AND p.cod_empleado = @cod AND p.f_abandonar IS NULL", c.conexion)
                cmd.Parameters.AddWithValue("@t", texto.Trim())
                ' An empty reference is stored as NULL, which CargarMensajes reads back as an
                ' empty string.
                cmd.Parameters.AddWithValue("@r", If(ref = "", CObj(DBNull.Value), ref))
                cmd.Parameters.AddWithValue("@c", idConversacion)
                cmd.Parameters.AddWithValue("@cod", cod)
                Dim n As Integer = Await cmd.ExecuteNonQueryAsync()
                ' Zero rows inserted means the WHERE matched no active participant row.
                If n = 0 Then Return "Ya no participa en esta conversación."
            End Using
            Return ""
        Catch ex As Exception
            Return ex.Message
        Finally
            ' Runs on every path, including the early returns inside the Try block, so the
            ' connection is always closed.
            c.CerrarConexion()
        End Try
    End Function

    ''' <summary>
    ''' Abre una conversación del asunto entre el empleado y los participantes elegidos (códigos
    ''' de empleado). Con una sola persona es 1-1 y, si ya hay una abierta entre los dos, se
    ''' reutiliza. Devuelve (id, "") o (0, error).
    ''' </summary>
    Public Shared Async Function CrearConversacionAsync(ByVal funciones As Funciones, ByVal idAsunto As Integer,
            ByVal codEmpleado As String, ByVal participantes As List(Of String), ByVal titulo As String) As Task(Of (Integer, String))
        Dim cod As String = If(codEmpleado, "").Trim()
        If funciones Is Nothing OrElse idAsunto <= 0 Then Return (0, "Asunto no válido.")
        If cod = "" Then Return (0, "Usuario no identificado.")
        ' Trims codes, drops blanks and the creator's own code, and removes duplicates without
        ' regard to case. Example: with cod "me", the list {" b ", "B", "me", ""} becomes {"b"},
        ' which makes a 1-1 conversation.
        Dim otros As List(Of String) = If(participantes, New List(Of String)()) _
            .Select(Function(p) If(p, "").Trim()) _
            .Where(Function(p) p <> "" AndAlso Not String.Equals(p, cod, StringComparison.OrdinalIgnoreCase)) _
            .Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        If otros.Count = 0 Then Return (0, "Elija al menos a una persona.")
        Dim esGrupo As Boolean = otros.Count > 1
        ' A title is kept only for groups; one passed for a 1-1 conversation is ignored.
        Dim tit As String = If(esGrupo, If(titulo, "").Trim(), "")
        If tit.Length > MaxTitulo Then tit = tit.Substring(0, MaxTitulo)

        Dim c As New Conexion(Nothing)
        Try
            c.AbrirConexion(False)
            If Not c.IsOpen() Then Return (0, "No se pudo abrir la base de datos. " & c.UltimoFalloAbrirConexion)

            ' This lookup runs before and outside the transaction, and only a conversation where
            ' both people are still active is reused.
            If Not esGrupo Then
                ' 1-1 ya abierta entre los dos en este asunto (los dos siguen en ella).
                Using cmd As New MySqlCommand(
                    "SELECT c.id_conversacion FROM DodoM_chat_conversacion c " &
                    "INNER JOIN DodoM_chat_participante p1 ON p1.id_conversacion = c.id_conversacion AND p1.cod_empleado = @yo AND p1.f_abandonar IS NULL " &
                    "INNER JOIN DodoM_chat_participante p2 ON p2.id_conversacion = c.id_conversacion AND p2.cod_empleado = @otro AND p2.f_abandonar IS NULL " &
                    "WHERE c.id_asunto = @a AND IFNULL(c.es_grupo, 0) = 0 ORDER BY c.id_conversacion DESC LIMIT 1", c.conexion)
                    cmd.Parameters.AddWithValue("@yo", cod)
                    cmd.Parameters.AddWithValue("@otro", otros(0))
                    cmd.Parameters.AddWithValue("@a", idAsunto)
                    Dim existente As Object = Await cmd.ExecuteScalarAsync()
                    If existente IsNot Nothing AndAlso Not IsDBNull(existente) Then
                        Return (Convert.ToInt32(existente, Globalization.CultureInfo.InvariantCulture), "")
                    End If
                End Using
            End If

            ' The conversation and all its participant rows are written in one transaction; if any
            ' insert throws, the transaction is disposed without commit and none of the rows
            ' remain.
            Using tr As MySqlTransaction = Await c.conexion.BeginTransactionAsync()
                Dim idNueva As Integer
                Using cmd As New MySqlCommand(
                    "INSERT INTO DodoM_chat_conversacion (id_asunto, titulo, es_grupo, e_crear, f_crear) " &
                    "VALUES (@a, @tit, @g, @yo, NOW()); SELECT LAST_INSERT_ID();", c.conexion, tr)
                    cmd.Parameters.AddWithValue("@a", idAsunto)
                    cmd.Parameters.AddWithValue("@tit", If(tit = "", CObj(DBNull.Value), tit))
                    cmd.Parameters.AddWithValue("@g", If(esGrupo, 1, 0))
                    cmd.Parameters.AddWithValue("@yo", cod)
                    idNueva = Convert.ToInt32(Await cmd.ExecuteScalarAsync(), Globalization.CultureInfo.InvariantCulture)
                End Using
                ' Each participant starts with id_ultimo_leido 0, so every message in the new
                ' conversation counts as unread until MarcarLeida moves the mark.
                Using cmd As New MySqlCommand(
                    "INSERT INTO DodoM_chat_participante (id_conversacion, cod_empleado, f_crear, id_ultimo_leido) " &
                    "VALUES (@c, @p, NOW(), 0)", c.conexion, tr)
                    cmd.Parameters.AddWithValue("@c", idNueva)
                    ' The command is reused for every participant; only the @p value changes, with
                    ' the creator inserted first.
                    Dim pp As MySqlParameter = cmd.Parameters.AddWithValue("@p", cod)
                    Await cmd.ExecuteNonQueryAsync()
                    For Each otro As String In otros
                        pp.Value = otro
                        Await cmd.ExecuteNonQueryAsync()
                    Next
                End Using
                Await tr.CommitAsync()
                Return (idNueva, "")
            End Using
        Catch ex As Exception
            Return (0, ex.Message)
        Finally
            c.CerrarConexion()
        End Try
    End Function

    ' ----------------------------------------------------------------------------------------
    ' Acceso a datos
    ' ----------------------------------------------------------------------------------------

    Private Shared Function Ejecutar(ByVal sql As String, ByVal bind As Action(Of MySqlCommand)) As DataTable
        ' The bind callback adds the parameters; passing Nothing runs the SQL without any.
        Dim dt As New DataTable()
        ' Each call opens its own connection; errors reach the caller once it is closed.
        Dim c As New Conexion(Nothing)
        Try
            c.AbrirConexion(False)
            ' Throwing instead of returning an empty table lets callers tell a failed connection
            ' from a query that returned no rows.
            If Not c.IsOpen() Then Throw New InvalidOperationException("No se pudo abrir la base de datos. " & c.UltimoFalloAbrirConexion)
            Using cmd As New MySqlCommand(sql, c.conexion)
                If bind IsNot Nothing Then bind(cmd)
                Using ad As New MySqlDataAdapter(cmd)
                    ad.Fill(dt)
                End Using
            End Using
        Finally
            c.CerrarConexion()
        End Try
        Return dt
    End Function

    Private Shared Function EjecutarNoConsulta(ByVal sql As String, ByVal bind As Action(Of MySqlCommand)) As Integer
        Dim c As New Conexion(Nothing)
        Try
            c.AbrirConexion(False)
            If Not c.IsOpen() Then Throw New InvalidOperationException("No se pudo abrir la base de datos. " & c.UltimoFalloAbrirConexion)
            Using cmd As New MySqlCommand(sql, c.conexion)
                If bind IsNot Nothing Then bind(cmd)
                ' Returns the affected-row count, which AbandonarConversacion uses to detect an
                ' employee who had already left.
                Return cmd.ExecuteNonQuery()
            End Using
        Finally
            c.CerrarConexion()
        End Try
    End Function

    Private Shared Function Texto(ByVal valor As Object) As String
        ' Null and DBNull both become an empty string, and other values are trimmed after
        ' invariant conversion.
        If valor Is Nothing OrElse IsDBNull(valor) Then Return ""
        Return Convert.ToString(valor, Globalization.CultureInfo.InvariantCulture).Trim()
    End Function

    Private Shared Function Fecha(ByVal valor As Object) As Date?
        ' Null and DBNull become Nothing, so a missing date stays empty rather than turning into a
        ' default date.
        If valor Is Nothing OrElse IsDBNull(valor) Then Return Nothing
        Return Convert.ToDateTime(valor, Globalization.CultureInfo.InvariantCulture)
    End Function

End Class
