''' <summary>
''' Holds the authentication settings for one domain: the provider that handles it, a timeout, LDAP
''' connection fields and OIDC client fields. The defaults are LDAP over SSL on port 636 with a
''' 30-second timeout.
''' </summary>
Public Class AuthDomainConfig
    Public Property Domain As String = ""
    Public Property ProviderId As Integer
    Public Property ProviderName As String = ""
    Public Property ProviderType As AuthProviderType = AuthProviderType.Unknown
    Public Property UserOrigin As AuthUserOrigin = AuthUserOrigin.Unknown
    Public Property TimeoutSeconds As Integer = 30

    Public Property LdapHost As String = ""
    Public Property LdapPort As Integer = 636
    Public Property LdapUseSsl As Boolean = True

    Public Property OidcAuthority As String = ""
    Public Property OidcClientId As String = ""
    Public Property OidcTenantId As String = ""
End Class
