' Builds the END analysis board (CuadroAnalisisEnd) for an asunto from one of four sources: an
' ambito_estado rollup, an SQL-produced aggregate bundle, a session cache, or a live union table
' that is filtered and aggregated in memory. CargarCuadroAnalisisAgregado asks
' ResolverEstrategiaAnalisis first and falls back to the cache and then to the live path. The
' three Cargar* loaders below it report a bad asunto or any exception through MensajeError instead
' of throwing. The summaries built here keep their counts in a string dictionary keyed
' "column|metric", where the column is a (cod_end, pct) key or "general". Unit, END and other
' dimension tables are made by regrouping the same aggregate rows, and focus navigation splits
' loaded rows into a focus part and its complement without returning to SQL.
Imports System.Globalization

Public Module PorcentajeEndAnalisisAgregado


    ' --------------------------------------------------------------------
    ' Entrada unica: AMBITOS -> desglose -> foco
    ' --------------------------------------------------------------------
    Private Const MetricaUnionesProducidas As String = "uniones_producidas"
    ''' <summary>
    ''' These three names are used both as column names in the unit/END aggregate table and as
    ''' metric suffixes in the counter keys, so SumarMetricaAgregada and AjustarReqContadores only
    ''' find the values when both sides use the same constant.
    ''' </summary>
    Private Const MetricaBatchesDistintos As String = "batches_distintos"
    Private Const MetricaReqMuestreo As String = "req_muestreo"

    ''' <summary>
    ''' Strategy decides the source first. Only when it is neither the rollup nor the SQL bundle is
    ''' the session cache tried, and a cache board without data still falls through to the live SQL
    ''' load, so an empty cache never hides data.
    ''' </summary>
    Public Function CargarCuadroAnalisisAgregado(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas,
                                                 modo As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd,
                                                 Optional sesion As PorcentajeEndLiberacionSesion = Nothing,
                                                 Optional forzarSql As Boolean = False) As PorcentajeEndLiberacionAnalisis.CuadroAnalisisEnd

        ' A strategy value outside these two cases leaves the Select without returning and
        ' continues to the cache and live fallbacks below.
        Select Case PorcentajeEndLiberacionConsultas.ResolverEstrategiaAnalisis(f, modo, forzarSql)
            Case PorcentajeEndLiberacionAnalisis.EstrategiaAnalisisEnd.AmbitoEstadoRollup
                Return CargarCuadroAnalisisAgregadoAmbitoEstado(f, modo)
            Case PorcentajeEndLiberacionAnalisis.EstrategiaAnalisisEnd.AgregadoSqlProducido
                Return CargarCuadroAnalisisAgregadoDesdeBundle(f, modo)
        End Select

        ' forzarSql bypasses the session cache entirely, and a missing session or one that reports
        ' it cannot serve this filter and mode goes straight to SQL.
        If Not forzarSql AndAlso sesion IsNot Nothing AndAlso sesion.PuedeAnalisisMemoria(f, modo) Then
            Dim cache As PorcentajeEndLiberacionAnalisis.CuadroAnalisisEnd = sesion.ConstruirCuadroAnalisis(f, modo)
            If cache.TieneDatos Then Return cache
        End If
        ' forzarSql is passed on as forzarVivo, which makes CargarCuadroAnalisisAgregadoSql skip
        ' its own strategy re-dispatch and load the live union table.
        Return CargarCuadroAnalisisAgregadoSql(f, modo, forzarSql)
    End Function

    ''' <summary>
    ''' Loads the rollup rows for the filter and builds the board from them, adding the
    ''' union-per-area map, the marking END codes and the per-END percentage catalogue that the
    ''' summary columns are built from.
    ''' </summary>
    Public Function CargarCuadroAnalisisAgregadoAmbitoEstado(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas,
                                                             modo As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd) As PorcentajeEndLiberacionAnalisis.CuadroAnalisisEnd

        ' The asunto check sits outside the Try, so a null filter yields a message, not an
        ' exception.
        If f Is Nothing OrElse f.IdAsunto <= 0 Then
            Return New PorcentajeEndLiberacionAnalisis.CuadroAnalisisEnd() With {.MensajeError = "Asunto no valido."}
        End If

        Try
            Dim dtAmbito As DataTable = PorcentajeEndLiberacionConsultas.CargarAnalisisAmbitoEstado(f)
            ' An empty rollup is reported as a message telling the user to run the recalc
            ' procedure; no partial board is returned.
            If dtAmbito Is Nothing OrElse dtAmbito.Rows.Count = 0 Then
                Return New PorcentajeEndLiberacionAnalisis.CuadroAnalisisEnd() With {
                    .MensajeError = "Sin rollup ambito_estado. Ejecute recalc (sp_pe_recalc_ambito_estado) en PRE/PRO."}
            End If

            Dim unionesPorArea As Dictionary(Of String, Integer) = PorcentajeEndLiberacionConsultas.CargarUnionesSoldadasPorAreaMapa(f)
            Dim codEnds As List(Of String) = PorcentajeEndLiberacionConsultas.CargarCodEndsMarcajeAsunto(f.IdAsunto)
            ' A null END list is replaced with an empty one so later loops over codEnds need no
            ' null checks. The percentage map is left as loaded and is defaulted inside
            ' ConstruirCuadroDesdeAmbitoEstado.
            If codEnds Is Nothing Then codEnds = New List(Of String)
            Dim pcts As Dictionary(Of String, List(Of Decimal)) = PorcentajeEndLiberacionConsultas.CargarPorcentajesEndPorCodEndAsunto(f.IdAsunto)

            Return ConstruirCuadroDesdeAmbitoEstado(dtAmbito, unionesPorArea, codEnds, pcts, modo)
        Catch ex As Exception
            Return New PorcentajeEndLiberacionAnalisis.CuadroAnalisisEnd() With {.MensajeError = ex.Message}
        End Try
    End Function

    ''' <summary>
    ''' Loads the SQL aggregate bundle, whose FilasUnidadEnd rows are pre-grouped by unit, area, END
    ''' and pct, and builds the board from it with ConstruirCuadroDesdeAgregado.
    ''' </summary>
    Public Function CargarCuadroAnalisisAgregadoDesdeBundle(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas,
                                                           modo As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd) As PorcentajeEndLiberacionAnalisis.CuadroAnalisisEnd

        If f Is Nothing OrElse f.IdAsunto <= 0 Then
            Return New PorcentajeEndLiberacionAnalisis.CuadroAnalisisEnd() With {.MensajeError = "Asunto no valido."}
        End If

        Try
            ' PrevisionObra asks the bundle for catalogue unions, while the other mode asks for
            ' welded ones; the empty-result message below names the matching scope.
            Dim prevision As Boolean = (modo = PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd.PrevisionObra)
            Dim bundle As PorcentajeEndLiberacionConsultas.AnalisisAgregadoBundle =
                PorcentajeEndLiberacionConsultas.CargarAnalisisAgregadoBundle(f, prevision)

            If bundle Is Nothing OrElse bundle.FilasUnidadEnd Is Nothing OrElse bundle.FilasUnidadEnd.Rows.Count = 0 Then
                Return New PorcentajeEndLiberacionAnalisis.CuadroAnalisisEnd() With {
                    .MensajeError = If(prevision,
                                       "Sin uniones aplicables en el alcance (catalogo con regla END).",
                                       "Sin uniones aplicables en el alcance (soldadas con regla END).")}
            End If

            ' The bundle's per-area table is turned into a case-insensitive dictionary, and the
            ' sum of its values later replaces the column-summed general union total.
            Dim unionesPorArea As Dictionary(Of String, Integer) = MapaUnionesPorArea(bundle.UnionesPorArea)

            Dim codEnds As List(Of String) = PorcentajeEndLiberacionConsultas.CargarCodEndsMarcajeAsunto(f.IdAsunto)
            If codEnds Is Nothing Then codEnds = New List(Of String)
            Dim pcts As Dictionary(Of String, List(Of Decimal)) =
                PorcentajeEndLiberacionConsultas.CargarPorcentajesEndPorCodEndAsunto(f.IdAsunto)

            ' No union-level rows are passed as the last argument here, unlike the live path,
            ' which passes its filtered union table.
            Dim cuadro = PorcentajeEndLiberacionAnalisis.ConstruirCuadroDesdeAgregado(
                bundle.FilasUnidadEnd, unionesPorArea, codEnds, pcts, modo, Nothing)
            cuadro.OrigenDatos = "agregado_sql"
            Return cuadro
        Catch ex As Exception
            Return New PorcentajeEndLiberacionAnalisis.CuadroAnalisisEnd() With {.MensajeError = ex.Message}
        End Try
    End Function

    ''' <summary>
    ''' Live path: prepares session union rules, loads and enriches the project union table, then
    ''' filters and aggregates it in memory through ConstruirCuadroDesdeUnionesProyecto.
    ''' </summary>
    Public Function CargarCuadroAnalisisAgregadoSql(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas,
                                                   modo As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd,
                                                   Optional forzarVivo As Boolean = False) As PorcentajeEndLiberacionAnalisis.CuadroAnalisisEnd

        If f Is Nothing OrElse f.IdAsunto <= 0 Then
            Return New PorcentajeEndLiberacionAnalisis.CuadroAnalisisEnd() With {.MensajeError = "Asunto no valido."}
        End If

        ' The strategy is checked again so callers that enter here directly are still routed to
        ' the rollup or bundle, unless forzarVivo demands the live union table.
        Dim estrategia = PorcentajeEndLiberacionConsultas.ResolverEstrategiaAnalisis(f, modo, forzarVivo)
        If Not forzarVivo AndAlso estrategia = PorcentajeEndLiberacionAnalisis.EstrategiaAnalisisEnd.AmbitoEstadoRollup Then
            Return CargarCuadroAnalisisAgregadoAmbitoEstado(f, modo)
        End If
        If Not forzarVivo AndAlso estrategia = PorcentajeEndLiberacionAnalisis.EstrategiaAnalisisEnd.AgregadoSqlProducido Then
            Return CargarCuadroAnalisisAgregadoDesdeBundle(f, modo)
        End If

        Try
            ' Runs before the union table is loaded, keeping the order prepare-rules, load,
            ' enrich.
            PorcentajeEndEndUnionReglas.PrepararReglasUnionSesion(f.IdAsunto)

            Dim prevision As Boolean = (modo = PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd.PrevisionObra)
            Dim dtUniones As DataTable = PorcentajeEndLiberacionConsultas.CargarAnalisisUnionEndProyecto(
                f.IdAsunto, prevision, Nothing)
            ' dtUniones is passed in and never reassigned, so whatever this enrichment contributes
            ' must land in that same DataTable instance before filtering and aggregation read it.
            PorcentajeEndLiberacionConsultas.EnriquecerUnionEndUtRx(
                f.IdAsunto, dtUniones, PorcentajeEndLiberacionConsultas.UnionEndUtRxContexto.AnalisisSnapshot, Nothing, False)

            Dim codEnds As List(Of String) = PorcentajeEndLiberacionConsultas.CargarCodEndsMarcajeAsunto(f.IdAsunto)
            If codEnds Is Nothing Then codEnds = New List(Of String)
            Dim pcts As Dictionary(Of String, List(Of Decimal)) = PorcentajeEndLiberacionConsultas.CargarPorcentajesEndPorCodEndAsunto(f.IdAsunto)

            ' The technician-to-unit map is loaded here because a NombreTecnico filter is resolved
            ' to a set of id_contrato_unidad values during filtering.
            Return ConstruirCuadroDesdeUnionesProyecto(dtUniones, f, PorcentajeEndLiberacionSesion.CargarUnidadesPorTecnico(f.IdAsunto), codEnds, pcts, modo)
        Catch ex As Exception
            Return New PorcentajeEndLiberacionAnalisis.CuadroAnalisisEnd() With {.MensajeError = ex.Message}
        End Try
    End Function

    ' --------------------------------------------------------------------
    ' Cuadro sobre ambito_estado (sin agregado_sql ni cache sesion)
    ' --------------------------------------------------------------------
    Public Function ConstruirCuadroDesdeAmbitoEstado(dtAreaEnd As DataTable,
                                                     unionesPorArea As Dictionary(Of String, Integer),
                                                     codEnds As List(Of String),
                                                     pcts As Dictionary(Of String, List(Of Decimal)),
                                                     modo As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd) As PorcentajeEndLiberacionAnalisis.CuadroAnalisisEnd

        ' FilasAgregado is built before the empty check, so even an empty rollup leaves the board
        ' with a navigation table that has the full schema and no rows.
        Dim cuadro As New PorcentajeEndLiberacionAnalisis.CuadroAnalisisEnd() With {
            .Modo = modo,
            .CodEnds = If(codEnds, New List(Of String)),
            .PorcentajesPorEnd = If(pcts, New Dictionary(Of String, List(Of Decimal))(StringComparer.OrdinalIgnoreCase)),
            .UnionesPorArea = unionesPorArea,
            .OrigenDatos = "ambito_estado",
            .FilasAgregado = ConvertirAmbitoEstadoAFilasNavegacion(dtAreaEnd, pcts)
        }

        ' With no rollup rows the board keeps only the header fields and empty navigation rows;
        ' the summary and dimension tables stay unset.
        If dtAreaEnd Is Nothing OrElse dtAreaEnd.Rows.Count = 0 Then Return cuadro

        ' The area map is preferred because each union appears once per area; without it, rows are
        ' summed. For example, a map {A: 40, B: 60} gives 100.
        cuadro.UnionesPivot = If(unionesPorArea IsNot Nothing AndAlso unionesPorArea.Count > 0,
            unionesPorArea.Values.Sum(),
            dtAreaEnd.AsEnumerable().Sum(Function(r) LeerInt(r, "uniones")))

        ' The three tables come straight from the rollup counts (end_requeridos, end_realizados,
        ' end_pendientes) rather than from req recalculation.
        cuadro.ResumenGlobal = ConstruirResumenDesdeAmbitoEstado(dtAreaEnd, codEnds, pcts, unionesPorArea)
        cuadro.PorUnidad = ConstruirTablaPorUnidadAmbitoEstado(dtAreaEnd, unionesPorArea)
        cuadro.PorEnd = ConstruirTablaPorEndAmbitoEstado(dtAreaEnd)
        Return cuadro
    End Function

    ' Marcaje y navegacion por cod_end (porcentaje = primario).
    Private Function ConvertirAmbitoEstadoAFilasNavegacion(dtAreaEnd As DataTable,
                                                          pcts As Dictionary(Of String, List(Of Decimal))) As DataTable
        ' Each rollup row becomes one navigation row in the same schema the SQL aggregate uses, so
        ' the focus filters and partial boards work on either source.
        Dim dt As DataTable = CrearEsquemaFilasAgregadoNavegacion()
        If dtAreaEnd Is Nothing Then Return dt

        For Each row As DataRow In dtAreaEnd.Rows
            ' Rows without cod_end cannot be placed in a column and are dropped; a null area
            ' becomes an empty string instead.
            If row.IsNull("cod_end") Then Continue For
            Dim ce As String = Convert.ToString(row("cod_end"), CultureInfo.InvariantCulture).Trim()
            Dim pct As Decimal = PctPrimarioEnd(ce, pcts)

            Dim fila As DataRow = dt.NewRow()
            fila("cod_area") = If(row.IsNull("cod_area"), "", row("cod_area"))
            fila("cod_end") = ce
            ' The row takes the END's primary percentage, the highest catalogue value, or 0 when
            ' the END has no catalogue entry.
            fila("porcentaje") = pct
            fila("uniones") = LeerInt(row, "uniones")
            ' Only uniones and end_realizados are read from the rollup, so the marking, remesa and
            ' ok-without-report counts are set to 0.
            fila("marcadas") = 0
            fila("remesa") = 0
            fila("ok_sin_informe") = 0
            fila("informe_liberadas") = LeerInt(row, "end_realizados")
            dt.Rows.Add(fila)
        Next

        Return dt
    End Function

    ''' <summary>
    ''' Column set shared by the navigation rows from the rollup; its names match the aggregate
    ''' metrics read by FilaAgregadoCumpleFoco and SumarMetricaAgregada.
    ''' </summary>
    Private Function CrearEsquemaFilasAgregadoNavegacion() As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("cod_area", GetType(String))
        dt.Columns.Add("cod_end", GetType(String))
        dt.Columns.Add("porcentaje", GetType(Decimal))
        dt.Columns.Add("uniones", GetType(Integer))
        dt.Columns.Add("marcadas", GetType(Integer))
        dt.Columns.Add("remesa", GetType(Integer))
        dt.Columns.Add("ok_sin_informe", GetType(Integer))
        dt.Columns.Add("informe_liberadas", GetType(Integer))
        Return dt
    End Function

    ''' <summary>
    ''' Returns the first value of the descending list, that is the largest percentage. For example,
    ''' a catalogue {10, 100, 25} gives 100, and an END with no entry gives 0.
    ''' </summary>
    Private Function PctPrimarioEnd(codEnd As String,
                                   pcts As Dictionary(Of String, List(Of Decimal))) As Decimal
        For Each p In PorcentajesEndOrdenados(codEnd, pcts)
            Return p
        Next
        Return 0D
    End Function

    ''' <summary>
    ''' Builds the summary table with one row per metric and one column per (cod_end, pct) plus
    ''' "general", filling counts from rollup rows grouped by END into the END's primary-percentage
    ''' column.
    ''' </summary>
    Public Function ConstruirResumenDesdeAmbitoEstado(dtAreaEnd As DataTable,
                                                      codEnds As IList(Of String),
                                                      porcentajesPorEnd As Dictionary(Of String, List(Of Decimal)),
                                                      Optional unionesPorArea As Dictionary(Of String, Integer) = Nothing) As DataTable
        ' The END list is copied, and the percentage map is copied into a case-insensitive
        ' dictionary, so lookups ignore key case whatever comparer the caller's map used.
        Dim codLista As List(Of String) = If(codEnds IsNot Nothing, codEnds.ToList(), New List(Of String)())
        Dim pcts As Dictionary(Of String, List(Of Decimal)) =
            If(porcentajesPorEnd IsNot Nothing,
               New Dictionary(Of String, List(Of Decimal))(porcentajesPorEnd, StringComparer.OrdinalIgnoreCase),
               New Dictionary(Of String, List(Of Decimal))(StringComparer.OrdinalIgnoreCase))

        Dim dt As New DataTable()
        dt.Columns.Add("metrica_cod", GetType(String))
        dt.Columns.Add("metrica", GetType(String))
        dt.Columns.Add("general", GetType(Integer))

        ' Columns follow codLista order and, within each END, descending percentage. A repeated
        ' (END, pct) key is added only once.
        For Each ce In codLista
            For Each pct In PorcentajesEndOrdenados(ce, pcts)
                Dim colKey As String = PorcentajeEndMarcajeResumen.ColResumenEndPct(ce, pct)
                If Not dt.Columns.Contains(colKey) Then
                    dt.Columns.Add(colKey, GetType(Integer))
                End If
            Next
        Next

        ' pct_key/codMetrica: total_uniones, req, informe_liberadas, pendientes
        Dim contadores As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        ' Every metric for every column and for general starts at 0, so each summary cell has an
        ' explicit counter entry before any row is read.
        InicializarContadoresResumen(contadores, codLista, pcts)

        If dtAreaEnd IsNot Nothing Then
            ' Grouping ignores case, so rollup rows for "rt" and "RT" add into one group.
            For Each grupoCe In dtAreaEnd.AsEnumerable().
                Where(Function(r) Not r.IsNull("cod_end")).
                GroupBy(Function(r) Convert.ToString(r("cod_end"), CultureInfo.InvariantCulture).Trim(), StringComparer.OrdinalIgnoreCase)

                Dim ceKey As String = grupoCe.Key
                Dim pctPrimario As Decimal = PctPrimarioEnd(ceKey, pcts)
                ' An END without a positive primary percentage has no column to fill and is
                ' skipped, leaving its zeros from initialisation.
                If pctPrimario <= 0D Then Continue For
                Dim colKey As String = PorcentajeEndMarcajeResumen.ColResumenEndPct(ceKey, pctPrimario)

                ' Plain assignment is enough because each END group is visited once. Secondary
                ' percentage columns of the same END keep 0.
                contadores(colKey & "|total_uniones") = grupoCe.Sum(Function(r) LeerInt(r, "uniones"))
                contadores(colKey & "|req") = grupoCe.Sum(Function(r) LeerInt(r, "end_requeridos"))
                contadores(colKey & "|informe_liberadas") = grupoCe.Sum(Function(r) LeerInt(r, "end_realizados"))
                contadores(colKey & "|pendientes") = grupoCe.Sum(Function(r) LeerInt(r, "end_pendientes"))
            Next
        End If

        RecalcularGeneralesResumen(contadores, codLista, pcts)
        ' General pending is the sum of the stored per-column pending counts shown below.
        contadores("general|pendientes") = codLista.Sum(Function(ce) PorcentajesEndOrdenados(ce, pcts).Sum(
            Function(p) ContadorMetrica(contadores, PorcentajeEndMarcajeResumen.ColResumenEndPct(ce, p), "pendientes")))
        ' RecalcularGeneralesResumen sums total_uniones over the columns. When an
        ' area map is present, its sum replaces the general value, so each union counts once
        ' however many (cod_end, pct) columns it appears in.
        contadores("general|total_uniones") = If(unionesPorArea IsNot Nothing AndAlso unionesPorArea.Count > 0,
            unionesPorArea.Values.Sum(),
            ContadorMetrica(contadores, "general", "total_uniones"))

        ' Cells are read with ValorMetricaAmbito, which takes pending from the stored
        ' end_pendientes sums rather than deriving it from req.
        For Each m In MetricasResumen()
            Dim row As DataRow = dt.NewRow()
            row("metrica_cod") = m.Cod
            row("metrica") = m.Etiqueta
            row("general") = ValorMetricaAmbito(m.Cod, "general", contadores)
            For Each ce In codLista
                For Each pct In PorcentajesEndOrdenados(ce, pcts)
                    Dim colK As String = PorcentajeEndMarcajeResumen.ColResumenEndPct(ce, pct)
                    row(colK) = ValorMetricaAmbito(m.Cod, colK, contadores)
                Next
            Next
            dt.Rows.Add(row)
        Next

        Return dt
    End Function

    ''' <summary>
    ''' Both branches read the stored counter, so pending here is the rollup's own value, unlike
    ''' ValorMetrica, which recomputes it from req, released and ok counts.
    ''' </summary>
    Private Function ValorMetricaAmbito(codMetrica As String,
                                        claveCol As String,
                                        contadores As Dictionary(Of String, Integer)) As Integer
        If String.Equals(codMetrica, "pendientes", StringComparison.Ordinal) Then
            Return ContadorMetrica(contadores, claveCol, "pendientes")
        End If
        Return ContadorMetrica(contadores, claveCol, codMetrica)
    End Function

    ''' <summary>
    ''' One dimension row per area, ordered first by required ENDs, with union totals taken from the
    ''' area map because rollup rows repeat unions across ENDs.
    ''' </summary>
    Private Function ConstruirTablaPorUnidadAmbitoEstado(dtAreaEnd As DataTable,
                                                         unionesPorArea As Dictionary(Of String, Integer)) As DataTable
        Dim tabla As DataTable = PorcentajeEndLiberacionAnalisis.CrearEsquemaTablaDimensionPublic()
        If dtAreaEnd Is Nothing Then Return tabla

        ' Area grouping here compares case-sensitively and trims the value; rows with a null area
        ' are left out.
        For Each grupo In dtAreaEnd.AsEnumerable().
            Where(Function(r) Not r.IsNull("cod_area")).
            GroupBy(Function(r) Convert.ToString(r("cod_area"), CultureInfo.InvariantCulture).Trim()).
            OrderByDescending(Function(x) x.Sum(Function(r) LeerInt(r, "end_requeridos")))

            Dim area As String = grupo.Key
            ' A blank area is shown as "(sin dato)", and the area map is looked up with that same
            ' label.
            If String.IsNullOrWhiteSpace(area) Then area = "(sin dato)"
            Dim unTot As Integer = 0
            If unionesPorArea IsNot Nothing Then
                ' TryGetValue leaves unTot at 0 when the area is missing from the map.
                unionesPorArea.TryGetValue(area, unTot)
            End If
            ' The three zeros fill the marking, remesa and ok-without-report slots, which the
            ' rollup does not provide.
            PorcentajeEndLiberacionAnalisis.AgregarFilaDimensionDirecta(
                tabla,
                area,
                unTot,
                grupo.Sum(Function(r) LeerInt(r, "end_requeridos")),
                0, 0, 0,
                grupo.Sum(Function(r) LeerInt(r, "end_realizados")),
                grupo.Sum(Function(r) LeerInt(r, "end_pendientes")))
        Next

        Return PorcentajeEndLiberacionAnalisis.OrdenarTablaDimensionPublic(tabla)
    End Function

    ''' <summary>
    ''' Same layout as the unit table but grouped by END, and here the union total is the sum of the
    ''' END's rollup rows, since no per-END union map exists.
    ''' </summary>
    Private Function ConstruirTablaPorEndAmbitoEstado(dtAreaEnd As DataTable) As DataTable
        Dim tabla As DataTable = PorcentajeEndLiberacionAnalisis.CrearEsquemaTablaDimensionPublic()
        If dtAreaEnd Is Nothing Then Return tabla

        For Each grupo In dtAreaEnd.AsEnumerable().
            Where(Function(r) Not r.IsNull("cod_end")).
            GroupBy(Function(r) Convert.ToString(r("cod_end"), CultureInfo.InvariantCulture).Trim()).
            OrderByDescending(Function(x) x.Sum(Function(r) LeerInt(r, "end_requeridos")))

            Dim ce As String = grupo.Key
            PorcentajeEndLiberacionAnalisis.AgregarFilaDimensionDirecta(
                tabla,
                ce,
                grupo.Sum(Function(r) LeerInt(r, "uniones")),
                grupo.Sum(Function(r) LeerInt(r, "end_requeridos")),
                0, 0, 0,
                grupo.Sum(Function(r) LeerInt(r, "end_realizados")),
                grupo.Sum(Function(r) LeerInt(r, "end_pendientes")))
        Next

        Return PorcentajeEndLiberacionAnalisis.OrdenarTablaDimensionPublic(tabla)
    End Function

    ''' <summary>
    ''' Splits one aggregate row set into the part matching all focus steps and the complement of
    ''' the last step, and builds a partial board for each.
    ''' </summary>
    Public Function ConstruirAnalisisNavegacionAgregado(dtFilas As DataTable,
                                                        unionesPorArea As Dictionary(Of String, Integer),
                                                        codEnds As List(Of String),
                                                        pcts As Dictionary(Of String, List(Of Decimal)),
                                                        focos As IList(Of PorcentajeEndLiberacionAnalisis.FocoAnalisisEnd),
                                                        modo As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd) As PorcentajeEndLiberacionAnalisis.ParAnalisisFocoComplemento

        ' The route text is set before the empty check, so an empty input still returns a path
        ' label with Foco and Complemento left unset.
        Dim par As New PorcentajeEndLiberacionAnalisis.ParAnalisisFocoComplemento() With {
            .TextoRuta = PorcentajeEndLiberacionAnalisis.TextoRutaAnalisis(focos, modo)
        }

        If dtFilas Is Nothing OrElse dtFilas.Rows.Count = 0 Then
            Return par
        End If

        ' Both filters read the same source rows and neither changes them, so the two calls can
        ' run in either order.
        Dim dtFoco As DataTable = FiltrarFilasAgregadoPorFocos(dtFilas, focos)
        Dim dtComp As DataTable = FiltrarFilasAgregadoComplemento(dtFilas, focos)

        par.Foco = ConstruirCuadroParcial(dtFoco, unionesPorArea, codEnds, pcts, modo, focos)
        par.Complemento = ConstruirCuadroParcial(dtComp, unionesPorArea, codEnds, pcts, modo, focos, esComplemento:=True)
        Return par
    End Function

    Private Function ConstruirCuadroParcial(dtFilas As DataTable,
                                            unionesPorArea As Dictionary(Of String, Integer),
                                            codEnds As List(Of String),
                                            pcts As Dictionary(Of String, List(Of Decimal)),
                                            modo As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd,
                                            focos As IList(Of PorcentajeEndLiberacionAnalisis.FocoAnalisisEnd),
                                            Optional esComplemento As Boolean = False) As PorcentajeEndLiberacionAnalisis.CuadroAnalisisEnd

        ' El mapa de uniones por area se reconstruye desde las filas del objeto
        ' (no del mapa global), para que los pies de analisis vean su propio
        ' alcance acotado.
        Dim unionesPorAreaParcial As Dictionary(Of String, Integer) = RebuildUnionesPorAreaFromFilas(dtFilas)

        Dim cuadro = PorcentajeEndLiberacionAnalisis.ConstruirCuadroDesdeAgregado(
            dtFilas, unionesPorAreaParcial, codEnds, pcts, modo, Nothing)
        ' The partial board's rows and area map replace the values the builder stored, so later
        ' drill-downs from this board stay within its scope.
        cuadro.FilasAgregado = dtFilas
        cuadro.UnionesPorArea = unionesPorAreaParcial
        Return cuadro
    End Function

    ' Reconstruye el mapa cod_area -> uniones reales tomando el maximo de uniones
    ' observadas por area en las filas (que ya vienen acotadas por el objeto).
    Private Function RebuildUnionesPorAreaFromFilas(dtFilas As DataTable) As Dictionary(Of String, Integer)
        Dim mapa As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        If dtFilas Is Nothing Then Return mapa

        For Each grupo In dtFilas.AsEnumerable().
            Where(Function(r) Not r.IsNull("cod_area")).
            GroupBy(Function(r) Convert.ToString(r("cod_area"), CultureInfo.InvariantCulture).Trim())

            Dim area As String = grupo.Key
            If String.IsNullOrWhiteSpace(area) Then area = "(sin dato)"
            ' Max is used, not sum, because one area's unions repeat across its END rows. For
            ' example, rows for area A with 30, 30 and 25 give 30.
            mapa(area) = grupo.Max(Function(r) LeerInt(r, "uniones"))
        Next
        Return mapa
    End Function

    ''' <summary>
    ''' Turns the bundle's area table into a case-insensitive dictionary. Rows without an area are
    ''' skipped, a null count reads as 0, and a repeated area keeps the last row's value.
    ''' </summary>
    Private Function MapaUnionesPorArea(dtArea As DataTable) As Dictionary(Of String, Integer)
        Dim mapa As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        If dtArea Is Nothing Then Return mapa
        For Each r As DataRow In dtArea.Rows
            If r.IsNull("cod_area") Then Continue For
            Dim area As String = Convert.ToString(r("cod_area"), CultureInfo.InvariantCulture).Trim()
            Dim un As Integer = If(r.IsNull("uniones"), 0, Convert.ToInt32(r("uniones"), CultureInfo.InvariantCulture))
            mapa(area) = un
        Next
        Return mapa
    End Function

    ' --------------------------------------------------------------------
    ' Filtros en memoria sobre una tabla T7 agregado
    ' --------------------------------------------------------------------
    Public Function FiltrarFilasAgregadoPorFocos(dtFilas As DataTable,
                                                 focos As IList(Of PorcentajeEndLiberacionAnalisis.FocoAnalisisEnd)) As DataTable
        ' With no rows or no focus steps the input table itself is returned, not a copy.
        If dtFilas Is Nothing OrElse dtFilas.Rows.Count = 0 Then Return dtFilas
        If focos Is Nothing OrElse focos.Count = 0 Then Return dtFilas

        Dim filas As List(Of DataRow) = dtFilas.AsEnumerable().
            Where(Function(r) FilaAgregadoCumpleFocos(r, focos)).ToList()
        ' A clone keeps the schema with no rows, because CopyToDataTable throws on an empty
        ' sequence. When every row matches, the same instance is returned.
        If filas.Count = 0 Then Return dtFilas.Clone()
        If filas.Count = dtFilas.Rows.Count Then Return dtFilas
        Return filas.CopyToDataTable()
    End Function

    ''' <summary>
    ''' The complement is taken inside the parent scope, meaning the rows matching every focus step
    ''' except the last, minus those that match the last step.
    ''' </summary>
    Public Function FiltrarFilasAgregadoComplemento(dtFilas As DataTable,
                                                    focos As IList(Of PorcentajeEndLiberacionAnalisis.FocoAnalisisEnd)) As DataTable
        If dtFilas Is Nothing OrElse dtFilas.Rows.Count = 0 Then Return dtFilas.Clone()
        If focos Is Nothing OrElse focos.Count = 0 Then Return dtFilas.Clone()

        ' Example: with steps [cod_area = A, cod_end = RT], the parent is area A and the result is
        ' the area A rows whose END is not RT. With a single step the parent is the whole table.
        Dim dtMadre As DataTable = If(focos.Count <= 1, dtFilas, FiltrarFilasAgregadoPorFocos(dtFilas, focos.Take(focos.Count - 1).ToList()))
        Dim focoLast = focos(focos.Count - 1)
        Dim filas As List(Of DataRow) = dtMadre.AsEnumerable().
            Where(Function(r) Not FilaAgregadoCumpleFoco(r, focoLast)).ToList()
        ' Unlike the focus filter, a non-empty result is always a new table, even if no row was
        ' removed.
        If filas.Count = 0 Then Return dtMadre.Clone()
        Return filas.CopyToDataTable()
    End Function

    ''' <summary>
    ''' A row must satisfy every step, so an empty focus list matches all rows.
    ''' </summary>
    Private Function FilaAgregadoCumpleFocos(row As DataRow,
                                             focos As IList(Of PorcentajeEndLiberacionAnalisis.FocoAnalisisEnd)) As Boolean
        For Each foco In focos
            If Not FilaAgregadoCumpleFoco(row, foco) Then Return False
        Next
        Return True
    End Function

    Private Function FilaAgregadoCumpleFoco(row As DataRow,
                                            foco As PorcentajeEndLiberacionAnalisis.FocoAnalisisEnd) As Boolean
        ' A missing row, missing step or blank dimension key matches everything, so such steps
        ' never narrow the set.
        If row Is Nothing OrElse foco Is Nothing Then Return True
        If String.IsNullOrWhiteSpace(foco.ClaveDimension) Then Return True

        ' END and area comparisons trim both sides and ignore case. A null cell never matches.
        If String.Equals(foco.ClaveDimension, "cod_end", StringComparison.OrdinalIgnoreCase) Then
            If row.IsNull("cod_end") Then Return False
            Return String.Equals(Convert.ToString(row("cod_end"), CultureInfo.InvariantCulture).Trim(),
                                   foco.Valor.Trim(), StringComparison.OrdinalIgnoreCase)
        End If

        If String.Equals(foco.ClaveDimension, "cod_area", StringComparison.OrdinalIgnoreCase) Then
            If row.IsNull("cod_area") Then Return False
            Return String.Equals(Convert.ToString(row("cod_area"), CultureInfo.InvariantCulture).Trim(),
                                   foco.Valor.Trim(), StringComparison.OrdinalIgnoreCase)
        End If

        ' Only cod_end and cod_area can narrow the aggregate rows; a step on any other dimension
        ' matches every row.
        Return True
    End Function

    ' --------------------------------------------------------------------
    ' Resumen general (cod_end, pct)
    ' --------------------------------------------------------------------
    Public Function ConstruirResumenDesdeFilasAgregado(dtFilas As DataTable,
                                                       codEnds As IList(Of String),
                                                       porcentajesPorEnd As Dictionary(Of String, List(Of Decimal)),
                                                       modo As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd,
                                                       Optional unionesPorArea As Dictionary(Of String, Integer) = Nothing,
                                                       Optional filasUnion As DataTable = Nothing) As DataTable
        ' Builds the summary from aggregate rows in a fixed order: sum rows into (cod_end, pct)
        ' columns, split complementary prevision ENDs, settle req, align execution req, total the
        ' general column, then replace the general union total with the area-map sum when one is
        ' given.
        Dim prevision As Boolean = (modo = PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd.PrevisionObra)
        Dim codLista As List(Of String) = If(codEnds IsNot Nothing, codEnds.ToList(), New List(Of String)())
        Dim pcts As Dictionary(Of String, List(Of Decimal)) =
            If(porcentajesPorEnd IsNot Nothing,
               New Dictionary(Of String, List(Of Decimal))(porcentajesPorEnd, StringComparer.OrdinalIgnoreCase),
               New Dictionary(Of String, List(Of Decimal))(StringComparer.OrdinalIgnoreCase))

        Dim dt As New DataTable()
        dt.Columns.Add("metrica_cod", GetType(String))
        dt.Columns.Add("metrica", GetType(String))
        dt.Columns.Add("general", GetType(Integer))

        For Each ce In codLista
            For Each pct In PorcentajesEndOrdenados(ce, pcts)
                Dim colKey As String = PorcentajeEndMarcajeResumen.ColResumenEndPct(ce, pct)
                If Not dt.Columns.Contains(colKey) Then
                    dt.Columns.Add(colKey, GetType(Integer))
                End If
            Next
        Next

        ' pct_key/codMetrica: uniones_producidas, batches_distintos, total_uniones, req_muestreo,
        '                     marcadas, remesa, ok_sin_informe, informe_liberadas
        Dim contadores As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        ' Besides the displayed metrics, the counters also collect uniones_producidas,
        ' batches_distintos and req_muestreo, which are never shown and only feed
        ' AjustarReqContadores.
        InicializarContadoresResumen(contadores, codLista, pcts)

        If dtFilas IsNot Nothing Then
            For Each rowDetalle As DataRow In dtFilas.Rows
                ' Rows without an END or percentage cannot be placed in a column and are ignored.
                If rowDetalle.IsNull("cod_end") OrElse rowDetalle.IsNull("porcentaje") Then Continue For
                Dim ce As String = Convert.ToString(rowDetalle("cod_end"), CultureInfo.InvariantCulture).Trim()
                ' In prevision with union rows available, ENDs that EsEndPrevisionComplementario
                ' reports are left out of the row sums; those ENDs are then handled from
                ' union-level rows by RepartirPrevisionComplementariaAnalisis below.
                If prevision AndAlso filasUnion IsNot Nothing AndAlso filasUnion.Rows.Count > 0 Then
                    If PorcentajeEndLiberacionConsultas.EsEndPrevisionComplementario(ce) Then Continue For
                End If
                Dim pct As Decimal = Convert.ToDecimal(rowDetalle("porcentaje"), CultureInfo.InvariantCulture)
                ' A row whose percentage is not in the END's catalogue has no summary column and
                ' is dropped. The check allows a 0.0001 tolerance.
                If Not PctEnCatalogoEnd(ce, pct, pcts) Then Continue For
                Dim colKey As String = PorcentajeEndMarcajeResumen.ColResumenEndPct(ce, pct)
                SumarMetricaAgregada(contadores, colKey, rowDetalle)
            Next
        End If

        ' Runs before req adjustment so any counts it places are included when req is settled and
        ' totals are taken.
        If prevision AndAlso filasUnion IsNot Nothing AndAlso filasUnion.Rows.Count > 0 Then
            PorcentajeEndLiberacionConsultas.RepartirPrevisionComplementariaAnalisis(
                contadores, codLista, pcts, filasUnion)
        End If
        ' Req must be final before RecalcularGeneralesResumen, since the general req and the
        ' derived pending both read it.
        AjustarReqContadores(contadores, codLista, pcts, prevision)
        ' The UT/RX alignment runs only in execution mode, after the generic req adjustment.
        If Not prevision Then
            PorcentajeEndLiberacionConsultas.AlinearContadoresReqUtRxAgregado(contadores, codLista, pcts)
        End If
        ' General values are sums over the columns, with pending derived per column through
        ' ValorMetrica.
        RecalcularGeneralesResumen(contadores, codLista, pcts)
        contadores("general|total_uniones") = If(unionesPorArea IsNot Nothing AndAlso unionesPorArea.Count > 0,
            unionesPorArea.Values.Sum(),
            ContadorMetrica(contadores, "general", "total_uniones"))

        For Each m In MetricasResumen()
            Dim row As DataRow = dt.NewRow()
            row("metrica_cod") = m.Cod
            ' In prevision the req and pending rows are relabelled as ceiling-based values; other
            ' labels come from MetricasResumen.
            row("metrica") = EtiquetaMetrica(m.Cod, prevision)
            row("general") = ValorMetrica(m.Cod, "general", contadores)
            For Each ce In codLista
                For Each pct In PorcentajesEndOrdenados(ce, pcts)
                    Dim colK As String = PorcentajeEndMarcajeResumen.ColResumenEndPct(ce, pct)
                    row(colK) = ValorMetrica(m.Cod, colK, contadores)
                Next
            Next
            dt.Rows.Add(row)
        Next

        Return dt
    End Function

    ''' <summary>
    ''' Fixed list and order of summary rows. The codes double as counter-key suffixes, and
    ''' "pendientes" is derived rather than stored in execution summaries.
    ''' </summary>
    Private Function MetricasResumen() As MetricaDef()
        Return {
            New MetricaDef With {.Cod = "total_uniones", .Etiqueta = "Total uniones"},
            New MetricaDef With {.Cod = "req", .Etiqueta = "Req"},
            New MetricaDef With {.Cod = "marcadas", .Etiqueta = "Marcadas"},
            New MetricaDef With {.Cod = "remesa", .Etiqueta = "Remesa"},
            New MetricaDef With {.Cod = "ok_sin_informe", .Etiqueta = "Ok sin informe"},
            New MetricaDef With {.Cod = "informe_liberadas", .Etiqueta = "Informe / liberadas"},
            New MetricaDef With {.Cod = "pendientes", .Etiqueta = "Pendientes"}
        }
    End Function

    ''' <summary>
    ''' Pairs a metric code, used in counter keys and the metrica_cod column, with the label shown
    ''' in the metrica column.
    ''' </summary>
    Private Structure MetricaDef
        Public Cod As String
        Public Etiqueta As String
    End Structure

    ''' <summary>
    ''' Zeroes "general|metric" and "column|metric" for every displayed metric and
    ''' uniones_producidas for every column. The batch and sampled-req counters are not preset and
    ''' read as 0 through ContadorMetrica.
    ''' </summary>
    Private Sub InicializarContadoresResumen(contadores As Dictionary(Of String, Integer),
                                             codLista As List(Of String),
                                             pcts As Dictionary(Of String, List(Of Decimal)))
        For Each m In MetricasResumen()
            contadores("general|" & m.Cod) = 0
            For Each ce In codLista
                For Each pct In PorcentajesEndOrdenados(ce, pcts)
                    Dim colK As String = PorcentajeEndMarcajeResumen.ColResumenEndPct(ce, pct)
                    contadores(colK & "|" & m.Cod) = 0
                    contadores(colK & "|uniones_producidas") = 0
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Adds one aggregate row into its column's counters, so several units or areas with the same
    ''' (END, pct) accumulate. A column missing from the row adds 0.
    ''' </summary>
    Private Sub SumarMetricaAgregada(contadores As Dictionary(Of String, Integer),
                                     col As String,
                                     row As DataRow)
        contadores(col & "|total_uniones") = ContadorMetrica(contadores, col, "total_uniones") + LeerInt(row, "uniones")
        contadores(col & "|uniones_producidas") = ContadorMetrica(contadores, col, MetricaUnionesProducidas) + LeerInt(row, MetricaUnionesProducidas)
        contadores(col & "|batches_distintos") = ContadorMetrica(contadores, col, MetricaBatchesDistintos) + LeerInt(row, MetricaBatchesDistintos)
        contadores(col & "|req_muestreo") = ContadorMetrica(contadores, col, MetricaReqMuestreo) + LeerInt(row, MetricaReqMuestreo)
        contadores(col & "|marcadas") = ContadorMetrica(contadores, col, "marcadas") + LeerInt(row, "marcadas")
        contadores(col & "|remesa") = ContadorMetrica(contadores, col, "remesa") + LeerInt(row, "remesa")
        contadores(col & "|ok_sin_informe") = ContadorMetrica(contadores, col, "ok_sin_informe") + LeerInt(row, "ok_sin_informe")
        contadores(col & "|informe_liberadas") = ContadorMetrica(contadores, col, "informe_liberadas") + LeerInt(row, "informe_liberadas")
    End Sub

    ''' <summary>
    ''' Sets the final req of each (END, pct) column from the summed unions, produced unions,
    ''' sampled req and distinct batches, choosing one of three rules by mode and by whether a
    ''' sampled req exists.
    ''' </summary>
    Private Sub AjustarReqContadores(contadores As Dictionary(Of String, Integer),
                                     codLista As List(Of String),
                                     pcts As Dictionary(Of String, List(Of Decimal)),
                                     prevision As Boolean,
                                     Optional techoPorPct As Dictionary(Of Decimal, Integer) = Nothing)
        For Each ce In codLista
            For Each pct In PorcentajesEndOrdenados(ce, pcts)
                ' Zero or negative percentages never get a req.
                If pct <= 0D Then Continue For
                Dim colKey As String = PorcentajeEndMarcajeResumen.ColResumenEndPct(ce, pct)
                Dim totalUn As Integer = ContadorMetrica(contadores, colKey, "total_uniones")
                ' Columns without unions are left alone unless techoPorPct lists their percentage.
                If totalUn <= 0 AndAlso (techoPorPct Is Nothing OrElse Not techoPorPct.ContainsKey(pct)) Then Continue For

                Dim reqActual As Integer = ContadorMetrica(contadores, colKey, MetricaReqMuestreo)
                Dim batchesDistintos As Integer = ContadorMetrica(contadores, colKey, MetricaBatchesDistintos)
                Dim reqTeorico As Integer

                ' Prevision: the req comes from ReqTeoricoPrevisionObra over the column's unions,
                ' and below 100% it is raised to at least one per distinct batch. For example, a
                ' value of 3 with 5 batches becomes 5.
                If prevision Then
                    If totalUn <= 0 Then
                        Continue For
                    End If
                    reqTeorico = PorcentajeEndLiberacionConsultas.ReqTeoricoPrevisionObra(totalUn, pct)
                    ' At 100% every union is required, so the batch floor applies only to partial
                    ' percentages.
                    If pct < 100D AndAlso batchesDistintos > 0 Then
                        reqTeorico = Math.Max(reqTeorico, batchesDistintos)
                    End If
                ElseIf reqActual > 0 Then
                    reqTeorico = reqActual
                    Dim uniProd As Integer = ContadorMetrica(contadores, colKey, MetricaUnionesProducidas)
                    reqTeorico = PorcentajeEndLiberacionConsultas.AjustarReqResumenMarcaje(
                        reqTeorico, totalUn, uniProd, pct)
                Else
                    ' Execution without a sampled req: AjustarReqResumenMarcaje starts from 0, and
                    ' the batch floor is applied as in prevision.
                    Dim uniProd As Integer = ContadorMetrica(contadores, colKey, MetricaUnionesProducidas)
                    reqTeorico = PorcentajeEndLiberacionConsultas.AjustarReqResumenMarcaje(0, totalUn, uniProd, pct)
                    If pct < 100D AndAlso batchesDistintos > 0 Then
                        reqTeorico = Math.Max(reqTeorico, batchesDistintos)
                    End If
                End If

                ' req resultante para la columna (cod_end, pct)
                contadores(colKey & "|req") = reqTeorico
            Next
        Next
    End Sub

    ''' <summary>
    ''' Totals every displayed metric across all (END, pct) columns into "general|metric"; codes
    ''' outside codLista and the catalogue do not contribute.
    ''' </summary>
    Private Sub RecalcularGeneralesResumen(contadores As Dictionary(Of String, Integer),
                                           codLista As List(Of String),
                                           pcts As Dictionary(Of String, List(Of Decimal)))
        Dim metricasNum As String() = {"total_uniones", "req", "marcadas", "remesa", "ok_sin_informe", "informe_liberadas", "pendientes"}
        For Each cod In metricasNum
            Dim total As Integer = 0
            For Each ce In codLista
                For Each pct In PorcentajesEndOrdenados(ce, pcts)
                    Dim colK As String = PorcentajeEndMarcajeResumen.ColResumenEndPct(ce, pct)
                    ' Pending is summed from per-column derived values, so one column's surplus of
                    ' released unions cannot cancel another column's pending. For example, columns
                    ' with 5 and 0 pending give 5, not a negative offset.
                    If String.Equals(cod, "pendientes", StringComparison.Ordinal) Then
                        total += ValorMetrica(cod, colK, contadores)
                    Else
                        total += ContadorMetrica(contadores, colK, cod)
                    End If
                Next
            Next
            contadores("general|" & cod) = total
        Next
    End Sub

    ''' <summary>
    ''' Pending is never stored in execution summaries. It is req minus released minus
    ''' ok-without-report, floored at 0: req 10, released 4, ok 2 gives 4, and req 3 with 5 released
    ''' gives 0.
    ''' </summary>
    Private Function ValorMetrica(codMetrica As String,
                                   claveCol As String,
                                   contadores As Dictionary(Of String, Integer)) As Integer
        If String.Equals(codMetrica, "pendientes", StringComparison.Ordinal) Then
            Dim req As Integer = ContadorMetrica(contadores, claveCol, "req")
            Dim [lib] As Integer = ContadorMetrica(contadores, claveCol, "informe_liberadas")
            Dim ok As Integer = ContadorMetrica(contadores, claveCol, "ok_sin_informe")
            Return Math.Max(req - [lib] - ok, 0)
        End If
        Return ContadorMetrica(contadores, claveCol, codMetrica)
    End Function

    ''' <summary>
    ''' A missing "column|metric" key reads as 0, which lets callers add to counters that were never
    ''' initialised.
    ''' </summary>
    Private Function ContadorMetrica(contadores As Dictionary(Of String, Integer),
                                     claveCol As String,
                                     codMetrica As String) As Integer
        Dim v As Integer = 0
        contadores.TryGetValue(claveCol & "|" & codMetrica, v)
        Return v
    End Function

    ''' <summary>
    ''' Falls back to the code itself when it is not among the listed metrics.
    ''' </summary>
    Private Function EtiquetaMetrica(codMetrica As String, prevision As Boolean) As String
        If prevision AndAlso String.Equals(codMetrica, "req", StringComparison.Ordinal) Then
            Return "Req techo obra"
        End If
        If prevision AndAlso String.Equals(codMetrica, "pendientes", StringComparison.Ordinal) Then
            Return "Pte. vs techo"
        End If
        For Each m In MetricasResumen()
            If String.Equals(m.Cod, codMetrica, StringComparison.Ordinal) Then Return m.Etiqueta
        Next
        Return codMetrica
    End Function

    ''' <summary>
    ''' A missing row, missing column or null cell reads as 0. Convert.ToInt32 rounds a fractional
    ''' value and throws on non-numeric text.
    ''' </summary>
    Private Function LeerInt(row As DataRow, col As String) As Integer
        If row Is Nothing OrElse Not row.Table.Columns.Contains(col) OrElse row.IsNull(col) Then Return 0
        Return Convert.ToInt32(row(col), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Returns a new list sorted from highest to lowest, so callers get a fixed column order and
    ''' the catalogue list itself is not reordered.
    ''' </summary>
    Private Function PorcentajesEndOrdenados(codEnd As String,
                                             pcts As Dictionary(Of String, List(Of Decimal))) As List(Of Decimal)
        If pcts Is Nothing Then Return New List(Of Decimal)
        Dim lista As List(Of Decimal) = Nothing
        ' A null END code becomes "" and is trimmed before lookup, so an unknown, null or padded
        ' code yields an empty list rather than an exception. Case matching depends on the
        ' dictionary's comparer.
        If Not pcts.TryGetValue((codEnd & "").Trim(), lista) OrElse lista Is Nothing Then
            Return New List(Of Decimal)
        End If
        Return lista.OrderByDescending(Function(x) x).ToList()
    End Function

    Private Function PctEnCatalogoEnd(ce As String,
                                      pct As Decimal,
                                      pcts As Dictionary(Of String, List(Of Decimal))) As Boolean
        For Each catalogoPct In PorcentajesEndOrdenados(ce, pcts)
            ' Tolerance lets a percentage read from the database match its catalogue value despite
            ' small decimal differences. For example, 25.00005 matches 25.
            If Math.Abs(catalogoPct - pct) < 0.0001D Then Return True
        Next
        Return False
    End Function

    ' --------------------------------------------------------------------
    ' Tablas por unidad / por end SOBRE un objeto T7 ya acotado (sin reabrir SQL)
    ' --------------------------------------------------------------------
    Public Function ConstruirTablaPorUnidadDesdeAgregado(dtFilas As DataTable,
                                                         unionesPorArea As Dictionary(Of String, Integer),
                                                         codEnds As List(Of String),
                                                         pcts As Dictionary(Of String, List(Of Decimal)),
                                                         modo As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd,
                                                         Optional filasUnion As DataTable = Nothing) As DataTable
        ' Unit rows are grouped by trimmed area, with null read as "", and each group's union
        ' total is looked up in the area map, defaulting to 0.
        Return ConstruirTablaDimensionDesdeAgregado(
            dtFilas, unionesPorArea, codEnds, pcts, modo,
            Function(r) Convert.ToString(If(r.IsNull("cod_area"), "", r("cod_area")), CultureInfo.InvariantCulture).Trim(),
            Function(area) If(unionesPorArea IsNot Nothing AndAlso unionesPorArea.ContainsKey(area), unionesPorArea(area), 0),
            filasUnion, "cod_area")
    End Function

    ''' <summary>
    ''' No area map is passed, so each END's summary keeps its column-summed general union total,
    ''' and its displayed union count is the sum of that END's aggregate rows.
    ''' </summary>
    Public Function ConstruirTablaPorEndDesdeAgregado(dtFilas As DataTable,
                                                      codEnds As List(Of String),
                                                      pcts As Dictionary(Of String, List(Of Decimal)),
                                                      modo As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd,
                                                      Optional filasUnion As DataTable = Nothing) As DataTable
        Return ConstruirTablaDimensionDesdeAgregado(
            dtFilas, Nothing, codEnds, pcts, modo,
            Function(r) Convert.ToString(If(r.IsNull("cod_end"), "", r("cod_end")), CultureInfo.InvariantCulture).Trim(),
            Function(ce) SumarUnionesEnd(dtFilas, ce),
            filasUnion, "cod_end")
    End Function

    ''' <summary>
    ''' Sums uniones over rows whose trimmed END equals the code, ignoring case.
    ''' </summary>
    Private Function SumarUnionesEnd(dtFilas As DataTable, codEnd As String) As Integer
        If dtFilas Is Nothing Then Return 0
        Return dtFilas.AsEnumerable().
            Where(Function(r) Not r.IsNull("cod_end") AndAlso
                              String.Equals(Convert.ToString(r("cod_end"), CultureInfo.InvariantCulture).Trim(),
                                              codEnd, StringComparison.OrdinalIgnoreCase)).
            Sum(Function(r) LeerInt(r, "uniones"))
    End Function

    ''' <summary>
    ''' Splits the aggregate rows by a key, builds a full summary for each group through
    ''' ConstruirResumenDesdeFilasAgregado, and adds one dimension row per group before final
    ''' ordering.
    ''' </summary>
    Private Function ConstruirTablaDimensionDesdeAgregado(dtFilas As DataTable,
                                                          unionesPorArea As Dictionary(Of String, Integer),
                                                          codEnds As List(Of String),
                                                          pcts As Dictionary(Of String, List(Of Decimal)),
                                                          modo As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd,
                                                          selectorClave As Func(Of DataRow, String),
                                                          selectorUniones As Func(Of String, Integer),
                                                          Optional filasUnion As DataTable = Nothing,
                                                          Optional colFiltroUnion As String = "") As DataTable
        Dim tabla As DataTable = PorcentajeEndLiberacionAnalisis.CrearEsquemaTablaDimensionPublic()
        If dtFilas Is Nothing OrElse dtFilas.Rows.Count = 0 Then Return tabla

        ' Groups are visited by total unions, highest first, with the key breaking ties.
        Dim grupos = dtFilas.AsEnumerable().GroupBy(selectorClave).
            OrderByDescending(Function(g) g.Sum(Function(r) LeerInt(r, "uniones"))).
            ThenBy(Function(g) g.Key)

        For Each g In grupos
            Dim clave As String = g.Key
            ' The "(sin dato)" label is applied before the selectors and union filter run, so the
            ' union lookup and the union-row filter receive that label rather than a blank value.
            If String.IsNullOrWhiteSpace(clave) Then clave = "(sin dato)"
            Dim subTotal As DataTable = g.CopyToDataTable()
            Dim unDim As Dictionary(Of String, Integer) = Nothing
            ' A per-group map containing only this key makes the summary's general union total
            ' equal this group's own count instead of a sum over columns.
            If unionesPorArea IsNot Nothing Then
                unDim = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase) From {{clave, selectorUniones(clave)}}
            End If
            ' Union-level rows are narrowed to the same key so the prevision complementary split
            ' sees only this group's unions. When the union table lacks the column, Nothing is
            ' passed and the split is skipped.
            Dim filasUnionDim As DataTable = FiltrarFilasUnionPorCampo(filasUnion, colFiltroUnion, clave)
            Dim cuadroDim = ConstruirResumenDesdeFilasAgregado(subTotal, codEnds, pcts, modo, unDim, filasUnionDim)
            PorcentajeEndLiberacionAnalisis.AgregarFilaDimensionPublic(
                tabla, clave, cuadroDim, selectorUniones(clave), codEnds, pcts)
        Next

        Return PorcentajeEndLiberacionAnalisis.OrdenarTablaDimensionPublic(tabla)
    End Function

    ' --------------------------------------------------------------------
    ' Cuadro en vivo: mismo patron en una tabla de uniones workcopy
    ' --------------------------------------------------------------------
    Public Function ConstruirCuadroDesdeUnionesProyecto(dtUniones As DataTable,
                                                        f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas,
                                                        unidadesPorTecnico As Dictionary(Of String, HashSet(Of Integer)),
                                                        codEnds As List(Of String),
                                                        pcts As Dictionary(Of String, List(Of Decimal)),
                                                        modo As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd) As PorcentajeEndLiberacionAnalisis.CuadroAnalisisEnd

        ' Live board: filters the union table by the report filter, aggregates it into the same
        ' unit/END row shape the SQL bundle has, and builds the board with the filtered union rows
        ' attached.
        Dim cuadro As New PorcentajeEndLiberacionAnalisis.CuadroAnalisisEnd() With {.Modo = modo}

        If dtUniones Is Nothing OrElse dtUniones.Rows.Count = 0 Then
            cuadro.MensajeError = "Sin datos en snapshot de analisis."
            Return cuadro
        End If

        Dim dtFiltrado As DataTable = FiltrarUnionesAnalisis(dtUniones, f, unidadesPorTecnico)
        ' Two distinct messages separate a snapshot with no rows from rows that exist but fall
        ' outside the filter.
        If dtFiltrado.Rows.Count = 0 Then
            cuadro.MensajeError = If(modo = PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd.PrevisionObra,
                "Sin uniones aplicables en el alcance (catalogo con regla END).",
                "Sin uniones aplicables en el alcance (soldadas con regla END).")
            Return cuadro
        End If

        ' After aggregation the bundle's rows replace the union table as FilasAgregado, so focus
        ' navigation works on aggregate rows just as with the SQL source.
        Dim bundle As PorcentajeEndLiberacionConsultas.AnalisisAgregadoBundle = AgregarBundleDesdeUniones(dtFiltrado)
        Dim unionesPorArea As Dictionary(Of String, Integer) = MapaUnionesPorArea(bundle.UnionesPorArea)

        cuadro = PorcentajeEndLiberacionAnalisis.ConstruirCuadroDesdeAgregado(
            bundle.FilasUnidadEnd, unionesPorArea, codEnds, pcts, modo, dtFiltrado)
        cuadro.FilasAgregado = bundle.FilasUnidadEnd
        cuadro.UnionesPorArea = unionesPorArea
        ' The origin label tells the two in-memory modes apart: memoria_ut_rx in prevision and
        ' memoria_ejecucion otherwise.
        cuadro.OrigenDatos = If(modo = PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd.PrevisionObra,
                                "memoria_ut_rx", "memoria_ejecucion")

        Return cuadro
    End Function

    ''' <summary>
    ''' Keeps the union rows that pass every set filter field. An empty table or no filter gives an
    ''' empty copy with the same schema, and a table where every row passes is returned unchanged.
    ''' </summary>
    Public Function FiltrarUnionesAnalisis(dt As DataTable,
                                            f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas,
                                            unidadesPorTecnico As Dictionary(Of String, HashSet(Of Integer))) As DataTable
        If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse f Is Nothing Then Return dt.Clone()

        Dim unidadesTec As HashSet(Of Integer) = Nothing
        ' The technician name is trimmed and resolved once to a set of unit ids; this is
        ' case-sensitive or not depending on the map's comparer.
        If Not String.IsNullOrWhiteSpace(f.NombreTecnico) AndAlso unidadesPorTecnico IsNot Nothing Then
            unidadesPorTecnico.TryGetValue(f.NombreTecnico.Trim(), unidadesTec)
        End If

        Dim filas As List(Of DataRow) = dt.AsEnumerable().
            Where(Function(r) FilaUnionAnalisisCumpleFiltro(r, f, unidadesTec)).ToList()
        If filas.Count = 0 Then Return dt.Clone()
        If filas.Count = dt.Rows.Count Then Return dt
        Return filas.CopyToDataTable()
    End Function

    ''' <summary>
    ''' Numeric ids filter only when positive, and text fields only when non-blank.
    ''' </summary>
    Private Function FilaUnionAnalisisCumpleFiltro(row As DataRow,
                                                   f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas,
                                                   unidadesTec As HashSet(Of Integer)) As Boolean
        If f.IdContratoUnidad > 0 AndAlso LeerInt(row, "id_contrato_unidad") <> f.IdContratoUnidad Then
            Return False
        End If
        If f.IdCircuito > 0 AndAlso LeerInt(row, "id_circuito") <> f.IdCircuito Then
            Return False
        End If
        ' Text filters on columns the table lacks are ignored by EqStr, so they pass instead of
        ' excluding rows.
        If Not EqStr(row, "cod_circuito", f.CodCircuito) Then Return False
        If Not EqStr(row, "cod_isometrico", f.CodIsometrico) Then Return False
        If Not EqStr(row, "cod_linea", f.CodLinea) Then Return False
        If Not EqStr(row, "cod_end", f.CodEnd) Then Return False
        If Not EqStr(row, "especificacion", f.CodEspecificacion) Then Return False
        If Not EqStr(row, "tipo_union", f.CodTipoUnion) Then Return False
        If Not EqStr(row, "zona", f.CodZona) Then Return False
        If Not EqStr(row, "diametro", f.CodDiametro) Then Return False

        ' "C" maps to Campo and "T" to Taller, ignoring case; any other non-blank value adds no
        ' condition.
        If Not String.IsNullOrWhiteSpace(f.CampoTaller) Then
            Dim valorCampo As String = ""
            If String.Equals(f.CampoTaller, "C", StringComparison.OrdinalIgnoreCase) Then valorCampo = "Campo"
            If String.Equals(f.CampoTaller, "T", StringComparison.OrdinalIgnoreCase) Then valorCampo = "Taller"
            If valorCampo <> "" AndAlso Not EqStr(row, "campo_taller", valorCampo) Then Return False
        End If

        ' A named technician with no known units excludes every row, rather than leaving the
        ' filter off.
        If Not String.IsNullOrWhiteSpace(f.NombreTecnico) Then
            If unidadesTec Is Nothing OrElse unidadesTec.Count = 0 Then Return False
            If Not unidadesTec.Contains(LeerInt(row, "id_contrato_unidad")) Then Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Blank filter value or absent column passes; otherwise a trimmed, case-insensitive match,
    ''' with a null cell read as "".
    ''' </summary>
    Private Function EqStr(row As DataRow, col As String, valor As String) As Boolean
        If String.IsNullOrWhiteSpace(valor) Then Return True
        If row Is Nothing OrElse Not row.Table.Columns.Contains(col) Then Return True
        Return String.Equals(Convert.ToString(If(row.IsNull(col), "", row(col)), CultureInfo.InvariantCulture).Trim(),
                               valor.Trim(), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Empty or missing input yields a bundle with both tables' schemas and no rows, so callers can
    ''' read Rows.Count without null checks.
    ''' </summary>
    Public Function AgregarBundleDesdeUniones(dtUniones As DataTable) As PorcentajeEndLiberacionConsultas.AnalisisAgregadoBundle
        If dtUniones Is Nothing OrElse dtUniones.Rows.Count = 0 Then
            Return CrearBundleVacioAnalisis()
        End If

        Return AgregarBundleDesdeFilasUnion(dtUniones.AsEnumerable())
    End Function

    ''' <summary>
    ''' Groups union rows that pass the counting predicates into one aggregate row per (unit, area,
    ''' END, pct) and also builds the per-area union totals; every count is of distinct id_union
    ''' values.
    ''' </summary>
    Public Function AgregarBundleDesdeFilasUnion(filas As IEnumerable(Of DataRow)) As PorcentajeEndLiberacionConsultas.AnalisisAgregadoBundle
        Dim bundle As PorcentajeEndLiberacionConsultas.AnalisisAgregadoBundle = CrearBundleVacioAnalisis()
        If filas Is Nothing Then Return bundle

        Dim listaFilas = filas.ToList()
        If listaFilas.Count > 0 Then
            ' Called on the source table before any row is tested by the counting predicates
            ' below; its return value is not used here.
            PorcentajeEndUnionCwr.ObtenerContablesCwrDeTabla(listaFilas(0).Table)
        End If
        ' The sampling context is built only when the table has an es_req column; otherwise
        ' Nothing goes to ContarReqMuestreoFilasUnionEnd.
        Dim ctxReq As PorcentajeEndLiberacionConsultas.ContextoMuestreoMarcaje =
            If(listaFilas.Count > 0 AndAlso listaFilas(0).Table.Columns.Contains("es_req"),
               PorcentajeEndLiberacionConsultas.ConstruirContextoMuestreoMarcajePublic(listaFilas(0).Table),
               Nothing)

        ' This is a deferred LINQ query enumerated twice, once for the unit groups and once for
        ' the area groups, so both predicates run on each row in each pass.
        Dim uniones = listaFilas.Where(Function(r) PorcentajeEndLiberacionConsultas.FilaAnalisisUnionCuentaEnd(r) AndAlso
                                                 PorcentajeEndLiberacionConsultas.UnionCuentaEnd(r))

        ' Key example: unit 12, area "A1", END "RT", pct 10 gives "12|A1|RT|10". Null area and END
        ' become "", a null pct becomes 0, and the percentage text is culture-invariant.
        For Each grupo In uniones.GroupBy(Function(r) LeerInt(r, "id_contrato_unidad").ToString(CultureInfo.InvariantCulture) & "|" &
                                                      Convert.ToString(If(r.IsNull("cod_area"), "", r("cod_area")), CultureInfo.InvariantCulture).Trim() & "|" &
                                                      Convert.ToString(If(r.IsNull("cod_end"), "", r("cod_end")), CultureInfo.InvariantCulture).Trim() & "|" &
                                                      Convert.ToDecimal(If(r.IsNull("porcentaje"), Decimal.Zero, r("porcentaje")), CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture))

            ' The first row supplies the key fields, which are identical across the group by
            ' construction of the key.
            Dim ref As DataRow = grupo.First()
            Dim rowUnidad As DataRow = bundle.FilasUnidadEnd.NewRow()
            rowUnidad("id_contrato_unidad") = LeerInt(ref, "id_contrato_unidad")
            rowUnidad("cod_area") = Convert.ToString(If(ref.IsNull("cod_area"), "", ref("cod_area")), CultureInfo.InvariantCulture).Trim()
            rowUnidad("cod_end") = Convert.ToString(If(ref.IsNull("cod_end"), "", ref("cod_end")), CultureInfo.InvariantCulture).Trim()
            rowUnidad("porcentaje") = If(ref.IsNull("porcentaje"), Decimal.Zero, Convert.ToDecimal(ref("porcentaje"), CultureInfo.InvariantCulture))
            ' A union listed on several rows of the group counts once.
            rowUnidad("uniones") = grupo.Select(Function(r) LeerInt(r, "id_union")).Distinct().Count()
            rowUnidad(MetricaUnionesProducidas) = grupo.Where(Function(r) LeerInt(r, "tiene_produccion") = 1).
                Select(Function(r) LeerInt(r, "id_union")).Distinct().Count()
            ' Marked and remesa both require production plus a non-null END request or remesa id.
            rowUnidad("marcadas") = ContarUnionesMetrica(grupo,
                Function(r) LeerInt(r, "tiene_produccion") = 1 AndAlso Not r.IsNull("id_end_requerido"))
            rowUnidad("remesa") = ContarUnionesMetrica(grupo,
                Function(r) LeerInt(r, "tiene_produccion") = 1 AndAlso Not r.IsNull("id_end_remesa"))
            rowUnidad("ok_sin_informe") = ContarUnionesMetrica(grupo, AddressOf EsOkSinInformeUnion)
            rowUnidad("informe_liberadas") = ContarUnionesMetrica(grupo, AddressOf EsInformeLiberadoUnion)

            ' Negative results from the sampling count are clamped to 0.
            Dim cntReq As Integer = PorcentajeEndLiberacionConsultas.ContarReqMuestreoFilasUnionEnd(grupo, ctxReq)
            rowUnidad(MetricaReqMuestreo) = Math.Max(0, cntReq)
            rowUnidad(MetricaBatchesDistintos) = ContarBatchesDistintosFilas(grupo)

            bundle.FilasUnidadEnd.Rows.Add(rowUnidad)
        Next

        ' Area totals are built from the same counted unions but skip rows with a null area, which
        ' the unit grouping keeps as "".
        For Each grupoArea In uniones.Where(Function(r) Not r.IsNull("cod_area")).
            GroupBy(Function(r) Convert.ToString(r("cod_area"), CultureInfo.InvariantCulture).Trim())

            Dim rowArea As DataRow = bundle.UnionesPorArea.NewRow()
            rowArea("cod_area") = grupoArea.Key
            rowArea("uniones") = grupoArea.Select(Function(r) LeerInt(r, "id_union")).Distinct().Count()
            bundle.UnionesPorArea.Rows.Add(rowArea)
        Next

        Return bundle
    End Function

    ''' <summary>
    ''' Empty bundle with the column sets that AgregarBundleDesdeFilasUnion and MapaUnionesPorArea
    ''' read.
    ''' </summary>
    Private Function CrearBundleVacioAnalisis() As PorcentajeEndLiberacionConsultas.AnalisisAgregadoBundle
        Dim bundle As New PorcentajeEndLiberacionConsultas.AnalisisAgregadoBundle() With {
            .FilasUnidadEnd = CrearEsquemaFilasUnidadEndAgregado()
        }

        bundle.UnionesPorArea = New DataTable()
        bundle.UnionesPorArea.Columns.Add("cod_area", GetType(String))
        bundle.UnionesPorArea.Columns.Add("uniones", GetType(Integer))
        Return bundle
    End Function

    ''' <summary>
    ''' Uses the shared metric constants as column names so SumarMetricaAgregada reads these exact
    ''' columns.
    ''' </summary>
    Private Function CrearEsquemaFilasUnidadEndAgregado() As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("id_contrato_unidad", GetType(Integer))
        dt.Columns.Add("cod_area", GetType(String))
        dt.Columns.Add("cod_end", GetType(String))
        dt.Columns.Add("porcentaje", GetType(Decimal))
        dt.Columns.Add("uniones", GetType(Integer))
        dt.Columns.Add(MetricaUnionesProducidas, GetType(Integer))
        dt.Columns.Add("marcadas", GetType(Integer))
        dt.Columns.Add("remesa", GetType(Integer))
        dt.Columns.Add("ok_sin_informe", GetType(Integer))
        dt.Columns.Add("informe_liberadas", GetType(Integer))
        dt.Columns.Add(MetricaReqMuestreo, GetType(Integer))
        dt.Columns.Add(MetricaBatchesDistintos, GetType(Integer))
        Return dt
    End Function

    ''' <summary>
    ''' Counts distinct non-blank batch_no_ep values, ignoring case, among rows with a percentage
    ''' strictly between 0 and 100. For example, 50% rows with batches "A", "a" and "B" give 2.
    ''' </summary>
    Private Function ContarBatchesDistintosFilas(filas As IEnumerable(Of DataRow)) As Integer
        If filas Is Nothing Then Return 0
        Dim batches As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each row In filas
            If row Is Nothing OrElse row.IsNull("porcentaje") Then Continue For
            Dim pct As Decimal = Convert.ToDecimal(row("porcentaje"), CultureInfo.InvariantCulture)
            ' Rows at 0% or 100% are not sampled by batch, matching the pct < 100 floor in
            ' AjustarReqContadores.
            If pct <= 0D OrElse pct >= 100D Then Continue For
            If Not row.Table.Columns.Contains("batch_no_ep") OrElse row.IsNull("batch_no_ep") Then Continue For
            Dim b As String = Convert.ToString(row("batch_no_ep"), CultureInfo.InvariantCulture).Trim()
            If b <> "" Then batches.Add(b)
        Next
        Return batches.Count
    End Function

    ''' <summary>
    ''' Counts distinct id_union among the rows matching the predicate.
    ''' </summary>
    Private Function ContarUnionesMetrica(filas As IEnumerable(Of DataRow),
                                          pred As Func(Of DataRow, Boolean)) As Integer
        Return filas.Where(pred).Select(Function(r) LeerInt(r, "id_union")).Distinct().Count()
    End Function

    ''' <summary>
    ''' A date counts only if it converts and its year is after 1, so Date.MinValue is treated as no
    ''' date and a failed conversion as invalid.
    ''' </summary>
    Private Function FechaCampoValidaEnFila(row As DataRow, col As String) As Boolean
        If row Is Nothing OrElse Not row.Table.Columns.Contains(col) OrElse row.IsNull(col) Then Return False
        Try
            Dim d As Date = Convert.ToDateTime(row(col), CultureInfo.InvariantCulture)
            Return d.Year > 1
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A null row also counts as having no open remesa.
    ''' </summary>
    Private Function UnionSinRemesaAbierta(row As DataRow) As Boolean
        Return row Is Nothing OrElse row.IsNull("id_end_remesa")
    End Function

    ''' <summary>
    ''' Produced, no open remesa, a valid v_b_ok date, no report id and not released.
    ''' </summary>
    Private Function EsOkSinInformeUnion(row As DataRow) As Boolean
        If LeerInt(row, "tiene_produccion") <> 1 Then Return False
        If Not UnionSinRemesaAbierta(row) Then Return False
        If Not FechaCampoValidaEnFila(row, "v_b_ok") Then Return False
        If Not row.IsNull("id_end_informe") Then Return False
        Return LeerInt(row, "liberado") = 0
    End Function

    ''' <summary>
    ''' Same as the ok case but keyed on a valid n_a date.
    ''' </summary>
    Private Function EsNaSinInformeUnion(row As DataRow) As Boolean
        If LeerInt(row, "tiene_produccion") <> 1 Then Return False
        If Not UnionSinRemesaAbierta(row) Then Return False
        If Not FechaCampoValidaEnFila(row, "n_a") Then Return False
        If Not row.IsNull("id_end_informe") Then Return False
        Return LeerInt(row, "liberado") = 0
    End Function

    ''' <summary>
    ''' A produced union counts as released when it is ok or n_a without report, flagged liberado =
    ''' 1, or linked to a report, so every union counted by EsOkSinInformeUnion is also counted
    ''' here.
    ''' </summary>
    Private Function EsInformeLiberadoUnion(row As DataRow) As Boolean
        If LeerInt(row, "tiene_produccion") <> 1 Then Return False
        If EsOkSinInformeUnion(row) Then Return True
        If EsNaSinInformeUnion(row) Then Return True
        If LeerInt(row, "liberado") = 1 Then Return True
        Return Not row.IsNull("id_end_informe")
    End Function

    ''' <summary>
    ''' Returns Nothing when there are no union rows, no column name, or the column is absent. An
    ''' empty clone means the column exists but no row matches, and the same instance comes back
    ''' when every row matches.
    ''' </summary>
    Private Function FiltrarFilasUnionPorCampo(filasUnion As DataTable,
                                               col As String,
                                               valor As String) As DataTable
        If filasUnion Is Nothing OrElse filasUnion.Rows.Count = 0 OrElse
           String.IsNullOrWhiteSpace(col) OrElse Not filasUnion.Columns.Contains(col) Then Return Nothing
        ' A null value is turned into "" before trimming, so it matches rows whose cell is null or
        ' blank.
        Dim objetivo As String = (valor & "").Trim()
        Dim filas As List(Of DataRow) = filasUnion.AsEnumerable().
            Where(Function(r) String.Equals(Convert.ToString(If(r.IsNull(col), "", r(col)), CultureInfo.InvariantCulture).Trim(),
                                            objetivo, StringComparison.OrdinalIgnoreCase)).ToList()
        If filas.Count = 0 Then Return filasUnion.Clone()
        If filas.Count = filasUnion.Rows.Count Then Return filasUnion
        Return filas.CopyToDataTable()
    End Function

    ''' <summary>
    ''' Fills the technician, zone, circuit, specification, union type and field/workshop tables
    ''' from union rows, each through ConstruirTablaDimensionUniones.
    ''' </summary>
    Private Sub CompletarDimensionesDesdeUniones(cuadro As PorcentajeEndLiberacionAnalisis.CuadroAnalisisEnd,
                                                  dtUniones As DataTable,
                                                  codEnds As List(Of String),
                                                  pcts As Dictionary(Of String, List(Of Decimal)),
                                                  modo As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd)
        If cuadro Is Nothing OrElse dtUniones Is Nothing Then Return

        cuadro.PorTecnico = ConstruirTablaDimensionUniones(dtUniones, "nombre_tecnico", codEnds, pcts, modo)
        cuadro.PorZona = ConstruirTablaDimensionUniones(dtUniones, "zona", codEnds, pcts, modo)
        cuadro.PorCircuito = ConstruirTablaDimensionUniones(dtUniones, "cod_circuito", codEnds, pcts, modo)
        cuadro.PorEspecificacion = ConstruirTablaDimensionUniones(dtUniones, "especificacion", codEnds, pcts, modo)
        cuadro.PorTipoUnion = ConstruirTablaDimensionUniones(dtUniones, "tipo_union", codEnds, pcts, modo)
        cuadro.PorCampoTaller = ConstruirTablaDimensionUniones(dtUniones, "campo_taller", codEnds, pcts, modo)
    End Sub

    ''' <summary>
    ''' For one union column, groups the counted union rows by value, re-aggregates each group into
    ''' unit/END rows, and summarises it with its own union rows attached for the prevision split.
    ''' </summary>
    Private Function ConstruirTablaDimensionUniones(dtUniones As DataTable,
                                                     colDimension As String,
                                                     codEnds As List(Of String),
                                                     pcts As Dictionary(Of String, List(Of Decimal)),
                                                     modo As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd) As DataTable
        Dim tabla As DataTable = PorcentajeEndLiberacionAnalisis.CrearEsquemaTablaDimensionPublic()
        ' An absent dimension column gives an empty table rather than one group holding all rows.
        If dtUniones Is Nothing OrElse Not dtUniones.Columns.Contains(colDimension) Then Return tabla
        If dtUniones.Rows.Count = 0 Then Return tabla
        PorcentajeEndUnionCwr.ObtenerContablesCwrDeTabla(dtUniones)
        Dim uniones = dtUniones.AsEnumerable().
            Where(Function(r) PorcentajeEndLiberacionConsultas.FilaAnalisisUnionCuentaEnd(r) AndAlso
                              PorcentajeEndLiberacionConsultas.UnionCuentaEnd(r))

        ' Groups are ordered by distinct unions, most first, then by key; a blank value is shown
        ' as "(sin dato)".
        For Each grupo In uniones.GroupBy(Function(r) Convert.ToString(If(r.IsNull(colDimension), "", r(colDimension)), CultureInfo.InvariantCulture).Trim()).
            OrderByDescending(Function(x) x.Select(Function(r) LeerInt(r, "id_union")).Distinct().Count()).
            ThenBy(Function(x) x.Key)

            Dim clave As String = grupo.Key
            If String.IsNullOrWhiteSpace(clave) Then clave = "(sin dato)"
            ' The group's rows pass through the counting predicates again inside
            ' AgregarBundleDesdeFilasUnion, which produces this value's aggregate rows.
            Dim dtSub As DataTable = AgregarBundleDesdeFilasUnion(grupo).FilasUnidadEnd
            Dim dvSub As DataTable = grupo.CopyToDataTable()
            ' No area map is passed, so the summary's general union total is the column sum, while
            ' the dimension row receives the group's distinct union count separately.
            Dim cuadroDim = ConstruirResumenDesdeFilasAgregado(dtSub, codEnds, pcts, modo, Nothing, dvSub)
            PorcentajeEndLiberacionAnalisis.AgregarFilaDimensionPublic(
                tabla, clave, cuadroDim,
                grupo.Select(Function(r) LeerInt(r, "id_union")).Distinct().Count(),
                codEnds, pcts)
        Next

        Return PorcentajeEndLiberacionAnalisis.OrdenarTablaDimensionPublic(tabla)
    End Function

End Module
