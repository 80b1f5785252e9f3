Imports System.Diagnostics
Imports System.Deployment.Application
Imports MySqlConnector

''' <summary>
''' Telemetria de interaccion con la interfaz de usuario.
''' Registra en la tabla DodoM_telemetria_ui tiempos de accion (total, SQL y CPU)
''' para todas las pantallas. La toma de tiempos es ligera (solo cronometro) y el
''' INSERT se realiza de forma asincrona sin bloquear la interfaz ni generar ruido
''' en el panel de progreso de fondo.
''' </summary>
Public Module TelemetriaUi

    ''' <summary>Usuario actual de la sesion, establecido al hacer login.</summary>
    Public Property Usuario As String = ""

    ''' <summary>
    ''' Accion en curso de tipo click.
    ''' </summary>
    Private _accionActual As String = ""

    ''' <summary>Accion de tipo click que esta ejecutandose (nombre legible).</summary>
    Public Property AccionActual As String
        Get
            Return _accionActual
        End Get
        Set(value As String)
            _accionActual = If(value, "")
        End Set
    End Property

    ''' <summary>Version de la aplicacion en ejecucion (ClickOnce o ensamblado).</summary>
    Private ReadOnly _syncVersion As New Object()
    Private _versionApp As String
    Private _versionResuelta As Boolean

    ''' <summary>
    ''' Registra una interaccion de la UI de forma silenciosa y asincrona.
    ''' Nunca lanza excepciones ni lleva cronometros propios.
    ''' </summary>
    ''' <param name="accion">Nombre de la accion (para identificarla).</param>
    ''' <param name="msTotal">Milisegundos totales de la accion.</param>
    ''' <param name="msSql">Milisegundos de la parte SQL (o NULL si no procede).</param>
    ''' <param name="msCpu">Milisegundos de la parte CPU (o NULL si no procede).</param>
    ''' <param name="filas">Numero de filas afectadas/procesadas (o NULL).</param>
    ''' <param name="idAsunto">Asunto sobre el que se actua (o NULL).</param>
    ''' <param name="usuarioExplicito">Usuario a registrar. Si se omite se usa el de sesion.</param>
    ''' <param name="contexto">Dato opcional libre (filtro, pagina, etc.).</param>
    Public Sub Registrar(accion As String, msTotal As Integer, msSql As Integer?, msCpu As Integer?, filas As Integer?, idAsunto As Integer?, Optional usuarioExplicito As String = Nothing, Optional contexto As String = Nothing)
        Try
            ' Actions with a blank name are never recorded.
            If String.IsNullOrWhiteSpace(accion) Then Return

            Dim entorno As String = DetectarEntorno()
            ' Maps the short code to the connection name; every non-PRO value writes to
            ' Preproduccion.
            Dim entornoConexion As String = If(entorno = "PRO", "Produccion", "Preproduccion")
            Dim version As String = VersionApp()
            ' An empty explicit user falls back to the session user.
            Dim usuarioFinal As String = If(String.IsNullOrEmpty(usuarioExplicito), Usuario, usuarioExplicito)

            ' The SQL is built on the calling thread, so the user, version and environment are
            ' fixed at call time, not when the background insert runs.
            Dim sql As String = ConstruirInsert(accion, idAsunto, msTotal, msSql, msCpu, filas, usuarioFinal, version, entorno, contexto)

            ' Disparo asincrono (no se espera). Si el servidor falla, solo se pierde la traza.
            Task.Run(Sub()
                         ' SuprimirFondo: el INSERT no entra en el panel de background.
                         Using UiWait.SuppressBackground()
                             ' InsertarSilencioso swallows its own errors, so the fire-and-forget
                             ' task never faults.
                             InsertarSilencioso(sql, entornoConexion)
                         End Using
                     End Sub)
        Catch
            ' Telemetria best-effort: nunca debe romper la app.
        End Try
    End Sub

    ''' <summary>
    ''' Envuelve una accion sincrona y la registra en telemetria.
    ''' </summary>
    ''' <param name="nombre">Nombre de la accion a registrar.</param>
    ''' <param name="accion">Accion sincrona a ejecutar y medir.</param>
    ''' <param name="idAsunto">Asunto sobre el que se actua (o NULL).</param>
    ''' <param name="filas">Numero de filas afectadas/procesadas (o NULL).</param>
    Public Sub MedirAccion(nombre As String, accion As System.Action, Optional idAsunto As Integer? = Nothing, Optional filas As Integer? = Nothing)
        ' A missing action is neither run nor recorded.
        If accion Is Nothing Then Exit Sub
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Try
            accion.Invoke()
        Finally
            sw.Stop()
            ' Runs in Finally, so the action is recorded even when it throws. The exception still
            ' reaches the caller afterwards.
            Registrar(nombre, CInt(sw.ElapsedMilliseconds), Nothing, Nothing, filas, idAsunto)
        End Try
    End Sub

    ''' <summary>
    ''' Mide una sección de pantalla (repintado, recarga de un grid…) igual que MedirAccion, con el
    ''' número de filas que muestra.
    ''' </summary>
    Public Sub MedirSeccion(nombre As String, accion As System.Action, Optional filas As Integer = 0)
        MedirAccion(nombre, accion, Nothing, filas)
    End Sub

    ''' <summary>
    ''' Envuelve una accion asincrona y la registra en telemetria.
    ''' </summary>
    ''' <param name="nombre">Nombre de la accion a registrar.</param>
    ''' <param name="accion">Accion asincrona a ejecutar y medir.</param>
    ''' <param name="idAsunto">Asunto sobre el que se actua (o NULL).</param>
    ''' <param name="filas">Numero de filas afectadas/procesadas (o NULL).</param>
    Public Async Function MedirAccionAsync(nombre As String, accion As Func(Of Task), Optional idAsunto As Integer? = Nothing, Optional filas As Integer? = Nothing) As Task
        If accion Is Nothing Then Exit Function
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Try
            ' The measured time covers the whole await, including time spent waiting, not only
            ' CPU.
            Await accion.Invoke()
        Finally
            sw.Stop()
            Registrar(nombre, CInt(sw.ElapsedMilliseconds), Nothing, Nothing, filas, idAsunto)
        End Try
    End Function

    Private Function DetectarEntorno() As String
        Try
            Dim entorno As String = Conexion.entorno
            If Not String.IsNullOrWhiteSpace(entorno) Then
                Dim e = entorno.Trim().ToUpperInvariant()
                If e.StartsWith("PRO", StringComparison.Ordinal) Then Return "PRO"
                If e.StartsWith("PRE", StringComparison.Ordinal) Then Return "PRE"
            End If
        Catch
        End Try
        ' Anything that is blank, unreadable or starts with neither prefix counts as PRE, so
        ' records go to production only when the environment clearly says PRO.
        Return "PRE"
    End Function

    Private Function VersionApp() As String
        SyncLock _syncVersion
            ' The version is resolved once per process and then cached, even when it ends up
            ' empty. The lock keeps concurrent callers from resolving it twice.
            If _versionResuelta Then Return _versionApp
            Dim ver As String = ""
            Try
                ' In its own method: where System.Deployment is missing (Mono) the failure to load
                ' the type is raised at this call and caught here.
                ver = VersionClickOnce()
            Catch
            End Try
            If String.IsNullOrEmpty(ver) Then
                Try
                    ver = My.Application.Info.Version.ToString()
                Catch
                End Try
            End If
            ' Capped at 20 characters, the same limit ConstruirInsert applies to version_app.
            If ver.Length > 20 Then ver = ver.Substring(0, 20)
            _versionApp = ver
            _versionResuelta = True
            Return _versionApp
        End SyncLock
    End Function

    Private Function ConstruirInsert(accion As String, idAsunto As Integer?, msTotal As Integer, msSql As Integer?, msCpu As Integer?, filas As Integer?, usuario As String, versionApp As String, entorno As String, Optional contexto As String = Nothing) As String
        Return "INSERT INTO DodoM_telemetria_ui " &
               "(accion, id_asunto, ms_total, ms_sql, ms_cpu, filas, usuario, version_app, entorno, contexto, f_crear) " &
               "VALUES ('" & Esc(Recortar(accion, 80)) & "', " & Nz(idAsunto) & ", " & msTotal.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & Nz(msSql) & ", " & Nz(msCpu) & ", " & Nz(filas) & ", " & NzStr(Recortar(usuario, 40)) & ", " & NzStr(Recortar(versionApp, 20)) & ", " & NzStr(Recortar(entorno, 5)) & ", " & NzStr(Recortar(If(contexto, ""), 255)) & ", Now())"
    End Function

    Private Sub InsertarSilencioso(sql As String, entornoConexion As String)
        Dim conn As Conexion = Nothing
        Try
            conn = New Conexion(entornoConexion)
            conn.AbrirConexion(False)
            ' If the connection cannot open, the record is dropped without a retry.
            If Not conn.IsOpen() Then Return
            Try
                Using cmd As New MySqlCommand(sql, conn.conexion)
                    cmd.CommandType = CommandType.Text
                    ' 15 seconds bounds how long a background thread can be held by one record.
                    cmd.CommandTimeout = 15
                    cmd.ExecuteNonQuery()
                End Using
            Catch
                ' Tabla aun sin la columna 'contexto': reintento sin ella.
                Dim sin As String = sql
                ' The retry runs after any failure of the first INSERT, not only a missing column.
                ' It drops "contexto" from the column list and its value from the VALUES list so
                ' the other fields are still stored.
                If sin.IndexOf(", contexto,", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    sin = sin.Replace(", contexto, f_crear)", ", f_crear)")
                    Dim idx = sin.LastIndexOf(", Now())", StringComparison.OrdinalIgnoreCase)
                    If idx > 0 Then
                        ' The search starts at idx - 1 so it skips the ", " of ", Now())" itself.
                        ' Example: "..., 'PRE', 'page 2', Now())" becomes "..., 'PRE', Now())".
                        Dim coma = sin.LastIndexOf(", ", idx - 1, StringComparison.Ordinal)
                        ' A quoted contexto may itself contain ", ", so its opening quote is located instead.
                        If sin(idx - 1) = "'"c Then coma = InicioUltimoLiteral(sin, idx - 1) - 2
                        If coma > 0 Then
                            sin = sin.Substring(0, coma) & ", Now())"
                            Using cmd As New MySqlCommand(sin, conn.conexion)
                                cmd.CommandType = CommandType.Text
                                cmd.CommandTimeout = 15
                                cmd.ExecuteNonQuery()
                            End Using
                        End If
                    End If
                End If
            End Try
        Catch
        Finally
            Try
                ' Closing runs even after a failed open, and its errors are ignored.
                If conn IsNot Nothing Then conn.CerrarConexion()
            Catch
            End Try
        End Try
    End Sub

    ' Returns the position of the opening quote of the literal whose closing quote is at cierre.
    ' Doubled quotes belong to the literal's content; -1 when no opening quote is found.
    Private Function InicioUltimoLiteral(s As String, cierre As Integer) As Integer
        Dim p As Integer = cierre - 1
        Do While p > 0
            If s(p) <> "'"c Then
                p -= 1
            ElseIf s(p - 1) = "'"c Then
                p -= 2
            Else
                Return p
            End If
        Loop
        Return -1
    End Function

    ' Helpers de formato para el INSERT (evitando depender de otros modulos).
    Private Function VersionClickOnce() As String
        If ApplicationDeployment.IsNetworkDeployed Then Return ApplicationDeployment.CurrentDeployment.CurrentVersion.ToString()
        Return ""
    End Function

    Private Function Nz(v As Integer?) As String
        ' Invariant culture keeps numbers free of locale digits or separators inside the SQL text.
        If v.HasValue Then Return v.Value.ToString(System.Globalization.CultureInfo.InvariantCulture)
        Return "NULL"
    End Function

    Private Function NzStr(v As String) As String
        ' An empty string is stored as NULL, so an omitted contexto is saved as NULL.
        If String.IsNullOrEmpty(v) Then Return "NULL"
        Return "'" & Esc(v) & "'"
    End Function

    Private Function Esc(v As String) As String
        If v Is Nothing Then Return ""
        ' MySQL treats a backslash as an escape character in string literals by default, so
        ' backslashes are doubled along with quotes.
        Return v.Replace("\", "\\").Replace("'", "''")
    End Function

    Private Function Recortar(v As String, maxLen As Integer) As String
        If v Is Nothing Then Return ""
        If v.Length > maxLen Then Return v.Substring(0, maxLen)
        Return v
    End Function

End Module
