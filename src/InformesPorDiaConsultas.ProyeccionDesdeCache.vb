' Builds a light per-scope backlog snapshot and then derives dashboard views, KPIs and proportion
' rows from it without reloading the summary. CargarResumenPorEndAlcance fills the snapshot's
' per-END summary, first from the union cache and otherwise from the live aggregate analysis.
' ProyectarDashboardDesdeCache copies that summary, filters it, and reads KPIs from it. The
' projection methods also write into the snapshot: hierarchy detail per level, evolution series
' and WDUMP daily flows are loaded on first request and kept in the snapshot's dictionaries for
' later calls. Cached tables are copied before they are filtered or returned, so callers never
' edit the stored versions.
Imports System.Globalization

Partial Public Module InformesPorDiaConsultas

    ' Cargador "ligero" que reconstruye el SnapshotCacheBacklogEnd minimo
    ' (resumen + producidas + diagnostico) sin disparar las cargas pesadas.
    ' Usado para los 3 silos Todo/Taller/Campo del grafico de proporciones,
    ' donde solo necesitamos los KPIs por ambito (no serie/flujos/cruzado).
    Public Function CargarResumenPorEndAlcance(idAsunto As Integer, Optional campoTaller As String = "", Optional tecnicaRx As String = "") As SnapshotCacheBacklogEnd
        ' A Nothing field/workshop value becomes an empty string, so the filter and the snapshot
        ' both store the same trimmed value.
        Dim CampoNorm = (If(campoTaller, "")).Trim()
        ' The filter sets the scope rather than a real date range: a fixed seven-day window ending
        ' today, area level, no END selected, and both visual and RxAtt included, so the result
        ' covers the whole matter for the given field/workshop and technique.
        Dim fRes = Validar(New FiltroInformesConsulta() With {
            .IdAsunto = idAsunto,
            .FechaDesde = Date.Today.AddDays(-7),
            .FechaHasta = Date.Today,
            .IdEnd = 0,
            .CodEnd = "",
            .Nivel = NivelJerarquia.Area,
            .Granularidad = GranularidadPeriodo.Dia,
            .DiaInicioSemana = DayOfWeek.Monday,
            .IncluirVisual = True,
            .IncluirRxAtt = True,
            .CampoTaller = CampoNorm,
            .TecnicaRx = If(tecnicaRx, ""),
            .NumPeriodosLookback = 7
        })

        ' The snapshot starts with an empty cascade schema, so every early return below still
        ' gives callers a table with the expected columns.
        Dim snap = New SnapshotCacheBacklogEnd With {
            .IdAsunto = idAsunto,
            .CampoTaller = CampoNorm,
            .CargadoUtc = Date.UtcNow,
            .ResumenPorEndAll = CrearEsquemaCascada()
        }

        ' A non-positive matter id returns the empty snapshot without any load. Validar has still
        ' been called on the filter above.
        If idAsunto <= 0 Then Return snap

        Dim prodAlc As Integer = 0
        Dim prodPulgAlc As Decimal = 0D
        ' The union cache is tried first. The two counters passed in are the values copied into
        ' the snapshot when this lookup returns a table, and they stay zero otherwise.
        Dim resCascUnion As DataTable = TryCargarResumenCascadaDesdeCacheUnion(fRes, prodAlc, prodPulgAlc)
        If resCascUnion IsNot Nothing Then
            snap.OrigenDatosUnion = "cache_backlog_union"
            snap.OrigenDatos = "cache_backlog_union"
            snap.Producidas = prodAlc
            snap.ProducidasPulg = prodPulgAlc
            snap.ResumenPorEndAll = UnificarFilasUtRxPorCodEnd(resCascUnion)
            ' If unification gives Nothing, the empty schema is put back, so ResumenPorEndAll is
            ' never left null.
            If snap.ResumenPorEndAll Is Nothing Then snap.ResumenPorEndAll = CrearEsquemaCascada()
            Return snap
        End If

        ' From here the live SQL path is used. OrigenDatosUnion records that the union cache
        ' missed, even if the live load fails later.
        snap.OrigenDatosUnion = "sql_vivo"
        Dim ff As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas =
            PorcentajeEndLiberacionAnalisis.FiltroInformeProyectoCompleto(fRes.IdAsunto, "SEPARADO")
        ' The field/workshop restriction is copied only when one was given, so a blank value
        ' leaves the whole-project filter unchanged.
        If Not String.IsNullOrWhiteSpace(fRes.CampoTaller) Then ff.CampoTaller = fRes.CampoTaller.Trim()

        Dim cuadroE As PorcentajeEndLiberacionAnalisis.CuadroAnalisisEnd =
            PorcentajeEndAnalisisAgregado.CargarCuadroAnalisisAgregado(
                ff, PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd.Ejecucion, Nothing, False)

        ' A missing analysis or one with an error message ends the load. OrigenDatos then holds
        ' the error text (or "Sin datos") instead of a data source name, and the summary stays as
        ' the empty schema.
        If cuadroE Is Nothing OrElse Not String.IsNullOrWhiteSpace(cuadroE.MensajeError) Then
            snap.OrigenDatos = If(cuadroE Is Nothing, "Sin datos", cuadroE.MensajeError)
            Return snap
        End If

        snap.OrigenDatos = If(String.IsNullOrWhiteSpace(cuadroE.OrigenDatos), "sql_vivo", cuadroE.OrigenDatos)
        ' Counts and inch totals of produced items come from separate queries over the validated
        ' filter, not from the analysis grid.
        snap.Producidas = ContarProducidasAlcance(fRes)
        snap.ProducidasPulg = SumarPulgadasProducidasAlcance(fRes)

        Dim resCasc As New DashboardCascadaEnd With {
            .Kpis = New KpisCascadaEnd With {
                .Producidas = snap.Producidas,
                .ProducidasPulg = snap.ProducidasPulg,
                .OrigenDatos = snap.OrigenDatos
            },
            .ResumenPorEnd = MapearDimensionACascada(cuadroE.PorEnd, "cod_end")
        }
        ' These three steps all work on resCasc before unification, so UT/RX rows of one END are
        ' merged only after remittance, released and inch values are in place.
        AplicarRemesaSinEnsayoViva(resCasc, fRes)
        AplicarLiberadasViva(resCasc, fRes)
        AplicarPulgadasViva(resCasc, fRes)

        resCasc.ResumenPorEnd = UnificarFilasUtRxPorCodEnd(resCasc.ResumenPorEnd)
        ' The snapshot gets its own copy of the unified table, so it shares no table with resCasc.
        snap.ResumenPorEndAll = If(resCasc.ResumenPorEnd Is Nothing, CrearEsquemaCascada(), resCasc.ResumenPorEnd.Copy())
        ' The inch total is read back from the KPIs after the three steps above, so any change
        ' they make to ProducidasPulg replaces the earlier query value.
        snap.ProducidasPulg = resCasc.Kpis.ProducidasPulg
        Return snap
    End Function


    Public Function ProyectarDashboardDesdeCache(snap As SnapshotCacheBacklogEnd, filtro As FiltroInformesConsulta) As DashboardCascadaEnd
        ' The result is filled with empty schema tables first, so even the "no cache" return gives
        ' the UI every table it binds to.
        Dim f = Validar(filtro)
        Dim resultado As New DashboardCascadaEnd With {
            .Kpis = New KpisCascadaEnd With {
                .Producidas = If(snap Is Nothing, 0, snap.Producidas),
                .ProducidasPulg = If(snap Is Nothing, 0D, snap.ProducidasPulg),
                .OrigenDatos = If(snap Is Nothing, "", snap.OrigenDatos)
            },
            .ResumenPorEnd = CrearEsquemaCascada(),
            .DetalleJerarquia = CrearEsquemaCascada(),
            .SeriePeriodo = New DataTable(),
            .SerieEvolucion = CrearEsquemaSerieEvolucion(),
            .SerieCascada = CrearEsquemaSerieCascada(),
            .SerieJerarquia = CrearEsquemaCascada(),
            .SerieProporcionesCt = CrearEsquemaProporcionesCt()
        }

        ' A missing snapshot or a non-positive matter id yields only the error message, with
        ' produced totals taken from the snapshot when one exists.
        If snap Is Nothing OrElse snap.IdAsunto <= 0 Then
            resultado.Kpis.MensajeError = "Sin caché."
            Return resultado
        End If

        ' The snapshot summary is copied, so the optional-field and END filters below never shrink
        ' the cached table for later projections.
        Dim resumenCascada = CopiarTabla(snap.ResumenPorEndAll)
        AsegurarColumnasPulgadasCascada(resumenCascada)

        ' Filtro por TRAMO/CIRCUITO/ZONA/ISOMETRICO (campos opcionales del RESUMEN).
        resumenCascada = FiltrarCascadaEndsOpcionales(resumenCascada, f)
        ' Unification runs after the optional-field filter and before the END filter, and the same
        ' order is used for the detail table below. This keeps KPIs and detail consistent.
        resumenCascada = UnificarFilasUtRxPorCodEnd(resumenCascada)
        If Not String.IsNullOrWhiteSpace(f.CodEnd) Then
            resumenCascada = FiltrarCascadaPorCodEnd(resumenCascada, f.CodEnd)
        End If

        ' Whatever the extraction puts in the produced fields, they are overwritten with the
        ' snapshot totals, so produced counts are the scope-wide values and do not depend on the
        ' END or optional-field filters.
        resultado.Kpis = ExtraerKpisDesdeCascadaPorEnd(resumenCascada, resultado.Kpis)
        resultado.Kpis.Producidas = snap.Producidas
        resultado.Kpis.ProducidasPulg = snap.ProducidasPulg
        ' The same global produced totals are also written into the filtered cascade table, so the
        ' table and the KPIs agree.
        AplicarProducidasGlobalesEnCascada(resumenCascada, snap.Producidas, snap.ProducidasPulg)
        resultado.ResumenPorEnd = resumenCascada
        ' The cascade series is built from the final KPIs, so it must come after the produced
        ' totals are restored.
        resultado.SerieCascada = ConstruirSerieCascada(resultado.Kpis, f.ModoMetrica)

        Dim detalleNivel As DataTable = Nothing
        ' This projection changes the snapshot: the detail dictionary is created and filled on
        ' first use, and a later call for the same level reuses it.
        If snap.DetallePorNivel Is Nothing Then
            snap.DetallePorNivel = New Dictionary(Of NivelJerarquia, DataTable)()
        End If
        ' A missing, null or empty table counts as a miss. A level that keeps loading no rows is
        ' therefore queried again on every call.
        If Not snap.DetallePorNivel.TryGetValue(f.Nivel, detalleNivel) OrElse detalleNivel Is Nothing OrElse detalleNivel.Rows.Count = 0 Then
            ' The detail filter is cloned with END cleared and both visual and RxAtt included, so
            ' the cached detail covers every END of the level and the per-call END filter is
            ' applied afterwards.
            Dim fDet = ClonarFiltro(f)
            fDet.Nivel = f.Nivel
            fDet.IncluirVisual = True
            fDet.IncluirRxAtt = True
            fDet.CodEnd = ""
            fDet.IdEnd = 0
            Dim detalleUnificado As DataTable = UnificarFilasUtRxPorCodEnd(CargarJerarquiaTodasEnds(fDet))
            snap.DetallePorNivel(f.Nivel) = If(detalleUnificado Is Nothing, CrearEsquemaCascada(), detalleUnificado)
            detalleNivel = snap.DetallePorNivel(f.Nivel)
        End If

        ' The cached detail is copied before filtering, so other filters asking for the same level
        ' still see all rows.
        Dim detalleFiltrado = CopiarTabla(If(detalleNivel, CrearEsquemaCascada()))
        detalleFiltrado = FiltrarCascadaEndsOpcionales(detalleFiltrado, f)
        detalleFiltrado = UnificarFilasUtRxPorCodEnd(detalleFiltrado)
        If Not String.IsNullOrWhiteSpace(f.CodEnd) Then
            detalleFiltrado = FiltrarCascadaPorCodEnd(detalleFiltrado, f.CodEnd)
        End If
        ' Produced values for the hierarchy are applied last, after every filter, on the table
        ' that will be returned.
        AplicarProducidasAmbitoJerarquia(detalleFiltrado, f)

        resultado.DetalleJerarquia = detalleFiltrado
        ' SerieJerarquia gets a separate copy, so changes to one of the two tables do not show in
        ' the other.
        resultado.SerieJerarquia = detalleFiltrado.Copy()
        resultado.SeriePeriodo = ProyectarSeriePeriodoDesdeCache(snap.SeriePeriodoTodos, f)
        resultado.SerieEvolucion = ResolverSerieEvolucionDesdeCache(snap, f)

        resultado.CruzadoWdump = ProyectarCruzadoWdump(snap, f)
        Return resultado
    End Function


    ''' <summary>
    ''' Uses the same summary filtering as the dashboard projection but returns only KPIs, with no
    ''' detail, series or cross-check, and loads nothing.
    ''' </summary>
    Public Function ProyectarKpisDesdeResumenAlcance(snap As SnapshotCacheBacklogEnd, filtro As FiltroInformesConsulta) As KpisCascadaEnd
        Dim f = Validar(filtro)
        Dim kpis As New KpisCascadaEnd With {
            .Producidas = If(snap Is Nothing, 0, snap.Producidas),
            .ProducidasPulg = If(snap Is Nothing, 0D, snap.ProducidasPulg),
            .OrigenDatos = If(snap Is Nothing, "", snap.OrigenDatos)
        }

        ' A missing snapshot or summary returns KPIs holding only produced totals and source, or
        ' zeros when there is no snapshot at all.
        If snap Is Nothing OrElse snap.ResumenPorEndAll Is Nothing Then Return kpis

        Dim resumenCascada = CopiarTabla(snap.ResumenPorEndAll)
        AsegurarColumnasPulgadasCascada(resumenCascada)
        resumenCascada = FiltrarCascadaEndsOpcionales(resumenCascada, f)
        resumenCascada = UnificarFilasUtRxPorCodEnd(resumenCascada)
        If Not String.IsNullOrWhiteSpace(f.CodEnd) Then
            resumenCascada = FiltrarCascadaPorCodEnd(resumenCascada, f.CodEnd)
        End If

        kpis = ExtraerKpisDesdeCascadaPorEnd(resumenCascada, kpis)
        kpis.Producidas = snap.Producidas
        kpis.ProducidasPulg = snap.ProducidasPulg
        Return kpis
    End Function

    ''' <summary>
    ''' Puts one proportions row per scope into a single table for the proportions chart.
    ''' </summary>
    Public Function ConstruirSerieProporcionesCampoTaller(filtro As FiltroInformesConsulta, resumenPorCt As Dictionary(Of String, SnapshotCacheBacklogEnd)) As DataTable
        Dim dt As DataTable = CrearEsquemaProporcionesCt()
        ' A null filter or dictionary returns the empty schema with no rows.
        If filtro Is Nothing OrElse resumenPorCt Is Nothing Then Return dt

        ' Rows are always added in the order Total, Taller, Campo, looked up with the keys "", "T"
        ' and "C". A missing snapshot still adds a row, with zero values.
        AgregarFilaProporcionesCt(dt, "Total", ProyectarKpisDesdeResumenAlcance(ValorSnapCt(resumenPorCt, "", filtro.TecnicaRx), filtro))
        AgregarFilaProporcionesCt(dt, "Taller", ProyectarKpisDesdeResumenAlcance(ValorSnapCt(resumenPorCt, "T", filtro.TecnicaRx), filtro))
        AgregarFilaProporcionesCt(dt, "Campo", ProyectarKpisDesdeResumenAlcance(ValorSnapCt(resumenPorCt, "C", filtro.TecnicaRx), filtro))
        Return dt
    End Function


    ''' <summary>
    ''' Rebuilds the period series for the evolution window from cached daily rows.
    ''' </summary>
    Private Function ProyectarSeriePeriodoDesdeCache(serieDia As DataTable, f As FiltroInformesConsulta) As DataTable
        ' An empty input is returned as it is, and a null input becomes a new table without
        ' columns.
        If serieDia Is Nothing OrElse serieDia.Rows.Count = 0 Then Return If(serieDia, New DataTable())
        ' Without periodo_orden the rows cannot be filtered by date, so they are only trimmed to
        ' the lookback count.
        If Not serieDia.Columns.Contains("periodo_orden") Then
            Return RecortarSeriePorLookback(serieDia.Copy(), f.NumPeriodosLookback)
        End If

        Dim fEvo = FiltroVentanaEvolucion(f)
        Dim dtDia As New DataTable()
        dtDia.Columns.Add("fecha_informe", GetType(Date))
        dtDia.Columns.Add("n_informes", GetType(Integer))
        dtDia.Columns.Add("n_uniones", GetType(Integer))
        dtDia.Columns.Add("n_requeridos", GetType(Integer))

        For Each o As DataRow In serieDia.Rows
            If o.IsNull("periodo_orden") Then Continue For
            Dim d = Convert.ToDateTime(o("periodo_orden"), CultureInfo.InvariantCulture).Date
            ' Only days inside the evolution window from FiltroVentanaEvolucion are kept. Rows
            ' with a null periodo_orden were skipped above.
            If d < fEvo.FechaDesde.Date OrElse d > fEvo.FechaHasta.Date Then Continue For
            Dim nr = dtDia.NewRow()
            nr("fecha_informe") = d
            nr("n_informes") = LeerInt(o, "n_informes")
            nr("n_uniones") = LeerInt(o, "n_uniones")
            nr("n_requeridos") = LeerInt(o, "n_requeridos")
            dtDia.Rows.Add(nr)
        Next

        ' Days are grouped into the window's granularity and week start first, and only then
        ' trimmed to the lookback, so the trim counts grouped periods, not days.
        Return RecortarSeriePorLookback(AgruparSeriePorGranularidad(dtDia, fEvo.Granularidad, fEvo.DiaInicioSemana), fEvo.NumPeriodosLookback)
    End Function

    ''' <summary>
    ''' Loads hierarchy detail for all ENDs at the filter's level.
    ''' </summary>
    Private Function CargarJerarquiaTodasEnds(f As FiltroInformesConsulta) As DataTable
        ' A table from the union cache wins. Otherwise the level decides which one of the four
        ' flags is set, with no flag set for Isometrico.
        Dim jerarquiaUnion As DataTable = TryCargarJerarquiaDesdeCacheUnion(f)
        If jerarquiaUnion IsNot Nothing Then Return jerarquiaUnion

        Select Case f.Nivel
            Case NivelJerarquia.Zona
                Return CargarJerarquiaDesdeAmbitoIso(f, False, False, False, True)
            Case NivelJerarquia.Circuito
                Return CargarJerarquiaDesdeAmbitoIso(f, False, False, True, False)
            Case NivelJerarquia.Isometrico
                Return CargarJerarquiaDesdeAmbitoIso(f, False, False, False, False)
            Case NivelJerarquia.Tramo
                Return CargarJerarquiaDesdeAmbitoIso(f, True, False, False, False)
            ' Area and any other level not listed above set only the second flag.
            Case Else
                Return CargarJerarquiaDesdeAmbitoIso(f, False, True, False, False)
        End Select
    End Function


    ''' <summary>
    ''' Every filter field is copied by value. Null strings become empty strings, so the clone can
    ''' be edited without changing the caller's filter.
    ''' </summary>
    Private Function ClonarFiltro(f As FiltroInformesConsulta) As FiltroInformesConsulta
        ' A null filter gives a default-constructed filter instead of Nothing.
        If f Is Nothing Then Return New FiltroInformesConsulta()
        Return New FiltroInformesConsulta With {
        .IdAsunto = f.IdAsunto,
        .FechaDesde = f.FechaDesde,
        .FechaHasta = f.FechaHasta,
        .IdEnd = f.IdEnd,
        .CodEnd = If(f.CodEnd, ""),
        .Nivel = f.Nivel,
        .Granularidad = f.Granularidad,
        .DiaInicioSemana = f.DiaInicioSemana,
        .IncluirVisual = f.IncluirVisual,
        .IncluirRxAtt = f.IncluirRxAtt,
        .CampoTaller = If(f.CampoTaller, ""),
        .TecnicaRx = If(f.TecnicaRx, ""),
        .NumPeriodosLookback = f.NumPeriodosLookback,
        .ModoMetrica = f.ModoMetrica
    }
    End Function

    ''' <summary>
    ''' Returns a new empty table for Nothing and otherwise a copy, so callers may change the result
    ''' freely.
    ''' </summary>
    Private Function CopiarTabla(dt As DataTable) As DataTable
        If dt Is Nothing Then Return New DataTable()
        Return dt.Copy()
    End Function

    Private Function RecortarSeriePorLookback(dt As DataTable, nLook As Integer) As DataTable
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return If(dt, New DataTable())
        ' The period count is clamped to 1..104, and a non-positive request means 12. For example,
        ' nLook 0 gives 12, nLook 200 gives 104, and 5 stays 5.
        Dim n = Math.Max(1, Math.Min(104, If(nLook <= 0, 12, nLook)))
        ' A series with no more rows than the limit is returned as a copy without reordering.
        If dt.Rows.Count <= n Then Return dt.Copy()

        ' Si existe periodo_orden lo usamos para conservar los ultimos periodos reales.
        Dim col = If(dt.Columns.Contains("periodo_orden"), "periodo_orden", Nothing)
        If col IsNot Nothing Then
            ' Rows are sorted ascending by periodo_orden, so skipping Count−n keeps the latest n.
            ' With 15 rows and n 12, the three oldest are dropped.
            Dim ordenados = dt.AsEnumerable().OrderBy(Function(r) Convert.ToDateTime(r(col), CultureInfo.InvariantCulture)).ToList()
            Dim ultimos = ordenados.Skip(Math.Max(0, ordenados.Count - n)).ToList()
            If ultimos.Count = 0 Then Return dt.Clone()
            Return ultimos.CopyToDataTable()
        End If

        ' Fallback defensivo si la serie no trae orden temporal normalizado.
        Dim rows = dt.AsEnumerable().ToList()
        ' Without an order column the last n rows in their current order are kept.
        Dim uls = rows.Skip(Math.Max(0, rows.Count - n)).ToList()
        If uls.Count = 0 Then Return dt.Clone()
        Return uls.CopyToDataTable()
    End Function

    ''' <summary>
    ''' Gives the evolution series for the window, either by projecting the snapshot's daily flows
    ''' or by loading it and keeping it in the snapshot.
    ''' </summary>
    Private Function ResolverSerieEvolucionDesdeCache(snap As SnapshotCacheBacklogEnd, f As FiltroInformesConsulta) As DataTable
        Dim fEvo = FiltroVentanaEvolucion(f)
        Dim codEndTrim = (If(fEvo.CodEnd, "")).Trim()

        ' Sin END, la serie completa del ambito global tambien puede derivarse del
        ' mismo cache ligero de flujos por dia. Para Zona/Circuito/Isometrico/Tramo
        ' la vista acaba filtrando por CODEND en cascada, asi que cargar la serie
        ' viva de evolucion solo provoca otra tormenta de llamadas innecesaria.
        If String.IsNullOrWhiteSpace(codEndTrim) AndAlso snap.FlujosEvolucionDiaTodos IsNot Nothing Then
            Return ProyectarSerieEvolucionDesdeFlujosDia(
                snap.FlujosEvolucionDiaTodos,
                snap.SeedEvoMarcadasAntes,
                snap.SeedEvoEnsayadasAntes,
                snap.EvoDiaDesde,
                fEvo)
        End If

        ' Lazy load por ambito END (opcion B)
        Dim tecNorm As String = NormalizarFiltroTecnicaRx(If(fEvo.TecnicaRx, ""))
        ' The lazy key joins END code, granularity as an integer, lookback (at least 1) and
        ' normalized technique or ALL, so each combination is loaded once per snapshot. The match
        ' ignores case.
        Dim lzKey As String = String.Format(CultureInfo.InvariantCulture,
            "{0}|{1}|{2}|{3}",
            If(codEndTrim, ""), CInt(fEvo.Granularidad),
            Math.Max(1, fEvo.NumPeriodosLookback), If(tecNorm, "ALL"))
        If snap.SeriesEvolucionLazy Is Nothing Then
            snap.SeriesEvolucionLazy = New Dictionary(Of String, DataTable)(StringComparer.OrdinalIgnoreCase)
        End If

        Dim yaComputada As DataTable = Nothing
        ' A cached series is returned as a copy, so a caller that edits it leaves the stored table
        ' intact.
        If snap.SeriesEvolucionLazy.TryGetValue(lzKey, yaComputada) AndAlso yaComputada IsNot Nothing Then
            Return yaComputada.Copy()
        End If

        Dim outSer As DataTable = CargarSerieEvolucion(f)
        ' A null load is stored as the empty schema, so a failed key is not queried again for this
        ' snapshot.
        snap.SeriesEvolucionLazy(lzKey) = If(outSer Is Nothing, CrearEsquemaSerieEvolucion(), outSer)
        Return CopiarTabla(snap.SeriesEvolucionLazy(lzKey))
    End Function


    ''' <summary>
    ''' Turns cached daily flows into an evolution series for the window, with opening balances
    ''' carried in from earlier days.
    ''' </summary>
    Private Function ProyectarSerieEvolucionDesdeFlujosDia(flujosDia As DataTable,
                                                          seedMarcCache As Integer,
                                                          seedEnsCache As Integer,
                                                          evoDiaDesdeCache As Date,
                                                          fEvo As FiltroInformesConsulta) As DataTable
        Dim fDesdeD As Date = fEvo.FechaDesde.Date
        Dim fHastaD As Date = fEvo.FechaHasta.Date

        ' Seed previo al rango visible, salvo recortado desde el inicio del cache.
        Dim seed As New SeedEvolucionEnd()
        ' Cached count seeds are clamped to zero. The inch seeds start from the type's defaults
        ' and grow only from skipped days.
        seed.MarcadasAntes = Math.Max(0, seedMarcCache)
        seed.EnsayadasAntes = Math.Max(0, seedEnsCache)

        ' dtDia con todas las columnas para AgruparSerieEvolucion
        Dim dtDia As DataTable = CrearEsquemaFlujosDia()

        If flujosDia IsNot Nothing Then
            For Each o As DataRow In flujosDia.Rows
                If o.IsNull("fe") Then Continue For
                Dim dDia As Date = Convert.ToDateTime(o("fe"), CultureInfo.InvariantCulture).Date
                ' Days before the cache start are ignored. This keeps the cached seed, which
                ' already accounts for earlier days, from being counted twice.
                If dDia < evoDiaDesdeCache.Date Then Continue For

                ' Days between the cache start and the window start are added into the seed. For
                ' example, with the cache starting on day D and the window on D+10, days D..D+9
                ' raise the seed and D+10 onward become rows. Days after the window end are
                ' dropped.
                If dDia < fDesdeD Then
                    seed.MarcadasAntes += LeerInt(o, "n_marcadas")
                    seed.EnsayadasAntes += LeerInt(o, "n_ensayadas")
                    seed.MarcadasAntesPulg += LeerDec(o, "p_marcadas")
                    seed.EnsayadasAntesPulg += LeerDec(o, "p_ensayadas")
                ElseIf dDia <= fHastaD Then
                    Dim nr As DataRow = dtDia.NewRow()
                    nr("fe") = dDia
                    nr("n_producidas") = LeerInt(o, "n_producidas")
                    nr("n_marcadas") = LeerInt(o, "n_marcadas")
                    nr("n_ensayadas") = LeerInt(o, "n_ensayadas")
                    nr("n_remesa_sin") = LeerInt(o, "n_remesa_sin")
                    nr("p_producidas") = LeerDec(o, "p_producidas")
                    nr("p_marcadas") = LeerDec(o, "p_marcadas")
                    nr("p_ensayadas") = LeerDec(o, "p_ensayadas")
                    nr("p_remesa_sin") = LeerDec(o, "p_remesa_sin")
                    dtDia.Rows.Add(nr)
                End If
            Next
        End If

        Return AgruparSerieEvolucion(dtDia, seed, fEvo.Granularidad, fEvo.DiaInicioSemana, fDesdeD, fHastaD)
    End Function

    ''' <summary>
    ''' Empty daily-flow schema: counts as integers and inch totals as decimals for produced,
    ''' marked, tested and remittance without test.
    ''' </summary>
    Private Function CrearEsquemaFlujosDia() As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("fe", GetType(Date))
        dt.Columns.Add("n_producidas", GetType(Integer))
        dt.Columns.Add("n_marcadas", GetType(Integer))
        dt.Columns.Add("n_ensayadas", GetType(Integer))
        dt.Columns.Add("n_remesa_sin", GetType(Integer))
        dt.Columns.Add("p_producidas", GetType(Decimal))
        dt.Columns.Add("p_marcadas", GetType(Decimal))
        dt.Columns.Add("p_ensayadas", GetType(Decimal))
        dt.Columns.Add("p_remesa_sin", GetType(Decimal))
        Return dt
    End Function

    ''' <summary>
    ''' Builds the WDUMP cross-check result from the snapshot, filtered to the requested ENDs.
    ''' </summary>
    Private Function ProyectarCruzadoWdump(snap As SnapshotCacheBacklogEnd, f As FiltroInformesConsulta) As InformesPorDiaWdumpCruzado.ResultadoCruzadoWdump
        Dim cruzado = If(snap Is Nothing, Nothing, snap.CruzadoAll)
        ' Without cached cross data, a result carrying only the message is returned.
        If cruzado Is Nothing Then Return New InformesPorDiaWdumpCruzado.ResultadoCruzadoWdump() With {.Mensaje = "Sin WDUMP en caché."}
        ' The comparison and gap tables are copied before FiltrarTablaWdumpPorEnds, so the cached
        ' tables keep every END.
        Return New InformesPorDiaWdumpCruzado.ResultadoCruzadoWdump() With {
            .IdFicheroWdump = cruzado.IdFicheroWdump,
            .TablaCsv = cruzado.TablaCsv,
            .Mensaje = cruzado.Mensaje,
            .SerieEvolucionWdump = ResolverSerieEvolucionWdumpDesdeCache(snap, f),
            .ComparativaPorEnd = FiltrarTablaWdumpPorEnds(CopiarTabla(cruzado.ComparativaPorEnd), f),
            .GapsResumen = FiltrarTablaWdumpPorEnds(CopiarTabla(cruzado.GapsResumen), f)
        }
    End Function

    Private Function ResolverSerieEvolucionWdumpDesdeCache(snap As SnapshotCacheBacklogEnd, f As FiltroInformesConsulta) As DataTable
        Dim serieVacia As DataTable = InformesPorDiaWdumpCruzado.CrearEsquemaSerieWdumpPublico()
        ' A missing snapshot, filter or matter returns the empty WDUMP series schema without
        ' loading.
        If snap Is Nothing OrElse f Is Nothing OrElse f.IdAsunto <= 0 Then Return serieVacia

        Dim fEvo = FiltroVentanaEvolucion(f)
        Dim codEndTrim As String = (If(fEvo.CodEnd, "")).Trim()
        ' The scope key holds END, visual and RxAtt flags but no granularity, so the daily flows
        ' cached under it serve every granularity. The series key adds granularity and lookback.
        ' Neither key includes the RX technique.
        Dim scopeKey As String = String.Format(CultureInfo.InvariantCulture, "{0}|{1}|{2}",
            codEndTrim,
            If(fEvo.IncluirVisual, 1, 0),
            If(fEvo.IncluirRxAtt, 1, 0))
        Dim lzKey As String = String.Format(CultureInfo.InvariantCulture, "{0}|{1}|{2}",
            scopeKey,
            CInt(fEvo.Granularidad),
            Math.Max(1, fEvo.NumPeriodosLookback))
        If snap.SeriesEvolucionWdumpLazy Is Nothing Then
            snap.SeriesEvolucionWdumpLazy = New Dictionary(Of String, DataTable)(StringComparer.OrdinalIgnoreCase)
        End If

        Dim yaComputada As DataTable = Nothing
        If snap.SeriesEvolucionWdumpLazy.TryGetValue(lzKey, yaComputada) AndAlso yaComputada IsNot Nothing Then
            ' A finished series for this key is returned as a copy, so the cached table stays
            ' unchanged.
            Return CopiarTabla(yaComputada)
        End If

        If snap.FlujosEvolucionWdumpDiaLazy Is Nothing Then
            snap.FlujosEvolucionWdumpDiaLazy = New Dictionary(Of String, DataTable)(StringComparer.OrdinalIgnoreCase)
        End If
        If snap.SeedEvolucionWdumpDiaLazy Is Nothing Then
            snap.SeedEvolucionWdumpDiaLazy = New Dictionary(Of String, Integer())(StringComparer.OrdinalIgnoreCase)
        End If

        Dim dtFlujosDia As DataTable = Nothing
        Dim arrSeedEvo As Integer() = Nothing
        Dim tieneFlujos As Boolean = snap.FlujosEvolucionWdumpDiaLazy.TryGetValue(scopeKey, dtFlujosDia) AndAlso dtFlujosDia IsNot Nothing
        ' The seed counts as usable only with at least two entries, since entries 0 and 1 are read
        ' below.
        Dim tieneSeed As Boolean = snap.SeedEvolucionWdumpDiaLazy.TryGetValue(scopeKey, arrSeedEvo) AndAlso arrSeedEvo IsNot Nothing AndAlso arrSeedEvo.Length >= 2

        ' A missing flows table or a missing seed reloads both together, so they always come from
        ' the same query.
        If Not tieneFlujos OrElse Not tieneSeed Then
            Dim fEvoDia As FiltroInformesConsulta = ClonarFiltro(fEvo)
            fEvoDia.Granularidad = GranularidadPeriodo.Dia
            ' Unset snapshot dates (MinValue) fall back to the last 364 days up to today.
            fEvoDia.FechaDesde = If(snap.EvoDiaDesde > DateTime.MinValue, snap.EvoDiaDesde, Date.Today.AddDays(-364))
            fEvoDia.FechaHasta = If(snap.EvoDiaHasta > DateTime.MinValue, snap.EvoDiaHasta, Date.Today)
            ' The daily lookback covers every day of the range, inclusive, with a minimum of 7.
            ' For example, today minus 364 through today gives 365.
            fEvoDia.NumPeriodosLookback = Math.Max(7, (fEvoDia.FechaHasta.Date - fEvoDia.FechaDesde.Date).Days + 1)

            Dim flujosYSeedEvo = InformesPorDiaWdumpCruzado.CargarFlujosYSeedEvolucionDia(fEvoDia)
            ' A null result or a null flows table is stored as the empty daily schema, and missing
            ' seeds become zero. Negative seeds are clamped to zero.
            dtFlujosDia = If(flujosYSeedEvo Is Nothing OrElse flujosYSeedEvo.Item1 Is Nothing, CrearEsquemaFlujosDia(), flujosYSeedEvo.Item1)
            arrSeedEvo = New Integer() {
                If(flujosYSeedEvo Is Nothing, 0, Math.Max(0, flujosYSeedEvo.Item2)),
                If(flujosYSeedEvo Is Nothing, 0, Math.Max(0, flujosYSeedEvo.Item3))
            }
            ' A loaded table without the "fe" column is replaced by the empty schema, so the
            ' grouping step always sees the date column.
            If Not dtFlujosDia.Columns.Contains("fe") Then dtFlujosDia = CrearEsquemaFlujosDia()
            snap.FlujosEvolucionWdumpDiaLazy(scopeKey) = dtFlujosDia
            snap.SeedEvolucionWdumpDiaLazy(scopeKey) = arrSeedEvo
        End If

        ' The series starts counting from the snapshot's daily start when it is set, and otherwise
        ' from the window start.
        Dim serieProyectada As DataTable = InformesPorDiaWdumpCruzado.AgruparFlujosEvolucionDia(
            dtFlujosDia,
            arrSeedEvo(0),
            arrSeedEvo(1),
            If(snap.EvoDiaDesde > DateTime.MinValue, snap.EvoDiaDesde, fEvo.FechaDesde),
            fEvo)

        If serieProyectada Is Nothing Then serieProyectada = serieVacia
        ' The grouped series is cached even when it is the empty schema, so this key is not
        ' rebuilt on the next call.
        snap.SeriesEvolucionWdumpLazy(lzKey) = serieProyectada
        Return CopiarTabla(serieProyectada)
    End Function

    Private Function ValorSnapCt(dic As Dictionary(Of String, SnapshotCacheBacklogEnd), campoTaller As String, Optional tecnicaRx As String = "") As SnapshotCacheBacklogEnd
        If dic Is Nothing Then Return Nothing
        Dim ct = (If(campoTaller, "")).Trim().ToUpperInvariant()
        If ct.Length = 0 Then ct = "TODO"
        Dim tec As String = NormalizarFiltroTecnicaRx(tecnicaRx)
        If tec.Length = 0 Then tec = "ALL"
        Dim key As String = ct & "|" & tec
        Dim snap As SnapshotCacheBacklogEnd = Nothing
        If dic.TryGetValue(key, snap) Then Return snap
        If dic.TryGetValue(ct, snap) Then Return snap
        If String.Equals(ct, "TODO", StringComparison.OrdinalIgnoreCase) Then
            If dic.TryGetValue("", snap) Then Return snap
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' A null KPI object writes a row of defaults. Done work is tested plus remittance without
    ''' test, each clamped at zero: Ensayadas 40 and RemesaSinEnsayo −3 give 40. Required values are
    ''' written without clamping.
    ''' </summary>
    Private Sub AgregarFilaProporcionesCt(dt As DataTable, ambito As String, k As KpisCascadaEnd)
        If dt Is Nothing Then Return
        If k Is Nothing Then k = New KpisCascadaEnd()
        Dim r = dt.NewRow()
        r("ambito") = ambito
        r("requeridas") = k.Requeridas
        r("realizados") = Math.Max(k.Ensayadas, 0) + Math.Max(k.RemesaSinEnsayo, 0)
        r("pendientes") = Math.Max(k.Pendientes, 0)
        r("requeridas_pulg") = k.RequeridasPulg
        r("realizados_pulg") = Math.Max(k.EnsayadasPulg, 0D) + Math.Max(k.RemesaSinEnsayoPulg, 0D)
        r("pendientes_pulg") = Math.Max(k.PendientesPulg, 0D)
        dt.Rows.Add(r)
    End Sub

    Private Function CrearEsquemaProporcionesCt() As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("ambito", GetType(String))
        dt.Columns.Add("requeridas", GetType(Integer))
        dt.Columns.Add("realizados", GetType(Integer))
        dt.Columns.Add("pendientes", GetType(Integer))
        dt.Columns.Add("requeridas_pulg", GetType(Decimal))
        dt.Columns.Add("realizados_pulg", GetType(Decimal))
        dt.Columns.Add("pendientes_pulg", GetType(Decimal))
        Return dt
    End Function

End Module
