' LorneRelRobot (sustituto): acceso a la BD intranet para la cola y las credenciales, con los mismos
' ajustes (App.config DB_*) y el mismo cifrado de contraseña que JalnoVio. NO es el robot real.
Imports System.Configuration
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports MySqlConnector

Friend NotInheritable Class ColaRobot

    ''' <summary>Tabla de cola, su clave y la columna de texto donde la pantalla muestra el resultado.</summary>
    Public NotInheritable Class DefinicionCola
        Public Property Tabla As String
        Public Property ColumnaId As String
        ''' <summary>Nothing: la tabla solo guarda el estado (DodoM_lornerel_cola_weld).</summary>
        Public Property ColumnaResultado As String
    End Class

    ''' <summary>Informes END (LorneRel_ColaSubidaForm: estado, intentos, resultado_subida).</summary>
    Public Shared ReadOnly ColaSubida As New DefinicionCola With {
        .Tabla = "DodoM_lornerel_cola_subida", .ColumnaId = "id_cola", .ColumnaResultado = "resultado_subida"}
    ''' <summary>Creación de uniones, --canal union (LorneRel_ColaUnionForm: estado, intentos, resultado).</summary>
    Public Shared ReadOnly ColaUnion As New DefinicionCola With {
        .Tabla = "DodoM_lornerel_cola_union", .ColumnaId = "id_cola", .ColumnaResultado = "resultado"}
    ''' <summary>Progress Weld / Visual, --canal weld (InformeVisualRemesaCola cuenta por estado).</summary>
    Public Shared ReadOnly ColaWeld As New DefinicionCola With {
        .Tabla = "DodoM_lornerel_cola_weld", .ColumnaId = "id_cola_weld", .ColumnaResultado = Nothing}

    Public NotInheritable Class FilaCola
        Public Property Id As Long
        Public Property Estado As String
        Public Property EAutorizar As Integer
    End Class

    Private ReadOnly _cadena As String
    Public ReadOnly Property EntornoBd As String

    ''' <summary>
    ''' Como Conexion.ConstruirCadenaMysql: el puerto lógico llega en LORNEREL_DB_PORT (41306 PRE,
    ''' 23306 PRO) y App.config lo sustituye por DB_PORT_PRE / DB_PORT_PRO, con DB_HOST, DB_USER y DB_PASS.
    ''' </summary>
    Public Sub New()
        Dim puertoLogico As Integer = 23306
        Dim env As String = Environment.GetEnvironmentVariable("LORNEREL_DB_PORT")
        If Not String.IsNullOrWhiteSpace(env) Then Integer.TryParse(env.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, puertoLogico)
        Dim ajustes = ConfigurationManager.AppSettings
        Dim host As String = If(String.IsNullOrWhiteSpace(ajustes("DB_HOST")), "127.0.0.1", ajustes("DB_HOST").Trim())
        Dim clavePuerto As String = If(puertoLogico = 41306, "DB_PORT_PRE", "DB_PORT_PRO")
        Dim puerto As Integer = puertoLogico
        If Not String.IsNullOrWhiteSpace(ajustes(clavePuerto)) Then puerto = Integer.Parse(ajustes(clavePuerto).Trim(), CultureInfo.InvariantCulture)
        Dim csb As New MySqlConnectionStringBuilder() With {
            .Server = host,
            .Port = CUInt(puerto),
            .Database = "intranet",
            .UserID = If(ajustes("DB_USER"), "").Trim(),
            .Password = If(ajustes("DB_PASS"), ""),
            .SslMode = MySqlSslMode.Preferred,
            .ConnectionTimeout = 5,
            .DefaultCommandTimeout = 60
        }
        _cadena = csb.ConnectionString
        EntornoBd = If(puertoLogico = 41306, "PRE", If(puertoLogico = 23306, "PRO", "puerto")) & " (" &
            puertoLogico.ToString(CultureInfo.InvariantCulture) & ") → " & host & ":" & puerto.ToString(CultureInfo.InvariantCulture) & "/intranet"
    End Sub

    Private Function Abrir() As MySqlConnection
        Dim cn As New MySqlConnection(_cadena)
        cn.Open()
        Return cn
    End Function

    ''' <summary>
    ''' Filas en los estados dados, en orden de cola. idAsunto y cicloUsuario (e_autorizar) filtran
    ''' solo si son &gt; 0; maxItems &gt; 0 es el tope de filas de esta ejecución.
    ''' </summary>
    Public Function LeerCola(cola As DefinicionCola, estados As IList(Of String), idAsunto As Integer,
                             cicloUsuario As Integer, maxItems As Integer) As List(Of FilaCola)
        Dim filas As New List(Of FilaCola)
        Using cn = Abrir(), cmd As New MySqlCommand()
            cmd.Connection = cn
            Dim nombres As New List(Of String)
            For i As Integer = 0 To estados.Count - 1
                nombres.Add("@e" & i.ToString(CultureInfo.InvariantCulture))
                cmd.Parameters.AddWithValue(nombres(i), estados(i))
            Next
            Dim sql As New StringBuilder(
                "SELECT " & cola.ColumnaId & " AS id, estado, e_autorizar FROM " & cola.Tabla &
                " WHERE f_eliminar IS NULL AND estado IN (" & String.Join(",", nombres) & ")")
            If idAsunto > 0 Then sql.Append(" AND id_asunto = @a") : cmd.Parameters.AddWithValue("@a", idAsunto)
            If cicloUsuario > 0 Then sql.Append(" AND e_autorizar = @u") : cmd.Parameters.AddWithValue("@u", cicloUsuario)
            sql.Append(" ORDER BY " & cola.ColumnaId)
            If maxItems > 0 Then sql.Append(" LIMIT @max") : cmd.Parameters.AddWithValue("@max", maxItems)
            cmd.CommandText = sql.ToString()
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    Dim eAut As Integer
                    If Not rd.IsDBNull(2) Then Integer.TryParse(Convert.ToString(rd.GetValue(2), CultureInfo.InvariantCulture).Trim(),
                                                                NumberStyles.Integer, CultureInfo.InvariantCulture, eAut)
                    filas.Add(New FilaCola With {
                        .Id = Convert.ToInt64(rd.GetValue(0), CultureInfo.InvariantCulture),
                        .Estado = Convert.ToString(rd.GetValue(1), CultureInfo.InvariantCulture),
                        .EAutorizar = eAut})
                End While
            End Using
        End Using
        Return filas
    End Function

    ''' <summary>
    ''' Deja la fila en ERROR (recuperable: la pantalla permite reautorizarla) con el motivo en su
    ''' columna de resultado y un intento más. Solo si sigue en el estado en que se leyó.
    ''' </summary>
    Public Function MarcarError(cola As DefinicionCola, fila As FilaCola, texto As String) As Integer
        Using cn = Abrir(), cmd As New MySqlCommand()
            cmd.Connection = cn
            Dim sets As String = "estado = 'ERROR'"
            If cola.ColumnaResultado IsNot Nothing Then
                sets &= ", intentos = IFNULL(intentos, 0) + 1, " & cola.ColumnaResultado & " = @txt"
                cmd.Parameters.AddWithValue("@txt", texto)
            End If
            cmd.CommandText = "UPDATE " & cola.Tabla & " SET " & sets &
                " WHERE " & cola.ColumnaId & " = @id AND f_eliminar IS NULL AND estado = @origen"
            cmd.Parameters.AddWithValue("@id", fila.Id)
            cmd.Parameters.AddWithValue("@origen", fila.Estado)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' Nothing si el empleado tiene credenciales LorneRel activas y usables (como
    ''' LorneRel_RobotLauncher.PreflightCredencialesSiAplica); si no, el motivo.
    ''' </summary>
    Public Function ComprobarCredenciales(codEmpleado As Integer) As String
        Dim quien As String = "empleado " & codEmpleado.ToString(CultureInfo.InvariantCulture) & " en " & EntornoBd
        If codEmpleado <= 0 Then Return "Faltan credenciales LorneRel: no se sabe qué empleado entra al portal (sin --ciclo-usuario ni e_autorizar)."
        Using cn = Abrir(), cmd As New MySqlCommand(
                "SELECT ep_username, ep_password_enc, activo FROM DodoM_lornerel_credenciales_usuario" &
                " WHERE cod_empleado = @c AND f_eliminar IS NULL LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@c", codEmpleado)
            Using rd = cmd.ExecuteReader()
                If Not rd.Read() Then Return "Faltan credenciales LorneRel: no hay fila en DodoM_lornerel_credenciales_usuario para " & quien & "."
                ' Un activo NULL cuenta como activo, como en LorneRel_Credenciales.Cargar.
                If Not rd.IsDBNull(2) AndAlso Convert.ToInt32(rd.GetValue(2), CultureInfo.InvariantCulture) = 0 Then
                    Return "Faltan credenciales LorneRel: las credenciales del " & quien & " están inactivas."
                End If
                Dim usuario As String = If(rd.IsDBNull(0), "", Convert.ToString(rd.GetValue(0), CultureInfo.InvariantCulture))
                Dim enc As String = If(rd.IsDBNull(1), "", Convert.ToString(rd.GetValue(1), CultureInfo.InvariantCulture))
                Dim plano As String = ""
                Try
                    If Not String.IsNullOrWhiteSpace(enc) Then plano = DescifrarPassword(enc)
                Catch
                    plano = ""
                End Try
                If String.IsNullOrWhiteSpace(usuario) OrElse String.IsNullOrWhiteSpace(plano) Then
                    Return "Faltan credenciales LorneRel usables: usuario vacío o password no descifrable (" & quien & ")."
                End If
            End Using
        End Using
        Return Nothing
    End Function

#Region "Cifrado (el mismo que LorneRel_Credenciales)"

    ''' <summary>IV de 16 bytes y texto cifrado AES, en Base64.</summary>
    Private Shared Function DescifrarPassword(encBase64 As String) As String
        Dim raw As Byte() = Convert.FromBase64String(encBase64)
        If raw.Length <= 16 Then Throw New InvalidDataException("ep_password_enc inválido")
        Using aes As Aes = Aes.Create()
            aes.Key = ClaveAes()
            Dim iv(15) As Byte
            Array.Copy(raw, 0, iv, 0, 16)
            aes.IV = iv
            Using ms As New MemoryStream(raw, 16, raw.Length - 16),
                  cs As New CryptoStream(ms, aes.CreateDecryptor(), CryptoStreamMode.Read),
                  plano As New MemoryStream()
                cs.CopyTo(plano)
                Return Encoding.UTF8.GetString(plano.ToArray())
            End Using
        End Using
    End Function

    ''' <summary>SHA-256 de lornerel.crypto, o de usuario|máquina|JalnoVio|lornerel-cred-v1 si no está.</summary>
    Private Shared Function ClaveAes() As Byte()
        Dim seed As String = LeerFraseCryptoJson()
        If String.IsNullOrWhiteSpace(seed) Then seed = Environment.UserName & "|" & Environment.MachineName & "|JalnoVio|lornerel-cred-v1"
        Using sha As SHA256 = SHA256.Create()
            Return sha.ComputeHash(Encoding.UTF8.GetBytes(seed))
        End Using
    End Function

    Private Shared Function LeerFraseCryptoJson() As String
        Try
            Dim ruta As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".solvirel", "credentials.local.json")
            If Not File.Exists(ruta) Then Return Nothing
            Dim m As Match = Regex.Match(File.ReadAllText(ruta), """lornerel\.crypto""\s*:\s*\{([^}]*)\}", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not m.Success Then Return Nothing
            For Each campo In {"key", "password", "token", "secret"}
                Dim mk As Match = Regex.Match(m.Groups(1).Value, """" & campo & """\s*:\s*""([^""]*)""", RegexOptions.IgnoreCase)
                If mk.Success AndAlso Not String.IsNullOrWhiteSpace(mk.Groups(1).Value) Then Return mk.Groups(1).Value
            Next
        Catch
        End Try
        Return Nothing
    End Function

#End Region

End Class
