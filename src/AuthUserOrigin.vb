''' <summary>
''' Origen de los usuarios de un dominio (auth_dominios: INTERNO_ZIMBRA / EXTERNO_AUTORIZADO).
''' </summary>
Public Enum AuthUserOrigin
    Unknown = 0
    InternoZimbra = 1
    ExternoAutorizado = 2
End Enum
