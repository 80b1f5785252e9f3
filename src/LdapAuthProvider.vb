''' <summary>
''' Validates an email and password against LDAP. It fills in host, port and scheme defaults from
''' the domain config and hands the bind to autenticarLDAP. It logs the configuration and the
''' attempt summary, then maps the outcome and the insecure-bind flag into an AuthProviderResult.
''' </summary>
Public Class LdapAuthProvider
    Implements IAuthProvider

    Public Function Authenticate(config As AuthDomainConfig, normalizedEmail As String, password As String) As AuthProviderResult Implements IAuthProvider.Authenticate
        Dim ldap As New autenticarLDAP()
        Dim ldapHost = If(String.IsNullOrWhiteSpace(config.LdapHost), "mail.directorio.example", config.LdapHost.Trim())
        ' A zero or negative port falls back to 636, so LdapPort=0 gives "host:636".
        Dim ldapPort = If(config.LdapPort <= 0, 636, config.LdapPort)
        Dim protocolo = If(config.LdapUseSsl, "LDAPS://", "LDAP://")
        AuthDiagnostics.LogAuth("ldap", "info", $"Config LDAP: {protocolo}{ldapHost}:{ldapPort} (ldap_ssl={config.LdapUseSsl}).")

        Dim ok = ldap.autenticarUsuarioLDAP(protocolo, $"{ldapHost}:{ldapPort}", normalizedEmail, password, False)

        ' The attempt summary is logged only on success, at warn level when the bind was made
        ' without security.
        If ok AndAlso Not String.IsNullOrWhiteSpace(ldap.UltimoResumenIntentos) Then
            AuthDiagnostics.LogAuth("ldap", If(ldap.UltimoBindLdapNoSeguro, "warn", "info"), $"Bind por {ldap.UltimoEndpointUsado}. Intentos:{vbCrLf}{ldap.UltimoResumenIntentos}")
        End If

        Dim result As New AuthProviderResult() With {
            .IsSuccess = ok,
            .NormalizedEmail = normalizedEmail,
            .UsedInsecureLdapBind = ldap.UltimoBindLdapNoSeguro
        }
        If Not ok Then
            ' A blank failure detail from the helper is replaced by a generic message, so
            ' ErrorMessage is never empty on failure.
            result.ErrorMessage = If(String.IsNullOrWhiteSpace(ldap.UltimoDetalleError), "No se pudo validar el usuario contra LDAP.", ldap.UltimoDetalleError)
        End If

        Return result
    End Function
End Class
