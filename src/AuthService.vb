''' <summary>
''' Authenticates a user by email through a provider chosen per domain, then links the authenticated
''' identity to an employee code, returning an AuthAttemptResult that holds either the outcome or
''' the reason for refusal. Login normalizes the email and resolves the domain configuration from
''' the repository, falling back to a built-in LDAP configuration. It then builds an LDAP or OIDC
''' provider, resolves the employee as internal or as an authorized external user, and checks the
''' tenant of external users. Every step of one attempt logs under the same trace id. The other
''' public methods reset their output parameters and hand the request to the repository.
''' </summary>
Public Class AuthService

    ''' <summary>
    ''' One repository instance, shared by every call made on this service instance.
    ''' </summary>
    Private ReadOnly _repo As New AuthRepository()

    Public Function Login(email As String, password As String) As AuthAttemptResult
        ' Format "N" gives 32 hex digits without hyphens, and the first 12 tag every log line of
        ' this attempt.
        Dim traceId As String = Guid.NewGuid().ToString("N").Substring(0, 12)
        ' The result starts as a failure, so each early return below reports IsSuccess False, and
        ' only the final block sets it True.
        Dim result As New AuthAttemptResult With {.IsSuccess = False, .TraceId = traceId}
        AuthDiagnostics.LogAuth(traceId, "info", "Inicio de autenticacion.")

        ' A whitespace-only email normalizes to "" and is rejected here; the password is checked
        ' later and only for LDAP.
        email = NormalizeEmail(email)
        If String.IsNullOrWhiteSpace(email) Then
            result.ErrorMessage = "Rellene usuario (correo)."
            AuthDiagnostics.LogAuth(traceId, "warn", "Entrada invalida: usuario o password vacios.")
            Return result
        End If

        Dim domain As String = ExtractDomain(email)
        AuthDiagnostics.LogAuth(traceId, "info", "Usuario=" & email & ", dominio=" & If(String.IsNullOrWhiteSpace(domain), "(sin dominio)", domain))
        Dim domainConfig As AuthDomainConfig = Nothing

        ' An email without a domain resolves the default internal configuration instead of a
        ' domain lookup.
        If Not String.IsNullOrWhiteSpace(domain) Then
            domainConfig = _repo.ResolveDomainConfiguration(domain)
        Else
            domainConfig = _repo.ResolveDefaultInternalDomainConfiguration()
        End If

        If domainConfig Is Nothing Then
            ' The fallback applies only when there is no domain or the domain is the legacy
            ' internal one; any other unresolved domain stays Nothing and is refused below.
            If String.IsNullOrWhiteSpace(domain) OrElse String.Equals(domain, "empresa.example", StringComparison.OrdinalIgnoreCase) Then
                domainConfig = BuildLegacyInternalFallback()
                AuthDiagnostics.LogAuth(traceId, "warn", "Aplicado fallback interno LDAP por falta de configuracion de dominio.")
            End If
        End If

        ' A configuration whose provider type or user origin is Unknown is treated the same as no
        ' configuration.
        If domainConfig Is Nothing OrElse domainConfig.ProviderType = AuthProviderType.Unknown OrElse domainConfig.UserOrigin = AuthUserOrigin.Unknown Then
            result.ErrorMessage = "Dominio no autorizado para iniciar sesión."
            AuthDiagnostics.LogAuth(traceId, "warn", "Dominio no autorizado o configuracion incompleta.")
            Return result
        End If

        ' OIDC logins may continue with an empty password; LDAP logins cannot.
        If domainConfig.ProviderType = AuthProviderType.Ldap AndAlso String.IsNullOrWhiteSpace(password) Then
            result.ErrorMessage = "Rellene contraseña para el inicio de sesión LDAP."
            AuthDiagnostics.LogAuth(traceId, "warn", "Entrada invalida: password vacio para proveedor LDAP.")
            Return result
        End If

        AuthDiagnostics.LogAuth(traceId, "info", "Proveedor=" & domainConfig.ProviderType.ToString() & ", origen=" & domainConfig.UserOrigin.ToString())
        If domainConfig.ProviderType = AuthProviderType.MicrosoftOidc Then
            AuthDiagnostics.LogAuth(traceId, "info", "OIDC config: authority=" & domainConfig.OidcAuthority & ", timeout=" & domainConfig.TimeoutSeconds.ToString())
        End If
        ' BuildProvider returns Nothing for any type except Ldap and MicrosoftOidc, so other enum
        ' values that pass the check above stop here.
        Dim provider As IAuthProvider = BuildProvider(domainConfig.ProviderType)
        If provider Is Nothing Then
            result.ErrorMessage = "Proveedor de autenticación no soportado."
            AuthDiagnostics.LogAuth(traceId, "error", "Proveedor no soportado: " & domainConfig.ProviderType.ToString())
            Return result
        End If

        ' The provider receives the normalized email and the password as typed.
        Dim providerResult As AuthProviderResult = provider.Authenticate(domainConfig, email, password)
        If providerResult Is Nothing OrElse Not providerResult.IsSuccess Then
            ' If the provider returned no result or no message, a generic message is used instead.
            result.ErrorMessage = If(providerResult Is Nothing OrElse String.IsNullOrWhiteSpace(providerResult.ErrorMessage),
                                     "No se pudo completar el inicio de sesión.",
                                     providerResult.ErrorMessage)
            result.ProviderType = domainConfig.ProviderType
            AuthDiagnostics.LogAuth(traceId, "warn", "Fallo autenticacion proveedor: " & result.ErrorMessage)
            Return result
        End If
        AuthDiagnostics.LogAuth(traceId, "info", "Autenticacion proveedor OK.")

        ' The provider's own normalized email is preferred for the employee lookup, and the typed
        ' email is used when it is empty.
        Dim mappingEmail As String = NormalizeEmail(providerResult.NormalizedEmail)
        If String.IsNullOrWhiteSpace(mappingEmail) Then
            mappingEmail = email
        End If

        Dim codEmpleado As Integer = 0
        Dim tenantIdAutorizado As String = ""
        ' The user origin decides the lookup: internal users are looked up by email alone, while
        ' external users are looked up by email plus provider id, which can also return their
        ' authorized tenant.
        Select Case domainConfig.UserOrigin
            Case AuthUserOrigin.InternoZimbra
                codEmpleado = _repo.ResolveEmpleadoInternoPorEmail(mappingEmail)
            Case AuthUserOrigin.ExternoAutorizado
                Dim authz As ExternalAuthorizationResult = _repo.ResolveEmpleadoExternoAutorizado(mappingEmail, domainConfig.ProviderId)
                If authz IsNot Nothing Then
                    codEmpleado = authz.CodEmpleado
                    ' If() turns a Nothing TenantId into "" before Trim, so Trim is never called
                    ' on Nothing.
                    tenantIdAutorizado = If(authz.TenantId, "").Trim()
                End If
            Case Else
                codEmpleado = 0
        End Select

        ' A code of zero or less means no employee link. Any origin other than InternoZimbra is
        ' flagged for external registration, with the email, tenant and provider id the
        ' registration methods below need.
        If codEmpleado <= 0 Then
            If domainConfig.UserOrigin = AuthUserOrigin.InternoZimbra Then
                result.ErrorMessage = "Usuario autenticado, pero no existe vínculo en empleados/emails_zimbra."
            Else
                result.ErrorMessage = "Usuario autenticado, pero no está autorizado en la tabla de correos externos."
                result.NeedsExternalRegistration = True
                result.ExternalEmail = mappingEmail
                result.ExternalTenantId = If(providerResult.AuthenticatedTenantId, "")
                result.ExternalProviderId = domainConfig.ProviderId
            End If
            result.ProviderType = domainConfig.ProviderType
            AuthDiagnostics.LogAuth(traceId, "warn", "Sin vinculo de empleado para usuario autenticado.")
            Return result
        End If

        If domainConfig.UserOrigin = AuthUserOrigin.ExternoAutorizado Then
            ' The per-user authorized tenant takes precedence over the domain's OidcTenantId, and
            ' the check is skipped when both are empty. For example, with a user tenant of "" and
            ' a configured "abc", the expected tenant is "abc", and a returned "ABC" matches
            ' because the comparison ignores case.
            Dim expectedTenant As String = If(String.IsNullOrWhiteSpace(tenantIdAutorizado), If(domainConfig.OidcTenantId, "").Trim(), tenantIdAutorizado)
            Dim actualTenant As String = If(providerResult.AuthenticatedTenantId, "").Trim()
            If Not String.IsNullOrWhiteSpace(expectedTenant) Then
                ' When a tenant is expected, a provider that returns none is refused rather than
                ' let through.
                If String.IsNullOrWhiteSpace(actualTenant) Then
                    result.ErrorMessage = "No se pudo determinar el tenant de Microsoft del usuario autenticado."
                    result.ProviderType = domainConfig.ProviderType
                    AuthDiagnostics.LogAuth(traceId, "warn", "Tenant requerido pero no devuelto por proveedor.")
                    Return result
                End If
                If Not String.Equals(expectedTenant, actualTenant, StringComparison.OrdinalIgnoreCase) Then
                    result.ErrorMessage = "El tenant autenticado no coincide con el tenant permitido para este acceso externo."
                    result.ProviderType = domainConfig.ProviderType
                    AuthDiagnostics.LogAuth(traceId, "warn", "Mismatch tenant. Esperado=" & expectedTenant & ", recibido=" & actualTenant)
                    Return result
                End If
            End If
        End If

        result.IsSuccess = True
        result.CodEmpleado = codEmpleado
        result.IsExternal = domainConfig.UserOrigin = AuthUserOrigin.ExternoAutorizado
        result.ProviderType = domainConfig.ProviderType
        ' The provider's LDAP bind flag is copied to the caller unchanged.
        result.UsedInsecureLdapBind = providerResult.UsedInsecureLdapBind
        AuthDiagnostics.LogAuth(traceId, "info", "Login OK. cod_empleado=" & codEmpleado.ToString() & ", externo=" & result.IsExternal.ToString())
        Return result
    End Function

    Public Function RegistrarNuevoUsuarioExterno(emailExterno As String,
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
        ' Both outputs are reset first and then passed ByRef, so the repository writes the created
        ' code and any error message straight into the caller's variables.
        codEmpleadoCreado = 0
        mensajeError = ""
        Return _repo.CrearEmpleadoExterno(emailExterno,
                                          nombre, apellidos, nacionalidad, dniSf,
                                          emailPersonal, dominio, providerId, tenantId,
                                          codEmpleadoCreado, mensajeError)
    End Function

    Public Function ResolverEmpleadoPorDni(dniSf As String, ByRef codEmpleado As Integer, ByRef mensajeError As String) As Boolean
        ' The outputs start at 0 and "" before the repository lookup fills them.
        codEmpleado = 0
        mensajeError = ""
        Return _repo.ResolverEmpleadoPorDni(dniSf, codEmpleado, mensajeError)
    End Function

    Public Function RegistrarExternoAutorizadoPendiente(emailExterno As String,
                                                        codEmpleado As Integer,
                                                        providerId As Integer,
                                                        tenantId As String,
                                                        dominio As String,
                                                        ByRef mensajeError As String) As Boolean
        ' Only the message needs resetting, because this call returns no employee code.
        mensajeError = ""
        Return _repo.RegistrarExternoAutorizadoPendiente(emailExterno, codEmpleado, providerId, tenantId, dominio, mensajeError)
    End Function

    ''' <summary>
    ''' Each login gets a new provider instance, so no provider state carries over between attempts.
    ''' </summary>
    Private Shared Function BuildProvider(providerType As AuthProviderType) As IAuthProvider
        Select Case providerType
            Case AuthProviderType.Ldap
                Return New LdapAuthProvider()
            Case AuthProviderType.MicrosoftOidc
                Return New MicrosoftOidcAuthProvider()
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Null, empty or whitespace input becomes "", and anything else is trimmed and lowercased
    ''' culture-independently.
    ''' </summary>
    Private Shared Function NormalizeEmail(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return ""
        Return value.Trim().ToLowerInvariant()
    End Function

    Private Shared Function ExtractDomain(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return ""
        Dim idx As Integer = value.LastIndexOf("@"c)
        If idx < 0 OrElse idx >= value.Length - 1 Then Return ""
        Return value.Substring(idx + 1).Trim().ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Built-in internal configuration: LDAP over SSL on port 636 with a 30-second timeout, mapping
    ''' users as InternoZimbra and setting no OIDC fields or provider id.
    ''' </summary>
    Private Shared Function BuildLegacyInternalFallback() As AuthDomainConfig
        Return New AuthDomainConfig With {
            .Domain = "empresa.example",
            .ProviderName = "LDAP EMPRESA (fallback)",
            .ProviderType = AuthProviderType.Ldap,
            .UserOrigin = AuthUserOrigin.InternoZimbra,
            .LdapHost = "mail.empresa.example",
            .LdapPort = 636,
            .LdapUseSsl = True,
            .TimeoutSeconds = 30
        }
    End Function

End Class
