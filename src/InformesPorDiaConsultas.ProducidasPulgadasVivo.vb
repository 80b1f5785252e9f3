' Adds the inch-based figures (sum of per-union diameters) that sit alongside the unit counts in
' the END cascade reports, and projects them into whichever metric the user has selected. Live
' inch totals are built per END code from cache or SQL and written onto the dashboard KPIs and the
' per-END summary rows. Produced counts per hierarchy dimension are matched to rows through one
' shared key builder. After any column is changed, the row's end_de_mas values are recomputed so
' they stay consistent with it. The evolution and period series reuse the daily loaders and group
' their results in memory.
Imports System.Globalization
Imports MySqlConnector

Partial Public Module InformesPorDiaConsultas

    ''' <summary>
    ''' Recomputes both end_de_mas and end_de_mas_pulg from the values already stored in the row.
    ''' Callers must therefore write requeridas, ensayadas, remesa_sin_ensayo and pendientes (and
    ''' their _pulg versions) first. Pendientes is read here, not recalculated.
    ''' </summary>
    Private Sub RecalcularEndDeMasFila(r As DataRow)
        If r Is Nothing OrElse r.Table Is Nothing Then Return
        ' The inch columns may not exist yet on tables built elsewhere, so they are added before
        ' they are read or written.
        AsegurarColumnasPulgadasCascada(r.Table)

        Dim rq = LeerInt(r, "requeridas")
        Dim en = LeerInt(r, "ensayadas")
        Dim rs = LeerInt(r, "remesa_sin_ensayo")
        Dim pe = LeerInt(r, "pendientes")
        r("end_de_mas") = CalcularEndDeMas(rq, en, rs, pe)

        Dim rqP = LeerDec(r, "requeridas_pulg")
        Dim enP = LeerDec(r, "ensayadas_pulg")
        Dim rsP = LeerDec(r, "remesa_sin_ensayo_pulg")
        Dim peP = LeerDec(r, "pendientes_pulg")
        r("end_de_mas_pulg") = CalcularEndDeMasDec(rqP, enP, rsP, peP)
    End Sub

    ''' <summary>Proyecta métricas de cascada en la métrica activa (unidades o suma de pulgadas).</summary>
    Public Function ProyectarCascadaModoMetrica(dt As DataTable, modo As InformesPorDiaConsultas.ModoMetricaBacklog) As DataTable
        ' A null input yields an empty cascade schema rather than Nothing, so binding code always
        ' gets a table.
        If dt Is Nothing Then Return CrearEsquemaCascada()
        ' The projection runs on a copy, so the caller's table keeps its original unit values and
        ' can be projected again in the other mode.
        Dim copia = dt.Copy()
        AsegurarColumnasPulgadasCascada(copia)
        Dim pulgadas = (modo = InformesPorDiaConsultas.ModoMetricaBacklog.Pulgadas)

        For Each r As DataRow In copia.Rows
            If pulgadas Then
                ' In inch mode the unit column names are overwritten with rounded inch sums, so
                ' consumers read the same columns in both modes. For example, 12.5 becomes 13 and
                ' 12.49 becomes 12. The _pulg columns stay on the copy unchanged.
                r("total_uniones") = CInt(Math.Round(LeerDec(r, "total_uniones_pulg"), MidpointRounding.AwayFromZero))
                r("requeridas") = CInt(Math.Round(LeerDec(r, "requeridas_pulg"), MidpointRounding.AwayFromZero))
                r("ensayadas") = CInt(Math.Round(LeerDec(r, "ensayadas_pulg"), MidpointRounding.AwayFromZero))
                r("remesa_sin_ensayo") = CInt(Math.Round(LeerDec(r, "remesa_sin_ensayo_pulg"), MidpointRounding.AwayFromZero))
                r("pendientes") = CInt(Math.Round(LeerDec(r, "pendientes_pulg"), MidpointRounding.AwayFromZero))
                r("liberadas") = CInt(Math.Round(LeerDec(r, "liberadas_pulg"), MidpointRounding.AwayFromZero))
                r("end_de_mas") = CInt(Math.Round(LeerDec(r, "end_de_mas_pulg"), MidpointRounding.AwayFromZero))
            Else
                ' In unit mode only end_de_mas is refreshed, so it matches the unit columns as
                ' they are stored.
                RecalcularEndDeMasFila(r)
            End If
        Next

        Return copia
    End Function

    ''' <summary>
    ''' Returns KPIs ready for display in the chosen metric. Null input gives an empty KPI object.
    ''' </summary>
    Public Function KpiValorMostrar(k As InformesPorDiaConsultas.KpisCascadaEnd, modo As InformesPorDiaConsultas.ModoMetricaBacklog) As InformesPorDiaConsultas.KpisCascadaEnd
        If k Is Nothing Then Return New InformesPorDiaConsultas.KpisCascadaEnd()
        ' In unit mode the incoming instance itself is changed (EndDeMas is recalculated) and
        ' returned, so the caller's object is altered.
        If modo <> InformesPorDiaConsultas.ModoMetricaBacklog.Pulgadas Then
            k.EndDeMas = CalcularEndDeMas(k.Requeridas, k.Ensayadas, k.RemesaSinEnsayo, k.Pendientes)
            Return k
        End If
        ' In inch mode a new object is built and the input is left untouched. Its unit fields hold
        ' the inch values rounded away from zero, and its inch fields, coverage, origin and error
        ' are copied across.
        Return New InformesPorDiaConsultas.KpisCascadaEnd With {
            .Producidas = CInt(Math.Round(k.ProducidasPulg, MidpointRounding.AwayFromZero)),
            .Requeridas = CInt(Math.Round(k.RequeridasPulg, MidpointRounding.AwayFromZero)),
            .Ensayadas = CInt(Math.Round(k.EnsayadasPulg, MidpointRounding.AwayFromZero)),
            .RemesaSinEnsayo = CInt(Math.Round(k.RemesaSinEnsayoPulg, MidpointRounding.AwayFromZero)),
            .Pendientes = CInt(Math.Round(k.PendientesPulg, MidpointRounding.AwayFromZero)),
            .Liberadas = CInt(Math.Round(k.LiberadasPulg, MidpointRounding.AwayFromZero)),
            .EndDeMas = CInt(Math.Round(k.EndDeMasPulg, MidpointRounding.AwayFromZero)),
            .CoberturaMedia = k.CoberturaMedia,
            .ProducidasPulg = k.ProducidasPulg,
            .RequeridasPulg = k.RequeridasPulg,
            .EnsayadasPulg = k.EnsayadasPulg,
            .RemesaSinEnsayoPulg = k.RemesaSinEnsayoPulg,
            .PendientesPulg = k.PendientesPulg,
            .LiberadasPulg = k.LiberadasPulg,
            .EndDeMasPulg = k.EndDeMasPulg,
            .OrigenDatos = k.OrigenDatos,
            .MensajeError = k.MensajeError
        }
    End Function

    Private Function CrearEsquemaSerieCascada() As DataTable
        Dim t As New DataTable()
        t.Columns.Add("paso", GetType(String))
        t.Columns.Add("valor", GetType(Decimal))
        t.Columns.Add("estado_marcaje", GetType(String))
        Return t
    End Function

    ''' <summary>
    ''' The ratio is rounded to two decimals away from zero: 7 unions over 3 required gives 2.33,
    ''' and 1 over 8 gives 0.13. A required count of zero or less returns 0 instead of dividing.
    ''' </summary>
    Private Function Cobertura(uniones As Integer, req As Integer) As Decimal
        If req <= 0 Then Return 0D
        Return Math.Round(CDec(uniones) / req, 2, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>
    ''' Returns the "general" value of the first row whose metrica_cod matches, ignoring case. If
    ''' either column is missing, or no row matches, the result is 0.
    ''' </summary>
    Private Function LeerMetricaResumen(dt As DataTable, metricaCod As String) As Integer
        If dt Is Nothing OrElse Not dt.Columns.Contains("metrica_cod") OrElse Not dt.Columns.Contains("general") Then Return 0
        For Each r As DataRow In dt.Rows
            If String.Equals(TextoCelda(r, "metrica_cod"), metricaCod, StringComparison.OrdinalIgnoreCase) Then
                Return LeerInt(r, "general")
            End If
        Next
        Return 0
    End Function

    ''' <summary>Serie de periodos: reutiliza las consultas por día y agrupa en memoria (una consulta a BD, no N×consultas).</summary>
    Public Function CargarSeriePorPeriodo(filtro As InformesPorDiaConsultas.FiltroInformesConsulta) As DataTable
        ' Validates once, loads the daily series, then groups it by the filter's granularity and
        ' week-start day.
        Dim f = Validar(filtro)
        Return AgruparSeriePorGranularidad(CargarSerieInformesPorDia(f), f.Granularidad, f.DiaInicioSemana)
    End Function

    ''' <summary>
    ''' Serie de evolución: reutiliza <see cref="CargarFlujosEvolucionPorDia"/> y
    ''' ajusta la ventana de lectura en función de <c>NumPeriodosLookback</c>.
    ''' </summary>
    Public Function CargarSerieEvolucion(filtro As InformesPorDiaConsultas.FiltroInformesConsulta) As DataTable
        Dim f = Validar(filtro)
        ' The window is widened before any load, so the day rows and the seed both use the same
        ' expanded date range.
        f = FiltroVentanaEvolucion(f)
        ' The same variable is handed to both the day loader and the seed loader, so the two loads
        ' see one flag value.
        Dim flujosPorDiaEstrictos As Boolean = False
        Dim dtDias = CargarFlujosEvolucionPorDia(f, flujosPorDiaEstrictos)
        Dim seed = CargarSeedEvolucion(f, flujosPorDiaEstrictos)
        Return AgruparSerieEvolucion(dtDias, seed, f.Granularidad, f.DiaInicioSemana, f.FechaDesde, f.FechaHasta)
    End Function

    ''' <summary>Esquema de la tabla agrupada por periodo para evolución.</summary>
    Private Function CrearEsquemaSerieEvolucion() As DataTable
        Dim t As New DataTable()
        t.Columns.Add("periodo", GetType(String))
        t.Columns.Add("periodo_orden", GetType(Date))
        t.Columns.Add("n_producidas", GetType(Integer))
        t.Columns.Add("n_marcadas", GetType(Integer))
        t.Columns.Add("n_ensayadas", GetType(Integer))
        t.Columns.Add("n_remesa_sin", GetType(Integer))
        t.Columns.Add("n_pendientes", GetType(Integer))
        t.Columns.Add("n_arrastre", GetType(Integer))
        t.Columns.Add("n_req_cumul", GetType(Integer))
        t.Columns.Add("n_ensayadas_cumul", GetType(Integer))
        t.Columns.Add("saldo", GetType(Integer))
        t.Columns.Add("p_producidas", GetType(Decimal))
        t.Columns.Add("p_marcadas", GetType(Decimal))
        t.Columns.Add("p_ensayadas", GetType(Decimal))
        t.Columns.Add("p_remesa_sin", GetType(Decimal))
        t.Columns.Add("p_pendientes", GetType(Decimal))
        t.Columns.Add("p_arrastre", GetType(Decimal))
        t.Columns.Add("p_req_cumul", GetType(Decimal))
        t.Columns.Add("p_ensayadas_cumul", GetType(Decimal))
        Return t
    End Function

    ''' <summary>
    ''' Ajusta ventana temporal para modo evolución, respetando el número de periodos
    ''' visibles (por defecto 12, máximo 104).
    ''' </summary>
    Public Function FiltroVentanaEvolucion(f As InformesPorDiaConsultas.FiltroInformesConsulta) As InformesPorDiaConsultas.FiltroInformesConsulta
        Dim hasta As Date = f.FechaHasta.Date
        Dim desde As Date = f.FechaDesde.Date
        Dim gran = f.Granularidad

        ' A lookback of zero or less defaults to 12, and the result is clamped to 1..104. A
        ' request for 200 becomes 104.
        Dim nVis = Math.Max(1, Math.Min(104, If(f.NumPeriodosLookback <= 0, 12, f.NumPeriodosLookback)))

        If gran = InformesPorDiaConsultas.GranularidadPeriodo.Semana Then
            ' Weekly windows reach back 7*(n-1) days. With n=12 the start is 77 days before hasta.
            Dim inicio = hasta.AddDays(-7 * (nVis - 1))
            ' The start date is only ever moved earlier, so a range the user already made wider is
            ' kept.
            If desde > inicio Then desde = inicio
        ElseIf gran = InformesPorDiaConsultas.GranularidadPeriodo.Mes Then
            ' Monthly windows are capped at 36 months even though nVis allows up to 104.
            Dim nMeses = Math.Max(1, Math.Min(36, nVis))
            Dim inicioMes = hasta.AddMonths(-(nMeses - 1))
            If desde > inicioMes Then desde = inicioMes
        Else
            ' Daily windows span at least 7 and at most 366 days. A lookback of 3 still reads
            ' hasta minus 6 days.
            Dim nDias = Math.Max(7, Math.Min(366, nVis))
            Dim inicio = hasta.AddDays(-(nDias - 1))
            If desde > inicio Then desde = inicio
        End If
        ' A new filter is returned with dates stripped of their time part and null text filters
        ' turned into "". The clamped nVis is stored back so later steps see the value actually
        ' used.
        Return New InformesPorDiaConsultas.FiltroInformesConsulta With {
            .IdAsunto = f.IdAsunto,
            .FechaDesde = desde,
            .FechaHasta = hasta,
            .IdEnd = f.IdEnd,
            .CodEnd = If(f.CodEnd, ""),
            .Nivel = f.Nivel,
            .Granularidad = gran,
            .DiaInicioSemana = f.DiaInicioSemana,
            .IncluirVisual = f.IncluirVisual,
            .IncluirRxAtt = f.IncluirRxAtt,
            .CampoTaller = If(f.CampoTaller, ""),
            .TecnicaRx = If(f.TecnicaRx, ""),
            .NumPeriodosLookback = nVis,
            .ModoMetrica = f.ModoMetrica
        }
    End Function

    Private Function ContarProducidasAlcance(f As InformesPorDiaConsultas.FiltroInformesConsulta) As Integer
        ' A missing filter or a non-positive asunto means there is nothing in scope, so the count
        ' is 0.
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return 0
        Dim nCache As Integer = 0
        If TryContarProducidasDesdeCacheUnion(f, nCache) Then Return nCache
        ' Without a workshop field the whole project is counted. Otherwise the trimmed field
        ' narrows the area count.
        If String.IsNullOrWhiteSpace(f.CampoTaller) Then
            Return PorcentajeEndLiberacionConsultas.ContarUnionesSoldadasProyecto(f.IdAsunto)
        End If
        Dim fe As New PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas() With {
            .IdAsunto = f.IdAsunto,
            .CampoTaller = f.CampoTaller.Trim()
        }
        Return PorcentajeEndLiberacionConsultas.ContarUnionesSoldadasAlcance(fe)
    End Function

    Private Function SumarPulgadasProducidasAlcance(f As InformesPorDiaConsultas.FiltroInformesConsulta) As Decimal
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return 0D
        Dim pulgProd As Decimal = 0D
        ' The cache is tried first. The SQL below runs only when the cache cannot answer.
        If TrySumarPulgadasProducidasDesdeCacheUnion(f, pulgProd) Then Return pulgProd

        Dim idAsM As String = f.IdAsunto.ToString(CultureInfo.InvariantCulture)
        Dim condCt As String = SqlCondCampoTaller(f)
        ' The inner query takes one row per union with its largest centesimal diameter, so several
        ' production or characteristic rows cannot add a union twice. Only unions whose type
        ' counts as welded or as support are included.
        Dim dt = Ejecutar(
"
SELECT COALESCE(SUM(x.pulgadas), 0) AS n
FROM (
  SELECT u.id_union, MAX(IFNULL(dia.diametro_centesimal, 0)) AS pulgadas
  FROM gstpr_wm_uniones u
  INNER JOIN gstpr_wm_isometricos i
    ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & idAsM & "
  INNER JOIN gstpr_wm_datos_produccion_union p
    ON p.id_union = u.id_union AND p.f_eliminar IS NULL
   AND p.fecha_soldado IS NOT NULL AND YEAR(p.fecha_soldado) > 1
  INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g
    ON g.id_union = u.id_union AND g.f_eliminar IS NULL
  INNER JOIN gstpr_iso_tipo_union tu
    ON tu.id_tipo_union = g.tipo_union
   AND (IFNULL(tu.cuenta_soldadas, 0) = 1 OR IFNULL(tu.cuenta_soportes, 0) = 1)
  LEFT JOIN gstpr_iso_diametros dia ON dia.id_diametro = g.diametro
  WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL" & condCt & "
  GROUP BY u.id_union
) x", Nothing, Nothing)
        ' An empty result is treated as zero inches.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return 0D
        Return LeerDec(dt.Rows(0), "n")
    End Function

    ''' <summary>
    ''' The joined derived table has exactly one row per union, carrying its maximum diameter, so
    ''' the LEFT JOIN cannot multiply rows. Unions with no characteristics get NULL, which callers
    ''' wrap in IFNULL. The aliases are parameters so the join can sit next to other aliases without
    ''' clashing.
    ''' </summary>
    Private Function SqlJoinPulgadasPorUnion(Optional aliasUnion As String = "u", Optional aliasPulg As String = "pulg") As String
        Return " LEFT JOIN (SELECT g_p.id_union, MAX(IFNULL(dia_p.diametro_centesimal, 0)) AS pulgadas FROM gstpr_wm_datos_caracteristicas_union_generales g_p LEFT JOIN gstpr_iso_diametros dia_p ON dia_p.id_diametro = g_p.diametro WHERE g_p.f_eliminar IS NULL GROUP BY g_p.id_union) " & aliasPulg & " ON " & aliasPulg & ".id_union = " & aliasUnion & ".id_union"
    End Function

    Private Function SqlSelectProducidasDiaSinEnd(a As String, condCt As String) As String
        ' Rows are grouped first by day and union, then by day, so each union counts once per weld
        ' date. Only produced count and inches vary; the marked, tested and remesa columns are
        ' constant zeros. condCt is appended directly after the WHERE conditions, so it must be
        ' empty or start with " AND". @fecha_desde and @fecha_hasta must be bound by the caller.
        Return "
  SELECT x.fe,
         COUNT(*) AS n_producidas,
         0 AS n_marcadas,
         0 AS n_ensayadas,
         0 AS n_remesa_sin,
         COALESCE(SUM(x.pulgadas), 0) AS p_producidas,
         0 AS p_marcadas,
         0 AS p_ensayadas,
         0 AS p_remesa_sin
  FROM (
  SELECT DATE(p.fecha_soldado) AS fe, u.id_union, MAX(IFNULL(pulg.pulgadas, 0)) AS pulgadas
  FROM gstpr_wm_uniones u
  INNER JOIN gstpr_wm_isometricos i
    ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & a & "
  INNER JOIN gstpr_wm_datos_produccion_union p
    ON p.id_union = u.id_union AND p.f_eliminar IS NULL
   AND p.fecha_soldado IS NOT NULL AND YEAR(IFNULL(p.fecha_soldado, '1900-01-01')) > 1
  INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g
    ON g.id_union = u.id_union AND g.f_eliminar IS NULL
  INNER JOIN gstpr_iso_tipo_union tu
    ON tu.id_tipo_union = g.tipo_union
   AND (IFNULL(tu.cuenta_soldadas, 0) = 1 OR IFNULL(tu.cuenta_soportes, 0) = 1)
  " & SqlJoinPulgadasPorUnion("u", "pulg") & "
  WHERE u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0" & condCt & "
    AND DATE(p.fecha_soldado) BETWEEN @fecha_desde AND @fecha_hasta
  GROUP BY DATE(p.fecha_soldado), u.id_union
  ) x
  GROUP BY x.fe"
    End Function

    Private Sub AplicarPulgadasViva(dash As InformesPorDiaConsultas.DashboardCascadaEnd, f As InformesPorDiaConsultas.FiltroInformesConsulta)
        If dash Is Nothing OrElse dash.Kpis Is Nothing OrElse f Is Nothing OrElse f.IdAsunto <= 0 Then Return

        ' Produced inches are loaded only when none were supplied, so a positive value already on
        ' the KPIs is kept.
        If dash.Kpis.ProducidasPulg <= 0D Then
            dash.Kpis.ProducidasPulg = SumarPulgadasProducidasAlcance(f)
        End If

        Dim dtStock = ContarPulgadasStockPorEnd(f)
        Dim mapReq As New Dictionary(Of String, Decimal)(StringComparer.OrdinalIgnoreCase)
        Dim mapEn As New Dictionary(Of String, Decimal)(StringComparer.OrdinalIgnoreCase)
        Dim mapRs As New Dictionary(Of String, Decimal)(StringComparer.OrdinalIgnoreCase)
        Dim mapLib As New Dictionary(Of String, Decimal)(StringComparer.OrdinalIgnoreCase)
        Dim sumReq As Decimal = 0D, sumEn As Decimal = 0D, sumRs As Decimal = 0D, sumLib As Decimal = 0D
        If dtStock IsNot Nothing Then
            For Each r As DataRow In dtStock.Rows
                Dim cod = TextoCelda(r, "cod_end")
                ' Stock rows without an END code are skipped, so they count in neither the maps
                ' nor the fallback sums.
                If String.IsNullOrWhiteSpace(cod) Then Continue For
                Dim vReq = LeerDec(r, "pulg_req")
                Dim vEn = LeerDec(r, "pulg_ensayadas")
                Dim vRs = LeerDec(r, "pulg_remesa_sin")
                Dim vLib = LeerDec(r, "pulg_liberadas")
                mapReq(cod) = vReq
                mapEn(cod) = vEn
                mapRs(cod) = vRs
                mapLib(cod) = vLib
                sumReq = sumReq + vReq
                sumEn = sumEn + vEn
                sumRs = sumRs + vRs
                sumLib = sumLib + vLib
            Next
        End If

        ' When a per-END summary exists, each of its rows gets inch values taken from the stock
        ' maps. A code missing from the summary still contributes to the fallback sums but not to
        ' the summary-based totals.
        If dash.ResumenPorEnd IsNot Nothing Then
            AsegurarColumnasPulgadasCascada(dash.ResumenPorEnd)
            Dim sumResum As Decimal = 0D, sumResumEn As Decimal = 0D, sumResumRs As Decimal = 0D
            Dim sumResumLib As Decimal = 0D
            Dim hayFilas As Boolean = False
            For Each rr As DataRow In dash.ResumenPorEnd.Rows
                hayFilas = True
                Dim codE = TextoCelda(rr, "cod_end")
                ' Rows without cod_end fall back to their dimension text as the lookup code. If
                ' both are blank, the row gets zeros.
                If String.IsNullOrWhiteSpace(codE) Then codE = TextoCelda(rr, "dimension")
                Dim rq As Decimal = 0D, en As Decimal = 0D, rs As Decimal = 0D, [lib] As Decimal = 0D
                If Not String.IsNullOrWhiteSpace(codE) Then
                    rq = ValorMapaCodEndDec(mapReq, codE)
                    en = ValorMapaCodEndDec(mapEn, codE)
                    rs = ValorMapaCodEndDec(mapRs, codE)
                    [lib] = ValorMapaCodEndDec(mapLib, codE)
                End If
                rr("requeridas_pulg") = rq
                rr("ensayadas_pulg") = en
                rr("remesa_sin_ensayo_pulg") = rs
                rr("liberadas_pulg") = [lib]
                ' Pending inches are clamped at zero: rq 10.5, en 4, rs 2 gives 4.5, while rq 3,
                ' en 4, rs 0 gives 0 rather than -1.
                Dim pe = Math.Max(rq - en - rs, 0D)
                rr("pendientes_pulg") = pe
                rr("end_de_mas_pulg") = CalcularEndDeMasDec(rq, en, rs, pe)
                ' This runs after the _pulg columns are written, so it refreshes both end_de_mas
                ' values from the row as it now stands.
                RecalcularEndDeMasFila(rr)
                sumResum = sumResum + rq
                sumResumEn = sumResumEn + en
                sumResumRs = sumResumRs + rs
                sumResumLib = sumResumLib + [lib]
            Next
            ' With at least one summary row, the KPI totals come from the summary, so the KPIs
            ' agree with the visible rows. An empty summary leaves the raw stock totals in place.
            If hayFilas Then
                sumReq = sumResum
                sumEn = sumResumEn
                sumRs = sumResumRs
                sumLib = sumResumLib
            End If
        End If

        dash.Kpis.RequeridasPulg = Math.Max(sumReq, 0D)
        dash.Kpis.EnsayadasPulg = Math.Max(sumEn, 0D)
        dash.Kpis.RemesaSinEnsayoPulg = Math.Max(sumRs, 0D)
        dash.Kpis.LiberadasPulg = Math.Max(sumLib, 0D)
        ' Pending is derived from the clamped totals instead of being summed per row, so at KPI
        ' level it can differ from the sum of the row values.
        dash.Kpis.PendientesPulg = Math.Max(dash.Kpis.RequeridasPulg - dash.Kpis.EnsayadasPulg - dash.Kpis.RemesaSinEnsayoPulg, 0D)
        dash.Kpis.EndDeMasPulg = CalcularEndDeMasDec(
            dash.Kpis.RequeridasPulg,
            dash.Kpis.EnsayadasPulg,
            dash.Kpis.RemesaSinEnsayoPulg,
            dash.Kpis.PendientesPulg)
        ' The unit EndDeMas is recalculated from the unit KPIs, which this method does not change.
        dash.Kpis.EndDeMas = CalcularEndDeMas(
            dash.Kpis.Requeridas,
            dash.Kpis.Ensayadas,
            dash.Kpis.RemesaSinEnsayo,
            dash.Kpis.Pendientes)
    End Sub

    ''' <summary>
    ''' f is read without a null check, so callers must pass a filter. AplicarPulgadasViva does
    ''' check it.
    ''' </summary>
    Private Function ContarPulgadasStockPorEnd(f As InformesPorDiaConsultas.FiltroInformesConsulta) As DataTable
        Dim fromCache = TryContarPulgadasStockDesdeCacheUnion(f)
        If fromCache IsNot Nothing Then Return fromCache
        Dim idAsM As String = f.IdAsunto.ToString(CultureInfo.InvariantCulture)
        Dim condEnd As String = SqlCondFiltroEnd(f, "rq")
        Dim condCt As String = SqlCondCampoTaller(f)
        Dim exprLib = SqlExprConInformeLiberadaRq()
        Dim exprEns = SqlExprConInformeOLiberadoRq()
        Dim exprRs = SqlExprRemesaSinEnsayoRq()
        ' Each required row adds its union's inches to the END code's total. The tested, remesa
        ' and liberated figures add the same inches only when their condition expression holds. A
        ' union required under two END codes is counted under each code.
        Return Ejecutar(
"
SELECT CONVERT(en.cod_end USING latin1) AS cod_end,
       COALESCE(SUM(IFNULL(pulg.pulgadas, 0)), 0) AS pulg_req,
       COALESCE(SUM(CASE WHEN " & exprEns & " THEN IFNULL(pulg.pulgadas, 0) ELSE 0 END), 0) AS pulg_ensayadas,
       COALESCE(SUM(CASE WHEN " & exprRs & " THEN IFNULL(pulg.pulgadas, 0) ELSE 0 END), 0) AS pulg_remesa_sin,
       COALESCE(SUM(CASE WHEN " & exprLib & " THEN IFNULL(pulg.pulgadas, 0) ELSE 0 END), 0) AS pulg_liberadas
FROM gstpr_wm_end_requeridos rq
INNER JOIN gstpr_wm_end en ON en.id_end = rq.id_end
INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL AND u.f_anular IS NULL
INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & idAsM & "
" & SqlJoinPulgadasPorUnion("u", "pulg") & "
WHERE rq.f_eliminar IS NULL" & condEnd & condCt & "
GROUP BY en.cod_end", Nothing, Nothing)
    End Function

    Private Sub AplicarProducidasAmbitoJerarquia(dt As DataTable, f As InformesPorDiaConsultas.FiltroInformesConsulta)
        ' Empty tables and filters without a valid asunto are left unchanged.
        If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse f Is Nothing OrElse f.IdAsunto <= 0 Then Return
        AsegurarColumnasPulgadasCascada(dt)
        Dim map = ContarProducidasPorDimension(f)
        Dim mapPulg = SumarPulgadasProducidasPorDimension(f)
        For Each r As DataRow In dt.Rows
            Dim prod As Integer = 0
            Dim prodPulg As Decimal = 0D
            ' The lookup key must match the one used to fill both maps, because all three use
            ' ClaveMapaDimensionFila.
            Dim key = ClaveMapaDimensionFila(r)
            If Not String.IsNullOrWhiteSpace(key) Then
                Call map.TryGetValue(key, prod)
                Call mapPulg.TryGetValue(key, prodPulg)
            End If
            ' Rows whose key is missing or not in the maps get 0 produced, not their previous
            ' value.
            r("total_uniones") = Math.Max(prod, 0)
            r("total_uniones_pulg") = Math.Max(prodPulg, 0D)
            ' The row's end_de_mas values are recomputed after its totals are overwritten.
            RecalcularEndDeMasFila(r)
        Next
    End Sub

    ''' <summary>
    ''' The key must be built the same way here and in both producer maps, which all call this
    ''' function. It is "id:N" when dim_id is present and not 0, otherwise "cod:" plus the
    ''' dimension, and empty when neither exists.
    ''' </summary>
    Private Function ClaveMapaDimensionFila(r As DataRow) As String
        If r Is Nothing Then Return ""
        ' For example, dim_id 42 gives "id:42", while dim_id 0 with dimension "A1" gives "cod:A1".
        If r.Table.Columns.Contains("dim_id") AndAlso Not r.IsNull("dim_id") Then
            Dim idDim = Convert.ToInt32(r("dim_id"), CultureInfo.InvariantCulture)
            If idDim <> 0 Then Return "id:" & idDim.ToString(CultureInfo.InvariantCulture)
        End If
        Dim codDim = TextoCelda(r, "dimension")
        Return If(String.IsNullOrWhiteSpace(codDim), "", "cod:" & codDim)
    End Function

    Private Function ContarProducidasPorDimension(f As InformesPorDiaConsultas.FiltroInformesConsulta) As Dictionary(Of String, Integer)
        ' Keys are compared ignoring case. If two source rows give the same key, the later row's
        ' count replaces the earlier one.
        Dim mapa As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim dt = CargarProducidasAgrupadasPorNivel(f, False)
        If dt Is Nothing Then Return mapa
        For Each r As DataRow In dt.Rows
            Dim key = ClaveMapaDimensionFila(r)
            If String.IsNullOrWhiteSpace(key) Then Continue For
            mapa(key) = LeerInt(r, "n")
        Next
        Return mapa
    End Function

    Private Function SumarPulgadasProducidasPorDimension(f As InformesPorDiaConsultas.FiltroInformesConsulta) As Dictionary(Of String, Decimal)
        Dim mapa As New Dictionary(Of String, Decimal)(StringComparer.OrdinalIgnoreCase)
        ' This is the same grouped load as the unit count, but with the inch flag set, so the keys
        ' line up with ContarProducidasPorDimension.
        Dim dt = CargarProducidasAgrupadasPorNivel(f, True)
        If dt Is Nothing Then Return mapa
        For Each r As DataRow In dt.Rows
            Dim key = ClaveMapaDimensionFila(r)
            If String.IsNullOrWhiteSpace(key) Then Continue For
            mapa(key) = LeerDec(r, "n")
        Next
        Return mapa
    End Function
End Module
