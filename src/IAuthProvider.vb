''' <summary>
''' Proveedor de autenticación de un dominio (LDAP o Microsoft). AuthService elige el proveedor
''' según AuthDomainConfig.ProviderType.
''' </summary>
Public Interface IAuthProvider
    Function Authenticate(config As AuthDomainConfig, normalizedEmail As String, password As String) As AuthProviderResult
End Interface
