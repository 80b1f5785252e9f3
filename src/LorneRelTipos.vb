''' <summary>Tipo de dato de un campo del catálogo de importación (columna tipo_dato del diccionario).</summary>
Public Enum LorneRelTipoDatoCampo
    Texto = 0
    Entero = 1
    [Decimal] = 2
    Fecha = 3
    Booleano = 4
End Enum

''' <summary>Operación DML propuesta para una fila destino de la importación.</summary>
Public Enum LorneRelTipoOperacionDml
    Ninguna = 0
    Insert = 1
    Update = 2
End Enum

''' <summary>Posición del campo clave de emparejamiento (ObtenerCamposClaveEmparejamientoImportacion) en ficheros WDUMP.</summary>
Public Enum ModoImportacionWdump
    ClaveIsoNumber = 0
    ClaveUnion = 1
End Enum

''' <summary>Tipo y formato de un campo del catálogo, leídos del diccionario de importación.</summary>
Public Class LorneRelTipoCampoCatalogo
    Public Property Tipo As LorneRelTipoDatoCampo = LorneRelTipoDatoCampo.Texto
    Public Property Formato As String
End Class

''' <summary>
''' Resumen del casamiento de control IDs de un fichero: detalle fila a fila (tabla CSV frente a
''' tabla ids) y recuento de filas sin casar.
''' </summary>
Public Class LorneRelResumenConflictosControlIds
    Public Property IdFichero As Long
    Public Property Detalle As DataTable
    Public Property TotalFilas As Integer
    Public Property TotalSinCasar As Integer
End Class
