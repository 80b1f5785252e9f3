''' <summary>
''' Carries authentication outcomes at three levels: a provider's own result, an external
''' authorization that maps to an employee code and tenant, and a broader attempt result that also
''' flags pending external registration and a trace id.
''' </summary>
Public Class AuthProviderResult
    Public Property IsSuccess As Boolean
    Public Property NormalizedEmail As String = ""
    ''' <summary>
    ''' Filled only by the Microsoft OIDC provider, from the token's tenant id.
    ''' </summary>
    Public Property AuthenticatedTenantId As String = ""
    ''' <summary>
    ''' Set by the LDAP provider from the helper's insecure-bind flag; the OIDC provider leaves it
    ''' False.
    ''' </summary>
    Public Property UsedInsecureLdapBind As Boolean
    Public Property ErrorMessage As String = ""
End Class

Public Class ExternalAuthorizationResult
    Public Property CodEmpleado As Integer
    Public Property TenantId As String = ""
End Class

Public Class AuthAttemptResult
    Public Property IsSuccess As Boolean
    Public Property CodEmpleado As Integer
    Public Property IsExternal As Boolean
    Public Property ProviderType As AuthProviderType = AuthProviderType.Unknown
    Public Property UsedInsecureLdapBind As Boolean
    Public Property NeedsExternalRegistration As Boolean
    Public Property ExternalEmail As String = ""
    Public Property ExternalTenantId As String = ""
    Public Property ExternalProviderId As Integer
    Public Property ErrorMessage As String = ""
    Public Property TraceId As String = ""
End Class
