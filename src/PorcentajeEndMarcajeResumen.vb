' Counts unions from a pivot detail table into a summary table. The pivot has one row per union,
' with columns prefixed per END. In the summary, each row is a fixed metric, and the columns are
' General plus one per END code and catalog percentage. ConstruirResumenDesdeDetallePivot drives
' the work: for each row and END it decides whether the union applies and which % column it falls
' in, gathers union ids into per-column sets, and turns the set sizes into counters keyed
' "column|metric". It then adjusts Req per column and finally sums the columns into General. The
' state checks (Marcada, Remesa, OK sin informe, Informe/liberadas) read each END's _estado_cod,
' date and text cells. The grid helpers load the asunto's END codes and % catalog, build summaries
' and bind them to DataGridViews, while ConstruirAmbitoPorEndDesdePivotDetalle folds the same
' summary into one row per END.
Imports System.Data
Imports System.Windows.Forms

''' <summary>
''' Resumen del ámbito de marcaje: General, por END y por END|% (una columna por % contable del catálogo).
''' </summary>
Public Module PorcentajeEndMarcajeResumen

    ''' <summary>
    ''' Each metric code is the metrica_cod value of an output row and the suffix of counter keys
    ''' such as "general|req"; the remesa and ok_sin_informe codes are also compared against
    ''' lower-cased _estado_cod values.
    ''' </summary>
    Public Const MetricaTotalUniones As String = "total_uniones"
    Public Const MetricaReq As String = "req"
    Public Const MetricaMarcadas As String = "marcadas"
    Public Const MetricaRemesa As String = "remesa"
    Public Const MetricaOkSinInforme As String = "ok_sin_informe"
    Public Const MetricaInformeLiberadas As String = "informe_liberadas"
    Public Const MetricaPendientes As String = "pendientes"

    ''' <summary>
    ''' The array order fixes the order of the output rows and of the counters that are preset to
    ''' zero.
    ''' </summary>
    Private ReadOnly Metricas() As MetricaDef = {
        New MetricaDef With {.Cod = MetricaTotalUniones, .Etiqueta = "Total uniones"},
        New MetricaDef With {.Cod = MetricaReq, .Etiqueta = "Req"},
        New MetricaDef With {.Cod = MetricaMarcadas, .Etiqueta = "Marcadas"},
        New MetricaDef With {.Cod = MetricaRemesa, .Etiqueta = "Remesa"},
        New MetricaDef With {.Cod = MetricaOkSinInforme, .Etiqueta = "Ok sin informe"},
        New MetricaDef With {.Cod = MetricaInformeLiberadas, .Etiqueta = "Informe / liberadas"},
        New MetricaDef With {.Cod = MetricaPendientes, .Etiqueta = "Pendientes"}
    }

    ''' <summary>
    ''' These metrics have their General value rebuilt as the sum of every END|% column.
    ''' total_uniones is left out, so General keeps the count of distinct unions, which is lower
    ''' when one union sits in columns of several ENDs.
    ''' </summary>
    Private ReadOnly MetricasSumarEnGeneral() As String = {
        MetricaReq, MetricaMarcadas, MetricaRemesa, MetricaOkSinInforme, MetricaInformeLiberadas, MetricaPendientes
    }

    ''' <summary>
    ''' Construye el resumen a partir del detalle pivote (una fila por unión + columnas X_pct / X_req ya filtradas).
    ''' </summary>
    Public Function ConstruirResumenDesdeDetallePivot(dtDetalle As DataTable, codEnds As IList(Of String),
        porcentajesPorEnd As Dictionary(Of String, List(Of Decimal)),
        Optional modo As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd =
            PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd.Ejecucion) As DataTable

        ' Previsión changes what Req means and which unions the state metrics take; any other mode
        ' follows the Ejecución path.
        Dim esPrevision As Boolean = (modo = PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd.PrevisionObra)
        Dim codLista = PorcentajeEndLiberacionConsultas.OrdenarCodEndsCanonicamente(codEnds)
        ' The catalog is copied with case-insensitive keys so END codes match regardless of case;
        ' a null catalog gives no % columns, leaving only General.
        Dim pcts As Dictionary(Of String, List(Of Decimal)) =
            If(porcentajesPorEnd IsNot Nothing,
                New Dictionary(Of String, List(Of Decimal))(porcentajesPorEnd, StringComparer.OrdinalIgnoreCase),
                New Dictionary(Of String, List(Of Decimal))(StringComparer.OrdinalIgnoreCase))

        Dim dt As New DataTable()
        dt.Columns.Add("metrica_cod", GetType(String))
        dt.Columns.Add("metrica", GetType(String))
        dt.Columns.Add("general", GetType(Integer))

        ' One Integer column per END code and catalog percentage, in canonical END order and
        ' ascending %. The Contains guard skips percentages that format to the same name, e.g.
        ' 12.5 and 12.501 both give the key 12p5.
        For Each cod In codLista
            For Each pct In PorcentajesEndOrdenados(cod, pcts)
                Dim colName = ColResumenEndPct(cod, pct)
                If Not dt.Columns.Contains(colName) Then dt.Columns.Add(colName, GetType(Integer))
            Next
        Next

        ' Every counter starts at zero, so each cell of the result has a value even when no union
        ' reaches it; keys are "column|metric" compared ordinally.
        Dim contadores As New Dictionary(Of String, Integer)(StringComparer.Ordinal)

        For Each metrica In Metricas
            contadores("general|" & metrica.Cod) = 0
            For Each cod In codLista
                For Each pct In PorcentajesEndOrdenados(cod, pcts)
                    contadores(ColResumenEndPct(cod, pct) & "|" & metrica.Cod) = 0
                Next
            Next
        Next

        ' Union ids go into sets per column rather than plain counts, so a union repeated in
        ' several detail rows counts once per column.
        Dim unionesTotales As New HashSet(Of Integer)()
        Dim unionesPorCol As New Dictionary(Of String, HashSet(Of Integer))(StringComparer.Ordinal)
        Dim unionesReqPorCol As New Dictionary(Of String, HashSet(Of Integer))(StringComparer.Ordinal)
        Dim unionesProducidasPorCol As New Dictionary(Of String, HashSet(Of Integer))(StringComparer.Ordinal)
        Dim unionesMarcadasPorCol As New Dictionary(Of String, HashSet(Of Integer))(StringComparer.Ordinal)
        Dim unionesRemesaPorCol As New Dictionary(Of String, HashSet(Of Integer))(StringComparer.Ordinal)
        Dim unionesOkPorCol As New Dictionary(Of String, HashSet(Of Integer))(StringComparer.Ordinal)
        Dim unionesInformePorCol As New Dictionary(Of String, HashSet(Of Integer))(StringComparer.Ordinal)

        ' A null or non-pivot table leaves every set empty and yields a table of zeros with the
        ' usual columns.
        If dtDetalle IsNot Nothing AndAlso PorcentajeEndGridEstilo.EsTablaDetallePivot(dtDetalle) Then
            PorcentajeEndUnionCwr.ObtenerContablesCwrDeTabla(dtDetalle)

            For Each row As DataRow In dtDetalle.Rows
                ' Rows without id_union, and unions that UnionCuentaSoldadas rejects, are left out
                ' of every count, including the General total.
                If row.IsNull("id_union") Then Continue For

                Dim idU = Convert.ToInt32(row("id_union"), Globalization.CultureInfo.InvariantCulture)
                If Not PorcentajeEndLiberacionConsultas.UnionCuentaSoldadas(row) Then Continue For

                ' tieneSoldado needs a fecha_soldado with a year above 1, which excludes
                ' DateTime.MinValue; it feeds the produced-unions sets and gates every Previsión
                ' state metric.
                Dim tieneSoldado = UnionTieneSoldadoValidoPivot(row)
                unionesTotales.Add(idU)

                For Each cod In codLista
                    Dim pref = PorcentajeEndLiberacionConsultas.SafeCodEndCol(cod)
                    ' An END counts for this union only if its _pct column exists, the END applies
                    ' to the union and the union has a readable %; otherwise the union adds to no
                    ' column of that END.
                    If Not dtDetalle.Columns.Contains(pref & "_pct") Then Continue For
                    If Not AplicaEndEnResumenUnion(row, cod, pref) Then Continue For

                    Dim pctUnion = LeerDecimalOpcional(row, pref & "_pct")
                    If Not pctUnion.HasValue Then Continue For

                    For Each pctReglas In PorcentajesEndOrdenados(cod, pcts)
                        ' The union's % is matched against each catalog % within 0.0001, so a
                        ' union at 20 lands only in the END|20 column.
                        If Not PctCoincide(pctUnion.Value, pctReglas) Then Continue For

                        Dim colKey = ColResumenEndPct(cod, pctReglas)
                        ' Total uniones takes every matched union, welded or not; welded ones are
                        ' also tracked apart for the Req adjustment in Ejecución.
                        AgregarUnionEnCol(unionesPorCol, colKey, idU)
                        If tieneSoldado Then AgregarUnionEnCol(unionesProducidasPorCol, colKey, idU)

                        ' In Previsión, Req is not taken from the _req flag: only welded unions
                        ' whose END and % still match get state metrics, and Continue skips the
                        ' Ejecución checks below.
                        If esPrevision Then
                            If AplicaEndPctEnColumna(row, cod, pref, pctReglas) AndAlso tieneSoldado Then
                                If EsEnsayoMarcadaPrevision(row, cod, pref) Then AgregarUnionEnCol(unionesMarcadasPorCol, colKey, idU)
                                If EsEnsayoRemesaPrevision(row, cod, pref) Then AgregarUnionEnCol(unionesRemesaPorCol, colKey, idU)
                                If EsEnsayoOkSinInformePrevision(row, cod, pref) Then AgregarUnionEnCol(unionesOkPorCol, colKey, idU)
                                If EsEnsayoInformeLiberadaPrevision(row, cod, pref) Then AgregarUnionEnCol(unionesInformePorCol, colKey, idU)
                            End If
                            Continue For
                        End If

                        ' In Ejecución, the state metrics only count unions that have the END
                        ' required (_req = 1) at this %.
                        If Not EsEnsayoReq(row, cod, pref, pctUnion.Value, pctReglas) Then Continue For

                        AgregarUnionEnCol(unionesReqPorCol, colKey, idU)
                        If EsEnsayoMarcada(row, pref) Then AgregarUnionEnCol(unionesMarcadasPorCol, colKey, idU)
                        If EsEnsayoRemesa(row, pref) Then AgregarUnionEnCol(unionesRemesaPorCol, colKey, idU)
                        If EsEnsayoOkSinInforme(row, pref) Then AgregarUnionEnCol(unionesOkPorCol, colKey, idU)
                        If EsEnsayoInformeLiberada(row, pref) Then AgregarUnionEnCol(unionesInformePorCol, colKey, idU)
                    Next
                Next
            Next
        End If

        ' Set sizes become counters; columns without a set keep the zero set earlier.
        For Each kv In unionesReqPorCol
            contadores(kv.Key & "|req") = kv.Value.Count
        Next

        For Each kv In unionesMarcadasPorCol
            contadores(kv.Key & "|marcadas") = kv.Value.Count
        Next

        For Each kv In unionesRemesaPorCol
            contadores(kv.Key & "|remesa") = kv.Value.Count
        Next

        For Each kv In unionesOkPorCol
            contadores(kv.Key & "|ok_sin_informe") = kv.Value.Count
        Next

        For Each kv In unionesInformePorCol
            contadores(kv.Key & "|informe_liberadas") = kv.Value.Count
        Next

        ' The General total is the count of distinct unions that passed the row filters, including
        ' those that matched no END column.
        contadores("general|total_uniones") = unionesTotales.Count

        For Each kv In unionesPorCol
            contadores(kv.Key & "|total_uniones") = kv.Value.Count
        Next

        ' Req is adjusted only after the raw Req counters exist and before General is summed, so
        ' General adds the adjusted per-column values.
        If esPrevision Then
            AjustarReqPrevisionPorColumnas(contadores, codLista, pcts, unionesPorCol)
        Else
            AjustarReqPorColumnas(contadores, codLista, pcts, unionesPorCol, unionesProducidasPorCol)
        End If
        RecalcularContadoresGeneralesDesdeColumnas(contadores, codLista, pcts)

        ' One output row per metric in Metricas order; Pendientes cells per column are computed
        ' from Req and Informe/liberadas rather than read from a stored counter.
        For Each metrica In Metricas
            Dim row = dt.NewRow()
            row("metrica_cod") = metrica.Cod
            row("metrica") = EtiquetaMetricaResumen(metrica.Cod, esPrevision)
            row("general") = ContadorMetrica(contadores, "general", metrica.Cod)
            For Each cod In codLista
                For Each pct In PorcentajesEndOrdenados(cod, pcts)
                    Dim colName = ColResumenEndPct(cod, pct)
                    row(colName) = ValorMetricaResumen(metrica.Cod, colName, contadores)
                Next
            Next
            dt.Rows.Add(row)
        Next

        Return dt
    End Function

    ''' <summary>
    ''' Creates the column's set on first use; adding an id already present does nothing, which
    ''' keeps counts per distinct union.
    ''' </summary>
    Private Sub AgregarUnionEnCol(mapa As Dictionary(Of String, HashSet(Of Integer)), col As String, idU As Integer)
        Dim hs As HashSet(Of Integer) = Nothing
        If Not mapa.TryGetValue(col, hs) Then
            hs = New HashSet(Of Integer)()
            mapa(col) = hs
        End If
        hs.Add(idU)
    End Sub

    ''' <summary>Etiqueta de fila: en previsión Req y Pendientes hablan del techo teórico obra (REQ básico + fabricado).</summary>
    Private Function EtiquetaMetricaResumen(codMetrica As String, prevision As Boolean) As String
        ' In Previsión only the Req and Pendientes labels change; the metric codes stay the same.
        If prevision AndAlso String.Equals(codMetrica, MetricaReq, StringComparison.Ordinal) Then
            Return "Req techo obra"
        End If
        If prevision AndAlso String.Equals(codMetrica, MetricaPendientes, StringComparison.Ordinal) Then
            Return "Pte. vs techo"
        End If
        For Each metrica In Metricas
            If String.Equals(metrica.Cod, codMetrica, StringComparison.Ordinal) Then Return metrica.Etiqueta
        Next
        ' An unknown code falls back to itself as the label.
        Return codMetrica
    End Function

    Private Function AplicaEndPctEnColumna(row As DataRow, codEnd As String, pref As String,
                                           pctRegla As Decimal) As Boolean
        ' Repeats the applicability and % tests of the main loop against the same row, returning
        ' False when the _pct cell is missing or null.
        If Not AplicaEndEnResumenUnion(row, codEnd, pref) Then Return False
        If row Is Nothing OrElse Not row.Table.Columns.Contains(pref & "_pct") OrElse row.IsNull(pref & "_pct") Then Return False
        Return PctCoincide(Convert.ToDecimal(row(pref & "_pct"), Globalization.CultureInfo.InvariantCulture), pctRegla)
    End Function

    ''' <summary>
    ''' En previsión, Req por fila total de la columna = REQ teórico obra (básico + fabricado).
    ''' </summary>
    Private Sub AjustarReqPrevisionPorColumnas(contadores As Dictionary(Of String, Integer),
        codLista As List(Of String),
        pcts As Dictionary(Of String, List(Of Decimal)),
        unionesPorCol As Dictionary(Of String, HashSet(Of Integer)))

        ' For each column with a positive % and at least one union, Req is set to
        ' ReqTeoricoPrevisionObra of the column's total unions and %. Columns at 0 % or with no
        ' unions keep Req 0, since the Previsión loop never fills the Req sets.
        For Each cod In codLista
            For Each pct In PorcentajesEndOrdenados(cod, pcts)
                If pct <= 0 Then Continue For
                Dim colName = ColResumenEndPct(cod, pct)
                Dim nUniones = ContadorUnionesEnCol(unionesPorCol, colName)
                If nUniones <= 0 Then Continue For
                contadores(colName & "|req") = PorcentajeEndLiberacionConsultas.ReqTeoricoPrevisionObra(nUniones, pct)
            Next
        Next
    End Sub

    ''' <summary>
    ''' REQ_base = 100 % de las uniones (ej. 20 + 20); restar las ya producidas en esa columna.
    ''' Ej.: fila OK 40 %: REQ 25→15 tras 10 OK 40 %.
    ''' </summary>
    Private Sub AjustarReqPorColumnas(contadores As Dictionary(Of String, Integer),
        codLista As List(Of String),
        pcts As Dictionary(Of String, List(Of Decimal)),
        unionesPorCol As Dictionary(Of String, HashSet(Of Integer)),
        producidasPorCol As Dictionary(Of String, HashSet(Of Integer)))

        ' For each column with a positive % and at least one union, Req becomes
        ' AjustarReqResumenMarcaje of the raw Req count, the column's total unions, its welded
        ' unions and the %. Columns at 0 % keep the raw count of unions flagged _req.
        For Each cod In codLista
            For Each pct In PorcentajesEndOrdenados(cod, pcts)
                If pct <= 0 Then Continue For
                Dim colName = ColResumenEndPct(cod, pct)
                Dim nUniones = ContadorUnionesEnCol(unionesPorCol, colName)
                If nUniones <= 0 Then Continue For
                ' Reads the raw Req written by the loop over unionesReqPorCol, so this must run
                ' after that loop.
                Dim reqFila = ContadorMetrica(contadores, colName, MetricaReq)
                Dim nProducidas = ContadorUnionesEnCol(producidasPorCol, colName)
                Dim reqAjustado = PorcentajeEndLiberacionConsultas.AjustarReqResumenMarcaje(
                    reqFila, nUniones, nProducidas, pct)
                contadores(colName & "|req") = reqAjustado
            Next
        Next
    End Sub

    Private Function ContadorUnionesEnCol(mapa As Dictionary(Of String, HashSet(Of Integer)), col As String) As Integer
        Dim hs As HashSet(Of Integer) = Nothing
        ' A missing map, column or set counts as zero unions.
        If mapa Is Nothing OrElse Not mapa.TryGetValue(col, hs) OrElse hs Is Nothing Then Return 0
        Return hs.Count
    End Function

    ''' <summary>La columna General suma todas las columnas por END|% (mismo total uniones por % que en cada bloque).</summary>
    Private Sub RecalcularContadoresGeneralesDesdeColumnas(contadores As Dictionary(Of String, Integer),
        codLista As List(Of String),
        pcts As Dictionary(Of String, List(Of Decimal)))

        ' Pendientes is summed from per-column values clamped at zero, not taken as General Req
        ' minus General Informe/liberadas. Example: column A with Req 5 and liberadas 8 gives 0,
        ' column B with Req 10 and liberadas 4 gives 6, so General Pendientes is 6, not 3.
        For Each metrica In MetricasSumarEnGeneral
            Dim total As Integer = 0
            For Each cod In codLista
                For Each pct In PorcentajesEndOrdenados(cod, pcts)
                    Dim colName = ColResumenEndPct(cod, pct)
                    If String.Equals(metrica, MetricaPendientes, StringComparison.Ordinal) Then
                        total += ValorMetricaResumen(MetricaPendientes, colName, contadores)
                    Else
                        total += ContadorMetrica(contadores, colName, metrica)
                    End If
                Next
            Next
            ' Overwrites any General value set earlier for these metrics.
            contadores("general|" & metrica) = total
        Next
    End Sub

    ''' <summary>Actualiza el grid “Resumen del ámbito” con detalle pivote + catálogo % del asunto.</summary>
    Public Sub EnlazarGridResumenAmbito(dgv As DataGridView, lblVacio As Label,
        dtResumen As DataTable, idAsunto As Integer)

        ' Loads the asunto's END codes and % catalog and hands them to the overload below.
        Dim codEnds = PorcentajeEndLiberacionConsultas.CargarCodEndsMarcajeAsunto(idAsunto)
        Dim pcts = PorcentajeEndLiberacionConsultas.CargarPorcentajesEndPorCodEndAsunto(idAsunto)
        EnlazarGridResumenAmbito(dgv, lblVacio, dtResumen, codEnds, pcts)
    End Sub

    Public Sub EnlazarGridResumenAmbito(dgv As DataGridView, lblVacio As Label,
        dtResumen As DataTable, codEnds As List(Of String), porcentajesPorEnd As Dictionary(Of String, List(Of Decimal)))

        ' A null or empty table hides the grid and shows the label, then clears the DataSource;
        ' grid visibility is only toggled when a label is given.
        Dim hayDatos = dtResumen IsNot Nothing AndAlso dtResumen.Rows.Count > 0
        If lblVacio IsNot Nothing Then
            lblVacio.Visible = Not hayDatos
            dgv.Visible = hayDatos
        End If
        If Not hayDatos Then
            dgv.DataSource = Nothing
            Return
        End If

        ' Tag keeps a marker string with the END codes and catalog used, so other code on the grid
        ' can tell which summary it shows. DataSource is set before styling so the columns exist.
        dgv.Tag = New Object() {"pe_resumen_ambito_detalle", codEnds, porcentajesPorEnd}
        dgv.DataSource = dtResumen
        PorcentajeEndGridEstilo.ConfigurarGridResumenAmbitoDetalle(dgv, dtResumen, codEnds)
        dgv.Invalidate()
    End Sub

    ''' <summary>Enlaza el pivote principal (ámbito activo) y el resumen de la maestra (área visible o ámbito), sin re-ejecutar la consulta principal.</summary>
    Public Sub ActualizarResumenesEnGrids(dgvAmbito As DataGridView, lblAmbitoVacio As Label,
        dgvArea As DataGridView, lblAreaVacio As Label,
        dtScope As DataTable, dtArea As DataTable, idAsunto As Integer)

        ' The catalog is loaded once and shared by both grids; both summaries are built in
        ' Ejecución mode.
        Dim codEnds = PorcentajeEndLiberacionConsultas.CargarCodEndsMarcajeAsunto(idAsunto)
        Dim pcts = PorcentajeEndLiberacionConsultas.CargarPorcentajesEndPorCodEndAsunto(idAsunto)

        If dtScope IsNot Nothing AndAlso PorcentajeEndGridEstilo.EsTablaDetallePivot(dtScope) Then
            Dim dtR = ConstruirResumenDesdeDetallePivot(dtScope, codEnds, pcts,
                PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd.Ejecucion)
            EnlazarGridResumenAmbito(dgvAmbito, lblAmbitoVacio, dtR, codEnds, pcts)
        Else
            EnlazarGridResumenAmbito(dgvAmbito, lblAmbitoVacio, Nothing, codEnds, pcts)
        End If

        If dtArea IsNot Nothing AndAlso PorcentajeEndGridEstilo.EsTablaDetallePivot(dtArea) Then
            Dim dtR2 = ConstruirResumenDesdeDetallePivot(dtArea, codEnds, pcts,
                PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd.Ejecucion)
            EnlazarGridResumenAmbito(dgvArea, lblAreaVacio, dtR2, codEnds, pcts)
        Else
            ' When the area table is missing or not a pivot, the label text is replaced before the
            ' grid is emptied.
            If lblAreaVacio IsNot Nothing Then
                lblAreaVacio.Text = "Sin uniones de marcaje para el asunto o el área seleccionada."
            End If
            EnlazarGridResumenAmbito(dgvArea, lblAreaVacio, Nothing, codEnds, pcts)
        End If
    End Sub

    Public Function ColResumenEndPct(codEnd As String, pct As Decimal) As String
        ' Builds the END prefix from SafeCodEndCol, then an underscore and the % key, so 12.5 %
        ' gives prefix_12p5 and 20 % gives prefix_20.
        Return $"{PorcentajeEndLiberacionConsultas.SafeCodEndCol(codEnd)}_{FormatPctColKey(pct)}"
    End Function

    Public Function FormatPctColKey(pct As Decimal) As String
        ' Whole values drop the fraction (20.00 gives 20); other values keep at most two decimals
        ' with the separator replaced by p, so 33.333 gives 33p33.
        If pct = Math.Truncate(pct) Then Return Math.Truncate(pct).ToString(Globalization.CultureInfo.InvariantCulture)
        Return pct.ToString("0.##", Globalization.CultureInfo.InvariantCulture).Replace("."c, "p"c).Replace(","c, "p"c)
    End Function

    Public Function ParsePctColKey(pctKey As String) As String
        ' Turns the p of FormatPctColKey back into the current culture's decimal separator for
        ' display: 12p5 gives 12,5 or 12.5 depending on the culture. Blank input gives an empty
        ' string.
        If String.IsNullOrWhiteSpace(pctKey) Then Return ""
        If pctKey.IndexOf("p"c) >= 0 Then
            Return pctKey.Replace("p", Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)
        End If
        Return pctKey
    End Function

    Public Function PrefResumenColumna(nombreColumna As String, codEnds As IList(Of String)) As String
        If String.IsNullOrWhiteSpace(nombreColumna) OrElse codEnds Is Nothing Then Return ""
        ' The first code whose prefix plus underscore starts the name wins, case-insensitively, so
        ' codEnds order decides when one prefix begins another; no match gives an empty string.
        For Each cod In codEnds
            Dim pref = PorcentajeEndLiberacionConsultas.SafeCodEndCol(cod)
            If nombreColumna.StartsWith(pref & "_", StringComparison.OrdinalIgnoreCase) Then
                Return pref
            End If
        Next
        Return ""
    End Function

    Public Function PctKeyResumenColumna(nombreColumna As String, codEnds As IList(Of String)) As String
        Dim pref = PrefResumenColumna(nombreColumna, codEnds)
        If pref = "" Then Return ""
        ' Skips the prefix and its underscore: prefix_12p5 gives 12p5, and names of no END give an
        ' empty string.
        Return nombreColumna.Substring(pref.Length + 1)
    End Function

    Private Function PorcentajesEndOrdenados(codEnd As String,
        porcentajesPorEnd As Dictionary(Of String, List(Of Decimal))) As List(Of Decimal)

        Dim lista As List(Of Decimal) = Nothing
        ' Returns a new ascending copy, so columns follow ascending % whatever the catalog order;
        ' an END missing from the catalog gets an empty list and no columns.
        If porcentajesPorEnd IsNot Nothing AndAlso porcentajesPorEnd.TryGetValue(codEnd, lista) AndAlso lista IsNot Nothing Then
            Return lista.OrderBy(Function(x) x).ToList()
        End If
        Return New List(Of Decimal)()
    End Function

    Private Function LeerDecimalOpcional(row As DataRow, col As String) As Decimal?
        ' A missing column, null or unconvertible value gives Nothing, so the union is skipped for
        ' that END instead of raising.
        If row Is Nothing OrElse row.Table Is Nothing OrElse Not row.Table.Columns.Contains(col) Then Return Nothing
        If row.IsNull(col) Then Return Nothing
        Try
            Return Convert.ToDecimal(row(col), Globalization.CultureInfo.InvariantCulture)
        Catch
            Return Nothing
        End Try
    End Function

    Private Function PctCoincide(a As Decimal, b As Decimal) As Boolean
        ' The tolerance absorbs small decimal differences between the pivot % and the catalog %,
        ' e.g. 12.50004 matches 12.5.
        Return Math.Abs(a - b) < 0.0001D
    End Function

    Private Function UnionTieneSoldadoValidoPivot(row As DataRow) As Boolean
        If row Is Nothing Then Return False
        If Not row.Table.Columns.Contains("fecha_soldado") OrElse row.IsNull("fecha_soldado") Then Return False
        Try
            Return Convert.ToDateTime(row("fecha_soldado"), Globalization.CultureInfo.InvariantCulture).Year > 1
        Catch
            Return False
        End Try
    End Function

    Private Function AplicaEndEnResumenUnion(row As DataRow, codEnd As String, pref As String) As Boolean
        If row Is Nothing OrElse String.IsNullOrWhiteSpace(codEnd) Then Return False
        Dim colUtRx = pref & "_aplica_ut_rx"
        ' Where the END uses UT/RX mutual exclusion and the row carries _aplica_ut_rx, that flag
        ' alone decides: 1 applies, any other value does not.
        If PorcentajeEndLiberacionConsultas.EndUsaExclusionMutuaUtRx(codEnd) AndAlso
           row.Table.Columns.Contains(colUtRx) AndAlso Not row.IsNull(colUtRx) Then
            Return Convert.ToInt32(row(colUtRx), Globalization.CultureInfo.InvariantCulture) = 1
        End If
        Dim esTr As Boolean = False
        If row.Table.Columns.Contains("is_tratamiento_termico") AndAlso Not row.IsNull("is_tratamiento_termico") Then
            esTr = Convert.ToInt32(row("is_tratamiento_termico"), Globalization.CultureInfo.InvariantCulture) = 1
        End If
        ' A PWHT END applies only to heat-treated unions that also have a % or a marking for that
        ' END.
        If PorcentajeEndLiberacionConsultas.EsEndPwht(codEnd) Then
            Return esTr AndAlso
                   (PorcentajeEndLiberacionConsultas.FilaPivotTienePorcentajeEnd(row, pref) OrElse
                    PorcentajeEndLiberacionConsultas.FilaPivotMarcadaEnd(row, pref))
        End If
        ' ENDs that are neither UT/RX complementary nor PWHT apply to every union.
        If Not PorcentajeEndLiberacionConsultas.EsEndUtRxComplementario(codEnd) AndAlso
           Not PorcentajeEndLiberacionConsultas.EsEndPwht(codEnd) Then
            Return True
        End If
        ' For complementary UT/RX ENDs the decision passes to EndRadUtAplicaEnUnion, with the
        ' effective END text (empty when absent) and whether the union is effectively
        ' heat-treated.
        Dim efectivo As String = ""
        If row.Table.Columns.Contains("end_ut_rx_efectivo") AndAlso Not row.IsNull("end_ut_rx_efectivo") Then
            efectivo = Convert.ToString(row("end_ut_rx_efectivo"), Globalization.CultureInfo.InvariantCulture)
        End If
        Return PorcentajeEndLiberacionConsultas.EndRadUtAplicaEnUnion(efectivo, codEnd,
            esTr AndAlso PorcentajeEndLiberacionConsultas.EsUnionTratamientoTermicoEfectivoUtRx(row))
    End Function

    Private Function EsEnsayoReqSinPct(row As DataRow, codEnd As String, pref As String) As Boolean
        If Not AplicaEndEnResumenUnion(row, codEnd, pref) Then Return False
        If row Is Nothing OrElse pref = "" Then Return False
        Dim colReq = pref & "_req"
        If Not row.Table.Columns.Contains(colReq) OrElse row.IsNull(colReq) Then Return False
        ' Only a _req value of exactly 1 counts as required; a missing or null cell gives False.
        Return Convert.ToInt32(row(colReq), Globalization.CultureInfo.InvariantCulture) = 1
    End Function

    Private Function EsEnsayoReq(row As DataRow, codEnd As String, pref As String, pctUnion As Decimal,
                                  pctRegla As Decimal) As Boolean
        If Not EsEnsayoReqSinPct(row, codEnd, pref) Then Return False
        ' Needs both the _req flag and the % match.
        Return PctCoincide(pctUnion, pctRegla)
    End Function

    Private Function EstadoCod(row As DataRow, pref As String) As String
        Dim colEstado = pref & "_estado_cod"
        If row Is Nothing OrElse Not row.Table.Columns.Contains(colEstado) OrElse row.IsNull(colEstado) Then Return ""
        ' Trimmed and lower-cased so the state comparisons below ignore case; a missing or null
        ' cell gives an empty string.
        Return Convert.ToString(row(colEstado), Globalization.CultureInfo.InvariantCulture).Trim().ToLowerInvariant()
    End Function

    Private Function TextoCelda(row As DataRow, col As String) As String
        If row Is Nothing OrElse Not row.Table.Columns.Contains(col) OrElse row.IsNull(col) Then Return ""
        Return Convert.ToString(row(col), Globalization.CultureInfo.InvariantCulture).Trim()
    End Function

    Private Function TieneFechaValida(row As DataRow, col As String) As Boolean
        If row Is Nothing OrElse Not row.Table.Columns.Contains(col) OrElse row.IsNull(col) Then Return False
        Try
            ' Year 1 is treated as no date, so DateTime.MinValue counts as empty; unconvertible
            ' values give False.
            Return Convert.ToDateTime(row(col), Globalization.CultureInfo.InvariantCulture).Year > 1
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Marcada: existe END marcada en la unión y forma parte de la columna % contable.
    ''' La marca manda sobre otros estados (OK sin informe, liberada, pendiente, remesa…) en ese mismo % contable.
    ''' </summary>
    Private Function EsEnsayoMarcada(row As DataRow, pref As String) As Boolean
        Dim estado = EstadoCod(row, pref)
        ' Any state from marking onward counts as marked, including a rejected report. The
        ' row-level marcada date or the END's _v_b_ok date also counts.
        If estado = "marcado" OrElse estado = MetricaRemesa OrElse estado = "informe" OrElse
           estado = "informe_rechazado" OrElse estado = "liberado" Then
            Return True
        End If
        If TieneFechaValida(row, "marcada") Then Return True
        If TieneFechaValida(row, pref & "_v_b_ok") Then Return True
        Return False
    End Function

    ''' <summary>Espeja Marcadas equivalentes UT/RX que aportan REQ al % de PT10/TPI en previsión.</summary>
    Private Function EsEnsayoMarcadaPrevision(row As DataRow, codEnd As String, pref As String) As Boolean
        If EsEnsayoMarcada(row, pref) Then Return True
        Return EsEnsayoEstadoEspejadoUtRxPrevision(row, codEnd, AddressOf EsEnsayoMarcada)
    End Function

    ''' <summary>Espeja Remesa equivalentes UT/RX que aportan REQ al % de PT10/TPI en previsión.</summary>
    Private Function EsEnsayoRemesaPrevision(row As DataRow, codEnd As String, pref As String) As Boolean
        If EsEnsayoRemesa(row, pref) Then Return True
        Return EsEnsayoEstadoEspejadoUtRxPrevision(row, codEnd, AddressOf EsEnsayoRemesa)
    End Function

    ''' <summary>Espeja OK sin informe en UT/RX que aportan REQ al % de PT10/TPI en previsión.</summary>
    Private Function EsEnsayoOkSinInformePrevision(row As DataRow, codEnd As String, pref As String) As Boolean
        If EsEnsayoOkSinInforme(row, pref) Then Return True
        Return EsEnsayoEstadoEspejadoUtRxPrevision(row, codEnd, AddressOf EsEnsayoOkSinInforme)
    End Function

    ''' <summary>Espeja Informe/liberadas en UT/RX que aportan REQ al % de PT10/TPI en previsión.</summary>
    Private Function EsEnsayoInformeLiberadaPrevision(row As DataRow, codEnd As String, pref As String) As Boolean
        If EsEnsayoInformeLiberada(row, pref) Then Return True
        Return EsEnsayoEstadoEspejadoUtRxPrevision(row, codEnd, AddressOf EsEnsayoInformeLiberada)
    End Function

    ''' <summary>
    ''' Previsión no toma estados reales como espejo entre END principales y UT/RX. El espejo solo aparece en Ejecución.
    ''' </summary>
    Private Function EsEnsayoEstadoEspejadoUtRxPrevision(row As DataRow, codEnd As String,
                                                         evaluador As Func(Of DataRow, String, Boolean)) As Boolean
        ' Returns False for every input, so each Previsión variant above gives the same result as
        ' its Ejecución check.
        Return False
    End Function

    Private Function EsEnsayoRemesa(row As DataRow, pref As String) As Boolean
        ' A definitive report or a liberado state takes precedence over remesa; otherwise the
        ' remesa state or any non-empty _remesa text marks it.
        If UnionEndTieneInformeDefinitivo(row, pref) Then Return False
        Dim estado = EstadoCod(row, pref)
        If estado = "liberado" Then Return False
        If estado = MetricaRemesa Then Return True
        Return TextoCelda(row, pref & "_remesa") <> ""
    End Function

    Private Function UnionEndTieneInformeDefinitivo(row As DataRow, pref As String) As Boolean
        Dim estado = EstadoCod(row, pref)
        ' liberado and informe are definitive; rejected states are not, even with report text.
        If estado = "liberado" OrElse estado = "informe" Then Return True
        If estado = "informe_rechazado" OrElse estado = "rechazado" Then Return False

        ' Other states fall back to the _informe text, where an empty value or 0 means no report.
        Dim informe = TextoCelda(row, pref & "_informe")
        Return informe <> "" AndAlso informe <> "0"
    End Function

    Private Function EsEnsayoOkSinInforme(row As DataRow, pref As String) As Boolean
        ' OK sin informe excludes unions with a definitive report and unions in remesa; after
        ' that, a valid _v_b_ok date or the ok_sin_informe state marks it.
        If UnionEndTieneInformeDefinitivo(row, pref) Then Return False
        If EsEnsayoRemesa(row, pref) AndAlso Not UnionEndTieneInformeDefinitivo(row, pref) Then Return False
        If TieneFechaValida(row, pref & "_v_b_ok") Then Return True
        Return EstadoCod(row, pref) = MetricaOkSinInforme
    End Function

    Private Function EsEnsayoInformeLiberada(row As DataRow, pref As String) As Boolean
        ' Checks run in order: definitive report, then _n_a date, then n_a_sin_informe state. A
        ' rejected state stops before OK sin informe is tested, so a rejected row with a _v_b_ok
        ' date is not counted here. Every other OK sin informe union is also counted here, which
        ' is why Pendientes subtracts only this metric.
        If UnionEndTieneInformeDefinitivo(row, pref) Then Return True
        If TieneFechaValida(row, pref & "_n_a") Then Return True
        Dim estado = EstadoCod(row, pref)
        If estado = "n_a_sin_informe" Then Return True
        If estado = "informe_rechazado" OrElse estado = "rechazado" Then Return False
        If EsEnsayoOkSinInforme(row, pref) Then Return True
        Return False
    End Function

    Private Function ValorMetricaResumen(codMetrica As String, claveCol As String,
        contadores As Dictionary(Of String, Integer)) As Integer

        ' Pendientes is never stored per column; it is computed on demand from the column's Req
        ' and Informe/liberadas.
        If String.Equals(codMetrica, MetricaPendientes, StringComparison.Ordinal) Then
            Dim req = ContadorMetrica(contadores, claveCol, MetricaReq)
            Dim liberadas = ContadorMetrica(contadores, claveCol, MetricaInformeLiberadas)
            ' Informe/liberadas already includes OK sin informe. Example: Req 25 and 13 in
            ' Informe/liberadas (5 of them OK sin informe) gives 12. A negative result shows as 0.
            Return Math.Max(req - liberadas, 0)
        End If

        Return ContadorMetrica(contadores, claveCol, codMetrica)
    End Function

    Private Function ContadorMetrica(contadores As Dictionary(Of String, Integer), claveCol As String, codMetrica As String) As Integer
        Dim n As Integer = 0
        ' A missing key leaves n at zero.
        contadores.TryGetValue(claveCol & "|" & codMetrica, n)
        Return n
    End Function

    Public Function ConstruirAmbitoPorEndDesdePivotDetalle(dtPivot As DataTable, idAsunto As Integer) As DataTable
        Dim dtAmbito As New DataTable()
        dtAmbito.Columns.Add("ambito", GetType(String))
        dtAmbito.Columns.Add("ambito_id", GetType(Integer))
        dtAmbito.Columns.Add("id_end", GetType(Integer))
        dtAmbito.Columns.Add("cod_end", GetType(String))
        dtAmbito.Columns.Add(MetricaTotalUniones, GetType(Integer))
        dtAmbito.Columns.Add("end_requeridos", GetType(Integer))
        dtAmbito.Columns.Add("end_realizados", GetType(Integer))
        dtAmbito.Columns.Add("end_pendientes", GetType(Integer))
        dtAmbito.Columns.Add("f_calculo", GetType(DateTime))

        ' Without a pivot table, the empty but fully typed table is returned.
        If dtPivot Is Nothing OrElse Not PorcentajeEndGridEstilo.EsTablaDetallePivot(dtPivot) Then
            Return dtAmbito
        End If

        Dim codEnds = PorcentajeEndLiberacionConsultas.CargarCodEndsMarcajeAsunto(idAsunto)
        Dim pcts = PorcentajeEndLiberacionConsultas.CargarPorcentajesEndPorCodEndAsunto(idAsunto)
        ' Reuses the Ejecución summary and folds its END|% columns back into one total per END.
        Dim dtResumen = ConstruirResumenDesdeDetallePivot(dtPivot, codEnds, pcts,
            PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd.Ejecucion)
        If dtResumen Is Nothing OrElse dtResumen.Rows.Count = 0 Then Return dtAmbito

        Dim reqPorEnd As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim unionesPorEnd As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim okSinInformePorEnd As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

        For Each row As DataRow In dtResumen.Rows
            Dim metrica = Convert.ToString(row("metrica_cod"), Globalization.CultureInfo.InvariantCulture)
            For Each col As DataColumn In dtResumen.Columns
                If col.ColumnName = "metrica_cod" OrElse col.ColumnName = "metrica" OrElse col.ColumnName = "general" Then Continue For

                ' Each column other than General and the two label columns is mapped back to its
                ' END code through its prefix; columns of no known END are ignored.
                Dim pref = PrefResumenColumna(col.ColumnName, codEnds)
                If pref = "" Then Continue For
                Dim codEnd = codEnds.FirstOrDefault(Function(c) String.Equals(PorcentajeEndLiberacionConsultas.SafeCodEndCol(c), pref, StringComparison.OrdinalIgnoreCase))
                If String.IsNullOrWhiteSpace(codEnd) Then Continue For

                ' Values from all % columns of one END are added: Req 4 at 10 % and 6 at 20 % give
                ' 10 for that END.
                Dim valor = If(row.IsNull(col), 0, Convert.ToInt32(row(col), Globalization.CultureInfo.InvariantCulture))
                If metrica = MetricaReq Then
                    reqPorEnd(codEnd) = If(reqPorEnd.ContainsKey(codEnd), reqPorEnd(codEnd), 0) + valor
                ElseIf metrica = MetricaTotalUniones Then
                    unionesPorEnd(codEnd) = If(unionesPorEnd.ContainsKey(codEnd), unionesPorEnd(codEnd), 0) + valor
                ElseIf metrica = MetricaInformeLiberadas Then
                    ' This dictionary collects the Informe/liberadas counts, which become
                    ' end_realizados below.
                    okSinInformePorEnd(codEnd) = If(okSinInformePorEnd.ContainsKey(codEnd), okSinInformePorEnd(codEnd), 0) + valor
                End If
            Next
        Next

        ' Rows follow the asunto's END list, and ENDs with no summary column get zeros. Pendientes
        ' is Req minus realizados clamped at zero, so Req 10 and 5 realizados give 5.
        Dim dtEnds = PorcentajeEndLiberacionConsultas.CargarEndsMarcajeAsunto(idAsunto)
        For Each rEnd As DataRow In dtEnds.Rows
            Dim codEnd = Convert.ToString(rEnd("cod_end"), Globalization.CultureInfo.InvariantCulture).Trim()
            Dim idEnd = Convert.ToInt32(rEnd("id_end"), Globalization.CultureInfo.InvariantCulture)
            Dim req = If(reqPorEnd.ContainsKey(codEnd), reqPorEnd(codEnd), 0)
            Dim uniones = If(unionesPorEnd.ContainsKey(codEnd), unionesPorEnd(codEnd), 0)
            Dim okSinInforme = If(okSinInformePorEnd.ContainsKey(codEnd), okSinInformePorEnd(codEnd), 0)
            ' ambito_id and id_end both hold the END id; f_calculo is the current local time.
            dtAmbito.Rows.Add("END", idEnd, idEnd, codEnd, uniones, req, okSinInforme, Math.Max(req - okSinInforme, 0), DateTime.Now)
        Next

        Return dtAmbito
    End Function

    ''' <summary>
    ''' Pairs a metric code with its default row label.
    ''' </summary>
    Private Structure MetricaDef
        Public Cod As String
        Public Etiqueta As String
    End Structure

    ''' <summary>Ámbito cruzado del marcaje (pivot por END del ámbito filtrado): por batch cuando hay
    ''' batch; si no, por área/isométrico/END del detalle y el filtro de cabecera.</summary>
    Public Function ObtenerAmbitoCruzadoMarcaje(batch As String, idAsunto As Integer, idArea As Integer,
                                                isoFiltro As String, codEndDet As String, codIsoDet As String,
                                                soloSugeridas As Boolean, soloBatchPend As Boolean,
                                                limiteFilas As Integer?,
                                                filtro As PorcentajeEndLiberacionConsultas.FiltroMarcajeEnd) As DataTable
        ' A non-positive asunto returns an empty table with no columns.
        If idAsunto <= 0 Then Return New DataTable()
        ' The detail isometric takes precedence over the header filter, both null give an empty
        ' string, and the result is trimmed; a null row limit becomes 0.
        Dim iso As String = If(String.IsNullOrWhiteSpace(codIsoDet), If(isoFiltro, ""), codIsoDet).Trim()
        Dim limite As Integer = If(limiteFilas, 0)
        ' A non-blank batch selects the batch query with the trimmed batch; otherwise the
        ' area/isometric/END query runs. A null END code is passed as an empty string.
        If Not String.IsNullOrWhiteSpace(batch) Then
            Return PorcentajeEndLiberacionConsultas.CargarResumenAmbitoPorBatch(idAsunto, batch.Trim(), idArea, iso, If(codEndDet, ""), limite, filtro)
        End If
        Return PorcentajeEndLiberacionConsultas.CargarResumenAmbito(idAsunto, idArea, iso, If(codEndDet, ""), limite, filtro)
    End Function

End Module
