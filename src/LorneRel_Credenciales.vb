' Stores and reads per-employee LorneRel credentials in a MySQL table, encrypting passwords with
' AES under a key that SHA-256 derives from a phrase in a local JSON file in the user profile, or
' from the user and machine names when no phrase is found. Guardar, GuardarSoloAutoFlag and Cargar
' share one connection pattern: they use a caller's Conexion as given, or open and close their
' own. Cargar decrypts through DescifrarPassword, which reverses CifrarPassword's IV-prefixed
' Base64 layout, so both must derive the same key from the same seed. A second module keeps a
' per-user UI preference as a flat JSON map of authId to boolean in the same profile folder.
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports MySqlConnector

Public Module LorneRel_Credenciales
    Public Const TablaCredenciales As String = "DodoM_lornerel_credenciales_usuario"
    Public Const ClaveCryptoJson As String = "lornerel.crypto"

    ''' <summary>
    ''' Returns True for administrators or for employees holding a role with slug calidad_jefe;
    ''' non-positive codes return False before any query, and a count that fails to parse also
    ''' yields False.
    ''' </summary>
    Public Function EmpleadoVeTodaColaLorneRel(codEmpleado As Integer) As Boolean
        If codEmpleado <= 0 Then Return False
        If PermissionSimulacion.EmpleadoEsAdministrador(codEmpleado) Then Return True
        Dim fn As New Funciones(0, codEmpleado.ToString(CultureInfo.InvariantCulture), "0")
        Dim n As Integer
        ' The employee code is concatenated into the SQL as an invariant-culture Integer, so that
        ' part of the text holds only digits.
        If Integer.TryParse(fn.Consulta_string("SELECT COUNT(*) AS n FROM role_user ru INNER JOIN roles r ON r.id = ru.role_id WHERE ru.user_id = " & codEmpleado.ToString(CultureInfo.InvariantCulture) & " AND r.slug = 'calidad_jefe'", "n"),
                            NumberStyles.Integer, CultureInfo.InvariantCulture, n) AndAlso n > 0 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Compares the normalized environment name, so "preproducción" becomes "PREPRODUCCION" and
    ''' maps to 41306; any other value, including an empty or unset one, maps to 23306.
    ''' </summary>
    Public Function PuertoMysqlEntornoActual() As Integer
        Dim ent As String = NormalizarEntorno(Conexion.entorno)
        If ent = "PREPRODUCCION" OrElse ent = "PRE" OrElse ent = "PREPROD" OrElse ent = "PRE-PROD" Then
            Return 41306
        End If
        Return 23306
    End Function

    ''' <summary>
    ''' The label is derived from the port rather than the environment name, so the generic "puerto"
    ''' branch runs only if PuertoMysqlEntornoActual returns a value other than the two it currently
    ''' produces.
    ''' </summary>
    Public Function EtiquetaEntornoPuerto() As String
        Dim puerto As Integer = PuertoMysqlEntornoActual()
        If puerto = 41306 Then
            Return "PRE (" & puerto.ToString(CultureInfo.InvariantCulture) & ")"
        ElseIf puerto = 23306 Then
            Return "PRO (" & puerto.ToString(CultureInfo.InvariantCulture) & ")"
        End If
        Return "puerto " & puerto.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' FormD decomposition splits an accented letter into its base letter plus a combining mark,
    ''' and dropping NonSpacingMark characters keeps only the base, e.g. "PRE-PRODUCCIÓN" becomes
    ''' "PRE-PRODUCCION"; null or whitespace input returns "".
    ''' </summary>
    Private Function NormalizarEntorno(s As String) As String
        If String.IsNullOrWhiteSpace(s) Then Return ""
        Dim sb As New StringBuilder()
        Dim normalizado As String = s.Trim().ToUpperInvariant().Normalize(NormalizationForm.FormD)
        For Each ch As Char In normalizado
            If CharUnicodeInfo.GetUnicodeCategory(ch) <> UnicodeCategory.NonSpacingMark Then
                sb.Append(ch)
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Used in ClaveAes only when no JSON phrase exists, where it is joined with the user and
    ''' machine names, so the resulting key differs per user and per machine.
    ''' </summary>
    Private Const SemillaFallback As String = "JalnoVio|lornerel-cred-v1"

    ''' <summary>
    ''' Upsert keyed on cod_empleado: a non-empty password is encrypted anew, an empty one keeps the
    ''' stored ciphertext unchanged, and with neither available it throws before writing anything.
    ''' </summary>
    Public Sub Guardar(codEmpleado As Integer, username As String, passwordPlano As String, autoAutorizar15Min As Boolean, activo As Boolean, Optional cnxExterna As Conexion = Nothing)
        If codEmpleado <= 0 Then Throw New ArgumentException("cod_empleado inválido")
        If String.IsNullOrWhiteSpace(username) Then Throw New ArgumentException("Usuario LorneRel obligatorio")

        ' When a caller passes a connection it is used as it is and never closed here; otherwise a
        ' new one is opened and then closed in Finally.
        Dim usarExterna As Boolean = cnxExterna IsNot Nothing
        Dim cnx As Conexion = If(cnxExterna, New Conexion(Nothing))
        Try
            If Not usarExterna AndAlso Not cnx.IsOpen Then cnx.AbrirConexion(True)

            Dim existeFila As Boolean = False
            Dim hashExistente As String = Nothing
            ' The lookup ignores f_eliminar, so a soft-deleted row counts as existing, while a row
            ' whose ep_password_enc is NULL is treated as absent and takes the INSERT branch.
            Using cmdExist As New MySqlCommand("SELECT ep_password_enc FROM DodoM_lornerel_credenciales_usuario WHERE cod_empleado = @c LIMIT 1", cnx.conexion)
                cmdExist.Parameters.AddWithValue("@c", codEmpleado)
                Dim o = cmdExist.ExecuteScalar()
                If o IsNot Nothing AndAlso o IsNot DBNull.Value Then
                    existeFila = True
                    hashExistente = Convert.ToString(o, CultureInfo.InvariantCulture)
                End If
            End Using

            Dim enc As String
            ' Order matters: new plaintext wins, then the existing ciphertext is reused without
            ' being decrypted, and only then is the caller asked for a password.
            If Not String.IsNullOrEmpty(passwordPlano) Then
                enc = CifrarPassword(passwordPlano)
            ElseIf existeFila AndAlso Not String.IsNullOrEmpty(hashExistente) Then
                enc = hashExistente
            Else
                Throw New InvalidOperationException("Indique la contraseña LorneRel (primera vez o para cambiarla).")
            End If

            If existeFila Then
                ' Setting f_eliminar to NULL restores a soft-deleted row, and the COALESCE calls
                ' fill creation fields only where they are still NULL, keeping original creator
                ' and date.
                Using cmd As New MySqlCommand("UPDATE DodoM_lornerel_credenciales_usuario SET ep_username=@u, ep_password_enc=@p, auto_autorizar_15min=@a, activo=@act, f_actualizado=NOW(3), e_crear=COALESCE(e_crear,@c), f_crear=COALESCE(f_crear,NOW(3)), f_eliminar=NULL WHERE cod_empleado=@c", cnx.conexion)
                    cmd.Parameters.AddWithValue("@c", codEmpleado)
                    cmd.Parameters.AddWithValue("@u", username.Trim())
                    cmd.Parameters.AddWithValue("@p", enc)
                    cmd.Parameters.AddWithValue("@a", If(autoAutorizar15Min, 1, 0))
                    cmd.Parameters.AddWithValue("@act", If(activo, 1, 0))
                    cmd.ExecuteNonQuery()
                End Using
            Else
                ' e_crear is set to the employee code itself, matching the COALESCE fallback in
                ' the UPDATE branch.
                Using cmd As New MySqlCommand("INSERT INTO DodoM_lornerel_credenciales_usuario (cod_empleado, ep_username, ep_password_enc, auto_autorizar_15min, f_actualizado, activo,   e_crear, f_crear) VALUES (@c, @u, @p, @a, NOW(3), @act, @c, NOW(3))", cnx.conexion)
                    cmd.Parameters.AddWithValue("@c", codEmpleado)
                    cmd.Parameters.AddWithValue("@u", username.Trim())
                    cmd.Parameters.AddWithValue("@p", enc)
                    cmd.Parameters.AddWithValue("@a", If(autoAutorizar15Min, 1, 0))
                    cmd.Parameters.AddWithValue("@act", If(activo, 1, 0))
                    cmd.ExecuteNonQuery()
                End Using
            End If
        Finally
            If Not usarExterna Then cnx.CerrarConexion()
        End Try
    End Sub

    ''' <summary>
    ''' Changes only the auto-authorize flag; codes of zero or less return silently, and a missing
    ''' row simply updates zero rows without error.
    ''' </summary>
    Public Sub GuardarSoloAutoFlag(codEmpleado As Integer, autoAutorizar15Min As Boolean, Optional cnxExterna As Conexion = Nothing)
        If codEmpleado <= 0 Then Exit Sub
        Dim usarExterna As Boolean = cnxExterna IsNot Nothing
        Dim cnx As Conexion = If(cnxExterna, New Conexion(Nothing))
        Try
            If Not usarExterna AndAlso Not cnx.IsOpen Then cnx.AbrirConexion(True)
            Using cmd As New MySqlCommand("UPDATE DodoM_lornerel_credenciales_usuario SET auto_autorizar_15min=@a, f_actualizado=NOW(3) WHERE cod_empleado=@c", cnx.conexion)
                cmd.Parameters.AddWithValue("@c", codEmpleado)
                cmd.Parameters.AddWithValue("@a", If(autoAutorizar15Min, 1, 0))
                cmd.ExecuteNonQuery()
            End Using
        Finally
            If Not usarExterna Then cnx.CerrarConexion()
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing for invalid codes or when no row without f_eliminar exists; NULL columns
    ''' default to auto-authorize False and activo True.
    ''' </summary>
    Public Function Cargar(codEmpleado As Integer, Optional cnxExterna As Conexion = Nothing) As CredencialLorneRel
        If codEmpleado <= 0 Then Return Nothing
        Dim usarExterna As Boolean = cnxExterna IsNot Nothing
        Dim cnx As Conexion = If(cnxExterna, New Conexion(Nothing))
        Try
            If Not usarExterna AndAlso Not cnx.IsOpen Then cnx.AbrirConexion(True)
            Using cmd As New MySqlCommand("SELECT cod_empleado, ep_username, ep_password_enc, auto_autorizar_15min, activo, f_actualizado FROM DodoM_lornerel_credenciales_usuario WHERE cod_empleado = @c AND f_eliminar IS NULL LIMIT 1", cnx.conexion)
                cmd.Parameters.AddWithValue("@c", codEmpleado)
                Using rd = cmd.ExecuteReader()
                    ' Returning inside the Using and Try blocks still disposes the reader and
                    ' command and runs Finally, closing a connection this method opened.
                    If Not rd.Read() Then Return Nothing
                    Dim enc As String = If(rd.IsDBNull(rd.GetOrdinal("ep_password_enc")), "", Convert.ToString(rd("ep_password_enc"), CultureInfo.InvariantCulture))
                    Dim plano As String = ""
                    ' Any decryption failure, such as a changed key, leaves PasswordPlano as "",
                    ' so callers cannot tell an undecryptable value from an empty one.
                    Try
                        If Not String.IsNullOrWhiteSpace(enc) Then plano = DescifrarPassword(enc)
                    Catch
                        plano = ""
                    End Try
                    Dim autoAuto As Boolean = False
                    If Not rd.IsDBNull(rd.GetOrdinal("auto_autorizar_15min")) Then
                        autoAuto = Convert.ToInt32(rd("auto_autorizar_15min"), CultureInfo.InvariantCulture) <> 0
                    End If
                    Dim activo As Boolean = True
                    If Not rd.IsDBNull(rd.GetOrdinal("activo")) Then
                        activo = Convert.ToInt32(rd("activo"), CultureInfo.InvariantCulture) <> 0
                    End If
                    Dim fAct As DateTime? = Nothing
                    If Not rd.IsDBNull(rd.GetOrdinal("f_actualizado")) Then
                        fAct = Convert.ToDateTime(rd("f_actualizado"), CultureInfo.InvariantCulture)
                    End If
                    Return New CredencialLorneRel() With {
                        .CodEmpleado = Convert.ToInt32(rd("cod_empleado"), CultureInfo.InvariantCulture),
                        .Username = Convert.ToString(rd("ep_username"), CultureInfo.InvariantCulture),
                        .PasswordPlano = plano,
                        .AutoAutorizar15Min = autoAuto,
                        .Activo = activo,
                        .FActualizado = fAct
                    }
                End Using
            End Using
        Finally
            If Not usarExterna Then cnx.CerrarConexion()
        End Try
    End Function

    ''' <summary>
    ''' Produces Base64 of a fresh random 16-byte IV followed by the ciphertext, so the same
    ''' password encrypts differently each call; with .NET's default CBC and PKCS7, an empty
    ''' password gives 16 + 16 = 32 bytes, i.e. 44 Base64 characters.
    ''' </summary>
    Public Function CifrarPassword(plano As String) As String
        If plano Is Nothing Then plano = ""
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(plano)
        Using aes As Aes = Aes.Create()
            aes.Key = ClaveAes()
            aes.GenerateIV()
            Using ms As New MemoryStream()
                ' The IV goes first so DescifrarPassword can split it off at byte 16.
                ms.Write(aes.IV, 0, aes.IV.Length)
                Using cs As New CryptoStream(ms, aes.CreateEncryptor(), CryptoStreamMode.Write)
                    cs.Write(bytes, 0, bytes.Length)
                    ' FlushFinalBlock writes the padded final block into ms before ToArray reads
                    ' it.
                    cs.FlushFinalBlock()
                End Using
                Return Convert.ToBase64String(ms.ToArray())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Inverse of CifrarPassword: non-Base64 input throws from Convert, 16 bytes or fewer throws
    ''' InvalidDataException because there is no ciphertext, and a wrong key usually surfaces as a
    ''' padding CryptographicException.
    ''' </summary>
    Public Function DescifrarPassword(encBase64 As String) As String
        Dim raw As Byte() = Convert.FromBase64String(encBase64)
        If raw Is Nothing OrElse raw.Length <= 16 Then Throw New InvalidDataException("ep_password_enc inválido")
        Using aes As Aes = Aes.Create()
            aes.Key = ClaveAes()
            Dim iv(15) As Byte
            Array.Copy(raw, 0, iv, 0, 16)
            aes.IV = iv
            ' This view starts after the 16 IV bytes, so only the ciphertext is decrypted.
            Using ms As New MemoryStream(raw, 16, raw.Length - 16)
                Using cs As New CryptoStream(ms, aes.CreateDecryptor(), CryptoStreamMode.Read)
                    Using plainMs As New MemoryStream()
                        cs.CopyTo(plainMs)
                        Return Encoding.UTF8.GetString(plainMs.ToArray())
                    End Using
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' SHA-256 always yields 32 bytes, so AES runs with a 256-bit key; changing the JSON phrase,
    ''' user name or machine name changes the key, and stored passwords then load as "".
    ''' </summary>
    Private Function ClaveAes() As Byte()
        Dim seed As String = LeerFraseCryptoJson()
        If String.IsNullOrWhiteSpace(seed) Then
            seed = Environment.UserName & "|" & Environment.MachineName & "|" & SemillaFallback
        End If
        Using sha As SHA256 = SHA256.Create()
            Return sha.ComputeHash(Encoding.UTF8.GetBytes(seed))
        End Using
    End Function

    ''' <summary>
    ''' Reads ~/.solvirel/credentials.local.json, finds the "lornerel.crypto" object and returns the
    ''' first non-blank string among key, password, token and secret, in that order; a missing file,
    ''' no match or any exception returns Nothing, which makes ClaveAes use its fallback.
    ''' </summary>
    Public Function LeerFraseCryptoJson() As String
        Try
            Dim ruta As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".solvirel", "credentials.local.json")
            If Not File.Exists(ruta) Then Return Nothing
            Dim txt As String = File.ReadAllText(ruta)
            ' [^}]* stops at the first closing brace, so a nested object inside lornerel.crypto
            ' cuts the section short.
            Dim m As Match = Regex.Match(txt, """lornerel\.crypto""\s*:\s*\{([^}]*)\}", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not m.Success Then Return Nothing
            Dim inner As String = m.Groups(1).Value
            Dim campos() As String = {"key", "password", "token", "secret"}
            For Each campo In campos
                ' Field names match case-insensitively, and a value ends at its first double
                ' quote, so escaped quotes inside it are not supported.
                Dim mk As Match = Regex.Match(inner, """" & campo & """\s*:\s*""([^""]*)""", RegexOptions.IgnoreCase)
                If mk.Success AndAlso Not String.IsNullOrWhiteSpace(mk.Groups(1).Value) Then
                    Return mk.Groups(1).Value
                End If
            Next
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Result of Cargar; PasswordPlano holds the decrypted text, or "" when nothing is stored or
    ''' decryption fails.
    ''' </summary>
    Public NotInheritable Class CredencialLorneRel
        Public Property CodEmpleado As Integer
        Public Property Username As String
        Public Property PasswordPlano As String
        Public Property AutoAutorizar15Min As Boolean
        Public Property Activo As Boolean
        Public Property FActualizado As DateTime?
    End Class
End Module

Public Module LorneRel_Preferencias
    ''' <summary>
    ''' This single authId sees the toggle without any administrator check.
    ''' </summary>
    Public Const AuthIdDemoCarlos As Integer = 5647

    ''' <summary>
    ''' Checks run in order: non-positive ids are refused, the fixed id is accepted, then the
    ''' administrator check decides, with any exception treated as no access.
    ''' </summary>
    Public Function PuedeVerToggleMostrarSubida(authId As Integer) As Boolean
        If authId <= 0 Then Return False
        If authId = AuthIdDemoCarlos Then Return True
        Try
            Return PermissionSimulacion.EmpleadoEsAdministrador(authId)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the file on every call and succeeds only if the quoted authId key is followed by true
    ''' or 1, case-insensitively; a missing file, false, 0 or a read error all give False.
    ''' </summary>
    Public Function MostrarProcesoSubida(authId As Integer) As Boolean
        If authId <= 0 Then Return False
        Try
            Dim ruta As String = RutaFichero()
            If Not File.Exists(ruta) Then Return False
            Dim json As String = File.ReadAllText(ruta, Encoding.UTF8)
            Dim clave As String = authId.ToString(CultureInfo.InvariantCulture)
            Dim m As Match = Regex.Match(json, """" & Regex.Escape(clave) & """\s*:\s*(true|1)", RegexOptions.IgnoreCase)
            Return m.Success
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the whole file: existing numeric pairs are parsed, this user's entry is set or
    ''' removed, and the map is written back sorted. Turning the option off removes the key, which
    ''' MostrarProcesoSubida reads as False.
    ''' </summary>
    Public Sub GuardarMostrarProcesoSubida(authId As Integer, valor As Boolean)
        If authId <= 0 Then Exit Sub
        Dim ruta As String = RutaFichero()
        Dim carpeta As String = Path.GetDirectoryName(ruta)
        If Not String.IsNullOrEmpty(carpeta) AndAlso Not Directory.Exists(carpeta) Then
            Directory.CreateDirectory(carpeta)
        End If

        Dim prefs As New Dictionary(Of Integer, Boolean)()
        Try
            If File.Exists(ruta) Then
                Dim json0 As String = File.ReadAllText(ruta, Encoding.UTF8)
                ' Only "digits": bool-or-0/1 pairs survive the rewrite. Any other content in the
                ' file is dropped, and a read error aborts the save.
                For Each mm As Match In Regex.Matches(json0, """(\d+)""\s*:\s*(true|false|1|0)", RegexOptions.IgnoreCase)
                    Dim k As Integer
                    If Integer.TryParse(mm.Groups(1).Value, NumberStyles.Integer, CultureInfo.InvariantCulture, k) AndAlso k > 0 Then
                        Dim vv As String = mm.Groups(2).Value
                        ' "true" in any case or "1" becomes True; "false" or "0" becomes False and
                        ' is kept as such.
                        prefs(k) = (String.Equals(vv, "true", StringComparison.OrdinalIgnoreCase) OrElse vv = "1")
                    End If
                Next
            End If
        Catch
            Throw
        End Try

        If valor Then
            prefs(authId) = True
        Else
            prefs.Remove(authId)
        End If

        ' Example: entries {12: true, 5: true} produce {, then "5": true and "12": true on
        ' separate lines joined by a comma, then }; an empty map writes just { and } on two lines.
        Dim sb As New StringBuilder()
        sb.AppendLine("{")
        Dim i As Integer = 0
        For Each kv In prefs.OrderBy(Function(x) x.Key)
            If i > 0 Then sb.AppendLine(",")
            sb.Append("  """).Append(kv.Key.ToString(CultureInfo.InvariantCulture)).Append(""": ").Append(If(kv.Value, "true", "false"))
            i += 1
        Next
        If i > 0 Then sb.AppendLine()
        sb.AppendLine("}")

        ' The content is written to a .tmp file first and then copied over the target with
        ' overwrite; UTF8Encoding(False) omits the BOM, and a failed delete only leaves the .tmp
        ' file, which the next save overwrites.
        Dim tmp As String = ruta & ".tmp"
        File.WriteAllText(tmp, sb.ToString(), New UTF8Encoding(False))
        File.Copy(tmp, ruta, True)
        Try
            File.Delete(tmp)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same .solvirel profile folder as the credentials file read by LeerFraseCryptoJson.
    ''' </summary>
    Private Function RutaFichero() As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".solvirel", "lornerel_ui_visible.json")
    End Function
End Module
