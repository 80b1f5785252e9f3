''' <summary>
''' Consultas compartidas del marcaje END que se lanzan desde el formulario en segundo plano.
''' </summary>
Public Module ConsultasSharedMarcajeEnd

    ''' <summary>Pivot de ámbito del asunto con el filtro de cabecera (por END, o por
    ''' circuito/isométrico cuando el filtro lo pide), limitado a limiteFilas (0 = sin límite).</summary>
    Public Function CargarPivotAmbito(idAsunto As Integer,
                                      filtro As PorcentajeEndLiberacionConsultas.FiltroMarcajeEnd,
                                      limiteFilas As Integer) As DataTable
        If idAsunto <= 0 Then Return New DataTable()
        Return PorcentajeEndLiberacionConsultas.CargarResumenAmbito(idAsunto, 0, "", "", limiteFilas, filtro)
    End Function

End Module
