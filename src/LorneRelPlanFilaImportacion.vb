''' <summary>
''' Plain data holders for a proposed import plan. Each file row (LorneRelPlanFilaImportacion)
''' carries its breakdown id, its file line number and a list of proposed DML operations. Each
''' operation names a target table, the column values to write and the WHERE keys.
''' LorneRelMapeoCargaContexto groups destination mappings by field.
''' LorneRelResumenOperacionDmlVista flattens an operation into strings for display.
''' </summary>
Public Class LorneRelOperacionDmlPropuesta
    Public Property Tipo As LorneRelTipoOperacionDml = LorneRelTipoOperacionDml.Ninguna
    Public Property TablaDestino As String
    Public Property ColumnaClaveTabla As String
    ''' <summary>
    ''' Column names are keyed case-insensitively, so "Importe" and "IMPORTE" are one entry, and
    ''' adding both with Add throws.
    ''' </summary>
    Public Property ColumnasValores As Dictionary(Of String, Object) =
        New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Public Property ClavesWhere As Dictionary(Of String, Object) =
        New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Holds a destination column name that is paired with ValorFiltroReferencia below.
    ''' </summary>
    Public Property ColumnaFiltroReferenciaEnDestino As String
    Public Property ValorFiltroReferencia As Object
    Public Property IdDesglose As Long
    Public Property NumLineaFichero As Integer
    Public Property Comentario As String
End Class

Public Class LorneRelPlanFilaImportacion
    Public Property IdDesglose As Long
    Public Property NumLineaFichero As Integer
    Public Property Operaciones As List(Of LorneRelOperacionDmlPropuesta) =
        New List(Of LorneRelOperacionDmlPropuesta)
End Class

Public Class LorneRelMapeoCargaContexto
    ''' <summary>
    ''' Each field name maps to a list, so one file field can feed several destinations.
    ''' </summary>
    Public Property DestinosPorCampo As Dictionary(Of String, List(Of LorneRelMapeoCampoDestino)) =
        New Dictionary(Of String, List(Of LorneRelMapeoCampoDestino))(StringComparer.OrdinalIgnoreCase)
    Public Property CampoCatalogoPorColumnaDesglose As Dictionary(Of String, String) =
        New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
End Class

Public Class LorneRelResumenOperacionDmlVista
    Public Property NumLineaFichero As Integer
    Public Property IdDesglose As Long
    Public Property TablaDestino As String
    Public Property ClaseOperacion As String
    Public Property ColumnaClave As String
    Public Property ValorClaveResumido As String
    ''' <summary>
    ''' Text only, so the original value types are not kept in this view.
    ''' </summary>
    Public Property DetalleValores As String
    Public Property Comentario As String
End Class
