''' <summary>
''' Plain containers used around an import preflight: a field-to-destination mapping, row progress
''' counters, the outcome of a staging review, and a preflight result. The result keeps named
''' DataTables in a case-insensitive dictionary, and ObtenerTabla reads from it by block name.
''' </summary>
Public Class LorneRelMapeoCampoDestino
    Public Property CampoFichero As String
    Public Property TablaOrigen As String
    Public Property CampoLectura As String
    Public Property CampoId As String
    Public Property CampoTablaIds As String
    Public Property FiltroCampo1 As String
    Public Property FiltroRefCampo As String
    ''' <summary>
    ''' Starts at 9999 when no order is assigned.
    ''' </summary>
    Public Property OrdenResolucion As Integer = 9999
    Public Property ClavesDestinoAuxiliares As List(Of String) = New List(Of String)
    Public Property MapeoAuxDestinoATablaIds As Dictionary(Of String, String) =
        New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Property TipoDato As LorneRelTipoDatoCampo = LorneRelTipoDatoCampo.Texto
    Public Property Formato As String
    Public Property ModoDml As String
    ''' <summary>
    ''' Nullable, so "no stage" stays distinct from stage 0.
    ''' </summary>
    Public Property IdEtapaDestino As Integer?
End Class

Public Class LorneRelProgresoFilas
    Public Property Actual As Integer
    Public Property Total As Integer
    Public Property Etapa As String
End Class

Public Class LorneRelRevisionFase1Staging
    Public Property IdFichero As Long
    Public Property EstadoEnBaseDatos As String
    Public Property FilasEnDesglose As Integer
    Public Property FilasEnValores As Integer
    Public Property ValoresCoincidenConDesglose As Boolean
    Public Property Fase1StagingCompletamenteOk As Boolean
    Public Property SugiereCompletarSubfaseValores As Boolean
    Public Property Detalle As String
End Class

Public Class LorneRelPreflightImportacionResultado
    Public Property IdFichero As Long
    Public Property IdAsunto As Integer
    Public Property TablaCsv As String
    Public Property TablaIds As String
    Public Property Ok As Boolean
    Public Property Mensaje As String
    Public Property TotalResultSets As Integer
    ''' <summary>
    ''' Block names are matched case-insensitively, so "Resumen" and "RESUMEN" find the same table.
    ''' </summary>
    Public Property Tablas As Dictionary(Of String, DataTable) =
        New Dictionary(Of String, DataTable)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Looks up a block's table by name and returns Nothing instead of throwing when it cannot.
    ''' </summary>
    Public Function ObtenerTabla(nombreBloque As String) As DataTable
        ' A Nothing, empty or blank name returns Nothing at once, so Trim below never runs on
        ' Nothing.
        If String.IsNullOrWhiteSpace(nombreBloque) Then Return Nothing

        Dim dt As DataTable = Nothing

        ' Tablas has a public setter and may be set to Nothing, in which case the lookup is
        ' skipped.
        If Tablas IsNot Nothing AndAlso
           Tablas.TryGetValue(nombreBloque.Trim(), dt) Then
            Return dt
        End If

        ' A missing block gives Nothing rather than an exception, so callers must check the
        ' result.
        Return Nothing
    End Function
End Class
