Partial Public Class PorcentajeEnd_Marcaje
    Inherits Form


#Region "Refresco backlog desde caché en memoria"

#Region "Marcaje desde detalle"

    ''' <summary>Acción elegida en el popup de marcaje desde detalle.</summary>
    Private Enum AccionMarcajeDetalle
        ''' <summary>
        ''' Zero is the enum's default value, so an unset or defaulted choice reads as cancel.
        ''' </summary>
        Cancelar = 0
        MarcarSolo = 1
        MarcarYRemesa = 2
        ''' <summary>Sin acción elegida: equivale a cancelar.</summary>
        Ninguna = Cancelar
    End Enum

    ''' <summary>Contexto extraído de una celda del detalle END.</summary>
    Private Structure ContextoFilaMarcajeDetalle
        ''' <summary>
        ''' A default instance has zero ids, Nothing strings and EsPivot False.
        ''' </summary>
        Public IdUnion As Integer
        Public CodIso As String
        Public Pref As String
        Public IdEnd As Integer
        Public IdEndRequerido As Integer
        Public Estado As String
        Public CodEnd As String
        Public EsPivot As Boolean
    End Structure

#End Region

#End Region

    ''' <summary>Valores de los filtros del detalle guardados mientras están suspendidos.</summary>
    Private Structure FiltrosDetalleSuspendidos
        Public Iso As String
        Public Circuito As String
        Public EndDet As String
        Public IsoBuscar As String
        Public CircBuscar As String
        Public IdArea As Integer
        Public NombreTecnico As String
        Public UnidadTexto As String
        Public TecnicoTexto As String
    End Structure

    ''' <summary>Elemento de la pila de resumen por batch.</summary>
    Private Structure ResumenBatchPilaItem
        ''' <summary>
        ''' Items are copied by value, so changing one read from a collection leaves the stored item
        ''' unchanged.
        ''' </summary>
        Public Vista As String
        Public Grupo As String
        Public BatchNo As String
        Public CodEnd As String
    End Structure

End Class
