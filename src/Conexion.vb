Imports System.Globalization
Imports System.Text
Imports System.Timers
Imports MySqlConnector

Public Class Conexion

    Public conexion As New MySqlConnection
    Public myTrans As MySqlTransaction
    Public cierreTimer As Timers.Timer
    ''' <summary>
    ''' Idle window in milliseconds (600000 = 10 minutes). It is read at each timer restart, so a
    ''' change applies from the next use.
    ''' </summary>
    Public tiempoCierre As Integer = 600000
    Public db As String
    ''' <summary>
    ''' Default for instances built without entornoExplicito. Changing it does not affect instances
    ''' already created.
    ''' </summary>
    Public Shared entorno As String = "Produccion"

    Public ReadOnly Property ConnectionString As String
        Get
            Return conexion.ConnectionString
        End Get
    End Property

    Public ReadOnly ModoEntornoResuelto As String
    ''' Cadena MySQL completa tal como se construyó para el entorno.
    Private ReadOnly _cadenaConexion As String
    Public ReadOnly Property ConnectionStringCompleta As String
        Get
            Return _cadenaConexion
        End Get
    End Property

    ''' Puerto efectivo por entorno (41306 preproducción, 23306 produccion/legacy).
    Private ReadOnly _puertoMysql As Integer

    ''' Umbral en milisegundos por encima del cual una sentencia SQL se
    ''' considera lenta y se registra en la telemetría.
    Private Const UmbralTelemetriaSqlMs As Integer = 300

    ''' Bloqueo para proteger el temporizador y la profundidad de suspensión
    ''' de la inactividad ante peticiones concurrentes.
    Private ReadOnly _syncAutoCierre As New Object()

    ''' Pila de suspensiones del auto-cierre; cuando vuelve a cero se reanudará
    ''' el temporizador contando un nuevo intervalo de inactividad.
    Private _profundidadSuspensionAutoCierre As Integer

    ''' Última causa (excepción) por la que AbrirConexion no pudo establecer
    ''' la conexión. Vacío si la última apertura fue satisfactoria.
    Public UltimoFalloAbrirConexion As String = ""

    Public Sub New(Optional entornoExplicito As String = Nothing)
        Dim entornoUsado As String =
            If(String.IsNullOrWhiteSpace(entornoExplicito), entorno, entornoExplicito).Trim()
        ' _puertoMysql is only shown in error dialogs, so it must match the port passed to
        ' ConstruirCadenaMysql in each branch.
        Dim port As Integer = 23306
        ' Accents and case are ignored, so "Producción" and "prod" both select production. Any
        ' unrecognised value selects the legacy settings instead of failing.
        Select Case NormalizarClaveEntorno(entornoUsado)
            Case "PREPRODUCCION", "PRE", "PREPROD", "PRE-PROD"
                ' Preproducción: puerto MySQL 41306, SSL Preferred.
                Me.ModoEntornoResuelto = "Preproduccion"
                ' db is shown as the logical environment in error dialogs.
                db = "Preproduccion"
                port = 41306
                conexion.ConnectionString = ConstruirCadenaMysql("203.0.113.10", 41306, "intranet", "usuario.app", "<PASSWORD_APP>", False, True, True, MySqlSslMode.Preferred)
            Case "PRODUCCION", "PRO", "PROD", "" ' "" = valor por defecto
                ' Producción: puerto MySQL 23306, SSL Preferred y con compresión activada.
                Me.ModoEntornoResuelto = "Produccion"
                db = "Produccion"
                conexion.ConnectionString = ConstruirCadenaMysql("203.0.113.10", 23306, "intranet", "usuario.app", "<PASSWORD_APP>", True, True, False, MySqlSslMode.Preferred)
            Case Else
                ' Legacy: base "intranet" con el usuario heredado y SSL Preferred.
                Me.ModoEntornoResuelto = "LegacyIntranet"
                db = "intranet"
                port = 23306
                ' AllowUserVariables is False here, so MySqlConnector treats @name in SQL as a
                ' command parameter rather than a user variable.
                conexion.ConnectionString = ConstruirCadenaMysql("203.0.113.10", 23306, "intranet", "tiger", "<PASSWORD_LEGACY>", False, False, False, MySqlSslMode.Preferred)
        End Select
        _puertoMysql = port
        ' Captured before any Open. With Persist Security Info off, MySqlConnection may drop the
        ' password from ConnectionString once opened, so ReinicializarConexion rebuilds from this
        ' copy.
        _cadenaConexion = conexion.ConnectionString
    End Sub

    ''' Normaliza la clave de entorno: mayúsculas y sin acentos (por ejemplo "Preproducción" → "PREPRODUCCION").
    Private Shared Function NormalizarClaveEntorno(s As String) As String
        If String.IsNullOrWhiteSpace(s) Then Return ""
        Dim sb As New StringBuilder()
        For Each c As Char In s.Trim().ToUpperInvariant().Normalize(NormalizationForm.FormD)
            If CharUnicodeInfo.GetUnicodeCategory(c) <> UnicodeCategory.NonSpacingMark Then
                sb.Append(c)
            End If
        Next
        Return sb.ToString()
    End Function

    Private Shared Function ConstruirCadenaMysql(server As String,
                                                 port As Integer,
                                                 database As String,
                                                 userId As String,
                                                 password As String,
                                                 useCompression As Boolean,
                                                 allowUserVariables As Boolean,
                                                 allowPublicKeyRetrieval As Boolean,
                                                 sslMode As MySqlSslMode) As String
        ' Ajustes de App.config (appSettings) DB_HOST, DB_PORT_PRE/DB_PORT_PRO, DB_USER y DB_PASS: si están, sustituyen al servidor fijo.
        Dim ajustes = System.Configuration.ConfigurationManager.AppSettings
        If Not String.IsNullOrWhiteSpace(ajustes("DB_HOST")) Then server = ajustes("DB_HOST").Trim()
        Dim clavePuerto = If(port = 41306, "DB_PORT_PRE", "DB_PORT_PRO")
        If Not String.IsNullOrWhiteSpace(ajustes(clavePuerto)) Then port = Integer.Parse(ajustes(clavePuerto).Trim(), CultureInfo.InvariantCulture)
        If Not String.IsNullOrWhiteSpace(ajustes("DB_USER")) Then userId = ajustes("DB_USER").Trim()
        If ajustes("DB_PASS") IsNot Nothing Then password = ajustes("DB_PASS")
        Dim csb As New MySqlConnectionStringBuilder() With {
            .Server = server,
            .Port = CUInt(port),
            .Database = database,
            .UserID = userId,
            .Password = password,
            .SslMode = sslMode,
            .UseCompression = useCompression,
            .AllowUserVariables = allowUserVariables,
            .AllowPublicKeyRetrieval = allowPublicKeyRetrieval,
            .ConnectionTimeout = 30,
            .DefaultCommandTimeout = 0
        }
        Return csb.ConnectionString
    End Function
    Private Shared Function FormatearCadenaExcepciones(ex As Exception) As String
        If ex Is Nothing Then Return ""
        Dim sb As New StringBuilder()
        Dim e As Exception = ex
        ' Keeps at most six exceptions, outermost first, e.g. "MySqlException: A ←
        ' SocketException: B".
        For i As Integer = 0 To 5
            If e Is Nothing Then Exit For
            If i > 0 Then sb.Append(" ← ")
            sb.Append(e.GetType().Name).Append(": ").Append(e.Message)
            e = e.InnerException
        Next
        Return sb.ToString()
    End Function

    Public Sub AbrirConexion(Optional mostrarDialogoError As Boolean = True)
        ' Cleared on every call, including when the connection was already open.
        UltimoFalloAbrirConexion = ""
        If Not conexion Is Nothing AndAlso conexion.State = ConnectionState.Open Then
            Try
                SyncLock _syncAutoCierre
                    ReiniciarTemporizadorPostUso()
                End SyncLock
            Catch
            End Try
            Return
        End If
        Try
            conexion.Open()
            ' MySqlConnector abre (y reinicia del pool) con utf8mb4_general_ci; las tablas son utf8mb4_unicode_ci
            ' y CAST(… AS CHAR) = columna daría "Illegal mix of collations".
            Using cmdColacion As New MySqlCommand("SET collation_connection = utf8mb4_unicode_ci", conexion)
                cmdColacion.ExecuteNonQuery()
            End Using
        Catch myEx As MySqlException
            ' Appends the MySQL error code and, when present, the SQLState, e.g. "... [MySQL
            ' código N, SQLState S]".
            UltimoFalloAbrirConexion = FormatearCadenaExcepciones(myEx) & " [MySQL código " & myEx.ErrorCode.ToString(Globalization.CultureInfo.InvariantCulture) & If(String.IsNullOrEmpty(myEx.SqlState), "]", ", SQLState " & myEx.SqlState & "]")
            ' Replaces the object in the public field conexion. Any reference a caller kept still
            ' points to the disposed one.
            ReinicializarConexion()
            If mostrarDialogoError Then
                ' With mostrarDialogoError False nothing is shown, and callers check IsOpen or
                ' UltimoFalloAbrirConexion.
                MessageBox.Show("Error de conexión MySQL: " & myEx.Message & vbCrLf & vbCrLf &
                                "Detalle técnico: " & UltimoFalloAbrirConexion & vbCrLf & vbCrLf &
                                "Entorno lógico=" & db & ", servidor=203.0.113.10, puerto=" & _puertoMysql.ToString(Globalization.CultureInfo.InvariantCulture),
                            "Conexión MySQL", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Return
        Catch ex As Exception
            UltimoFalloAbrirConexion = FormatearCadenaExcepciones(ex)
            ReinicializarConexion()
            If mostrarDialogoError Then
                MessageBox.Show("No se pudo abrir la base de datos: " & ex.GetType().Name & " — " & ex.Message & vbCrLf & vbCrLf &
                                "Detalle técnico: " & UltimoFalloAbrirConexion & vbCrLf & vbCrLf &
                                "Entorno lógico=" & db & ", puerto=" & _puertoMysql.ToString(Globalization.CultureInfo.InvariantCulture),
                            "Conexión MySQL", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Return
        End Try
        ' The idle timer starts only after a successful Open.
        Try
            SyncLock _syncAutoCierre
                ReiniciarTemporizadorPostUso()
            End SyncLock
        Catch
        End Try
    End Sub

    ''' Reinicia la conexión completa cuando un Open() falla. Reemplaza
    ''' el MySqlConnection descartado por uno nuevo con la misma cadena original.
    Private Sub ReinicializarConexion()
        SyncLock _syncAutoCierre
            DetenerTemporizador()
            Try
                If Not conexion Is Nothing Then conexion.Dispose()
            Catch
            End Try
            conexion = New MySqlConnection(_cadenaConexion)
        End SyncLock
    End Sub

    ''' Cierra la conexión de forma explícita y detiene el temporizador de inactividad.
    Public Sub CerrarConexion()
        SyncLock _syncAutoCierre
            If Conexion Is Nothing Then Return
            If Conexion.State = ConnectionState.Open Then
                Try
                    Conexion.Close()
                Catch
                End Try
            End If
            DetenerTemporizador()
        End SyncLock
    End Sub

    Public Function IsOpen() As Boolean
        ' Read without the lock, so the timer may close the connection right after this returns
        ' True.
        Return Not Conexion Is Nothing AndAlso Conexion.State = ConnectionState.Open
    End Function

    ' ===== Suspensión del auto-cierre ============================================================
    ' Marca un bloque no atómico (importación masiva, transacción administrada por fuera, proceso UI
    ' largo intercalando consultas) para que el temporizador no cierre la conexión mientras tanto.
    ' Las llamadas son recursivas y deben pareadas con ReanudarAutoCierreConexion.
    Public Sub SuspenderAutoCierreConexion()
        SyncLock _syncAutoCierre
            ' Counts nested suspensions, and each must be matched by one
            ' ReanudarAutoCierreConexion.
            _profundidadSuspensionAutoCierre += 1
            DetenerTemporizador()
        End SyncLock
    End Sub

    Public Sub ReanudarAutoCierreConexion()
        SyncLock _syncAutoCierre
            Dim reanudar As Boolean = False
            ' An unmatched resume is ignored, so the depth never goes below zero.
            If _profundidadSuspensionAutoCierre > 0 Then
                _profundidadSuspensionAutoCierre -= 1
                reanudar = True
            End If
            ' Restarts with a full idle interval, and only at depth zero with an open connection.
            If reanudar AndAlso _profundidadSuspensionAutoCierre = 0 AndAlso Not conexion Is Nothing AndAlso conexion.State = ConnectionState.Open Then
                DetenerTemporizador()
                IniciarTemporizador()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Callers must hold _syncAutoCierre.
    ''' </summary>
    Private Sub ReiniciarTemporizadorPostUso()
        DetenerTemporizador()
        If _profundidadSuspensionAutoCierre = 0 AndAlso Not conexion Is Nothing AndAlso conexion.State = ConnectionState.Open Then
            IniciarTemporizador()
        End If
    End Sub

    ' Ejecutar consulta con retorno de DataReader
    Public Function Consulta(sql As String) As MySqlDataReader
        ' AbrirConexion never throws. If opening fails it only reports the failure, and the
        ' execute below then fails on the closed connection.
        AbrirConexion()
        Dim cmd As MySqlCommand = MontarComando(sql)
        Dim sw As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew()
        ' Outside a transaction, CloseConnection makes disposing the reader also close the shared
        ' connection, so the next call reopens it. The caller must dispose the reader.
        Dim dr As MySqlDataReader
        SuspenderAutoCierreConexion()
        Try
            dr = cmd.ExecuteReader(If(myTrans Is Nothing, CommandBehavior.CloseConnection, CommandBehavior.Default))
        Finally
            ReanudarAutoCierreConexion()
        End Try
        sw.Stop()
        RegistrarTiempoSql(sql, sw.ElapsedMilliseconds, Nothing)
        Return dr
    End Function

    Public Function Consulta_nobita(sql As String) As MySqlDataReader
        AbrirConexion()
        Dim cmd As MySqlCommand = MontarComando(sql)
        Dim sw As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew()
        ' The connection stays open after the reader closes. The reader must be closed before any
        ' other command runs on this connection.
        Dim dr As MySqlDataReader
        SuspenderAutoCierreConexion()
        Try
            dr = cmd.ExecuteReader()
        Finally
            ReanudarAutoCierreConexion()
        End Try
        sw.Stop()
        RegistrarTiempoSql(sql, sw.ElapsedMilliseconds, Nothing)
        Return dr
    End Function

    ' Ejecutar sentencia
    Public Function ManipuladorDatos(sql As String) As Integer
        ' Stays 0 on any failure, so callers cannot tell a failure from a statement that touched
        ' no rows.
        Dim filasAfectadas As Integer = 0
        Try
            AbrirConexion()
            Using cmd As MySqlCommand = MontarComando(sql)
                Dim sw As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew()
                SuspenderAutoCierreConexion()
                Try
                    filasAfectadas = cmd.ExecuteNonQuery()
                Finally
                    ReanudarAutoCierreConexion()
                End Try
                sw.Stop()
                RegistrarTiempoSql(sql, sw.ElapsedMilliseconds, filasAfectadas)
            End Using
        Catch ex As Exception
            MessageBox.Show("❌ Error al ejecutar sentencia: " & ex.Message, "Error SQL", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return filasAfectadas
    End Function

    ' Transacciones
    Public Sub BeginTransaction()
        AbrirConexion()
        ' Every command built by MontarComando joins this transaction until commit or rollback.
        ' The idle timer keeps running, and if it closes the connection the server discards the
        ' uncommitted work.
        myTrans = Conexion.BeginTransaction()
    End Sub

    Public Sub CommitTransaction()
        If myTrans IsNot Nothing Then
            myTrans.Commit()
            myTrans = Nothing
        End If
    End Sub

    Public Sub RollbackTransaction()
        If myTrans IsNot Nothing Then
            myTrans.Rollback()
            myTrans = Nothing
        End If
    End Sub

    ''' Ejecuta un conjunto de sentencias de manipulación dentro de UNA sola
    ''' transacción. Si alguna falla, hace rollback total y devuelve False.
    ''' Si todas se aplican con éxito, hace commit y devuelve True.
    ''' Param queries: lista de sentencias SQL a ejecutar.
    Public Function EjecutarLote(queries As List(Of String)) As Boolean
        ' A null or empty list returns False without opening the connection.
        If queries Is Nothing OrElse queries.Count = 0 Then Return False
        SuspenderAutoCierreConexion()
        Try
            AbrirConexion()
            ' This uses its own transaction and builds commands directly, so myTrans is not
            ' attached. If a transaction from BeginTransaction is still open, starting this one
            ' throws and the outer catch reports it.
            Using trans As MySqlTransaction = Conexion.BeginTransaction()
                Try
                    Dim swLote As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew()
                    For Each sql As String In queries
                        Using cmd As New MySqlCommand(sql, Conexion, trans)
                            cmd.ExecuteNonQuery()
                        End Using
                    Next
                    trans.Commit()
                    swLote.Stop()
                    ' Logged only after a successful commit, and the time covers every statement
                    ' plus the commit.
                    RegistrarTiempoSqlLote(queries, swLote.ElapsedMilliseconds)
                    Return True
                Catch ex As Exception
                    ' If Rollback itself throws, the exception reaches the outer catch and a
                    ' second dialog is shown.
                    trans.Rollback()
                    MessageBox.Show("❌ Error en lote SQL: " & ex.Message, "Transacción MySQL", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End Try
            End Using
        Catch ex As Exception
            MessageBox.Show("❌ Error general: " & ex.Message, "Error de conexión", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Finally
            ReanudarAutoCierreConexion()
        End Try
    End Function

    ' ===== Creación defensiva de comandos MySQL =================================
    ' Concentra los ajustes que comparte el 100% de la aplicación para que un
    ' comando mal configurado no degrade el sistema:
    '   * CommandTimeout = 0 (sin timeout del comando): una consulta legítima
    '     con JOINs pesados o backups puede tardar más de 30 s y NO debe abortarse.
    '   * CommandType explícito = Text: ADO.NET por defecto; lo fijamos para
    '     reforzar la intención y evitar regresiones futuras.
    '   * Transaction asociada cuando hay una transacción activa, para que el
    '     comando participe correctamente en el ámbito ACID.
    ' El timeout de establecimiento de conexión ya está fijado a 30 s en la
    ' cadena de conexión (ver ConstruirCadenaMysql).
    Private Function MontarComando(sql As String) As MySqlCommand
        Dim cmd As New MySqlCommand(sql, Conexion)
        cmd.CommandType = CommandType.Text
        cmd.CommandTimeout = 0
        If myTrans IsNot Nothing Then
            cmd.Transaction = myTrans
        End If
        Return cmd
    End Function
    ' ============================================================================

    ' ============ Telemetría de sentencias SQL ============
    ' Mide cada consulta y la registra en TelemetriaUi si alcanza el umbral. Asocia
    ' el mensaje a la acción UI en curso (TelemetriaUi.AccionActual)
    ' o deriva uno a partir de la primera palabra clave del SQL (SELECT/INSERT/...).
    Private Shared Sub RegistrarTiempoSql(sql As String, elapsedMs As Long, filas As Integer?)
        Try
            ' Statements taking 300 ms or more are logged, and faster ones are dropped.
            If elapsedMs < UmbralTelemetriaSqlMs Then Return
            Dim idAccion As String = TelemetriaUi.AccionActual
            Dim detalle As String
            If String.IsNullOrEmpty(idAccion) Then
                detalle = "sql." & FirmaSql(sql)
            Else
                detalle = "sql." & idAccion
            End If
            ' Telemetry errors are swallowed so logging never breaks the statement.
            TelemetriaUi.Registrar(detalle, CInt(elapsedMs), CInt(elapsedMs), Nothing, filas, Nothing, Nothing, Nothing)
        Catch
        End Try
    End Sub

    Private Shared Sub RegistrarTiempoSqlLote(queries As List(Of String), elapsedMs As Long)
        Try
            If elapsedMs < UmbralTelemetriaSqlMs Then Return
            Dim idAccion As String = TelemetriaUi.AccionActual
            Dim detalle As String
            If String.IsNullOrEmpty(idAccion) Then
                ' Without a current UI action the signature comes from the first statement only.
                ' The count logged is statements, not rows.
                Dim primera As String = If(queries IsNot Nothing AndAlso queries.Count > 0, queries(0), "")
                detalle = "sql.lote." & FirmaSql(primera)
            Else
                detalle = "sql." & idAccion
            End If
            Dim num As Integer = If(queries Is Nothing, 0, queries.Count)
            TelemetriaUi.Registrar(detalle, CInt(elapsedMs), CInt(elapsedMs), Nothing, num, Nothing, Nothing, Nothing)
        Catch
        End Try
    End Sub

    ' "SELECT * FROM contactos ..." -> "select.contactos"
    Private Shared Function FirmaSql(sql As String) As String
        If String.IsNullOrWhiteSpace(sql) Then Return "desconocido"
        Try
            Dim limpio As String = sql.TrimStart()
            ' Only the first 300 characters are parsed, so a table name past that point yields
            ' just the verb.
            If limpio.Length > UmbralTelemetriaSqlMs Then limpio = limpio.Substring(0, UmbralTelemetriaSqlMs)
            ' Splitting on parentheses and commas turns "INSERT INTO t(a,b)" into "insert.t".
            Dim tokens() As String = limpio.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf, "("c, ")"c, ","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
            If tokens.Length = 0 Then Return "desconocido"
            Dim verbo As String = tokens(0).ToUpperInvariant()
            ' La tabla va a continuación de la primera cláusula FROM/INTO que aparezca.
            Dim clave As String
            Select Case verbo
                Case "SELECT", "DELETE"
                    clave = "FROM"
                Case "INSERT", "REPLACE"
                    clave = "INTO"
                Case "UPDATE"
                    If tokens.Length >= 2 Then Return (verbo & "." & LimpiarNombreTabla(tokens(1))).ToLowerInvariant()
                    Return verbo.ToLowerInvariant()
                Case Else
                    Return verbo.ToLowerInvariant()
            End Select
            ' Stops one short of the end so tokens(t + 1) always exists. The first FROM or INTO
            ' wins, even inside a subquery.
            For t As Integer = 0 To tokens.Length - 2
                If String.Equals(tokens(t), clave, StringComparison.OrdinalIgnoreCase) Then
                    Return (verbo & "." & LimpiarNombreTabla(tokens(t + 1))).ToLowerInvariant()
                End If
            Next
            Return verbo.ToLowerInvariant()
        Catch
            Return "desconocido"
        End Try
    End Function

    Private Shared Function LimpiarNombreTabla(t As String) As String
        If String.IsNullOrEmpty(t) Then Return "?"
        Dim s As String = t.Replace("`", "").Trim()
        ' "`intranet`.`contactos`" becomes "contactos", while a name ending in a dot is kept
        ' whole.
        Dim dot As Integer = s.LastIndexOf("."c)
        If dot >= 0 AndAlso dot < s.Length - 1 Then s = s.Substring(dot + 1)
        If s.Length = 0 Then Return "?"
        If s.Length > 40 Then s = s.Substring(0, 40)
        Return s
    End Function
    ' ======================================================

    ' Escapa un valor para usarlo dentro de un literal de cadena MySQL entre comillas simples.
    Private Shared Function EscaparLiteralSql(valor As String) As String
        If valor Is Nothing Then Return ""
        ' The result is valid only inside a single-quoted literal, and Nothing becomes an empty
        ' string.
        Return valor.Replace("\", "\\").Replace("'", "''")
    End Function

    Public Function UltimoID(tabla As String) As Long
        Dim idvacio As Long = 0
        Dim sqlID As String = String.Format("SELECT AUTO_INCREMENT FROM information_schema.tables WHERE TABLE_SCHEMA=DATABASE() AND TABLE_NAME='{0}'", EscaparLiteralSql(tabla))
        ' Outside a transaction, Consulta closes the shared connection when this reader is disposed.
        Using resultadoID As MySqlDataReader = Consulta(sqlID)
            If resultadoID.Read Then
                ' AUTO_INCREMENT is the next value to assign, so 101 gives 100. It reflects the
                ' table, not this connection's own inserts, and a missing table gives 0.
                idvacio = CLng(resultadoID("AUTO_INCREMENT")) - 1
            End If
        End Using
        Return idvacio
    End Function

    Private Sub IniciarTemporizador()
        cierreTimer = New Timers.Timer(tiempoCierre)
        AddHandler cierreTimer.Elapsed, AddressOf CerrarPorTiempo
        ' Fires once per restart, and Elapsed is raised on a thread-pool thread, not the UI
        ' thread.
        cierreTimer.AutoReset = False
        cierreTimer.Start()
    End Sub

    Private Sub DetenerTemporizador()
        If Not cierreTimer Is Nothing Then
            cierreTimer.Stop()
            ' A callback already queued can still run after Stop and Dispose, which is why
            ' CerrarPorTiempo rechecks the depth and state under the lock.
            cierreTimer.Dispose()
            cierreTimer = Nothing
        End If
    End Sub

    Private Sub CerrarPorTiempo(sender As Object, e As Timers.ElapsedEventArgs)
        ' No cerrar la conexión mientras haya una operación en curso que
        ' haya suspendido el auto-cierre. El temporizador se reanudará al ReanudarAutoCierreConexion().
        SyncLock _syncAutoCierre
            ' Returns without restarting the timer, and ReanudarAutoCierreConexion starts a new
            ' one at depth zero.
            ' A callback from a timer that was already stopped or replaced is ignored.
            If sender IsNot cierreTimer Then Return
            If _profundidadSuspensionAutoCierre > 0 Then Return
            Try
                If Not conexion Is Nothing AndAlso conexion.State = ConnectionState.Open Then
                    conexion.Close()
                    Console.WriteLine("⚙️ Conexión cerrada automáticamente por inactividad.")
                End If
            Catch ex As Exception
                ' Silenciar error
            End Try
        End SyncLock
    End Sub

End Class
