' Builds per-union counters for supplementary forecast columns from a table of analysis rows,
' writing into a shared dictionary keyed by a prefix from
' PorcentajeEndMarcajeResumen.ColResumenEndPct, then "|", then a metric suffix.
' RepartirPrevisionComplementariaAnalisis first collects the positive Rx-family catalog
' percentages and zeroes the affected counters. It then groups rows by id_union and decides for
' each union whether it counts as post-heat-treatment. That flag routes each matching tier to
' PWHT, RxATT/RxDTT or Rx, and to PMAtt/PMDtt or PM, where AcumularUnionPrevisionColumna adds one
' union plus each status metric its rows satisfy. RepartirTotalesUtRxPrevisionAnalisis runs the
' same counting and then empties techoPorPct.
Partial Public Module PorcentajeEndLiberacionConsultas

    ''' <summary>Prevision complementaria por union: PWHT tras tratamiento termico y cada tramo Rx/PM del catalogo.</summary>
    Public Sub RepartirPrevisionComplementariaAnalisis(
        contadores As Dictionary(Of String, Integer),
        codEnds As IList(Of String),
        porcentajesPorEnd As Dictionary(Of String, List(Of Decimal)),
        filasUnion As DataTable)
        ' Any missing input or an empty table returns before zeroing, so the existing values in
        ' contadores are left as they were.
        If contadores Is Nothing OrElse codEnds Is Nothing OrElse porcentajesPorEnd Is Nothing _
           OrElse filasUnion Is Nothing OrElse filasUnion.Rows.Count = 0 Then Return

        ' Tiers come only from Rx, RxATT and RxDTT percentages. If none is positive the method
        ' returns here, so PM counters are also left untouched even when the catalog has PM tiers.
        Dim ptsTramo = PctsTramoPrevisionComplementaria(codEnds, porcentajesPorEnd)
        If ptsTramo.Count = 0 Then Return

        ' Zeroing happens before the id_union filter below, so a table whose rows all lack
        ' id_union still ends with every complementary counter at 0 rather than unchanged.
        LimpiarContadoresPrevisionComplementaria(contadores, codEnds, porcentajesPorEnd)

        ' Rows without id_union cannot be grouped and are dropped from every count.
        Dim filasUnionList = filasUnion.AsEnumerable().Where(Function(r) Not r.IsNull("id_union")).ToList()
        If filasUnionList.Count = 0 Then Return

        ' Rows sharing an id are processed together as one union. Convert.ToInt32 throws if an
        ' id_union value is not numeric.
        Dim uniones = filasUnionList.GroupBy(
            Function(r) Convert.ToInt32(r("id_union"), System.Globalization.CultureInfo.InvariantCulture)).
            ToDictionary(Function(g) g.Key, Function(g) g.ToList())
        ' Computed once from the requested codes, so PWHT is fed only when some requested code is
        ' PWHT, whatever the rows contain.
        Dim hayPwht = codEnds.Any(Function(c) EsEndPwht(c))

        For Each kv In uniones
            Dim filasU = kv.Value
            If filasU Is Nothing OrElse filasU.Count = 0 Then Continue For
            ' A union whose rows all fail FilaAnalisisUnionCuentaEnd contributes to no counter at
            ' all.
            If Not filasU.Any(AddressOf FilaAnalisisUnionCuentaEnd) Then Continue For
            Dim filaMuestra = filasU.FirstOrDefault(Function(r) FilaAnalisisUnionCuentaEnd(r))
            If filaMuestra Is Nothing Then Continue For

            ' A union is post-treatment only when EsUnionTratamientoTermico accepts its first
            ' counting row and some row carries a PWHT code with either a non-null
            ' id_end_requerido or an applicable long percentage. Heat treatment without such a
            ' PWHT row sends its tiers to Rx and PM instead of the ATT/DTT columns.
            Dim esPostTtUt = EsUnionTratamientoTermico(filaMuestra) AndAlso
                filasU.Any(Function(r) EsEndPwht(Convert.ToString(r("cod_end"), System.Globalization.CultureInfo.InvariantCulture)) AndAlso
                    ((r.Table.Columns.Contains("id_end_requerido") AndAlso Not r.IsNull("id_end_requerido")) OrElse
                     FilaLongTienePorcentajeEndAplicable(r)))

            ' PWHT is tallied only as the 100% tier, and only when 100 is in the PWHT catalog. Its
            ' status metrics read PWHT rows alone.
            If esPostTtUt AndAlso hayPwht AndAlso PctEnCatalogoEndPublico("PWHT", 100D, porcentajesPorEnd) Then
                AcumularUnionPrevisionColumna(contadores, "PWHT", 100D, filasU, "PWHT")
            End If

            ' Tiers are walked from highest to lowest. A union whose rows carry different
            ' percentages can match several tiers, and it is counted once under each.
            For Each pt In ptsTramo
                If UnionEnTramoRadiografiaPrevisionAnalisis(filasU, pt) Then
                    ' Example: a post-treatment union with a UT row at 10, with RxATT {10} and
                    ' RxDTT {10, 25} in the catalog, gets +1 in RxATT at 10 and in RxDTT at 10.
                    ' Without the flag, it would go to Rx at 10 only if 10 is in the Rx catalog.
                    If esPostTtUt Then
                        If PctEnCatalogoEndPublico("RxATT", pt, porcentajesPorEnd) Then _
                            AcumularUnionPrevisionColumna(contadores, "RxATT", pt, filasU, "RxATT")
                        If PctEnCatalogoEndPublico("RxDTT", pt, porcentajesPorEnd) Then _
                            AcumularUnionPrevisionColumna(contadores, "RxDTT", pt, filasU, "RxDTT")
                    ElseIf PctEnCatalogoEndPublico("Rx", pt, porcentajesPorEnd) Then
                        AcumularUnionPrevisionColumna(contadores, "Rx", pt, filasU, "Rx")
                    End If
                End If
            Next

            ' PM tiers come from the PM catalog, falling back to PMAtt only when PM has none, so
            ' PMDtt-only percentages never become a tier. The list does not depend on the union
            ' but is re-read for each one.
            Dim ptsPm = PorcentajesEndOrdenadosPublico("PM", porcentajesPorEnd)
            If ptsPm.Count = 0 Then ptsPm = PorcentajesEndOrdenadosPublico("PMAtt", porcentajesPorEnd)
            For Each ptPm In ptsPm
                ' Zero or negative percentages are skipped, matching the positive-only rule for
                ' the Rx tiers.
                If ptPm <= 0D Then Continue For
                If UnionEnTramoPmPrevisionAnalisis(filasU, ptPm) Then
                    If esPostTtUt Then
                        If PctEnCatalogoEndPublico("PMAtt", ptPm, porcentajesPorEnd) Then _
                            AcumularUnionPrevisionColumna(contadores, "PMAtt", ptPm, filasU, "PMAtt")
                        If PctEnCatalogoEndPublico("PMDtt", ptPm, porcentajesPorEnd) Then _
                            AcumularUnionPrevisionColumna(contadores, "PMDtt", ptPm, filasU, "PMDtt")
                    ElseIf PctEnCatalogoEndPublico("PM", ptPm, porcentajesPorEnd) Then
                        AcumularUnionPrevisionColumna(contadores, "PM", ptPm, filasU, "PM")
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Counts exactly as RepartirPrevisionComplementariaAnalisis does. techoPorPct is not used in
    ''' the counting and is emptied afterwards, leaving no per-percentage entries.
    ''' </summary>
    Public Sub RepartirTotalesUtRxPrevisionAnalisis(
                                           contadores As Dictionary(Of String, Integer),
                                           codEnds As IList(Of String),
                                           porcentajesPorEnd As Dictionary(Of String, List(Of Decimal)),
                                           filasUnion As DataTable,
                                           techoPorPct As Dictionary(Of Decimal, Integer))
        RepartirPrevisionComplementariaAnalisis(contadores, codEnds, porcentajesPorEnd, filasUnion)
        If techoPorPct IsNot Nothing Then techoPorPct.Clear()
    End Sub

    ''' <summary>Pcts de catalogo (mayores que cero) de los END Rx/RxATT/RxDTT. No usa pcts neutros UT/PWHT.</summary>
    Private Function PctsTramoPrevisionComplementaria(
                                           codEnds As IList(Of String),
                                           porcentajesPorEnd As Dictionary(Of String, List(Of Decimal))
                                       ) As List(Of Decimal)
        ' A set removes percentages shared by several codes. For example, Rx {10, 25} and RxDTT
        ' {25, 100} give [100, 25, 10].
        Dim [set] As New HashSet(Of Decimal)
        If codEnds Is Nothing Then Return [set].ToList()
        For Each ce In codEnds
            If Not (EsEndRxSimple(ce) OrElse EsEndRxAtt(ce) OrElse EsEndRxDtt(ce)) Then Continue For
            For Each p In PorcentajesEndOrdenadosPublico(ce, porcentajesPorEnd)
                If p > 0D Then [set].Add(p)
            Next
        Next
        Return [set].OrderByDescending(Function(x) x).ToList()
    End Function

    Private Sub LimpiarContadoresPrevisionComplementaria(
                                           contadores As Dictionary(Of String, Integer),
                                           codEnds As IList(Of String),
                                           porcentajesPorEnd As Dictionary(Of String, List(Of Decimal)))
        ' AcumularUnionPrevisionColumna writes seven of these suffixes. req and req_muestreo are
        ' only reset here, so they read 0 for every column this method touches.
        Dim sufijos() As String = {
            "total_uniones", "marcadas", "remesa", "ok_sin_informe", "informe_liberadas",
            "req", "uniones_producidas", "batches_distintos", "req_muestreo"}
        For Each ce In codEnds
            ' Only codes accepted by EsEndPrevisionComplementario are reset, one set of keys per
            ' catalog percentage. A counter for a percentage not in the catalog keeps its value.
            If Not EsEndPrevisionComplementario(ce) Then Continue For
            For Each p In PorcentajesEndOrdenadosPublico(ce, porcentajesPorEnd)
                Dim pre = PorcentajeEndMarcajeResumen.ColResumenEndPct(ce, p)
                For Each s In sufijos
                    contadores(pre & "|" & s) = 0
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' True when some counting row has a UT-family, Rx, RxATT or RxDTT code and a porcentaje within
    ''' 0.0001 of pct. UT rows can therefore place a union in an Rx tier.
    ''' </summary>
    Private Function UnionEnTramoRadiografiaPrevisionAnalisis(filasUnion As List(Of DataRow), pct As Decimal) As Boolean
        If filasUnion Is Nothing OrElse filasUnion.Count = 0 Then Return False
        For Each r In filasUnion
            ' Rows lacking cod_end or porcentaje are ignored rather than read as zero.
            If r Is Nothing OrElse r.IsNull("cod_end") OrElse r.IsNull("porcentaje") Then Continue For
            If Not FilaAnalisisUnionCuentaEnd(r) Then Continue For
            Dim ce As String = Convert.ToString(r("cod_end"), System.Globalization.CultureInfo.InvariantCulture).Trim()
            If Not (EsEndFamiliaUt(ce) OrElse EsEndRxSimple(ce) OrElse
                    EsEndRxAtt(ce) OrElse EsEndRxDtt(ce)) Then Continue For
            If Math.Abs(Convert.ToDecimal(r("porcentaje"), System.Globalization.CultureInfo.InvariantCulture) - pct) < 0.0001D Then _
                Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' PM counterpart of the Rx tier check. Only PM-family rows count, with the same 0.0001
    ''' tolerance.
    ''' </summary>
    Private Function UnionEnTramoPmPrevisionAnalisis(filasUnion As List(Of DataRow), pct As Decimal) As Boolean
        If filasUnion Is Nothing OrElse filasUnion.Count = 0 Then Return False
        For Each r In filasUnion
            If r Is Nothing OrElse r.IsNull("cod_end") OrElse r.IsNull("porcentaje") Then Continue For
            If Not FilaAnalisisUnionCuentaEnd(r) Then Continue For
            Dim ce As String = Convert.ToString(r("cod_end"), System.Globalization.CultureInfo.InvariantCulture).Trim()
            If Not EsEndFamiliaPm(ce) Then Continue For
            If Math.Abs(Convert.ToDecimal(r("porcentaje"), System.Globalization.CultureInfo.InvariantCulture) - pct) < 0.0001D Then _
                Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' True only when the union's first non-blank end_ut_rx_efectivo is UT, ignoring case. Blank or
    ''' missing values classify as RX.
    ''' </summary>
    Private Function ClasificarPostTtUtPrevisionAnalisis(filasUnion As List(Of DataRow)) As Boolean
        Return String.Equals(ClasificarBucketUtRxPrevisionAnalisis(filasUnion), "UT", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Adds one union to the column built from codEnd and pct. Status metrics read only rows whose
    ''' cod_end is in codEndsFuente, or codEnd itself when no sources are passed. uniones_producidas
    ''' looks at any counting row regardless of code. Each increment reads the current value through
    ''' ContadorMetricaAgregado.
    ''' </summary>
    Private Sub AcumularUnionPrevisionColumna(
                contadores As Dictionary(Of String, Integer),
                codEnd As String,
                pct As Decimal,
                filasU As List(Of DataRow),
                ParamArray codEndsFuente() As String)
        Dim fuentes() As String = If(codEndsFuente Is Nothing OrElse codEndsFuente.Length = 0, New String() {codEnd}, codEndsFuente)
        Dim pre = PorcentajeEndMarcajeResumen.ColResumenEndPct(codEnd, pct)
        contadores(pre & "|total_uniones") = ContadorMetricaAgregado(contadores, pre, "total_uniones") + 1
        If filasU.Any(Function(r) FilaAnalisisUnionCuentaEnd(r) AndAlso FilaAnalisisUnionTieneProduccion(r)) Then
            contadores(pre & "|uniones_producidas") = ContadorMetricaAgregado(contadores, pre, "uniones_producidas") + 1
        End If
        If UnionPrevisionTieneMarcaje(filasU, fuentes) Then contadores(pre & "|marcadas") = ContadorMetricaAgregado(contadores, pre, "marcadas") + 1
        If UnionPrevisionTieneRemesa(filasU, fuentes) Then contadores(pre & "|remesa") = ContadorMetricaAgregado(contadores, pre, "remesa") + 1
        If UnionPrevisionTieneOkSinInforme(filasU, fuentes) Then contadores(pre & "|ok_sin_informe") = ContadorMetricaAgregado(contadores, pre, "ok_sin_informe") + 1
        If UnionPrevisionTieneInformeLiberado(filasU, fuentes) Then contadores(pre & "|informe_liberadas") = ContadorMetricaAgregado(contadores, pre, "informe_liberadas") + 1
        ' batches_distintos grows by the number of distinct batches rather than by one, so it can
        ' exceed total_uniones.
        Dim nBatches = ContarBatchesPrevisionUnion(filasU, fuentes, pct)
        If nBatches > 0 Then contadores(pre & "|batches_distintos") = ContadorMetricaAgregado(contadores, pre, "batches_distintos") + nBatches
    End Sub

    ''' <summary>
    ''' Only an integer value of exactly 1 counts. A missing column or a null reads as no
    ''' production, and non-numeric text throws.
    ''' </summary>
    Private Function FilaAnalisisUnionTieneProduccion(row As DataRow) As Boolean
        If row Is Nothing OrElse Not row.Table.Columns.Contains("tiene_produccion") Then Return False
        If row.IsNull("tiene_produccion") Then Return False
        Return Convert.ToInt32(row("tiene_produccion"), System.Globalization.CultureInfo.InvariantCulture) = 1
    End Function

    ''' <summary>
    ''' The row's code is trimmed and compared without regard to case, so "rxatt " matches RxATT.
    ''' </summary>
    Private Function FilaPrevisionCoincideEnd(row As DataRow, codEndsFuente() As String) As Boolean
        If row Is Nothing OrElse row.IsNull("cod_end") OrElse codEndsFuente Is Nothing Then Return False
        Dim ce = Convert.ToString(row("cod_end"), System.Globalization.CultureInfo.InvariantCulture).Trim()
        Return codEndsFuente.Any(Function(f) String.Equals(f, ce, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' A source row counts as marked if it has id_end_requerido or any operative id checked by
    ''' FilaAnalisisTieneMarcajeOperativoEnd.
    ''' </summary>
    Private Function UnionPrevisionTieneMarcaje(filasU As List(Of DataRow), codEndsFuente() As String) As Boolean
        Return filasU.Any(Function(r) FilaPrevisionCoincideEnd(r, codEndsFuente) AndAlso
            ((r.Table.Columns.Contains("id_end_requerido") AndAlso Not r.IsNull("id_end_requerido")) OrElse
             FilaAnalisisTieneMarcajeOperativoEnd(r)))
    End Function

    ''' <summary>
    ''' Remesa is shown either by a non-null id_end_remesa or by a usable fecha_remesado date.
    ''' </summary>
    Private Function UnionPrevisionTieneRemesa(filasU As List(Of DataRow), codEndsFuente() As String) As Boolean
        Return filasU.Any(Function(r) FilaPrevisionCoincideEnd(r, codEndsFuente) AndAlso
            ((r.Table.Columns.Contains("id_end_remesa") AndAlso Not r.IsNull("id_end_remesa")) OrElse
             UnionPrevisionFechaValida(r, "fecha_remesado")))
    End Function

    ''' <summary>
    ''' A value in year 1, such as DateTime.MinValue, reads as no date. Values that cannot be
    ''' converted return False instead of throwing.
    ''' </summary>
    Private Function UnionPrevisionFechaValida(row As DataRow, col As String) As Boolean
        If row Is Nothing OrElse Not row.Table.Columns.Contains(col) OrElse row.IsNull(col) Then Return False
        Try
            Return Convert.ToDateTime(row(col), System.Globalization.CultureInfo.InvariantCulture).Year > 1
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the presence of a non-null value in fecha_end_ok_sin_informejalnovio is checked; the
    ''' value is never converted to a date.
    ''' </summary>
    Private Function UnionPrevisionTieneOkSinInforme(filasU As List(Of DataRow), codEndsFuente() As String) As Boolean
        Return filasU.Any(Function(r) FilaPrevisionCoincideEnd(r, codEndsFuente) AndAlso
            r.Table.Columns.Contains("fecha_end_ok_sin_informejalnovio") AndAlso
            Not r.IsNull("fecha_end_ok_sin_informejalnovio"))
    End Function

    ''' <summary>
    ''' A row counts as released only when levantamiento is a positive integer; 0 and negative
    ''' values do not count.
    ''' </summary>
    Private Function UnionPrevisionTieneInformeLiberado(filasU As List(Of DataRow), codEndsFuente() As String) As Boolean
        Return filasU.Any(Function(r) FilaPrevisionCoincideEnd(r, codEndsFuente) AndAlso
            r.Table.Columns.Contains("levantamiento") AndAlso
            Not r.IsNull("levantamiento") AndAlso
            LeerIntPrevisionUnion(r, "levantamiento") > 0)
    End Function

    ''' <summary>
    ''' A missing column or a null gives 0, while non-numeric values throw from Convert.ToInt32.
    ''' </summary>
    Private Function LeerIntPrevisionUnion(row As DataRow, col As String) As Integer
        If row Is Nothing OrElse Not row.Table.Columns.Contains(col) OrElse row.IsNull(col) Then Return 0
        Return Convert.ToInt32(row(col), System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Counts distinct trimmed batch_no_ep values, ignoring case, among source rows at this
    ''' percentage. Any percentage outside the open range 0 to 100 gives 0, so the 100% PWHT column
    ''' never adds batches. Example: rows at 25 with batches "B1", "b1 " and "B2" give 2.
    ''' </summary>
    Private Function ContarBatchesPrevisionUnion(filasU As List(Of DataRow), codEndsFuente() As String, pct As Decimal) As Integer
        If filasU Is Nothing OrElse pct <= 0D OrElse pct >= 100D Then Return 0
        Dim vistos As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each r In filasU
            If Not FilaPrevisionCoincideEnd(r, codEndsFuente) Then Continue For
            If r.IsNull("porcentaje") Then Continue For
            If Math.Abs(Convert.ToDecimal(r("porcentaje"), System.Globalization.CultureInfo.InvariantCulture) - pct) >= 0.0001D Then Continue For
            If Not r.Table.Columns.Contains("batch_no_ep") OrElse r.IsNull("batch_no_ep") Then Continue For
            Dim b = Convert.ToString(r("batch_no_ep"), System.Globalization.CultureInfo.InvariantCulture).Trim()
            If b <> "" Then vistos.Add(b)
        Next
        Return vistos.Count
    End Function

    ''' <summary>
    ''' Uses the same 0.0001 tolerance as the row matchers, so a catalog value of 25.00 matches a
    ''' requested 25.
    ''' </summary>
    Private Function PctEnCatalogoEndPublico(
                         ce As String,
                         pct As Decimal,
                         pcts As Dictionary(Of String, List(Of Decimal))
                     ) As Boolean
        For Each p In PorcentajesEndOrdenadosPublico(ce, pcts)
            If Math.Abs(p - pct) < 0.0001D Then Return True
        Next
        Return False
    End Function

    Private Function ClasificarBucketUtRxPrevisionAnalisis(filasUnion As List(Of DataRow)) As String
        If String.Equals(ObtenerEffUtRxUnionAnalisis(filasUnion), "UT", StringComparison.OrdinalIgnoreCase) Then
            Return "UT"
        End If
        Return "RX"
    End Function

    ''' <summary>
    ''' Chooses the source codes whose rows feed a column. UT draws on UT and Rx, plus RxDTT after
    ''' heat treatment; any other column uses only its own code.
    ''' </summary>
    Private Function FuentesEjecucionPrevisionColumna(codEndColumna As String, postTtUt As Boolean) As String()
        If String.Equals(codEndColumna, "UT", StringComparison.OrdinalIgnoreCase) Then
            If postTtUt Then
                Return {"UT", "RxDTT", "Rx"}
            End If
            Return {"UT", "Rx"}
        End If
        Return {codEndColumna}
    End Function

    ''' <summary>
    ''' Returns the first non-blank trimmed end_ut_rx_efectivo in row order, or an empty string.
    ''' Later rows are not checked for a different value.
    ''' </summary>
    Private Function ObtenerEffUtRxUnionAnalisis(filasUnion As List(Of DataRow)) As String
        If filasUnion Is Nothing Then Return ""
        For Each r In filasUnion
            If r Is Nothing OrElse Not r.Table.Columns.Contains("end_ut_rx_efectivo") OrElse
               r.IsNull("end_ut_rx_efectivo") Then Continue For
            Dim v = Convert.ToString(r("end_ut_rx_efectivo"), System.Globalization.CultureInfo.InvariantCulture).Trim()
            If v <> "" Then Return v
        Next
        Return ""
    End Function

    ''' <summary>
    ''' True when any Rx-family row has an operative id; rows of other families are ignored.
    ''' </summary>
    Private Function UnionTieneMarcajeOperativoRxAnalisis(filasUnion As List(Of DataRow)) As Boolean
        If filasUnion Is Nothing Then Return False
        For Each r In filasUnion
            If r Is Nothing OrElse r.IsNull("cod_end") Then Continue For
            If Not EsEndFamiliaRx(Convert.ToString(r("cod_end"), System.Globalization.CultureInfo.InvariantCulture)) Then Continue For
            If FilaAnalisisTieneMarcajeOperativoEnd(r) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' UT-family counterpart of the Rx check above, using the same operative-id test.
    ''' </summary>
    Private Function UnionTieneMarcajeOperativoUtAnalisis(filasUnion As List(Of DataRow)) As Boolean
        If filasUnion Is Nothing Then Return False
        For Each r In filasUnion
            If r Is Nothing OrElse r.IsNull("cod_end") Then Continue For
            If Not EsEndFamiliaUt(Convert.ToString(r("cod_end"), System.Globalization.CultureInfo.InvariantCulture)) Then Continue For
            If FilaAnalisisTieneMarcajeOperativoEnd(r) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Any one of id_end_requerido, id_end_remesa or id_end_informe marks the row. Each column is
    ''' optional and is checked only when the table has it.
    ''' </summary>
    Private Function FilaAnalisisTieneMarcajeOperativoEnd(row As DataRow) As Boolean
        If row Is Nothing Then Return False
        If row.Table.Columns.Contains("id_end_requerido") AndAlso Not row.IsNull("id_end_requerido") Then Return True
        If row.Table.Columns.Contains("id_end_remesa") AndAlso Not row.IsNull("id_end_remesa") Then Return True
        If row.Table.Columns.Contains("id_end_informe") AndAlso Not row.IsNull("id_end_informe") Then Return True
        Return False
    End Function

End Module
