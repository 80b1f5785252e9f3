''' <summary>
''' Proveedor de autenticación de un dominio (columna de auth_proveedores: LDAP / MICROSOFT_OIDC).
''' </summary>
Public Enum AuthProviderType
    Unknown = 0
    Ldap = 1
    MicrosoftOidc = 2
End Enum
