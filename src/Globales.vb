''' <summary>
''' Exposes one application-wide Hashtable through a public module field.
''' </summary>
Module Globales
    Public hsh_copiar_union As New Hashtable
End Module
