''' <summary>Construye la tabla plana para modo grid (una fila por segmento isométrico + spool).</summary>
Public Module PorcentajeEndSpoolAnalisisGrid

    ''' <summary>
    ''' Column keys shared by the table builder and by the readers of the built table, such as
    ''' CalcularTotalesPendientesSpool and RatioSpoolCompleto callers; renaming one changes the key
    ''' that both sides look up.
    ''' </summary>
    Public Const ColCodIsometrico As String = "cod_isometrico"
    Public Const ColCodSpool As String = "cod_spool"
    Public Const ColCampoTaller As String = "campo_taller"
    Public Const ColEstadoLiberacion As String = "estado_liberacion"
    Public Const ColAvanceRemesa As String = "avance_remesa"
    Public Const ColAvanceEnsayo As String = "avance_ensayo"
    Public Const ColSinProduccion As String = "uniones_sin_produccion"
    Public Const ColSpoolColor As String = "spool_color"
    Public Const ColLibRemesaOk As String = "lib_remesa_ok"
    Public Const ColLibEndOk As String = "lib_end_ok"

    ''' <summary>
    ''' Per-END ratio column keys are one of these prefixes followed by the suffix from
    ''' ClaveSufijoColumnaEnd, so each END gets one remesa and one ensayo column.
    ''' </summary>
    Public Const PrefijoColRemesa As String = "rem_"
    Public Const PrefijoColEnsayo As String = "ens_"

    ''' <summary>
    ''' Holds one END's pending counts, summed over all grid rows by CalcularTotalesPendientesSpool.
    ''' </summary>
    Public Class TotalPendienteEndSpool
        Public CodEnd As String = ""
        Public PendienteRemesa As Integer
        Public PendienteEnsayo As Integer
    End Class

    ''' <summary>Pendientes agregados por ENDs seleccionados en un grid ya pivotado (sumas desde ratios Rem./Ens.).</summary>
    Public Function CalcularTotalesPendientesSpool(dtGrid As DataTable, codEnds As IList(Of String)) As List(Of PorcentajeEndSpoolAnalisisGrid.TotalPendienteEndSpool)
        ' Returns an empty list when either input is null. ENDs whose two ratio columns are not
        ' both present in the grid are skipped, so the list can be shorter than the resolved END
        ' list.
        Dim lista As New List(Of PorcentajeEndSpoolAnalisisGrid.TotalPendienteEndSpool)
        If dtGrid Is Nothing OrElse codEnds Is Nothing Then
            Return lista
        End If

        For Each codEnd In PorcentajeEndSpoolLiberacion.ResolverColumnasMetricaSpool(codEnds)
            Dim colR = PorcentajeEndSpoolAnalisisGrid.ClaveColumnaRatioSpool(codEnd, True)
            Dim colE = PorcentajeEndSpoolAnalisisGrid.ClaveColumnaRatioSpool(codEnd, False)
            If Not dtGrid.Columns.Contains(colR) OrElse Not dtGrid.Columns.Contains(colE) Then
                Continue For
            End If
            Dim tot As New PorcentajeEndSpoolAnalisisGrid.TotalPendienteEndSpool With {.CodEnd = If(codEnd, "").Trim()}
            For Each dr As DataRow In dtGrid.Rows
                Dim hR As Integer, tR As Integer
                ' Only cells that parse as "hechas/total" with total > 0 count. Cells holding ""
                ' (no metric) or "-" (zero total) add nothing.
                If PorcentajeEndSpoolAnalisisGrid.ParsearRatioSpool(Convert.ToString(dr(colR), Globalization.CultureInfo.InvariantCulture), hR, tR) Then
                    ' Only a shortfall is added. For "3/5 60%", 5 - 3 adds 2 pending, while "6/5"
                    ' adds nothing rather than subtracting.
                    If tR > hR Then tot.PendienteRemesa += (tR - hR)
                End If
                Dim hE As Integer, tE As Integer
                If PorcentajeEndSpoolAnalisisGrid.ParsearRatioSpool(Convert.ToString(dr(colE), Globalization.CultureInfo.InvariantCulture), hE, tE) Then
                    If tE > hE Then tot.PendienteEnsayo += (tE - hE)
                End If
            Next
            lista.Add(tot)
        Next
        Return lista
    End Function

    ''' <summary>
    ''' The key is the prefix plus the sanitized END code. For example, ("UT/Rx", True) gives
    ''' "rem_UTRX". This function is the single source of the keys used both when building and when
    ''' reading the grid.
    ''' </summary>
    Public Function ClaveColumnaRatioSpool(codEnd As String, esRemesa As Boolean) As String
        Dim suf = ClaveSufijoColumnaEnd(codEnd)
        Return If(esRemesa, PrefijoColRemesa, PrefijoColEnsayo) & suf
    End Function

    Public Function TituloColumnaRatioSpool(codEnd As String, esRemesa As Boolean) As String
        Return If(esRemesa, "Rem.", "Ens.") & " " & If(codEnd, "").Trim()
    End Function

    ''' <summary>
    ''' Without a pivot that EsTablaDetallePivot accepts, the result is a DataTable with no columns
    ''' at all, not just no rows.
    ''' </summary>
    Public Function ConstruirTablaSpoolLiberacion(dtPivot As DataTable, codEnds As IList(Of String), Optional idAsunto As Integer = 0) As DataTable
        Dim dtResult As New DataTable()
        If dtPivot Is Nothing OrElse Not PorcentajeEndGridEstilo.EsTablaDetallePivot(dtPivot) Then Return dtResult

        ' With no ENDs, no ratio columns are added and the index is empty, so the table gets only
        ' the fixed columns and zero rows.
        Dim columnasEnd = If(codEnds IsNot Nothing AndAlso codEnds.Count > 0,
                             PorcentajeEndSpoolLiberacion.ResolverColumnasMetricaSpool(codEnds), New List(Of String))
        Dim indice = If(columnasEnd.Count > 0,
                       PorcentajeEndSpoolLiberacion.ConstruirIndiceDesdePivot(dtPivot, codEnds, True, idAsunto),
                       New Dictionary(Of String, PorcentajeEndSpoolLiberacion.ResumenSegmentoSpool)(StringComparer.OrdinalIgnoreCase))

        dtResult.Columns.Add(ColCodIsometrico, GetType(String))
        dtResult.Columns.Add(ColCodSpool, GetType(String))
        dtResult.Columns.Add(ColCampoTaller, GetType(String))
        dtResult.Columns.Add(ColEstadoLiberacion, GetType(String))
        dtResult.Columns.Add(ColAvanceRemesa, GetType(String))
        dtResult.Columns.Add(ColAvanceEnsayo, GetType(String))
        dtResult.Columns.Add(ColSinProduccion, GetType(Integer))
        dtResult.Columns.Add(ColSpoolColor, GetType(Integer))
        dtResult.Columns.Add(ColLibRemesaOk, GetType(Boolean))
        dtResult.Columns.Add(ColLibEndOk, GetType(Boolean))
        ' The columns are added in remesa-then-ensayo pairs, following the resolved END order.
        For Each codEnd In columnasEnd
            dtResult.Columns.Add(ClaveColumnaRatioSpool(codEnd, True), GetType(String))
            dtResult.Columns.Add(ClaveColumnaRatioSpool(codEnd, False), GetType(String))
        Next

        ' Rows are sorted by the "isometric|spool|field" string, so segments of the same isometric
        ' and spool stay next to each other.
        For Each kv In indice.OrderBy(Function(x) OrdenSegmentoSpoolResumen(x.Value))
            Dim res = kv.Value
            If res Is Nothing Then Continue For

            ' The global progress columns add up every metric in the summary, not only those
            ' matching columnasEnd.
            Dim sumRemH As Integer = 0, sumRemT As Integer = 0
            Dim sumEnsH As Integer = 0, sumEnsT As Integer = 0
            If res.Metricas IsNot Nothing Then
                For Each met In res.Metricas
                    sumRemH += met.RemesaHechas
                    sumRemT += met.RemesaTotal
                    sumEnsH += met.EnsayoHechos
                    sumEnsT += met.EnsayoTotal
                Next
            End If

            Dim dr As DataRow = dtResult.NewRow()
            dr(ColCodIsometrico) = res.CodIsometrico
            dr(ColCodSpool) = res.CodSpool
            dr(ColCampoTaller) = res.CampoTaller
            ' Status text and colour code follow the same precedence: no production first, then
            ' END complete, then remesa complete.
            dr(ColEstadoLiberacion) = TextoEstadoLiberacionSpool(res)
            dr(ColAvanceRemesa) = FormatearAvanceGlobal(sumRemH, sumRemT)
            dr(ColAvanceEnsayo) = FormatearAvanceGlobal(sumEnsH, sumEnsT)
            dr(ColSinProduccion) = res.UnionesSinProduccion
            dr(ColLibRemesaOk) = res.LibRemesaCompleto
            dr(ColLibEndOk) = res.LibEndCompleto
            dr(ColSpoolColor) = ResolverCodigoColorSpool(res)

            For Each codEnd In columnasEnd
                ' A segment with no metric for this END gets "" in both of its cells. A metric
                ' with a zero total gets "-" instead.
                Dim met = BuscarMetricaSpool(res, codEnd)
                dr(ClaveColumnaRatioSpool(codEnd, True)) = FormatearRatioSpool(met, True)
                dr(ClaveColumnaRatioSpool(codEnd, False)) = FormatearRatioSpool(met, False)
            Next

            dtResult.Rows.Add(dr)
        Next

        Return dtResult
    End Function

    Private Function BuscarMetricaSpool(res As PorcentajeEndSpoolLiberacion.ResumenSegmentoSpool, codEnd As String) As PorcentajeEndSpoolLiberacion.MetricaEndSpool
        ' The code is compared trimmed and case-insensitive, and the first matching metric is
        ' returned.
        If res Is Nothing OrElse res.Metricas Is Nothing Then Return Nothing
        Dim bCod = If(codEnd, "").Trim()
        For Each met In res.Metricas
            If String.Equals(If(met.CodEnd, "").Trim(), bCod, StringComparison.OrdinalIgnoreCase) Then Return met
        Next
        Return Nothing
    End Function

    Public Function FormatearRatioSpool(met As PorcentajeEndSpoolLiberacion.MetricaEndSpool, esRemesa As Boolean) As String
        If met Is Nothing Then Return ""
        Dim hechas = If(esRemesa, met.RemesaHechas, met.EnsayoHechos)
        Dim total = If(esRemesa, met.RemesaTotal, met.EnsayoTotal)
        Return FormatearAvanceGlobal(hechas, total)
    End Function

    Private Function FormatearAvanceGlobal(hechas As Integer, total As Integer) As String
        ' A zero or negative total shows "-" rather than dividing by zero.
        If total <= 0 Then Return "-"
        ' Math.Round here rounds halves to even. For example, 2 of 3 gives 66.67, shown as "2/3
        ' 67%", and 1 of 8 gives 12.5, shown as "1/8 12%".
        Dim pct = CInt(Math.Round(100.0 * hechas / total))
        Return $"{hechas.ToString(Globalization.CultureInfo.InvariantCulture)}/{total.ToString(Globalization.CultureInfo.InvariantCulture)} {pct.ToString(Globalization.CultureInfo.InvariantCulture)}%"
    End Function

    Private Function TextoEstadoLiberacionSpool(res As PorcentajeEndSpoolLiberacion.ResumenSegmentoSpool) As String
        ' A segment with unproduced welds reports that count even if its liberation flags are set.
        If res Is Nothing Then Return "Pendiente"
        If res.UnionesSinProduccion > 0 Then
            Return $"Sin produccion ({res.UnionesSinProduccion.ToString(Globalization.CultureInfo.InvariantCulture)})"
        End If
        If res.LibEndCompleto Then Return "END OK"
        If res.LibRemesaCompleto Then Return "Remesa OK"
        Return "Pendiente"
    End Function

    ''' <summary>0 = amarillo sin liberacion completa o con uniones sin produccion, 1 = naranja lib Remesa OK, 2 = verde END OK.</summary>
    Private Function ResolverCodigoColorSpool(res As PorcentajeEndSpoolLiberacion.ResumenSegmentoSpool) As Integer
        ' A segment with unproduced welds stays 0 even when END or remesa liberation is complete.
        If res Is Nothing Then Return 0
        If res.UnionesSinProduccion > 0 Then Return 0
        If res.LibEndCompleto Then Return 2
        If res.LibRemesaCompleto Then Return 1
        Return 0
    End Function

    Private Function OrdenSegmentoSpoolResumen(res As PorcentajeEndSpoolLiberacion.ResumenSegmentoSpool) As String
        If res Is Nothing Then Return ""
        ' The "|" separator keeps adjacent codes from merging, so ("A1", "2") and ("A", "12")
        ' produce different keys.
        Return res.CodIsometrico & "|" & res.CodSpool & "|" & res.CampoTaller
    End Function

    Private Function ClaveSufijoColumnaEnd(codEnd As String) As String
        Dim bCod = If(codEnd, "").Trim()
        ' "UT/Rx" is mapped to a fixed "UTRX" before any other sanitizing, so its column key does
        ' not depend on SafeCodEndCol.
        If String.Equals(bCod, "UT/Rx", StringComparison.OrdinalIgnoreCase) Then
            Return "UTRX"
        End If
        Return PorcentajeEndLiberacionConsultas.SafeCodEndCol(bCod)
    End Function

    Public Function RatioSpoolCompleto(textoRatio As String) As Boolean
        Dim h As Integer, t As Integer
        ' A ratio is complete only when it parses and hechas >= total. "-", "" and malformed text
        ' all count as not complete.
        Return ParsearRatioSpool(textoRatio, h, t) AndAlso h >= t
    End Function

    ''' <summary>
    ''' Reads back the text made by FormatearAvanceGlobal, such as "3/5 60%" giving 3 and 5. The
    ''' ByRef outputs are meaningful only when True is returned, because hechas may keep its parsed
    ''' value if the total later fails to parse.
    ''' </summary>
    Public Function ParsearRatioSpool(textoRatio As String, ByRef hechas As Integer, ByRef total As Integer) As Boolean
        hechas = 0
        total = 0
        Dim s = If(textoRatio, "").Trim()
        If s = "" OrElse s = "-" Then Return False
        Dim idx = s.IndexOf("/"c)
        ' Rejects text with no slash, and text that starts with one such as "/5".
        If idx <= 0 Then Return False
        If Not Integer.TryParse(s.Substring(0, idx).Trim(), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, hechas) Then Return False
        Dim resto = s.Substring(idx + 1).Trim()
        ' Anything from the first space or "%" after the total is dropped, so the trailing
        ' percentage is ignored.
        Dim sep = resto.IndexOfAny({" "c, "%"c})
        If sep > 0 Then resto = resto.Substring(0, sep).Trim()
        If Not Integer.TryParse(resto, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, total) Then Return False
        ' A parsed total of zero or less is treated as not parseable, which matches the "-" output
        ' for such totals.
        Return total > 0
    End Function

End Module
