' Builds the per-day END cascade reports for one asunto. It loads the END catalogue from SQL,
' matches cod_end values under a UT/Rx family rule, recalculates derived cascade columns per row,
' and assembles either a filtered dashboard or a whole-asunto snapshot. Both CargarDashboard and
' CargarSnapshotCache prefer the union backlog cache and otherwise fall back to the live END
' analysis cuadro. CargarDashboard then drops optional ENDs, narrows by cod_end, derives KPIs and
' attaches produced totals, while the snapshot keeps every END over a fixed 364-day window. The
' WDUMP cross-check is loaded last and its failures become a message; the snapshot defers it until
' AsegurarCruzadoWdumpLazy is called.
Imports System.Globalization
Imports MySqlConnector

''' <summary>
''' Consultas SQL para Informes por día.
''' </summary>
Partial Public Module InformesPorDiaConsultas

#Region "Catálogos"

    Private Const TimeoutSeg As Integer = 180

    Private _cacheUnionTablasAusentes As Boolean = False
    Private _cacheEvoTablasAusentes As Boolean = False
    Private ReadOnly _cacheDisponibleLock As Object = New Object()
    Private _cacheUnionDispMemo As Integer = 0
    Private _cacheUnionDispValor As Boolean = False

    ''' <summary>
    ''' Carga el catálogo de ENDs (cod_end) disponibles para un asunto, vía JOIN con
    ''' las uniones requeridas del asunto, para que SOLO aparezcan los ENDs que de
    ''' verdad son requeridos en alguna unión de los isométricos del asunto. Así, si
    ''' un END (p.ej. 'UT') estuviera dado de alta en el catálogo del sistema
    ''' pero ningún isométrico del asunto lo requiere, NO se ofrece como filtro.
    ''' Además se excluyen los estados logísticos/administrativos del END (Visual,
    ''' RxATT) salvo que se incluyan explícitamente.
    ''' </summary>
    Public Function CargarCatalogoEnds(idAsunto As Integer, Optional incluirVisual As Boolean = False, Optional incluirRxAtt As Boolean = False) As DataTable
        ' Formatted with the invariant culture because the id is concatenated straight into the
        ' SQL text, so it has to come out as plain digits.
        Dim idTxt = idAsunto.ToString(CultureInfo.InvariantCulture)
        ' A throwaway filter that only carries the two inclusion flags to the exclusion helper,
        ' which takes a full filter object.
        Dim filtroOpc As New FiltroInformesConsulta With {.IncluirVisual = incluirVisual, .IncluirRxAtt = incluirRxAtt}
        ' DISTINCT collapses the one-row-per-required-union output of the joins to one row per
        ' END. Each join drops rows whose f_eliminar is set, and also f_anular for unions, and
        ' WHERE 1=1 lets the exclusion fragment be appended as it is. The result passes through
        ' UnificarCatalogoUtRx, which returns the table unchanged.
        Return UnificarCatalogoUtRx(Ejecutar(vbCrLf & "SELECT DISTINCT en.id_end, CONVERT(en.cod_end USING latin1) AS cod_end" & vbCrLf &
            "FROM gstpr_wm_end en" & vbCrLf &
            "INNER JOIN gstpr_wm_end_requeridos rq ON rq.id_end = en.id_end AND rq.f_eliminar IS NULL" & vbCrLf &
            "INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL AND u.f_anular IS NULL" & vbCrLf &
            "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & idTxt & vbCrLf &
            "WHERE 1=1" & SqlCondExcluirEndsOpcionalesEnAlias(filtroOpc, "en") & vbCrLf &
            "ORDER BY cod_end", Nothing, Nothing))
    End Function
#End Region

#Region "=== FILTROS: modelo y validación ==="

    ''' <summary>
    ''' Constantes de cod_end usados como etiqueta en la cascada.
    ''' </summary>
    Public Const CodEndVisual As String = "Visual"
    Public Const CodEndRxAtt As String = "RxATT"

    ''' <summary>
    ''' Variante lógica UT/Rx en catálogos, filtros y gráficas.
    ''' </summary>
    Public Const CodEndUtRxUnificado As String = "UT/Rx"

    ''' <summary>
    ''' True si el cod_end es uno de los ends físicos que se unifican como UT/Rx (UT o Rx).
    ''' </summary>
    Public Function EsCodEndUtRxUnificable(codEnd As String) As Boolean
        ' Concatenating with an empty string turns Nothing into "" so the trim never throws; the
        ' match is trimmed and case-insensitive, so " ut " and "RX" count while "UT/Rx" does not.
        Dim c = (codEnd & "").Trim()
        Return String.Equals(c, "UT", StringComparison.OrdinalIgnoreCase) _
            OrElse String.Equals(c, "Rx", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' True si la fila o el filtro representan la variante unificada UT/Rx.
    ''' </summary>
    Public Function EsCodEndUtRxUnificado(codEnd As String) As Boolean
        ' Only the literal label "UT/Rx" qualifies, ignoring case and surrounding spaces; the
        ' physical codes UT and Rx return False here.
        Return String.Equals((codEnd & "").Trim(), InformesPorDiaConsultas.CodEndUtRxUnificado, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>True si el cod_end filtrado es UT/Rx (familia unificada) o una fila UT/Rx unificada.</summary>
    Public Function EsFiltroFamiliaUtRx(codEnd As String) As Boolean
        ' Delegates directly, so a value counts as the UT/Rx family only when it holds the unified
        ' label itself, not a bare UT or Rx.
        Return EsCodEndUtRxUnificado(codEnd)
    End Function

    ''' <summary>True si el filtro activo es UT/Rx (familia unificada).</summary>
    Public Function EsFiltroFamiliaUtRx(f As FiltroInformesConsulta) As Boolean
        ' A missing filter is treated as having no family filter rather than throwing.
        If f Is Nothing Then Return False
        Return EsFiltroFamiliaUtRx(f.CodEnd)
    End Function

    ''' <summary>Clave canónica para presentar un cod_end en UI o fila unificada.</summary>
    Public Function ClaveCodEndPresentacion(codEnd As String) As String
        ' Null becomes "" and only surrounding spaces are removed; case is kept, so "ut" and "UT"
        ' remain distinct keys.
        Return (codEnd & "").Trim()
    End Function

    ''' <summary>
    ''' Encaja una fila CodEnd con el filtro del usuario (UT/Rx unificado o cod_end exacto).
    ''' </summary>
    Public Function CoincideFiltroCodEnd(codFiltro As String, codFila As String) As Boolean
        ' A blank filter matches every row, including rows whose cod_end is blank.
        If String.IsNullOrWhiteSpace(codFiltro) Then Return True
        Dim cFiltro = codFiltro.Trim()
        Dim cFila = (codFila & "").Trim()
        ' Example: filter "UT/Rx" accepts rows "UT", "rx" and "UT/Rx" but rejects "Visual"; a
        ' filter of "UT" accepts only rows equal to "UT" ignoring case, so it rejects a "UT/Rx"
        ' row.
        If EsFiltroFamiliaUtRx(cFiltro) Then
            Return EsCodEndUtRxUnificable(cFila) OrElse EsCodEndUtRxUnificado(cFila)
        End If
        Return String.Equals(cFila, cFiltro, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' cod_end para acotar subcategorías/flujos en SQL.
    ''' La familia UT/Rx no acota un solo end físico.
    ''' </summary>
    Public Function CodEndParaFiltroMarcaje(codEnd As String) As String
        ' The family label maps to "" so callers leave the SQL marking filter unset and all
        ' physical ENDs stay in scope; e.g. "UT/Rx" gives "" while " Rx " gives "Rx".
        If EsFiltroFamiliaUtRx(codEnd) Then Return ""
        Return (codEnd & "").Trim()
    End Function

    '--- Unificación UT/Rx ---

    ''' <summary>
    ''' Devuelve la tabla tal cual: no se unifican filas UT/Rx por cod_end.
    ''' </summary>
    Public Function UnificarFilasUtRxPorCodEnd(dt As DataTable) As DataTable
        ' The summary and hierarchy tables in both load paths pass through this call; it returns
        ' the same instance, so no rows are merged or copied.
        Return dt
    End Function

    ''' <summary>True si la dimensión o el cod_end pertenecen a la familia UT/Rx.</summary>
    Private Function EsDimensionEndUtRxFamilia(dimension As String, codEnd As String) As Boolean
        ' Example: dimension "rx" returns True from the first test; dimension "Area 3" with codEnd
        ' "UT" returns False because the second test also requires dimension and cod_end to be
        ' equal.
        Dim d = (dimension & "").Trim()
        Dim c = (codEnd & "").Trim()
        If EsCodEndUtRxUnificable(d) OrElse EsCodEndUtRxUnificado(d) Then Return True
        If EsCodEndUtRxUnificable(c) OrElse EsCodEndUtRxUnificado(c) Then
            If String.Equals(d, c, StringComparison.OrdinalIgnoreCase) Then Return True
        End If
        Return False
    End Function

    ''' <summary>True si la columna pertenece al cupo de ensayo requerido.</summary>
    Private Function EsColumnaCupoReqUtRx(colName As String) As Boolean
        ' Recognises requeridas, requeridas_pulg and nd_req by trimmed, case-insensitive column
        ' name.
        Dim c = (colName & "").Trim()
        Return String.Equals(c, "requeridas", StringComparison.OrdinalIgnoreCase) _
            OrElse String.Equals(c, "requeridas_pulg", StringComparison.OrdinalIgnoreCase) _
            OrElse String.Equals(c, "nd_req", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>True si todas las filas no nulas del grupo tienen el mismo valor en la columna.</summary>
    Private Function ValoresNumericosIgualesEnGrupo(g As IEnumerable(Of DataRow), colName As String) As Boolean
        ' primero stays True until the first non-null value is seen, so a group with no rows or
        ' only nulls returns False, not True.
        Dim primero = True
        Dim valor As Decimal = 0D
        For Each r As DataRow In g
            If r Is Nothing OrElse r.IsNull(colName) Then Continue For
            Dim cur = Convert.ToDecimal(r(colName), CultureInfo.InvariantCulture)
            If primero Then
                valor = cur
                primero = False
            ElseIf Math.Abs(cur - valor) > 0.0000001D Then
                Return False
            End If
        Next
        Return Not primero
    End Function

    ''' <summary>
    ''' Returns the first non-null value, converted to Long, in group order, or 0 when there is
    ''' none, so a real 0 and an all-null group look the same to callers.
    ''' </summary>
    Private Function PrimerValorEnteroNoNulo(g As IEnumerable(Of DataRow), colName As String) As Long
        For Each r As DataRow In g
            If r Is Nothing OrElse r.IsNull(colName) Then Continue For
            Return Convert.ToInt64(r(colName), CultureInfo.InvariantCulture)
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Decimal counterpart of PrimerValorEnteroNoNulo, with the same first-non-null order and the
    ''' same 0 fallback.
    ''' </summary>
    Private Function PrimerValorDecimalNoNulo(g As IEnumerable(Of DataRow), colName As String) As Decimal
        For Each r As DataRow In g
            If r Is Nothing OrElse r.IsNull(colName) Then Continue For
            Return Convert.ToDecimal(r(colName), CultureInfo.InvariantCulture)
        Next
        Return 0D
    End Function

    ''' <summary>
    ''' Recalcula las columnas derivadas de la cascada de una fila
    ''' (end_de_mas, cobertura, Nd/Ep, delta y pulgadas).
    ''' </summary>
    Private Sub RecalcularDerivadosCascadaFila(r As DataRow)
        ' Each block runs only when all of its source columns exist, so the routine can be applied
        ' to any cascade-shaped table and leaves absent derived columns untouched.
        If r Is Nothing OrElse r.Table Is Nothing Then Return
        ' --- Cascada en juntas ---
        If r.Table.Columns.Contains("requeridas") AndAlso r.Table.Columns.Contains("ensayadas") AndAlso r.Table.Columns.Contains("pendientes") Then
            ' end_de_mas comes from CalcularEndDeMas using requeridas, ensayadas,
            ' remesa_sin_ensayo (0 when that column is absent) and pendientes.
            Dim req = LeerInt(r, "requeridas")
            Dim ens = LeerInt(r, "ensayadas")
            If r.Table.Columns.Contains("end_de_mas") Then
                Dim remesaSinEns = If(r.Table.Columns.Contains("remesa_sin_ensayo"), LeerInt(r, "remesa_sin_ensayo"), 0)
                Dim pend = LeerInt(r, "pendientes")
                r("end_de_mas") = CalcularEndDeMas(req, ens, remesaSinEns, pend)
            End If
            If r.Table.Columns.Contains("cobertura") AndAlso r.Table.Columns.Contains("total_uniones") Then
                ' cobertura is derived through Cobertura from total_uniones and requeridas, so it
                ' needs both the joint cascade and the total column.
                r("cobertura") = Cobertura(LeerInt(r, "total_uniones"), req)
            End If
        End If
        ' --- Nd / Ep ---
        If r.Table.Columns.Contains("nd_req") AndAlso r.Table.Columns.Contains("nd_ensayadas") AndAlso r.Table.Columns.Contains("nd_remesa") AndAlso r.Table.Columns.Contains("nd_pendientes") Then
            Dim ndReq = LeerInt(r, "nd_req")
            Dim ndEns = LeerInt(r, "nd_ensayadas")
            Dim ndRem = LeerInt(r, "nd_remesa")
            ' Pending Nd is clamped at zero; e.g. 10 required, 6 tested and 3 in remittance give
            ' 1, while 10, 8 and 5 give 0 instead of -3.
            r("nd_pendientes") = Math.Max(ndReq - ndEns - ndRem, 0)
            If r.Table.Columns.Contains("ep_req") AndAlso r.Table.Columns.Contains("ep_con_report") AndAlso r.Table.Columns.Contains("ep_backlog_aprox") Then
                Dim epReq = LeerInt(r, "ep_req")
                Dim epRep = LeerInt(r, "ep_con_report")
                ' When no Ep requirement is recorded, the Nd requirement serves as the reference;
                ' e.g. ep_req 0, nd_req 12 and ep_con_report 5 give a backlog of 7.
                Dim epRefBacklog = If(epReq > 0, epReq, ndReq)
                r("ep_backlog_aprox") = Math.Max(epRefBacklog - epRep, 0)
            End If
            If r.Table.Columns.Contains("delta_ensayo") AndAlso r.Table.Columns.Contains("ep_con_report") Then
                ' Not clamped: more reports than Nd tests yields a negative delta, e.g. 4 tested
                ' and 6 reported give -2.
                r("delta_ensayo") = LeerInt(r, "nd_ensayadas") - LeerInt(r, "ep_con_report")
            End If
        End If
        ' --- Pulgadas cascada ---
        If r.Table.Columns.Contains("requeridas_pulg") AndAlso r.Table.Columns.Contains("ensayadas_pulg") AndAlso r.Table.Columns.Contains("pendientes_pulg") Then
            ' The inch block mirrors the joint block with decimals. remesa_sin_ensayo_pulg
            ' defaults to 0 when absent, and the block writes only end_de_mas_pulg.
            Dim reqP = LeerDec(r, "requeridas_pulg")
            Dim ensP = LeerDec(r, "ensayadas_pulg")
            Dim remP = If(r.Table.Columns.Contains("remesa_sin_ensayo_pulg"), LeerDec(r, "remesa_sin_ensayo_pulg"), 0D)
            Dim pendP = LeerDec(r, "pendientes_pulg")
            If r.Table.Columns.Contains("end_de_mas_pulg") Then r("end_de_mas_pulg") = CalcularEndDeMasDec(reqP, ensP, remP, pendP)
        End If
    End Sub

    Private Function UnificarCatalogoUtRx(dt As DataTable) As DataTable
        Return dt
    End Function

    ''' <summary>Valor entero de un mapa por cod_end (0 si no existe).</summary>
    Private Function ValorMapaCodEndInt(mapa As Dictionary(Of String, Integer), codEnd As String) As Integer
        ' A null map or a blank code gives 0 without a lookup. The key is trimmed before lookup,
        ' and a missing key also gives 0, so absent and zero are not distinguished.
        If mapa Is Nothing OrElse String.IsNullOrWhiteSpace(codEnd) Then Return 0
        Dim v As Integer = 0
        If mapa.TryGetValue(codEnd.Trim(), v) Then Return v
        Return 0
    End Function

    ''' <summary>Valor decimal de un mapa por cod_end (0 si no existe).</summary>
    Private Function ValorMapaCodEndDec(mapa As Dictionary(Of String, Decimal), codEnd As String) As Decimal
        ' Same rules as the integer version: trimmed key, and 0 for a null map, a blank code or a
        ' missing key.
        If mapa Is Nothing OrElse String.IsNullOrWhiteSpace(codEnd) Then Return 0D
        Dim v As Decimal = 0D
        If mapa.TryGetValue(codEnd.Trim(), v) Then Return v
        Return 0D
    End Function

#End Region

#Region "=== DASHBOARD AGREGADO ==="

    ''' <summary>
    ''' Carga el dashboard de cascada por END para un filtro completo,
    ''' desde el cache de backlog por unión si existe o desde SQL vivo.
    ''' </summary>
    Public Function CargarDashboard(filtro As FiltroInformesConsulta) As DashboardCascadaEnd
        ' Validar normalises the filter first; every later step reads f, never the caller's
        ' filter.
        Dim f = Validar(filtro)
        ' All tables start as empty schemas, so an early return on the live path still hands back
        ' well-formed, empty tables.
        Dim dash As New DashboardCascadaEnd With {
            .Kpis = New KpisCascadaEnd(),
            .ResumenPorEnd = CrearEsquemaCascada(),
            .DetalleJerarquia = CrearEsquemaCascada(),
            .SeriePeriodo = New DataTable(),
            .SerieEvolucion = CrearEsquemaSerieEvolucion(),
            .SerieCascada = CrearEsquemaSerieCascada(),
            .SerieJerarquia = CrearEsquemaCascada(),
            .SerieProporcionesCt = CrearEsquemaProporcionesCt()}
        ' The period and evolution series are loaded before the cascade source is chosen, so they
        ' are present on every return path.
        dash.SeriePeriodo = CargarSeriePorPeriodo(f)
        dash.SerieEvolucion = CargarSerieEvolucion(f)

        Dim producidasCache As Integer = 0
        Dim producidasPulgCache As Decimal = 0D
        ' Returns Nothing when the union cache cannot serve this filter; on success the produced
        ' totals are taken from the two variables passed to it.
        Dim resumenCache As DataTable = TryCargarResumenCascadaDesdeCacheUnion(f, producidasCache, producidasPulgCache)

        If resumenCache IsNot Nothing Then
            dash.Kpis.OrigenDatos = "cache_backlog_union"
            dash.Kpis.Producidas = producidasCache
            dash.Kpis.ProducidasPulg = producidasPulgCache
            ' Optional ENDs are removed before the cod_end narrowing, and both happen before the
            ' KPIs are extracted, so the KPI totals reflect only the rows that remain.
            dash.ResumenPorEnd = FiltrarCascadaEndsOpcionales(UnificarFilasUtRxPorCodEnd(resumenCache), f)
            If Not String.IsNullOrWhiteSpace(f.CodEnd) Then
                dash.ResumenPorEnd = FiltrarCascadaPorCodEnd(dash.ResumenPorEnd, f.CodEnd)
            End If
            dash.Kpis = ExtraerKpisDesdeCascadaPorEnd(dash.ResumenPorEnd, dash.Kpis)
            ' Produced totals and origin are written again after extraction because
            ' ExtraerKpisDesdeCascadaPorEnd returns the object that replaces dash.Kpis; this keeps
            ' the cache figures whatever it returned.
            dash.Kpis.Producidas = producidasCache
            dash.Kpis.ProducidasPulg = producidasPulgCache
            dash.Kpis.OrigenDatos = "cache_backlog_union"
            AplicarProducidasGlobalesEnCascada(dash.ResumenPorEnd, producidasCache, producidasPulgCache)
            ' The hierarchy filter is a clone with the inclusion flags copied explicitly from f,
            ' so hierarchy rows follow the same Visual and RxATT choice as the summary.
            Dim filtroJer = ClonarFiltro(f)
            filtroJer.IncluirVisual = f.IncluirVisual
            filtroJer.IncluirRxAtt = f.IncluirRxAtt
            dash.DetalleJerarquia = CargarJerarquiaTodasEnds(filtroJer)
            dash.DetalleJerarquia = FiltrarCascadaEndsOpcionales(dash.DetalleJerarquia, f)
            dash.DetalleJerarquia = UnificarFilasUtRxPorCodEnd(dash.DetalleJerarquia)
            If Not String.IsNullOrWhiteSpace(f.CodEnd) Then
                dash.DetalleJerarquia = FiltrarCascadaPorCodEnd(dash.DetalleJerarquia, f.CodEnd)
            End If
            AplicarProducidasAmbitoJerarquia(dash.DetalleJerarquia, f)
            ' SerieJerarquia gets its own copy, so changes to it do not alter DetalleJerarquia.
            dash.SerieJerarquia = dash.DetalleJerarquia.Copy()
            dash.SerieCascada = ConstruirSerieCascada(dash.Kpis, f.ModoMetrica)
            ' A WDUMP failure becomes a message on the result instead of aborting the dashboard.
            Try
                dash.CruzadoWdump = InformesPorDiaWdumpCruzado.CargarCruzado(f, dash.ResumenPorEnd)
            Catch ex As Exception
                dash.CruzadoWdump = New InformesPorDiaWdumpCruzado.ResultadoCruzadoWdump With {.Mensaje = "Cruce WDUMP no disponible: " & ex.Message}
            End Try
            Return dash
        End If

        Dim filtroAreas As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas = PorcentajeEndLiberacionAnalisis.FiltroInformeProyectoCompleto(f.IdAsunto, "SEPARADO")
        ' The UT/Rx family yields "" here, so the live analysis is not restricted to one physical
        ' END; any other cod_end narrows it, e.g. "UT" keeps only UT.
        Dim codMarcaje = CodEndParaFiltroMarcaje(f.CodEnd)
        If Not String.IsNullOrWhiteSpace(codMarcaje) Then
            filtroAreas.CodEnd = codMarcaje
        End If
        If Not String.IsNullOrWhiteSpace(f.CampoTaller) Then
            filtroAreas.CampoTaller = f.CampoTaller.Trim()
        End If
        Dim cuadro As PorcentajeEndLiberacionAnalisis.CuadroAnalisisEnd = PorcentajeEndAnalisisAgregado.CargarCuadroAnalisisAgregado(filtroAreas, PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd.Ejecucion, Nothing, False)
        ' With no cuadro or with an error message, the dashboard returns holding the empty schemas
        ' and the two series already loaded, and the error is shown on the KPIs.
        If cuadro Is Nothing OrElse Not String.IsNullOrWhiteSpace(cuadro.MensajeError) Then
            dash.Kpis.MensajeError = If(cuadro Is Nothing, "Sin datos de análisis END.", cuadro.MensajeError)
            dash.Kpis.OrigenDatos = "sql_vivo"
            Return dash
        End If

        ' Live KPIs come from the cuadro, but produced joints and inches are counted separately
        ' for the filter's scope.
        dash.Kpis = ExtraerKpisDesdeCuadro(cuadro)
        dash.Kpis.OrigenDatos = If(String.IsNullOrWhiteSpace(cuadro.OrigenDatos), "sql_vivo", cuadro.OrigenDatos)
        dash.Kpis.Producidas = ContarProducidasAlcance(f)
        dash.Kpis.ProducidasPulg = SumarPulgadasProducidasAlcance(f)
        dash.ResumenPorEnd = MapearDimensionACascada(cuadro.PorEnd, "cod_end")
        dash.ResumenPorEnd = FiltrarCascadaEndsOpcionales(dash.ResumenPorEnd, f)
        ' These three live adjustments run after optional ENDs are dropped but before cod_end
        ' narrowing, so they see every remaining END row.
        AplicarRemesaSinEnsayoViva(dash, f)
        AplicarLiberadasViva(dash, f)
        AplicarPulgadasViva(dash, f)
        dash.ResumenPorEnd = UnificarFilasUtRxPorCodEnd(dash.ResumenPorEnd)
        If Not String.IsNullOrWhiteSpace(f.CodEnd) Then
            dash.ResumenPorEnd = FiltrarCascadaPorCodEnd(dash.ResumenPorEnd, f.CodEnd)
        End If
        ' KPIs are rebuilt from the filtered summary whenever a cod_end filter is set or
        ' TieneExclusionEndsOpcionales reports an exclusion; e.g. with CodEnd "UT/Rx" they come
        ' only from the rows left after narrowing. Otherwise the cuadro's KPIs stand.
        If (TieneExclusionEndsOpcionales(f) AndAlso String.IsNullOrWhiteSpace(f.CodEnd)) OrElse EsFiltroFamiliaUtRx(f) OrElse Not String.IsNullOrWhiteSpace(f.CodEnd) Then
            dash.Kpis = ExtraerKpisDesdeCascadaPorEnd(dash.ResumenPorEnd, dash.Kpis)
            dash.Kpis.Producidas = ContarProducidasAlcance(f)
            dash.Kpis.ProducidasPulg = SumarPulgadasProducidasAlcance(f)
            dash.Kpis.OrigenDatos = If(String.IsNullOrWhiteSpace(cuadro.OrigenDatos), "sql_vivo", cuadro.OrigenDatos)
        End If
        ' Produced totals are applied after all filtering, so only the rows that remain receive
        ' them.
        AplicarProducidasGlobalesEnCascada(dash.ResumenPorEnd, dash.Kpis.Producidas, dash.Kpis.ProducidasPulg)
        ' The hierarchy follows the same order as the summary: optional ENDs, then the UT/Rx pass,
        ' then cod_end narrowing, then the scoped produced totals.
        dash.DetalleJerarquia = CargarDetalleJerarquiaDesdeCuadro(cuadro, f)
        dash.DetalleJerarquia = FiltrarCascadaEndsOpcionales(dash.DetalleJerarquia, f)
        dash.DetalleJerarquia = UnificarFilasUtRxPorCodEnd(dash.DetalleJerarquia)
        If Not String.IsNullOrWhiteSpace(f.CodEnd) Then
            dash.DetalleJerarquia = FiltrarCascadaPorCodEnd(dash.DetalleJerarquia, f.CodEnd)
        End If
        AplicarProducidasAmbitoJerarquia(dash.DetalleJerarquia, f)
        dash.SerieJerarquia = dash.DetalleJerarquia.Copy()
        dash.SerieCascada = ConstruirSerieCascada(dash.Kpis, f.ModoMetrica)
        Try
            dash.CruzadoWdump = InformesPorDiaWdumpCruzado.CargarCruzado(f, dash.ResumenPorEnd)
        Catch ex As Exception
            dash.CruzadoWdump = New InformesPorDiaWdumpCruzado.ResultadoCruzadoWdump With {.Mensaje = "Cruce WDUMP no disponible: " & ex.Message}
        End Try
        Return dash
    End Function

#End Region

#Region "=== SNAPSHOT CACHE (UNA CARGA POR ASUNTO) ==="

    ''' <summary>
    ''' Carga una vez por asunto el resumen por END, el detalle por área y la evolución diaria,
    ''' desde el cache de backlog si está disponible o desde SQL vivo.
    ''' </summary>
    Public Function CargarSnapshotCache(idAsunto As Integer, Optional campoTaller As String = "", Optional tecnicaRx As String = "") As SnapshotCacheBacklogEnd
        ' A null campoTaller becomes "" and is trimmed once; the same value is stored on the
        ' snapshot and used for filtering.
        Dim ct = (campoTaller & "").Trim()
        ' The base filter spans the last 364 days up to today, at area level and daily
        ' granularity, and includes every END, Visual and RxATT included.
        Dim filtroBase As New FiltroInformesConsulta With {
            .IdAsunto = idAsunto,
            .FechaDesde = Date.Today.AddDays(-364),
            .FechaHasta = Date.Today,
            .IdEnd = 0,
            .CodEnd = "",
            .Nivel = NivelJerarquia.Area,
            .Granularidad = GranularidadPeriodo.Dia,
            .DiaInicioSemana = DayOfWeek.Monday,
            .IncluirVisual = True,
            .IncluirRxAtt = True,
            .CampoTaller = ct,
            .TecnicaRx = If(tecnicaRx, ""),
            .NumPeriodosLookback = 364}
        Dim filtro = Validar(filtroBase)

        ' The lazy series dictionaries use case-insensitive keys, and the WDUMP result starts as
        ' the "WDUMP diferido" placeholder that AsegurarCruzadoWdumpLazy looks for.
        Dim snap As New SnapshotCacheBacklogEnd With {
            .IdAsunto = idAsunto,
            .CampoTaller = ct,
            .CargadoUtc = Date.UtcNow,
            .DetallePorNivel = New Dictionary(Of NivelJerarquia, DataTable)(),
            .SeriesEvolucionLazy = New Dictionary(Of String, DataTable)(StringComparer.OrdinalIgnoreCase),
            .FlujosEvolucionWdumpDiaLazy = New Dictionary(Of String, DataTable)(StringComparer.OrdinalIgnoreCase),
            .SeedEvolucionWdumpDiaLazy = New Dictionary(Of String, Integer())(StringComparer.OrdinalIgnoreCase),
            .SeriesEvolucionWdumpLazy = New Dictionary(Of String, DataTable)(StringComparer.OrdinalIgnoreCase),
            .ResumenPorEndAll = CrearEsquemaCascada(),
            .SerieEvolucionTodos = CrearEsquemaSerieEvolucion(),
            .FlujosEvolucionDiaTodos = CrearEsquemaFlujosDia(),
            .SeriePeriodoTodos = New DataTable(),
            .EvoDiaDesde = filtro.FechaDesde.Date,
            .EvoDiaHasta = filtro.FechaHasta.Date,
            .CruzadoAll = New InformesPorDiaWdumpCruzado.ResultadoCruzadoWdump With {.Mensaje = "WDUMP diferido (primera pintura)"}}

        ' A non-positive asunto returns the snapshot with its empty schemas, and no queries run.
        If idAsunto <= 0 Then Return snap

        ' The evolution window can differ from the base range, so the snapshot's EvoDia dates are
        ' overwritten from it.
        Dim filtroEvo = FiltroVentanaEvolucion(filtro)
        snap.EvoDiaDesde = filtroEvo.FechaDesde.Date
        snap.EvoDiaHasta = filtroEvo.FechaHasta.Date
        ' Decides once whether the union backlog cache serves this asunto; the branch then chooses
        ' between parallel cache loads and the live cuadro.
        Dim usarCache = CacheUnionDisponible(idAsunto)
        Dim evoDesdeCache As Boolean = False
        Dim producidas As Integer = 0
        Dim producidasPulg As Decimal = 0D
        Dim resumenCache As DataTable = Nothing
        Dim detalleArea As DataTable = Nothing
        Dim flujosEvo As DataTable = Nothing
        Dim seedEvo As SeedEvolucionEnd = Nothing

        If usarCache Then
            ' The area filter clears any END selection so the detail covers every END.
            Dim filtroArea = ClonarFiltro(filtro)
            filtroArea.Nivel = NivelJerarquia.Area
            filtroArea.IncluirVisual = True
            filtroArea.IncluirRxAtt = True
            filtroArea.CodEnd = ""
            filtroArea.IdEnd = 0
            ' The three loads run concurrently and each lambda writes only its own locals.
            ' Parallel.Invoke waits for all of them, so the reads below see completed values, and
            ' an exception in any lambda surfaces as an AggregateException.
            Parallel.Invoke(
                Sub()
                    resumenCache = TryCargarResumenCascadaDesdeCacheUnion(filtro, producidas, producidasPulg)
                End Sub,
                Sub()
                    detalleArea = UnificarFilasUtRxPorCodEnd(CargarJerarquiaTodasEnds(filtroArea))
                End Sub,
                Sub()
                    ' evoCache, as left by the flows load, is recorded for the origin label and
                    ' handed on to the seed load.
                    Dim evoCache As Boolean = False
                    flujosEvo = CargarFlujosEvolucionPorDia(filtroEvo, evoCache)
                    evoDesdeCache = evoCache
                    seedEvo = CargarSeedEvolucion(filtroEvo, evoCache)
                End Sub)
            snap.OrigenDatosUnion = "cache_backlog_union"
            snap.OrigenDatos = "cache_backlog_union"
            ' Example: when the evolution is read from cache, the origin becomes
            ' "cache_backlog_union+evo_cache".
            If evoDesdeCache Then
                snap.OrigenDatos = snap.OrigenDatos & "+evo_cache"
            End If
            snap.Producidas = producidas
            snap.ProducidasPulg = producidasPulg
            ' If the cache summary comes back Nothing, the snapshot keeps the empty schema created
            ' above.
            If resumenCache IsNot Nothing Then
                snap.ResumenPorEndAll = UnificarFilasUtRxPorCodEnd(resumenCache)
            End If
            If snap.ResumenPorEndAll Is Nothing Then
                snap.ResumenPorEndAll = CrearEsquemaCascada()
            End If
            snap.DetallePorNivel(NivelJerarquia.Area) = If(detalleArea Is Nothing, CrearEsquemaCascada(), detalleArea)
        Else
            ' Live path: the evolution is loaded first, sequentially, and then the full-project
            ' cuadro with no END restriction.
            Dim evoCache As Boolean = False
            flujosEvo = CargarFlujosEvolucionPorDia(filtroEvo, evoCache)
            evoDesdeCache = evoCache
            seedEvo = CargarSeedEvolucion(filtroEvo, evoCache)
            snap.OrigenDatosUnion = "sql_vivo"
            Dim filtroAreas As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas = PorcentajeEndLiberacionAnalisis.FiltroInformeProyectoCompleto(filtro.IdAsunto, "SEPARADO")
            If Not String.IsNullOrWhiteSpace(filtro.CampoTaller) Then
                filtroAreas.CampoTaller = filtro.CampoTaller.Trim()
            End If
            Dim cuadro As PorcentajeEndLiberacionAnalisis.CuadroAnalisisEnd = PorcentajeEndAnalisisAgregado.CargarCuadroAnalisisAgregado(filtroAreas, PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd.Ejecucion, Nothing, False)
            ' On failure, OrigenDatos carries the error text and the method returns before the
            ' summary, detail and evolution series are filled, so they keep their empty schemas.
            If cuadro Is Nothing OrElse Not String.IsNullOrWhiteSpace(cuadro.MensajeError) Then
                snap.OrigenDatos = If(cuadro Is Nothing, "Sin datos", cuadro.MensajeError)
                snap.OrigenDatosEvo = If(evoDesdeCache, "cache_evo_dia", "sql_vivo")
                Return snap
            End If
            snap.OrigenDatos = If(String.IsNullOrWhiteSpace(cuadro.OrigenDatos), "sql_vivo", cuadro.OrigenDatos)
            If evoDesdeCache Then
                snap.OrigenDatos = snap.OrigenDatos & "+evo_cache"
            End If
            ' Produced totals are counted for the whole filter and fed into a temporary dashboard,
            ' so the live remittance, liberated and inch adjustments can be reused on the summary.
            snap.Producidas = ContarProducidasAlcance(filtro)
            snap.ProducidasPulg = SumarPulgadasProducidasAlcance(filtro)
            Dim dash As New DashboardCascadaEnd With {
                .Kpis = New KpisCascadaEnd With {.Producidas = snap.Producidas, .ProducidasPulg = snap.ProducidasPulg, .OrigenDatos = snap.OrigenDatos},
                .ResumenPorEnd = MapearDimensionACascada(cuadro.PorEnd, "cod_end")}
            AplicarRemesaSinEnsayoViva(dash, filtro)
            AplicarLiberadasViva(dash, filtro)
            AplicarPulgadasViva(dash, filtro)
            dash.ResumenPorEnd = UnificarFilasUtRxPorCodEnd(dash.ResumenPorEnd)
            ' The summary is copied so the snapshot does not share the temporary dashboard's
            ' table.
            snap.ResumenPorEndAll = If(dash.ResumenPorEnd Is Nothing, CrearEsquemaCascada(), dash.ResumenPorEnd.Copy())
            ' ProducidasPulg is read back from the temporary KPIs after the live adjustments,
            ' which received that object through dash.
            snap.ProducidasPulg = dash.Kpis.ProducidasPulg
            Dim filtroArea = ClonarFiltro(filtro)
            filtroArea.Nivel = NivelJerarquia.Area
            filtroArea.IncluirVisual = True
            filtroArea.IncluirRxAtt = True
            filtroArea.CodEnd = ""
            filtroArea.IdEnd = 0
            detalleArea = UnificarFilasUtRxPorCodEnd(CargarJerarquiaTodasEnds(filtroArea))
            snap.DetallePorNivel(NivelJerarquia.Area) = If(detalleArea Is Nothing, CrearEsquemaCascada(), detalleArea)
        End If

        ' Shared tail for both paths: a missing flows table becomes an empty schema, and the daily
        ' evolution series is grouped from the flows and the seed counts over the evolution
        ' window.
        snap.FlujosEvolucionDiaTodos = If(flujosEvo, CrearEsquemaFlujosDia())
        snap.SeedEvoMarcadasAntes = seedEvo.MarcadasAntes
        snap.SeedEvoEnsayadasAntes = seedEvo.EnsayadasAntes
        snap.SerieEvolucionTodos = AgruparSerieEvolucion(snap.FlujosEvolucionDiaTodos, seedEvo, GranularidadPeriodo.Dia, filtroEvo.DiaInicioSemana, filtroEvo.FechaDesde, filtroEvo.FechaHasta)
        snap.OrigenDatosEvo = If(evoDesdeCache, "cache_evo_dia", "sql_vivo")
        Return snap
    End Function

    ''' <summary>
    ''' Carga el cruce WDUMP del snapshot si aún está diferido.
    ''' </summary>
    Public Sub AsegurarCruzadoWdumpLazy(snap As SnapshotCacheBacklogEnd)
        ' There is nothing to load for a missing snapshot or a non-positive asunto.
        If snap Is Nothing OrElse snap.IdAsunto <= 0 Then Return
        Dim mensaje As String
        ' A null result is treated like the placeholder, so it gets loaded as well.
        If snap.CruzadoAll IsNot Nothing Then
            mensaje = If(snap.CruzadoAll.Mensaje, "")
        Else
            mensaje = "WDUMP diferido (primera pintura)"
        End If
        ' Only the deferred placeholder triggers a load. Once a result or a "Cruce WDUMP no
        ' disponible" message is stored, later calls return immediately, so a failed load is not
        ' retried.
        If Not mensaje.StartsWith("WDUMP diferido", StringComparison.Ordinal) Then Return
        ' The filter repeats the snapshot's 364-day window, inclusion flags and campo taller, so
        ' the cross-check covers the same scope as the stored summary.
        Dim f = Validar(New FiltroInformesConsulta With {
            .IdAsunto = snap.IdAsunto,
            .FechaDesde = Date.Today.AddDays(-364),
            .FechaHasta = Date.Today,
            .IncluirVisual = True,
            .IncluirRxAtt = True,
            .CampoTaller = If(snap.CampoTaller, ""),
            .NumPeriodosLookback = 364,
            .Granularidad = GranularidadPeriodo.Dia,
            .DiaInicioSemana = DayOfWeek.Monday})
        Try
            ' The cross-check runs against ResumenPorEndAll, the snapshot's whole-asunto summary,
            ' and any error becomes a message on the result.
            snap.CruzadoAll = InformesPorDiaWdumpCruzado.CargarCruzado(f, snap.ResumenPorEndAll)
        Catch ex As Exception
            snap.CruzadoAll = New InformesPorDiaWdumpCruzado.ResultadoCruzadoWdump With {.Mensaje = "Cruce WDUMP no disponible: " & ex.Message}
        End Try
    End Sub

#End Region

End Module
