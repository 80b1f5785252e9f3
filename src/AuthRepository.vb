' Reads and writes the authentication tables of a MySQL database through MySqlConnector. It
' resolves which identity provider serves an email domain, maps a login email to an internal
' employee code, checks and records externally authorized accounts, and creates employee rows for
' external users. Every public method opens its own Conexion, checks IsOpen and closes it in
' Finally, so calls share no connection or state. Schema probes against information_schema
' (ExisteColumna, EsColumnaGenerada, ObtenerLongitudMaxColumna) let the writes adapt to which
' columns exist, which are generated and how long text may be. The Resolve* lookups swallow errors
' and return Nothing, 0 or an empty result, while ResolverEmpleadoPorDni and the write methods
' return False with a message in a ByRef string.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports MySqlConnector
''' <summary>
''' The class declares no fields, so one instance can serve any number of calls; each public method
''' manages the lifetime of its own connection.
''' </summary>
Public Class AuthRepository

    ''' <summary>
    ''' Picks the provider configuration for internal users: the active domain with origin
    ''' 'INTERNO_ZIMBRA' and the lowest id_dominio, provided its provider is also active. A
    ''' connection that does not open, no qualifying row and any exception all return Nothing, so
    ''' callers cannot tell those cases apart.
    ''' </summary>
    Public Function ResolveDefaultInternalDomainConfiguration() As AuthDomainConfig
        Dim cnx As Conexion = Nothing

        Try
            cnx = New Conexion()
            cnx.AbrirConexion(False)
            ' A connection that did not open ends the lookup before any command is built; the
            ' Finally block still calls CerrarConexion.
            If Not cnx.IsOpen() Then Return Nothing

            ' The selected column names must match the names MapConfigFromReader reads; if one is
            ' missing the mapping throws, and the Catch turns that into Nothing. ORDER BY
            ' id_dominio with LIMIT 1 makes the choice repeatable when several internal domains
            ' are active.
            Dim sql As String = "SELECT d.dominio_norm, d.origen_usuario, p.id_proveedor, p.nombre, p.tipo, " &
                "p.timeout_segundos, p.ldap_host, p.ldap_port, p.ldap_ssl, " &
                "p.oidc_authority, p.oidc_client_id, p.oidc_tenant_id " &
                "FROM auth_dominios d " &
                "INNER JOIN auth_proveedores p ON p.id_proveedor = d.id_proveedor " &
                "WHERE d.origen_usuario = 'INTERNO_ZIMBRA' " &
                "AND d.activo = 1 " &
                "AND p.activo = 1 " &
                "ORDER BY d.id_dominio ASC " &
                "LIMIT 1"

            Using cmd As New MySqlCommand(sql, cnx.conexion)
                Using lect As MySqlDataReader = cmd.ExecuteReader()
                    ' Only the first row is mapped, and the mapping must happen inside the Using
                    ' while the reader is still open.
                    If Not lect.Read() Then Return Nothing
                    Return MapConfigFromReader(lect)
                End Using
            End Using
        Catch
            ' Any error, including a failed cast inside the mapping, is reported as Nothing.
            Return Nothing
        Finally
            ' Runs on every exit path, including the early Returns inside the Using blocks, so the
            ' connection is closed whenever it was created.
            If cnx IsNot Nothing Then cnx.CerrarConexion()
        End Try
    End Function

    ''' <summary>
    ''' Looks up the active provider configuration for one email domain. Null or blank input returns
    ''' Nothing without touching the database. Otherwise the input is trimmed and lowercased, so '
    ''' Ejemplo.COM ' becomes 'ejemplo.com', and compared with dominio_norm by plain equality, so
    ''' that column must hold the same normalized form.
    ''' </summary>
    Public Function ResolveDomainConfiguration(domain As String) As AuthDomainConfig
        If String.IsNullOrWhiteSpace(domain) Then Return Nothing

        Dim d As String = domain.Trim().ToLowerInvariant()
        Dim cnx As Conexion = Nothing

        Try
            cnx = New Conexion()
            cnx.AbrirConexion(False)
            If Not cnx.IsOpen() Then Return Nothing

            ' This query has no ORDER BY, so when several active rows share one domain, LIMIT 1
            ' returns whichever row the server yields first.
            Dim sql As String = "SELECT d.dominio_norm, d.origen_usuario, p.id_proveedor, p.nombre, p.tipo, " &
                "p.timeout_segundos, p.ldap_host, p.ldap_port, p.ldap_ssl, " &
                "p.oidc_authority, p.oidc_client_id, p.oidc_tenant_id " &
                "FROM auth_dominios d " &
                "INNER JOIN auth_proveedores p ON p.id_proveedor = d.id_proveedor " &
                "WHERE d.dominio_norm = @dominio " &
                "AND d.activo = 1 " &
                "AND p.activo = 1 " &
                "LIMIT 1"

            Using cmd As New MySqlCommand(sql, cnx.conexion)
                ' The normalized domain is bound as a parameter and never spliced into the SQL
                ' text.
                cmd.Parameters.AddWithValue("@dominio", d)
                Using lect As MySqlDataReader = cmd.ExecuteReader()
                    If Not lect.Read() Then Return Nothing
                    Return MapConfigFromReader(lect)
                End Using
            End Using
        Catch
            Return Nothing
        Finally
            If cnx IsNot Nothing Then cnx.CerrarConexion()
        End Try
    End Function

    ''' <summary>
    ''' Maps a login email, or a bare user name, to an employee code through emails_zimbra. A
    ''' missing match, a NULL code, a closed connection or any error gives 0. The stored email is
    ''' compared as LOWER(TRIM(...)), but the parameter is not transformed here, so callers must
    ''' pass it already trimmed and lowercased.
    ''' </summary>
    Public Function ResolveEmpleadoInternoPorEmail(emailNormalizado As String) As Integer
        Dim cnx As Conexion = Nothing

        Try
            cnx = New Conexion()
            cnx.AbrirConexion(False)
            If Not cnx.IsOpen() Then Return 0

            ' Si hay varias filas, elegimos primero un empleado con Dodo.
            ' Si no hay Dodo, usamos cualquier otro candidato disponible.
            Dim sql As String = "SELECT e.cod_empleado " &
                "FROM empleados e " &
                "INNER JOIN emails_zimbra z ON z.id_email = e.id_email " &
                "WHERE LOWER(TRIM(z.email)) = @email " &
                "OR (LOCATE('@', @email) = 0 AND LOWER(SUBSTRING_INDEX(TRIM(z.email), '@', 1)) = @email) " &
                "ORDER BY CASE WHEN EXISTS (" &
                "  SELECT 1 FROM permission_user pu " &
                "  INNER JOIN permissions p ON p.id = pu.permission_id " &
                "  WHERE pu.user_id = e.cod_empleado AND p.slug = 'acceso_jalnovio') OR EXISTS (" &
                "  SELECT 1 FROM permission_role pr " &
                "  INNER JOIN role_user ru ON ru.role_id = pr.role_id AND ru.user_id = e.cod_empleado " &
                "  INNER JOIN permissions p ON p.id = pr.permission_id " &
                "  WHERE p.slug = 'acceso_jalnovio') THEN 0 ELSE 1 END, e.cod_empleado DESC " &
                "LIMIT 1"

            Using cmd As New MySqlCommand(sql, cnx.conexion)
                cmd.Parameters.AddWithValue("@email", emailNormalizado)
                ' ExecuteScalar returns Nothing when no row matched, and a NULL cod_empleado
                ' arrives as DBNull; both become 0.
                Dim obj As Object = cmd.ExecuteScalar()
                If obj Is Nothing OrElse IsDBNull(obj) Then Return 0
                ' A value that cannot be converted to Integer throws here, and the Catch turns
                ' that into 0.
                Return CInt(obj)
            End Using
        Catch
            Return 0
        Finally
            If cnx IsNot Nothing Then cnx.CerrarConexion()
        End Try
    End Function

    ''' <summary>
    ''' Reads a flag column that may arrive as Boolean, a number or text. NULL, blank text, a
    ''' missing column or any read error fall back to valorPorDefecto. Numbers are true when
    ''' non-zero; otherwise only 'true', 'y' and 's', in any case, are true. Examples: DBNull gives
    ''' the default, '1' or '2' gives True, '0' gives False, 'S' gives True, and 'no' or 'false'
    ''' gives False.
    ''' </summary>
    Private Shared Function LeerBooleanoBd(lect As MySqlDataReader, columna As String, valorPorDefecto As Boolean) As Boolean
        Try
            Dim o As Object = lect(columna)
            If o Is Nothing OrElse IsDBNull(o) Then Return valorPorDefecto
            ' MySqlConnector can return tinyint(1) columns as Boolean, and those are taken
            ' directly without any text conversion.
            If TypeOf o Is Boolean Then Return CBool(o)
            Dim txt As String = Convert.ToString(o, CultureInfo.InvariantCulture).Trim()
            If txt.Length = 0 Then Return valorPorDefecto
            Dim n As Integer
            ' Only whole numbers parse here. A decimal such as '1.0' fails the parse, is then
            ' compared as text and yields False.
            If Integer.TryParse(txt, NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then
                Return n <> 0
            End If
            Return txt.Equals("true", StringComparison.OrdinalIgnoreCase) OrElse
                   txt.Equals("y", StringComparison.OrdinalIgnoreCase) OrElse
                   txt.Equals("s", StringComparison.OrdinalIgnoreCase)
        Catch
            Return valorPorDefecto
        End Try
    End Function

    ''' <summary>
    ''' Builds an AuthDomainConfig from the current reader row by column name, so both SELECTs above
    ''' must expose the same twelve names. NULL text becomes an empty string. NULL numbers take
    ''' defaults: provider id 0, a 30-second timeout and LDAP port 636, the standard LDAPS port.
    ''' ldap_ssl defaults to True through LeerBooleanoBd. tipo and origen_usuario are parsed into
    ''' enums, so unexpected text becomes Unknown instead of throwing.
    ''' </summary>
    Private Function MapConfigFromReader(lect As MySqlDataReader) As AuthDomainConfig
        Return New AuthDomainConfig With {
            .Domain = If(IsDBNull(lect("dominio_norm")), "", CStr(lect("dominio_norm"))),
            .ProviderId = If(IsDBNull(lect("id_proveedor")), 0, CInt(lect("id_proveedor"))),
            .ProviderName = If(IsDBNull(lect("nombre")), "", CStr(lect("nombre"))),
            .ProviderType = ParseProviderType(If(IsDBNull(lect("tipo")), "", CStr(lect("tipo")))),
            .UserOrigin = ParseUserOrigin(If(IsDBNull(lect("origen_usuario")), "", CStr(lect("origen_usuario")))),
            .TimeoutSeconds = If(IsDBNull(lect("timeout_segundos")), 30, CInt(lect("timeout_segundos"))),
            .LdapHost = If(IsDBNull(lect("ldap_host")), "", CStr(lect("ldap_host"))),
            .LdapPort = If(IsDBNull(lect("ldap_port")), 636, CInt(lect("ldap_port"))),
            .LdapUseSsl = LeerBooleanoBd(lect, "ldap_ssl", True),
            .OidcAuthority = If(IsDBNull(lect("oidc_authority")), "", CStr(lect("oidc_authority"))),
            .OidcClientId = If(IsDBNull(lect("oidc_client_id")), "", CStr(lect("oidc_client_id"))),
            .OidcTenantId = If(IsDBNull(lect("oidc_tenant_id")), "", CStr(lect("oidc_tenant_id")))
        }
    End Function

    ''' <summary>
    ''' Busca al empleado en la tabla auth_externos_autorizados.
    ''' Devuelve el empleado y el tenant asociados al email, si los hay.
    ''' </summary>
    Public Function ResolveEmpleadoExternoAutorizado(emailNormalizado As String, providerId As Integer) As ExternalAuthorizationResult
        ' A newly constructed ExternalAuthorizationResult is the negative answer. It is returned
        ' for a closed connection, no matching row, an inactive best match and any error; only an
        ' active match fills CodEmpleado and TenantId.
        Dim cnx As Conexion = Nothing
        Dim resultado As New ExternalAuthorizationResult()

        Try
            cnx = New Conexion()
            cnx.AbrirConexion(False)
            If Not cnx.IsOpen() Then Return resultado

            Dim condicionEmail As String
            ' The match uses email_externo_norm when that column exists and otherwise normalizes
            ' email_externo in SQL; either way emailNormalizado must already be trimmed and
            ' lowercased. This probe runs before the reader opens, because the connection cannot
            ' take another command while a reader is open.
            If ExisteColumna(cnx, "auth_externos_autorizados", "email_externo_norm") Then
                condicionEmail = "a.email_externo_norm = @email"
            Else
                condicionEmail = "LOWER(TRIM(a.email_externo)) = @email"
            End If

            ' Nos aseguramos de que la fila leída tiene cod_empleado distinto de NULL
            ' y, si existe más de una coincidencia por email, priorizamos la que corresponde al mismo proveedor.
            ' Si hay varias soluciones para el mismo email (hace match en perfiles de otros proveedores), cogemos la del mismo proveedor.
            Dim sql As String = "SELECT a.id_aut_externo, a.cod_empleado, a.tenant_id, IFNULL(a.activo, 1) AS activo " & _
                                "FROM auth_externos_autorizados a " & _
                                "WHERE " & condicionEmail & " AND a.cod_empleado IS NOT NULL " & _
                                "ORDER BY CASE WHEN (a.id_proveedor IS NULL OR a.id_proveedor = @idProveedor) THEN 0 ELSE 1 END, IFNULL(a.activo, 1) DESC " & _
                                "LIMIT 1"

            Using cmd As New MySqlCommand(sql, cnx.conexion)
                cmd.Parameters.AddWithValue("@email", emailNormalizado)
                cmd.Parameters.AddWithValue("@idProveedor", providerId)
                Using lect As MySqlDataReader = cmd.ExecuteReader()
                    If Not lect.Read() Then Return resultado

                    Dim codPerfil As Integer = If(IsDBNull(lect("id_aut_externo")), 0, CInt(lect("id_aut_externo")))
                    resultado.CodEmpleado = If(IsDBNull(lect("cod_empleado")), 0, CInt(lect("cod_empleado")))
                    ' TenantId is never Nothing: a NULL tenant_id becomes an empty string, and any
                    ' other value is trimmed.
                    resultado.TenantId = If(IsDBNull(lect("tenant_id")), "", CStr(lect("tenant_id"))).Trim()
                    Dim activo As Boolean = LeerBooleanoBd(lect, "activo", True)
                    ' An inactive best match discards the code and tenant just read and skips the
                    ' update below.
                    If Not activo Then Return New ExternalAuthorizationResult()

                    ' ExisteColumna, called below, also issues commands on this connection, so it
                    ' too needs the reader closed; the enclosing Using disposing the reader again
                    ' afterwards does no harm.
                    lect.Close() ' Cerramos para poder hacer el Update posterior

                    ' Actualizamos proveedor/activo
                    Try
                        ' Runs only when both the row id and the employee code are positive. It
                        ' forces activo = 1 and, when the column exists, sets id_proveedor to the
                        ' current provider, or to NULL when providerId is 0 or less. Later calls
                        ' with the same providerId then rank this row first.
                        If codPerfil > 0 AndAlso resultado.CodEmpleado > 0 Then
                            Dim setValues As New List(Of String) From {"activo = 1"}
                            If ExisteColumna(cnx, "auth_externos_autorizados", "id_proveedor") Then
                                setValues.Add("id_proveedor = @prov")
                            End If

                            If setValues.Count > 0 Then
                                Dim sqlU As String = "UPDATE auth_externos_autorizados SET " &
                                                     String.Join(", ", setValues) &
                                                     " WHERE id_aut_externo = @id"
                                Using cmdU As New MySqlCommand(sqlU, cnx.conexion)
                                    cmdU.Parameters.AddWithValue("@id", codPerfil)
                                    If ExisteColumna(cnx, "auth_externos_autorizados", "id_proveedor") Then
                                        ' @prov is added only when the column was found, so the
                                        ' parameters match the SET list; the probe is issued again
                                        ' rather than reusing the earlier result.
                                        cmdU.Parameters.AddWithValue("@prov", If(providerId > 0, CType(providerId, Object), DBNull.Value))
                                    End If
                                    cmdU.ExecuteNonQuery()
                                End Using
                            End If
                        End If
                    Catch
                        ' La autorización ya leída sigue siendo válida aunque falle la actualización.
                    End Try
                End Using
                ' Reached only after an active row was read; whether the update succeeded does not
                ' change the returned code or tenant.
                Return resultado
            End Using
        Catch
            ' Any failure before or during the read, such as a failed cast of id_aut_externo or
            ' cod_empleado, gives the empty result.
            Return New ExternalAuthorizationResult()
        Finally
            If cnx IsNot Nothing Then cnx.CerrarConexion()
        End Try
    End Function

    ''' <summary>
    ''' Matching ignores case and surrounding spaces: ' ldap ' gives Ldap and 'microsoft_oidc' gives
    ''' MicrosoftOidc. Empty text, which is what NULL becomes in MapConfigFromReader, and any other
    ''' value give Unknown.
    ''' </summary>
    Private Shared Function ParseProviderType(raw As String) As AuthProviderType
        Select Case raw.Trim().ToUpperInvariant()
            Case "LDAP"
                Return AuthProviderType.Ldap
            Case "MICROSOFT_OIDC"
                Return AuthProviderType.MicrosoftOidc
            Case Else
                Return AuthProviderType.Unknown
        End Select
    End Function

    ''' <summary>
    ''' Matching ignores case and surrounding spaces: 'interno_zimbra' gives InternoZimbra and
    ''' 'externo_autorizado' gives ExternoAutorizado. Empty or any other text gives Unknown.
    ''' </summary>
    Private Shared Function ParseUserOrigin(raw As String) As AuthUserOrigin
        Select Case raw.Trim().ToUpperInvariant()
            Case "INTERNO_ZIMBRA"
                Return AuthUserOrigin.InternoZimbra
            Case "EXTERNO_AUTORIZADO"
                Return AuthUserOrigin.ExternoAutorizado
            Case Else
                Return AuthUserOrigin.Unknown
        End Select
    End Function

    ''' <summary>
    ''' Nothing, empty and all-whitespace input become ''. Other input is only trimmed, so case and
    ''' inner spaces are kept, and callers lowercase separately where they need to.
    ''' </summary>
    Private Shared Function NormalizarTexto(v As String) As String
        If String.IsNullOrWhiteSpace(v) Then Return ""
        Return v.Trim()
    End Function

    ''' <summary>
    ''' Uppercases the value and removes all whitespace, inner spaces included, so ' 1234 5678 z '
    ''' becomes '12345678Z'. Hyphens and other punctuation are kept, so '12345678-Z' stays as it is.
    ''' </summary>
    Private Shared Function NormalizarDni(v As String) As String
        If String.IsNullOrWhiteSpace(v) Then Return ""
        Return Regex.Replace(v.Trim().ToUpperInvariant(), "\s+", "", RegexOptions.CultureInvariant)
    End Function

    ''' <summary>
    ''' Accepts four spellings after trimming and uppercasing, with or without Ñ, so 'española' and
    ''' 'Espana' both pass. Anything else, including blank, counts as non-Spanish.
    ''' </summary>
    Private Shared Function EsNacionalidadEspanola(nacionalidad As String) As Boolean
        If String.IsNullOrWhiteSpace(nacionalidad) Then Return False
        Dim n As String = nacionalidad.Trim().ToUpperInvariant()
        Return n = "ESPANOLA" OrElse n = "ESPAÑOLA" OrElse n = "ESPAÑA" OrElse n = "ESPANA"
    End Function

    ''' <summary>
    ''' Checks information_schema for the column in the current database, DATABASE(). Callers inside
    ''' a transaction must pass tx, because MySqlConnector rejects a command on a connection with an
    ''' active transaction unless the command's Transaction is set. Results are not cached, so every
    ''' check is another round trip.
    ''' </summary>
    Private Shared Function ExisteColumna(cnx As Conexion, tabla As String, columna As String, Optional tx As MySqlTransaction = Nothing) As Boolean
        Using cmd As New MySqlCommand(
                "SELECT 1 FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE() " &
                "AND TABLE_NAME = @t AND COLUMN_NAME = @c LIMIT 1", cnx.conexion)
            If tx IsNot Nothing Then cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@t", tabla)
            cmd.Parameters.AddWithValue("@c", columna)
            Dim o As Object = cmd.ExecuteScalar()
            ' A returned row means the column exists; with no row, ExecuteScalar gives Nothing and
            ' the result is False.
            Return o IsNot Nothing AndAlso Not o Is DBNull.Value
        End Using
    End Function

    ''' <summary>
    ''' Reads the EXTRA column, which MySQL fills with 'VIRTUAL GENERATED' or 'STORED GENERATED' for
    ''' generated columns. MySQL rejects explicit values for generated columns, so this lets the
    ''' insert skip them. A missing column, or an EXTRA without that word (such as auto_increment),
    ''' gives False.
    ''' </summary>
    Private Shared Function EsColumnaGenerada(cnx As Conexion, tabla As String, columna As String, Optional tx As MySqlTransaction = Nothing) As Boolean
        Using cmd As New MySqlCommand(
                "SELECT EXTRA FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE() " &
                "AND TABLE_NAME = @t AND COLUMN_NAME = @c LIMIT 1", cnx.conexion)
            If tx IsNot Nothing Then cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@t", tabla)
            cmd.Parameters.AddWithValue("@c", columna)
            Dim o As Object = cmd.ExecuteScalar()
            If o Is Nothing OrElse o Is DBNull.Value Then Return False

            Dim extra As String = Convert.ToString(o, CultureInfo.InvariantCulture)
            If String.IsNullOrWhiteSpace(extra) Then Return False

            ' Cubre: STORED GENERATED, VIRTUAL GENERATED, GENERATED ALWAYS, etc.
            Return extra.IndexOf("GENERATED", StringComparison.OrdinalIgnoreCase) >= 0
        End Using
    End Function

    ''' <summary>
    ''' True only for a column that exists and is not generated; the two probes run as separate
    ''' queries under the same tx.
    ''' </summary>
    Private Shared Function EsColumnaEditable(cnx As Conexion, tabla As String, columna As String, Optional tx As MySqlTransaction = Nothing) As Boolean
        Return ExisteColumna(cnx, tabla, columna, tx) AndAlso Not EsColumnaGenerada(cnx, tabla, columna, tx)
    End Function

    ''' <summary>
    ''' Returns the declared character length. A missing column gives 0, and so does a non-character
    ''' column, since CHARACTER_MAXIMUM_LENGTH is NULL for numbers and dates. A 0 result turns off
    ''' truncation in AjustarTextoAColumna.
    ''' </summary>
    Private Shared Function ObtenerLongitudMaxColumna(cnx As Conexion, tabla As String, columna As String, Optional tx As MySqlTransaction = Nothing) As Integer
        Using cmd As New MySqlCommand(
                "SELECT CHARACTER_MAXIMUM_LENGTH FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE() " &
                "AND TABLE_NAME = @t AND COLUMN_NAME = @c LIMIT 1", cnx.conexion)
            If tx IsNot Nothing Then cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@t", tabla)
            cmd.Parameters.AddWithValue("@c", columna)
            Dim o As Object = cmd.ExecuteScalar()
            If o Is Nothing OrElse o Is DBNull.Value Then Return 0
            Return Convert.ToInt32(o, CultureInfo.InvariantCulture)
        End Using
    End Function

    ''' <summary>
    ''' Cuts text to the column's declared length so the insert does not fail on an over-long value,
    ''' and turns Nothing into ''. Example: a 15-character value for a varchar(10) column returns
    ''' its first 10 characters; when maxLen is 0 the value is returned whole.
    ''' </summary>
    Private Shared Function AjustarTextoAColumna(cnx As Conexion, tabla As String, columna As String, valor As String, Optional tx As MySqlTransaction = Nothing) As String
        Dim txt As String = If(valor, "")
        Dim maxLen As Integer = ObtenerLongitudMaxColumna(cnx, tabla, columna, tx)
        If maxLen > 0 AndAlso txt.Length > maxLen Then
            Return txt.Substring(0, maxLen)
        End If
        Return txt
    End Function

    ''' <summary>
    ''' Finds an employee by identity document in whichever of dni_sf, dni_x and dni exist, joining
    ''' the checks with OR. Stored values are trimmed and uppercased but keep inner spaces, so the
    ''' argument must already be in NormalizarDni form. With several matches the highest
    ''' cod_empleado wins. Blank input, no DNI column or no match returns 0.
    ''' </summary>
    Private Shared Function BuscarCodEmpleadoPorDni(cnx As Conexion, dniNormalizado As String, Optional tx As MySqlTransaction = Nothing) As Integer
        If String.IsNullOrWhiteSpace(dniNormalizado) Then Return 0

        Dim condiciones As New List(Of String)
        If ExisteColumna(cnx, "empleados", "dni_sf", tx) Then
            condiciones.Add("UPPER(TRIM(IFNULL(dni_sf,''))) = @dni")
        End If
        If ExisteColumna(cnx, "empleados", "dni_x", tx) Then
            condiciones.Add("UPPER(TRIM(IFNULL(dni_x,''))) = @dni")
        End If
        If ExisteColumna(cnx, "empleados", "dni", tx) Then
            condiciones.Add("UPPER(TRIM(IFNULL(dni,''))) = @dni")
        End If
        ' Without this guard the WHERE clause would be an empty '()' and the query would fail.
        If condiciones.Count = 0 Then Return 0

        Dim sql As String = "SELECT cod_empleado FROM empleados WHERE (" & String.Join(" OR ", condiciones) & ") ORDER BY cod_empleado DESC LIMIT 1"
        Using cmd As New MySqlCommand(sql, cnx.conexion)
            If tx IsNot Nothing Then cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@dni", dniNormalizado)
            Dim obj As Object = cmd.ExecuteScalar()
            If obj Is Nothing OrElse obj Is DBNull.Value Then Return 0
            Return CInt(obj)
        End Using
    End Function

    ''' <summary>
    ''' True means the lookup ran, not that an employee was found: no match returns True with
    ''' codEmpleado 0. False comes with mensajeError for a blank DNI, a closed connection or a query
    ''' error. Example: ' 1234 5678 z ' is looked up as '12345678Z'.
    ''' </summary>
    Public Function ResolverEmpleadoPorDni(dniSf As String, ByRef codEmpleado As Integer, ByRef mensajeError As String) As Boolean
        codEmpleado = 0
        mensajeError = ""

        Dim dniNorm As String = NormalizarDni(dniSf)
        If dniNorm.Length = 0 Then
            mensajeError = "DNI/NIE vacío."
            Return False
        End If

        Dim cnx As Conexion = Nothing
        Try
            cnx = New Conexion()
            cnx.AbrirConexion(False)
            If Not cnx.IsOpen() Then
                mensajeError = "No se pudo abrir conexión con la base de datos."
                Return False
            End If

            ' Called without a transaction, so the schema probes and the lookup run as plain
            ' commands.
            codEmpleado = BuscarCodEmpleadoPorDni(cnx, dniNorm)
            Return True
        Catch ex As Exception
            mensajeError = "Error consultando DNI/NIE en empleados: " & ex.Message
            Return False
        Finally
            If cnx IsNot Nothing Then cnx.CerrarConexion()
        End Try
    End Function

    ''' <summary>
    ''' Records an external email for an employee inside a transaction of its own. It needs a
    ''' non-blank email and codEmpleado above 0. Email and dominio are trimmed and lowercased before
    ''' the shared helper runs, and a Nothing dominio becomes ''.
    ''' </summary>
    Public Function RegistrarExternoAutorizadoPendiente(emailExterno As String,
                                                        codEmpleado As Integer,
                                                        providerId As Integer,
                                                        tenantId As String,
                                                        dominio As String,
                                                        ByRef mensajeError As String) As Boolean
        mensajeError = ""

        If String.IsNullOrWhiteSpace(emailExterno) OrElse codEmpleado <= 0 Then
            mensajeError = "Datos insuficientes para registrar externo autorizado pendiente."
            Return False
        End If

        Dim cnx As Conexion = Nothing
        Try
            cnx = New Conexion()
            cnx.AbrirConexion(False)
            If Not cnx.IsOpen() Then
                mensajeError = "No se pudo abrir conexión con la base de datos."
                Return False
            End If

            ' The existence check and the insert or update that follows commit or roll back
            ' together.
            Using tx = cnx.conexion.BeginTransaction()
                If Not RegistrarExternoPendienteAutorizacion(cnx, tx, emailExterno.Trim().ToLowerInvariant(), codEmpleado, providerId, tenantId, (If(dominio, "").Trim().ToLowerInvariant()), mensajeError) Then
                    ' The helper catches its own errors and reports them through mensajeError, so
                    ' after a False the message is still there for the caller.
                    tx.Rollback()
                    Return False
                End If
                tx.Commit()
            End Using

            Return True
        Catch ex As Exception
            mensajeError = "Error registrando externo autorizado pendiente: " & ex.Message
            Return False
        Finally
            If cnx IsNot Nothing Then cnx.CerrarConexion()
        End Try
    End Function

    ''' <summary>
    ''' Creates or reuses an employees row for an external user, then records the external email.
    ''' The first transaction reuses an employee found by DNI or inserts a new one. The second
    ''' transaction calls RegistrarExternoPendienteAutorizacion. Because the first is committed
    ''' before the second starts, a failure in the second leaves the employee row in place and
    ''' returns False with an 'Empleado creado' message.
    ''' </summary>
    Public Function CrearEmpleadoExterno(emailExterno As String,
                                         nombre As String,
                                         apellidos As String,
                                         nacionalidad As String,
                                         dniSf As String,
                                         emailPersonal As String,
                                         dominio As String,
                                         providerId As Integer,
                                         tenantId As String,
                                         ByRef codEmpleadoCreado As Integer,
                                         ByRef mensajeError As String) As Boolean
        codEmpleadoCreado = 0
        mensajeError = ""

        Dim nombreNorm As String = NormalizarTexto(nombre)
        Dim apellidosNorm As String = NormalizarTexto(apellidos)
        Dim nacionalidadNorm As String = NormalizarTexto(nacionalidad)
        Dim dniNorm As String = NormalizarDni(dniSf)
        Dim emailExternoNorm As String = NormalizarTexto(emailExterno).ToLowerInvariant()
        Dim emailPersonalNorm As String = NormalizarTexto(emailPersonal).ToLowerInvariant()
        Dim dominioNorm As String = NormalizarTexto(dominio).ToLowerInvariant()

        ' Whitespace-only values count as empty after normalization; emails and domain are
        ' optional at this point.
        If nombreNorm.Length = 0 OrElse apellidosNorm.Length = 0 OrElse nacionalidadNorm.Length = 0 OrElse dniNorm.Length = 0 Then
            mensajeError = "Nombre, apellidos, nacionalidad y DNI/NIE son obligatorios."
            Return False
        End If

        ' The document is split by nationality. For Spanish nationality, dni_letra is the last
        ' letter in the document and dni_x stays empty: '12345678Z' gives 'Z', 'X1234567L' gives
        ' 'L', and a document with no letters gives an empty dni_letra. For any other nationality,
        ' dni_x holds the whole document and dni_letra is empty; in both cases dni_sf gets the
        ' full document.
        Dim esEspañola As Boolean = EsNacionalidadEspanola(nacionalidadNorm)
        Dim dniX As String = ""
        Dim dniLetra As String = ""
        If esEspañola Then
            ' [^A-Z] runs on the text NormalizarDni already uppercased; digits, punctuation and
            ' letters outside A–Z, such as Ñ, are removed.
            Dim soloLetras As String = Regex.Replace(dniNorm, "[^A-Z]", "", RegexOptions.CultureInvariant)
            dniLetra = If(soloLetras.Length > 0, soloLetras.Substring(soloLetras.Length - 1, 1), "")
            dniX = ""
        Else
            ' Ajuste solicitado: para no ESPAÑOLA, dni_x = identificador y dni_letra vacío.
            dniLetra = ""
            dniX = dniNorm
        End If

        Dim cnx As Conexion = Nothing
        Try
            cnx = New Conexion()
            cnx.AbrirConexion(False)
            If Not cnx.IsOpen() Then
                mensajeError = "No se pudo abrir conexión con la base de datos."
                Return False
            End If

            Using tx = cnx.conexion.BeginTransaction()
                ' The DNI check runs inside the transaction. An existing employee is reused as it
                ' is, with none of its fields updated, and the commit writes nothing.
                Dim codExistente As Integer = BuscarCodEmpleadoPorDni(cnx, dniNorm, tx)
                If codExistente > 0 Then
                    codEmpleadoCreado = codExistente
                    tx.Commit()
                Else
                    ' The INSERT is built from three parallel lists. columnas and valores must
                    ' keep the same order and length, and parametros must hold every @name used in
                    ' valores. A column goes in only if it exists and is not generated, and its
                    ' text is cut to the column length.
                    Dim columnas As New List(Of String)
                    Dim valores As New List(Of String)
                    Dim parametros As New List(Of MySqlParameter)

                    ' Stored as 'apellidos, nombre'; for example, apellidos 'B C' and nombre 'A'
                    ' give 'B C, A'.
                    Dim nombreCompleto As String = apellidosNorm & ", " & nombreNorm

                    If EsColumnaEditable(cnx, "empleados", "nombre", tx) Then
                        columnas.Add("nombre")
                        valores.Add("@nombre")
                        parametros.Add(New MySqlParameter("@nombre", AjustarTextoAColumna(cnx, "empleados", "nombre", nombreNorm, tx)))
                    End If
                    If EsColumnaEditable(cnx, "empleados", "apellidos", tx) Then
                        columnas.Add("apellidos")
                        valores.Add("@apellidos")
                        parametros.Add(New MySqlParameter("@apellidos", AjustarTextoAColumna(cnx, "empleados", "apellidos", apellidosNorm, tx)))
                    End If
                    If EsColumnaEditable(cnx, "empleados", "nombre_completo", tx) Then
                        columnas.Add("nombre_completo")
                        valores.Add("@nombre_completo")
                        parametros.Add(New MySqlParameter("@nombre_completo", AjustarTextoAColumna(cnx, "empleados", "nombre_completo", nombreCompleto, tx)))
                    End If
                    If EsColumnaEditable(cnx, "empleados", "nacionalidad", tx) Then
                        columnas.Add("nacionalidad")
                        valores.Add("@nacionalidad")
                        parametros.Add(New MySqlParameter("@nacionalidad", AjustarTextoAColumna(cnx, "empleados", "nacionalidad", nacionalidadNorm, tx)))
                    End If
                    If EsColumnaEditable(cnx, "empleados", "dni_sf", tx) Then
                        columnas.Add("dni_sf")
                        valores.Add("@dni_sf")
                        parametros.Add(New MySqlParameter("@dni_sf", AjustarTextoAColumna(cnx, "empleados", "dni_sf", dniNorm, tx)))
                    End If
                    If EsColumnaEditable(cnx, "empleados", "dni_x", tx) Then
                        columnas.Add("dni_x")
                        valores.Add("@dni_x")
                        parametros.Add(New MySqlParameter("@dni_x", AjustarTextoAColumna(cnx, "empleados", "dni_x", dniX, tx)))
                    End If
                    If EsColumnaEditable(cnx, "empleados", "dni_letra", tx) Then
                        columnas.Add("dni_letra")
                        valores.Add("@dni_letra")
                        parametros.Add(New MySqlParameter("@dni_letra", AjustarTextoAColumna(cnx, "empleados", "dni_letra", dniLetra, tx)))
                    End If

                    If EsColumnaEditable(cnx, "empleados", "is_origen", tx) Then
                        columnas.Add("is_origen")
                        valores.Add("@is_origen")
                        ' The fixed marker 'Dodo' is bound without length adjustment.
                        parametros.Add(New MySqlParameter("@is_origen", "Dodo"))
                    End If
                    If EsColumnaEditable(cnx, "empleados", "is_activo_doraemom", tx) Then
                        columnas.Add("is_activo_doraemom")
                        ' The literal 0 goes straight into VALUES, so no parameter is added for
                        ' this column.
                        valores.Add("0")
                    End If
                    ' Written only when a personal email was given; otherwise the column keeps its
                    ' default.
                    If emailPersonalNorm.Length > 0 AndAlso EsColumnaEditable(cnx, "empleados", "email_personal", tx) Then
                        columnas.Add("email_personal")
                        valores.Add("@email_personal")
                        parametros.Add(New MySqlParameter("@email_personal", AjustarTextoAColumna(cnx, "empleados", "email_personal", emailPersonalNorm, tx)))
                    End If


                    ' Happens only when every probed column is missing or generated.
                    If columnas.Count = 0 Then
                        mensajeError = "No se pudieron resolver columnas de inserción para la tabla empleados."
                        tx.Rollback()
                        Return False
                    End If

                    Dim sqlInsert As New StringBuilder()
                    sqlInsert.Append("INSERT INTO empleados (")
                    ' Column names are wrapped in backticks and come only from the fixed names
                    ' above, never from input.
                    sqlInsert.Append(String.Join(", ", columnas.Select(Function(c) "`" & c & "`")))
                    sqlInsert.Append(") VALUES (")
                    sqlInsert.Append(String.Join(", ", valores))
                    sqlInsert.Append(")")

                    Try
                        Using cmd As New MySqlCommand(sqlInsert.ToString(), cnx.conexion, tx)
                            cmd.Parameters.AddRange(parametros.ToArray())
                            cmd.ExecuteNonQuery()
                            ' LastInsertedId holds the AUTO_INCREMENT value of this insert; when
                            ' the table has no such column it is 0, and the DNI lookup below is
                            ' used instead.
                            codEmpleadoCreado = CInt(cmd.LastInsertedId)
                        End Using
                    Catch ex As MySqlException
                        ' MySQL error 1062 is a duplicate-key violation. The employee is then
                        ' looked up by DNI; if that finds nothing, the check below rolls back with
                        ' a message. Any other MySqlException is rethrown to the outer Catch.
                        If ex.Number = 1062 Then
                            ' Si ya existe empleado con mismo DNI, reutilizamos.
                            codEmpleadoCreado = BuscarCodEmpleadoPorDni(cnx, dniNorm, tx)
                        Else
                            Throw
                        End If
                    End Try

                    If codEmpleadoCreado <= 0 Then
                        codEmpleadoCreado = BuscarCodEmpleadoPorDni(cnx, dniNorm, tx)
                    End If
                    ' Still 0 means the row cannot be found by DNI, for example when no DNI column
                    ' exists, so the insert is rolled back.
                    If codEmpleadoCreado <= 0 Then
                        mensajeError = "No se pudo recuperar cod_empleado tras insertar el usuario externo."
                        tx.Rollback()
                        Return False
                    End If

                    tx.Commit()
                End If
            End Using

            ' The employee from the first transaction is already committed and is not undone if
            ' this step fails.
            Using tx = cnx.conexion.BeginTransaction()
                If Not RegistrarExternoPendienteAutorizacion(cnx, tx, emailExternoNorm, codEmpleadoCreado, providerId, tenantId, dominioNorm, mensajeError) Then
                    tx.Rollback()
                    ' The prefix tells the caller that the employee step succeeded and only the
                    ' registration failed.
                    If String.IsNullOrWhiteSpace(mensajeError) Then
                        mensajeError = "Empleado creado, pero no se pudo registrar en auth_externos_autorizados."
                    Else
                        mensajeError = "Empleado creado, pero falló auth_externos_autorizados: " & mensajeError
                    End If
                    Return False
                End If
                tx.Commit()
            End Using

            Return True
        Catch ex As Exception
            ' Errors from either transaction, a rethrown MySqlException or the schema probes end
            ' here. Disposing a transaction that was never committed rolls its work back.
            mensajeError = "Error insertando empleado externo: " & ex.Message
            Return False
        Finally
            If cnx IsNot Nothing Then cnx.CerrarConexion()
        End Try
    End Function

    ''' <summary>
    ''' Inserts or updates by email inside the caller's transaction. If any row already has the
    ''' email (compared trimmed and lowercased), every such row is updated; otherwise one row is
    ''' inserted. Both paths set cod_empleado and activo = 1. Where the columns exist they also set
    ''' id_proveedor (NULL when providerId is 0 or less), tenant_id (trimmed, or NULL when blank)
    ''' and observaciones. Errors return False with the exception text, leaving the rollback to the
    ''' caller.
    ''' </summary>
    Private Function RegistrarExternoPendienteAutorizacion(cnx As Conexion,
                                                           tx As MySqlTransaction,
                                                           emailExterno As String,
                                                           codEmpleado As Integer,
                                                           providerId As Integer,
                                                           tenantId As String,
                                                           dominio As String,
                                                           ByRef mensajeError As String) As Boolean
        mensajeError = ""
        ' The domain is appended to the fixed text, so dominio 'ejemplo.com' ends it with
        ' 'ejemplo.com'; an empty dominio leaves a trailing space.
        Dim observaciones As String = "perfil creado por loginen oficce 365 externo " & dominio

        Try
            ' emailExterno must already be trimmed and lowercased, since it is compared with
            ' LOWER(TRIM(email_externo)) and inserted exactly as given.
            If String.IsNullOrWhiteSpace(emailExterno) Then
                mensajeError = "email_externo vacío para auth_externos_autorizados."
                Return False
            End If

            Dim existe As Boolean = False
            ' The existence check reads email_externo, not email_externo_norm, so it works whether
            ' or not that column exists.
            Dim sqlExist As String = "SELECT id_aut_externo FROM auth_externos_autorizados WHERE LOWER(TRIM(email_externo)) = @email LIMIT 1"
            Using cmdE As New MySqlCommand(sqlExist, cnx.conexion, tx)
                cmdE.Parameters.AddWithValue("@email", emailExterno)
                Dim o As Object = cmdE.ExecuteScalar()
                existe = (o IsNot Nothing AndAlso Not o Is DBNull.Value)
            End Using

            ' The update reassigns the rows to codEmpleado and reactivates them even if they had
            ' been deactivated.
            If existe Then
                Dim updateCols As New List(Of String) From {
                    "cod_empleado = @cod",
                    "activo = 1"
                }

                If ExisteColumna(cnx, "auth_externos_autorizados", "id_proveedor", tx) Then
                    updateCols.Add("id_proveedor = @prov")
                End If
                If ExisteColumna(cnx, "auth_externos_autorizados", "tenant_id", tx) Then
                    updateCols.Add("tenant_id = @tenant")
                End If
                If ExisteColumna(cnx, "auth_externos_autorizados", "observaciones", tx) Then
                    updateCols.Add("observaciones = @obs")
                End If
                If ExisteColumna(cnx, "auth_externos_autorizados", "f_modificar", tx) Then
                    ' f_modificar is stamped only on update; the insert path leaves it to the
                    ' column default.
                    updateCols.Add("f_modificar = NOW()")
                End If

                Dim sqlU As String = "UPDATE auth_externos_autorizados SET " &
                                     String.Join(", ", updateCols) &
                                     " WHERE LOWER(TRIM(email_externo)) = @email"
                Using cmdU As New MySqlCommand(sqlU, cnx.conexion, tx)
                    cmdU.Parameters.AddWithValue("@cod", codEmpleado)
                    cmdU.Parameters.AddWithValue("@prov", If(providerId > 0, CType(providerId, Object), DBNull.Value))
                    cmdU.Parameters.AddWithValue("@tenant", If(Not String.IsNullOrWhiteSpace(tenantId), tenantId.Trim(), CType(DBNull.Value, Object)))
                    cmdU.Parameters.AddWithValue("@obs", observaciones)
                    cmdU.Parameters.AddWithValue("@email", emailExterno)
                    cmdU.ExecuteNonQuery()
                End Using
                Return True
            End If

            ' email_externo, cod_empleado and activo are written without probing, while the other
            ' columns are probed first. activo is the literal 1 rather than a parameter.
            Dim columnasInsert As New List(Of String) From {"email_externo", "cod_empleado", "activo"}
            Dim valoresInsert As New List(Of String) From {"@email", "@cod", "1"}

            If ExisteColumna(cnx, "auth_externos_autorizados", "id_proveedor", tx) Then
                columnasInsert.Add("id_proveedor")
                valoresInsert.Add("@prov")
            End If
            If ExisteColumna(cnx, "auth_externos_autorizados", "tenant_id", tx) Then
                columnasInsert.Add("tenant_id")
                valoresInsert.Add("@tenant")
            End If
            If ExisteColumna(cnx, "auth_externos_autorizados", "observaciones", tx) Then
                columnasInsert.Add("observaciones")
                valoresInsert.Add("@obs")
            End If

            Dim sqlI As String = "INSERT INTO auth_externos_autorizados (" &
                                 String.Join(", ", columnasInsert.Select(Function(c) "`" & c & "`")) &
                                 ") VALUES (" &
                                 String.Join(", ", valoresInsert) &
                                 ")"
            Using cmdI As New MySqlCommand(sqlI, cnx.conexion, tx)
                cmdI.Parameters.AddWithValue("@email", emailExterno)
                cmdI.Parameters.AddWithValue("@cod", codEmpleado)
                cmdI.Parameters.AddWithValue("@prov", If(providerId > 0, CType(providerId, Object), DBNull.Value))
                cmdI.Parameters.AddWithValue("@tenant", If(Not String.IsNullOrWhiteSpace(tenantId), tenantId.Trim(), CType(DBNull.Value, Object)))
                cmdI.Parameters.AddWithValue("@obs", observaciones)
                cmdI.ExecuteNonQuery()
            End Using
            Return True
        Catch ex As Exception
            mensajeError = ex.Message
            Return False
        End Try
    End Function

End Class
