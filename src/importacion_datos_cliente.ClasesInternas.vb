' Defines private record types nested in importacion_datos_cliente, so only code inside that class
' can use them. Each type holds auto-properties and has no methods, so the logic that fills and
' reads them lives in the class's other members. Every type except FilaDiccionarioFechaEtapa is
' NotInheritable.
Imports MySqlConnector
Imports System.Text
Imports StringBuilder = System.Text.StringBuilder

Partial Public Class importacion_datos_cliente
    Private NotInheritable Class FkColumnaInfo
        Public Property Nombre As String
        Public Property TablaRef As String
        Public Property ColumnaRef As String
    End Class

    Private NotInheritable Class ColumnaTablaIdsMeta
        Public Property Nombre As String
        Public Property NombreOriginal As String
        Public Property TablaOrigen As String
        Public Property EsFecha As Boolean
    End Class

    Private NotInheritable Class FilaDiccionarioImport
        Public Property Campo As String
        Public Property TablaOrigen As String
        Public Property ColOrId As String ' ID de la tabla origen (p.ej. ID_Factura)
        Public Property ColTablaIds As String ' Columna auxiliar en TABLA_IDS (p.ej. Factura_Ids)
        Public Property ColOrLectura As String
        Public Property ColOrIdAux As String ' ID del maestro (Clientes_Ids) tipo numérico/ID
        Public Property ColOrIdAuxTablaIds As String ' Columna auxiliar espejo en TABLA_IDS (p.ej. Clientes_Ids_Ids)
        ''' <summary>
        ''' Starts as an empty list, so code can Add to it on a new instance without first checking
        ''' for Nothing.
        ''' </summary>
        Public Property ColOrIdAuxCandidatos As New List(Of String)()
        Public Property IsFecha As Boolean
        Public Property IsPrincipal As Boolean
        ''' <summary>
        ''' Defaults to 0, so rows that never set it all share order 0.
        ''' </summary>
        Public Property Orden As Integer
        ''' <summary>
        ''' Defaults to True; a row has to set it to False explicitly to turn it off.
        ''' </summary>
        Public Property UsarFiltroEliminar As Boolean = True
    End Class

    Private NotInheritable Class LorneRelConfigAuditoriaClaves
        Public Property TablaDestino As String
        Public Property CampoClave As String
        Public Property CampoFichero As String
        Public Property ColumnaDesgloseValores As String
        Public Property CampoId As String
        Public Property CampoLectura As String
        Public Property FiltroCampo1 As String
        Public Property FiltroRefCampo As String
    End Class

    Private NotInheritable Class CacheFilaDestinoDml
        Public Property Existe As Boolean
        ''' <summary>
        ''' Not initialized, so it stays Nothing until assigned, unlike the candidate list in
        ''' FilaDiccionarioImport; Existe likewise starts False.
        ''' </summary>
        Public Property Valores As Dictionary(Of String, Object)
    End Class

    Private NotInheritable Class CacheClasificacionPersistida
        Public Property HashArchivo As String
        Public Property HuellaTabla As String
        Public Property TipoResuelto As Integer
        Public Property Comentario As String
    End Class

    ''' <summary>
    ''' Carries the same fields as CacheClasificacionPersistida plus ClaveOperacion; TipoResuelto
    ''' defaults to 0 in both.
    ''' </summary>
    Private NotInheritable Class CacheClasificacionPendiente
        Public Property ClaveOperacion As String
        Public Property HashArchivo As String
        Public Property HuellaTabla As String
        Public Property TipoResuelto As Integer
        Public Property Comentario As String
    End Class

    Private NotInheritable Class GrupoLookupMasivoClasificacion
        Public Property TablaDestino As String
        Public Property ColumnaClave As String
        Public Property TieneFeliminar As Boolean
        ''' <summary>
        ''' A HashSet keeps each key once: adding "A" twice leaves Count at 1, while with the
        ''' default comparer "a" and "A" stay distinct. It is Nothing until a set is assigned.
        ''' </summary>
        Public Property Claves As HashSet(Of String)
    End Class

    ''' <summary>
    ''' Unlike the other types here, this class is not NotInheritable; IdEtapaDestino defaults to 0
    ''' until set.
    ''' </summary>
    Private Class FilaDiccionarioFechaEtapa
        Public Property Campo As String
        Public Property TablaDestino As String
        Public Property ColValorFecha As String
        Public Property ColClaveEntidad As String
        Public Property ColClaveEtapa As String
        Public Property IdEtapaDestino As Integer
    End Class

    Private NotInheritable Class DecisionConflictoTemporal
        ''' <summary>
        ''' A new decision starts out choosing the file value, with AuthDecisor already non-Nothing.
        ''' </summary>
        Public Property UsarValorFichero As Boolean = True
        Public Property AuthDecisor As String = ""
        ''' <summary>
        ''' Nullable Date, so HasValue stays False until a decision date is assigned.
        ''' </summary>
        Public Property FechaDecision As Date?
    End Class

    Private NotInheritable Class CampoDmlCompanero
        Public Property Campo As String
        Public Property TablaDestino As String
        Public Property ColumnaDestino As String
        Public Property TablaMaestro As String
        Public Property ColMaestroLectura As String
        Public Property ColMaestroId As String
        Public Property ColTablaIds As String
        Public Property ColAux1 As String
        Public Property TipoDato As LorneRelTipoDatoCampo
        Public Property ColMysqlCompanero As String
    End Class

End Class
