' Front-end entry points for the END percentage release report, mostly passing their arguments
' straight on to PorcentajeEndLiberacionConsultas, PorcentajeEndAsuntoConsultas,
' PorcentajeEndLiberacionAnalisis or PorcentajeEndAnalisisAgregado. CargarCuadro and CargarDetalle
' first try an in-memory PorcentajeEndLiberacionSesion, and use it only when it reports ready and
' was built for the same IdAsunto as the filter; otherwise they call the query module. The
' catalogue loaders take an asunto id plus optional narrowing values, where 0 and "" are passed on
' unchanged. ConvertirFiltroInformeAMarcaje and AplicarColumnasCriteriosActivos are the only
' members with logic of their own, mapping filters and grid columns.
Imports System.Threading

Public Module PorcentajeEndInformeConsultas

    Public Function CargarCuadro(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas,
                                 Optional cfg As PorcentajeEndAsuntoConsultas.ConfigLiberacionEnd = Nothing,
                                 Optional cargarGridSinRegla As Boolean = False,
                                 Optional cargaRapida As Boolean = True,
                                 Optional sesion As PorcentajeEndLiberacionSesion = Nothing,
                                 Optional forzarSql As Boolean = False) As PorcentajeEndLiberacionConsultas.CuadroLiberacionEndDatos
        ' The session is used only when all of these hold: forzarSql is False, the session exists
        ' and is ready, the filter is not Nothing, and the IdAsunto values match. For example, a
        ' ready session for asunto 7 is ignored for a filter with IdAsunto 8. The cargaRapida flag
        ' is not handed to the session.
        If Not forzarSql AndAlso sesion IsNot Nothing AndAlso sesion.EstaListo AndAlso
           f IsNot Nothing AndAlso sesion.IdAsunto = f.IdAsunto Then
            Return sesion.ConstruirCuadro(f, cfg, cargarGridSinRegla, False)
        End If
        ' The fallback gets every request that fails the session check, including a Nothing
        ' filter. cargaRapida is forwarded here with two fixed False flags.
        Return PorcentajeEndLiberacionConsultas.CargarCuadroLiberacionEnd(f, cfg, cargarGridSinRegla, False, False, cargaRapida)
    End Function

    Public Function CargarDetalle(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas,
                                  Optional sesion As PorcentajeEndLiberacionSesion = Nothing) As DataTable
        ' This uses the same session check as CargarCuadro but has no forzarSql override. A ready
        ' session with a matching asunto is therefore always preferred over the query module.
        If sesion IsNot Nothing AndAlso sesion.EstaListo AndAlso f IsNot Nothing AndAlso sesion.IdAsunto = f.IdAsunto Then
            Return sesion.FiltrarDetalle(f)
        End If
        Return PorcentajeEndLiberacionConsultas.CargarDetalleLiberacionEnd(f)
    End Function
    Public Function CargarInforme(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas) As DataTable
        Return PorcentajeEndLiberacionConsultas.CargarInformeEndPorAreas(f)
    End Function

    Public Function CargarCombinaciones(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas) As DataTable
        Return PorcentajeEndLiberacionConsultas.CargarInformeEndPorCombinacion(f)
    End Function

    ''' <summary>Catálogo de reglas activas del asunto.</summary>
    Public Function CargarResumenReglas(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas) As DataTable
        Return PorcentajeEndLiberacionConsultas.CargarCatalogoReglasInformeEnd(f)
    End Function

    ''' <summary>
    ''' The metrics are written into the caller's dt in place, and the progress callback and token
    ''' are forwarded untouched. Omitting cancelar gives the default CancellationToken, which can
    ''' never be cancelled.
    ''' </summary>
    Public Sub EnriquecerFilasReglaConMetricas(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas,
                                       dt As DataTable,
                                       Optional reportar As Action(Of Integer, Integer) = Nothing,
                                       Optional cancelar As CancellationToken = Nothing)
        PorcentajeEndLiberacionConsultas.CompletarMetricasReglasInformeEnd(f, dt, reportar, cancelar)
    End Sub

    ''' <summary>
    ''' limite defaults to 0 and is passed on as is, so what 0 means is decided by
    ''' CompletarMetricasReglasInformeEnd's sibling CargarUnionesReglaInformeEnd.
    ''' </summary>
    Public Function CargarUnionesRegla(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas,
                                       idRegla As Integer,
                                       Optional limite As Integer = 0) As DataTable
        Return PorcentajeEndLiberacionConsultas.CargarUnionesReglaInformeEnd(f, idRegla, limite)
    End Function

    Public Function CargarResumen(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas) As PorcentajeEndLiberacionConsultas.ResumenCuadroLiberacionEnd
        Return PorcentajeEndLiberacionConsultas.CargarResumenCuadroLiberacionEnd(f)
    End Function

    Public Function CargarConfig(idAsunto As Integer) As PorcentajeEndAsuntoConsultas.ConfigLiberacionEnd
        Return PorcentajeEndAsuntoConsultas.CargarConfigLiberacionEnd(idAsunto)
    End Function

    Public Function CargarAreas(idAsunto As Integer) As DataTable
        Return PorcentajeEndAsuntoConsultas.CargarAreasContratoAsunto(idAsunto)
    End Function

    Public Function CargarCircuitos(idAsunto As Integer, Optional idContratoUnidad As Integer = 0) As DataTable
        Return PorcentajeEndLiberacionConsultas.CargarCircuitosInformeEnd(idAsunto, idContratoUnidad)
    End Function

    ''' <summary>
    ''' This loader and the ones below form a cascade: each later level accepts the codes of the
    ''' levels above it (unit, circuit, line, isometric) to narrow its list. A 0 or "" argument is
    ''' forwarded and left for the callee to interpret.
    ''' </summary>
    Public Function CargarLineas(idAsunto As Integer, Optional idContratoUnidad As Integer = 0,
                                 Optional idCircuito As Integer = 0, Optional codCircuito As String = "") As DataTable
        Return PorcentajeEndLiberacionConsultas.CargarLineasInformeEnd(idAsunto, idContratoUnidad, idCircuito, codCircuito)
    End Function

    Public Function CargarIsometricos(idAsunto As Integer, Optional idContratoUnidad As Integer = 0,
                                      Optional idCircuito As Integer = 0, Optional codCircuito As String = "",
                                      Optional codLinea As String = "") As DataTable
        Return PorcentajeEndLiberacionConsultas.CargarIsometricosInformeEnd(idAsunto, idContratoUnidad, idCircuito, codCircuito, codLinea)
    End Function

    Public Function CargarDiametros(idAsunto As Integer, Optional idContratoUnidad As Integer = 0,
                                    Optional idCircuito As Integer = 0, Optional codCircuito As String = "",
                                    Optional codLinea As String = "", Optional codIsometrico As String = "") As DataTable
        Return PorcentajeEndLiberacionConsultas.CargarDiametrosInformeEnd(idAsunto, idContratoUnidad, idCircuito, codCircuito, codLinea, codIsometrico)
    End Function

    Public Function CargarTecnicosCalidad(idAsunto As Integer, Optional idContratoUnidad As Integer = 0) As DataTable
        Return PorcentajeEndLiberacionConsultas.CargarTecnicosCalidadInformeEnd(idAsunto, idContratoUnidad)
    End Function
    Public Function CargarTiposEnd(idAsunto As Integer, Optional idContratoUnidad As Integer = 0,
                                   Optional idCircuito As Integer = 0, Optional codCircuito As String = "",
                                   Optional codLinea As String = "", Optional codIsometrico As String = "") As DataTable
        Return PorcentajeEndLiberacionConsultas.CargarEndsInformeEnd(idAsunto, idContratoUnidad, idCircuito, codCircuito, codLinea, codIsometrico)
    End Function

    ''' <summary>Catálogo de especificaciones (Esp.) para el informe.</summary>
    Public Function CargarEspecificaciones(idAsunto As Integer, Optional idContratoUnidad As Integer = 0,
                                           Optional idCircuito As Integer = 0, Optional codCircuito As String = "",
                                           Optional codLinea As String = "", Optional codIsometrico As String = "") As DataTable
        Return PorcentajeEndLiberacionConsultas.CargarEspecificacionesInformeEnd(idAsunto, idContratoUnidad, idCircuito, codCircuito, codLinea, codIsometrico)
    End Function

    Public Function CargarTiposUnion(idAsunto As Integer, Optional idContratoUnidad As Integer = 0,
                                     Optional idCircuito As Integer = 0, Optional codCircuito As String = "",
                                     Optional codLinea As String = "", Optional codIsometrico As String = "") As DataTable
        Return PorcentajeEndLiberacionConsultas.CargarTiposUnionInformeEnd(idAsunto, idContratoUnidad, idCircuito, codCircuito, codLinea, codIsometrico)
    End Function

    Public Function CargarZonas(idAsunto As Integer, Optional idContratoUnidad As Integer = 0,
                                Optional idCircuito As Integer = 0, Optional codCircuito As String = "",
                                Optional codLinea As String = "", Optional codIsometrico As String = "") As DataTable
        Return PorcentajeEndLiberacionConsultas.CargarZonasInformeEnd(idAsunto, idContratoUnidad, idCircuito, codCircuito, codLinea, codIsometrico)
    End Function

    ''' <summary>
    ''' The full criteria catalogue is loaded first, then reduced to the entries
    ''' CriteriosReglaActivos returns.
    ''' </summary>
    Public Function CargarCriteriosActivos(idAsunto As Integer) As List(Of PorcentajeEndAsuntoConsultas.CriterioPorcentajeEnd)
        Return PorcentajeEndAsuntoConsultas.CriteriosReglaActivos(PorcentajeEndAsuntoConsultas.CargarCatalogoCriterios(idAsunto))
    End Function

    Public Function CargarLookupsInforme(idAsunto As Integer) As PorcentajeEndAsuntoConsultas.LookupsPorcentajeEnd
        Return PorcentajeEndAsuntoConsultas.CargarLookups(idAsunto)
    End Function


    ''' <summary>
    ''' A Nothing filter yields a default FiltroMarcajeEnd rather than an exception.
    ''' </summary>
    Public Function ConvertirFiltroInformeAMarcaje(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas) As PorcentajeEndLiberacionConsultas.FiltroMarcajeEnd
        If f Is Nothing Then Return New PorcentajeEndLiberacionConsultas.FiltroMarcajeEnd()

        ' Every string code is null-coalesced to "", so the marcaje filter never receives Nothing
        ' for these fields. FiltroConjunto is always set to True, whatever the source filter
        ' contains.
        Return New PorcentajeEndLiberacionConsultas.FiltroMarcajeEnd With {
            .IdAsunto = f.IdAsunto,
            .IdContratoUnidad = f.IdContratoUnidad,
            .NombreTecnico = If(f.NombreTecnico, ""),
            .CampoTaller = If(f.CampoTaller, ""),
            .CodIsometrico = If(f.CodIsometrico, ""),
            .CodCircuito = If(f.CodCircuito, ""),
            .CodEnd = If(f.CodEnd, ""),
            .CodLinea = If(f.CodLinea, ""),
            .CodEspecificacion = If(f.CodEspecificacion, ""),
            .CodTipoUnion = If(f.CodTipoUnion, ""),
            .CodZona = If(f.CodZona, ""),
            .CodDiametro = If(f.CodDiametro, ""),
            .FiltroConjunto = True
        }
    End Function

    Public Function CargarAnalisis(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas,
                                   Optional modo As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd = PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd.Ejecucion,
                                   Optional sesion As PorcentajeEndLiberacionSesion = Nothing,
                                   Optional forzarSql As Boolean = False) As PorcentajeEndLiberacionAnalisis.CuadroAnalisisEnd
        ' Session reuse and forzarSql are handled entirely inside the aggregate loader, not here.
        Return PorcentajeEndAnalisisAgregado.CargarCuadroAnalisisAgregado(f, modo, sesion, forzarSql)
    End Function

    Public Function CargarPivotAnalisis(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas,
                                        Optional modo As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd = PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd.Ejecucion) _
        As PorcentajeEndLiberacionAnalisis.DatosPivotAnalisisEnd
        ' Unlike CargarAnalisis, this never consults a session, and the third argument is fixed at
        ' False.
        Return PorcentajeEndLiberacionAnalisis.CargarPivotAnalisisEnd(f, modo, False)
    End Function

    Public Function CargarUnionesSinRegla(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas,
                                          Optional modo As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd = PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd.Ejecucion,
                                          Optional detalleUniones As Boolean = False) As DataTable
        ' An invalid filter returns a new DataTable with no columns, so callers that bind to named
        ' columns must allow for that.
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return New DataTable()
        ' Only PrevisionObra counts as forecast. Every other mode, including the default
        ' Ejecucion, takes the execution path.
        Dim prevision = (modo = PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd.PrevisionObra)
        If detalleUniones Then
            Return PorcentajeEndLiberacionConsultas.CargarUnionesSinReglaDetalle(f, prevision)
        End If
        Return PorcentajeEndLiberacionConsultas.CargarUnionesSinReglaAgrupado(f, prevision)
    End Function
    Public Function ContarUnionesSinRegla(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas,
                                          Optional modo As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd = PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd.Ejecucion) As Integer
        ' The count uses the same guard as CargarUnionesSinRegla and the same mode split.
        ' PrevisionObra counts against the catalogue, and every other mode uses the END count,
        ' whether detail or grouped rows are shown.
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return 0
        If modo = PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd.PrevisionObra Then
            Return PorcentajeEndLiberacionConsultas.ContarUnionesSinReglaCatalogo(f)
        End If
        Return PorcentajeEndLiberacionConsultas.ContarUnionesSinReglaEnd(f)
    End Function

    ''' <summary>
    ''' Only the five criterion columns in the map are touched; all other grid columns keep their
    ''' visibility. For example, criteria with ColumnaRegla "id_diametro" and "id_zona" leave only
    ''' "diametro" visible, because "id_zona" is not a key and is skipped.
    ''' </summary>
    Public Sub AplicarColumnasCriteriosActivos(dgv As DataGridView, criterios As IList(Of PorcentajeEndAsuntoConsultas.CriterioPorcentajeEnd))
        If dgv Is Nothing Then Return
        Dim mapaCriterioColumna As New Dictionary(Of String, String) From {
            {"id_especificacion", "especificacion"},
            {"id_tipo_union", "tipo_union"},
            {"id_ubicacion", "zona"},
            {"id_diametro", "diametro"},
            {"id_material", "material"}
        }
        ' Keys are looked up with the dictionary's default case-sensitive comparison, while the
        ' collected column names are compared ignoring case.
        Dim activas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If criterios IsNot Nothing Then
            For Each c In criterios
                Dim col As String = Nothing
                If mapaCriterioColumna.TryGetValue(c.ColumnaRegla, col) Then activas.Add(col)
            Next
        End If
        ' The loop walks the map rather than the criteria, so each mapped column present is
        ' explicitly shown or hidden, overriding earlier state. Passing Nothing or an empty list
        ' hides all five, and columns missing from the grid are skipped.
        For Each par In mapaCriterioColumna
            If dgv.Columns.Contains(par.Value) Then
                dgv.Columns(par.Value).Visible = activas.Contains(par.Value)
            End If
        Next
    End Sub

End Module
