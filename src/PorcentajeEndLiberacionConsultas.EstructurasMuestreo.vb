' Groups plain data holders and two enums used by the module's sampling and marking code; none of
' them has any behavior of its own. ContextoMuestreoMarcaje bundles several lookups keyed by
' Integer or String, and the smaller structures carry per-union flags, database rows and SQL
' fragments.
Partial Public Module PorcentajeEndLiberacionConsultas

    ''' <summary>
    ''' As a Structure, a new instance has every dictionary field set to Nothing, so each must be
    ''' assigned before use; copies of the structure share the same dictionary objects.
    ''' </summary>
    Public Structure ContextoMuestreoMarcaje
        Public IdAsunto As Integer
        Public PctRxPorUnion As Dictionary(Of Integer, Decimal)
        Public PctBatchEpPorUnion As Dictionary(Of Integer, Decimal)
        Public BatchRxPorUnion As Dictionary(Of Integer, String)
        Public EnsayoUtRxPorUnion As Dictionary(Of Integer, Boolean)
        ''' <summary>
        ''' The values are structures, so a value read from this dictionary is a copy, and changing
        ''' it does not update the stored entry.
        ''' </summary>
        Public PortadorPorClaveGrupo As Dictionary(Of String, PortadorGrupoMuestreoInfo)
        Public BatchConjuntoEnsayado As Dictionary(Of String, Boolean)
        Public ConsolidacionBatchRx As Dictionary(Of String, String)
    End Structure

    Private Structure FlagsEndTtUnion
        Public TienePwht As Boolean
        Public TieneRxAtt As Boolean
        Public TieneRxDtt As Boolean
    End Structure

    Private Structure InfoUtRxUnion
        Public Auto As String
        Public Eff As String
        Public IsTT As Boolean
        Public TipoPieza As String
        Public EndAccesorio As String
    End Structure

    ''' <summary>
    ''' An unset field of this enum holds 0, which is MarcajeVista; the same holds for
    ''' AnalisisSnapshot below.
    ''' </summary>
    Private Enum ModoEnriquecimientoDetalleLong As Integer
        MarcajeVista = 0
        PrevisionObra = 1
    End Enum

    Private Structure PortadorBdMuestreoRow
        Public BatchNoEp As String
        Public IdUnion As Integer
        Public IdEnd As Integer
        Public CodEnd As String
        Public CodUnion As String
        Public EsPendiente As Boolean
        Public EsLiberada As Boolean
        Public TieneRemesa As Boolean
    End Structure

    Public Structure PortadorGrupoMuestreoInfo
        Public IdUnion As Integer
        Public CodUnion As String
        Public CodEnd As String
    End Structure

    Private Structure SqlAmbitoBatchExpr
        Public AmbitoId As String
        Public CodAmbito As String
        Public ExtraJoin As String
    End Structure

    Public Enum UnionEndUtRxContexto As Integer
        AnalisisSnapshot = 0
        DetalleMarcaje = 1
    End Enum

End Module
