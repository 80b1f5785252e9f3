''' <summary>
''' Carga del detalle pendiente del proyecto para el marcaje END (pivot por unión), con el
''' progreso por lotes cuando no hay límite de filas.
''' </summary>
Public Module PorcentajeEndDetalleCarga

    Public Function CargarPendProyecto(idrAsunto As Integer, batch As String, isoFiltro As String,
                                       Optional movimiento As String = Nothing,
                                       Optional codEndDet As String = "",
                                       Optional codIsoDet As String = "",
                                       Optional idArea As Integer = 0,
                                       Optional soloSugeridas As Boolean = False,
                                       Optional soloBatchPend As Boolean = False,
                                       Optional limiteFilas As Integer = 0,
                                       Optional progresoDetalle As Action(Of Integer, Integer) = Nothing,
                                       Optional filtroMarcaje As PorcentajeEndLiberacionConsultas.FiltroMarcajeEnd = Nothing) As DataTable
        ' El isométrico del detalle manda; si no hay, el filtro de isométrico de cabecera.
        Dim iso As String = If(String.IsNullOrWhiteSpace(codIsoDet), If(isoFiltro, ""), codIsoDet)
        Return PorcentajeEndLiberacionConsultas.CargarDetalleMarcajeEnd(idrAsunto, If(codEndDet, ""), iso.Trim(),
                                                                        If(batch, "").Trim(), idArea, soloSugeridas,
                                                                        soloBatchPend, 0, limiteFilas, filtroMarcaje,
                                                                        progresoDetalle)
    End Function

End Module
