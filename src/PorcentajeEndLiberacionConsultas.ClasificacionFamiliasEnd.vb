' Classifies rows of the marking detail tables by End code, in both the long layout (one row per
' union and End) and the pivot layout (per-End columns prefixed with `pref`).
' DedupDetalleMarcajeLongBatch trims the long table to one row per union and End, and
' AlinearAggAmbitoIsometricoTtBundle aligns required counts inside each isometric. The eligibility
' helpers decide whether a union counts toward an End, and UnionCuentaEnd ends by checking the
' countable-CWR set read through PorcentajeEndUnionCwr.ObtenerContablesCwrDeTabla.
' ResolverContablesCwrParaTabla can first query that set in batches and hand it to
' PorcentajeEndUnionCwr.AdjuntarContablesCwrATabla, so it belongs before UnionCuentaEnd. The
' remaining functions are trimmed, case-insensitive predicates over End codes and pivot columns.
Imports DocumentFormat.OpenXml.Office2010.Excel
Imports MySqlConnector
Imports NPOI.SS.Formula.Functions
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel
Imports System.Globalization
Imports System.Reflection.Emit

Partial Public Module PorcentajeEndLiberacionConsultas

    ''' <summary>
    ''' Keeps one row per id_union and id_end. Two rows with the same key are compared only when one
    ''' batch is blank or both batches match ignoring case. In that case the higher
    ''' PuntuacionFilaDedupDetalleMarcaje score wins, and a tie goes to the lower posicion_en_batch.
    ''' When both batches are filled in and differ, the row seen first stays and the later one is
    ''' removed. Example: A (score 2, pos 5) then B (score 2, pos 3) in the same batch keeps B.
    ''' </summary>
    Private Sub DedupDetalleMarcajeLongBatch(dt As DataTable)
        ' A table with fewer than two rows, or without batch_no_ep, cannot hold batch duplicates,
        ' so it is left untouched.
        If dt Is Nothing OrElse dt.Rows.Count <= 1 OrElse Not dt.Columns.Contains("batch_no_ep") Then Return

        ' The key is built from invariant-culture text, for example union 12 and End 3 give
        ' "12|3", so ordinal comparison is exact.
        Dim filaPorEnd As New Dictionary(Of String, DataRow)(StringComparer.Ordinal)
        For Each row As DataRow In dt.Rows
            Dim claveEnd As String =
                    Convert.ToString(row("id_union"), CultureInfo.InvariantCulture) & "|" &
                    Convert.ToString(row("id_end"), CultureInfo.InvariantCulture)
            If Not filaPorEnd.ContainsKey(claveEnd) Then
                filaPorEnd(claveEnd) = row
                Continue For
            End If

            Dim candidata = filaPorEnd(claveEnd)
            Dim batchA As String = Convert.ToString(candidata("batch_no_ep"), CultureInfo.InvariantCulture).Trim()
            Dim batchB As String = Convert.ToString(row("batch_no_ep"), CultureInfo.InvariantCulture).Trim()
            If batchA = "" OrElse batchB = "" OrElse String.Equals(batchA, batchB, StringComparison.OrdinalIgnoreCase) Then

                ' A null position becomes 9999, so on an equal score a row with a real position
                ' usually beats one without.
                Dim posA As Integer = If(candidata.IsNull("posicion_en_batch"), 9999, Convert.ToInt32(candidata("posicion_en_batch"), CultureInfo.InvariantCulture))
                Dim posB As Integer = If(row.IsNull("posicion_en_batch"), 9999, Convert.ToInt32(row("posicion_en_batch"), CultureInfo.InvariantCulture))
                Dim scoreA As Integer = PuntuacionFilaDedupDetalleMarcaje(candidata)
                Dim scoreB As Integer = PuntuacionFilaDedupDetalleMarcaje(row)
                ' Tie-break order on an equal score: the lower position wins first; failing that,
                ' a filled batch replaces a candidate whose batch is blank.
                If scoreB > scoreA OrElse (scoreB = scoreA AndAlso (posB < posA OrElse (batchA = "" AndAlso batchB <> ""))) Then
                    filaPorEnd(claveEnd) = row
                End If
            End If
        Next

        ' When the dictionary has as many entries as the table has rows, no key repeated and
        ' nothing needs removing.
        If filaPorEnd.Count = dt.Rows.Count Then Return
        ' Rows are collected first and removed afterwards, because removing from dt.Rows inside
        ' the For Each would invalidate the enumerator.
        Dim filasEliminar As New List(Of DataRow)
        For Each row As DataRow In dt.Rows
            Dim claveEnd = Convert.ToString(row("id_union"), CultureInfo.InvariantCulture) & "|" & Convert.ToString(row("id_end"), CultureInfo.InvariantCulture)
            Dim candidata As DataRow = Nothing
            ' Identity comparison, so only the exact DataRow object chosen above survives for each
            ' key.
            If filaPorEnd.TryGetValue(claveEnd, candidata) AndAlso Not Object.ReferenceEquals(row, candidata) Then
                filasEliminar.Add(row)
            End If
        Next
        For Each row As DataRow In filasEliminar
            dt.Rows.Remove(row)
        Next
    End Sub

    ''' <summary>
    ''' Treats a union as welded when tiene_produccion is 1. Otherwise it needs a fecha_soldado
    ''' whose year is above 1, so Date.MinValue (year 1) counts as not welded.
    ''' </summary>
    Private Function TieneSoldadoValido(row As DataRow) As Boolean
        If row Is Nothing OrElse row.Table Is Nothing Then Return False
        If row.Table.Columns.Contains("tiene_produccion") AndAlso
           Not row.IsNull("tiene_produccion") AndAlso
           Convert.ToInt32(row("tiene_produccion"), CultureInfo.InvariantCulture) = 1 Then
            Return True
        End If
        If Not row.Table.Columns.Contains("fecha_soldado") OrElse row.IsNull("fecha_soldado") Then Return False
        Dim f As Date = Convert.ToDateTime(row("fecha_soldado"), CultureInfo.InvariantCulture)
        Return f.Year > 1
    End Function

    ''' <summary>
    ''' The flag test passes when neither cuenta_soldadas nor cuenta_soportes exists, or when either
    ''' existing column equals 1. The row must then also pass the CWR countable check against the
    ''' set read from its own table. Example: cuenta_soldadas 0 and cuenta_soportes 1 pass the flag
    ''' test, but the result is still False if the CWR check rejects the row.
    ''' </summary>
    Public Function UnionCuentaEnd(row As DataRow) As Boolean
        If row Is Nothing OrElse row.Table Is Nothing Then Return False
        Dim tiene_soldadas = row.Table.Columns.Contains("cuenta_soldadas")
        Dim tiene_soportes = row.Table.Columns.Contains("cuenta_soportes")
        Dim cumple As Boolean
        If Not tiene_soldadas AndAlso Not tiene_soportes Then
            cumple = True
        ElseIf tiene_soldadas AndAlso Not row.IsNull("cuenta_soldadas") AndAlso Convert.ToInt32(row("cuenta_soldadas"), CultureInfo.InvariantCulture) = 1 Then
            cumple = True
        ElseIf tiene_soportes AndAlso Not row.IsNull("cuenta_soportes") AndAlso Convert.ToInt32(row("cuenta_soportes"), CultureInfo.InvariantCulture) = 1 Then
            cumple = True
        Else
            cumple = False
        End If
        Return cumple AndAlso
            PorcentajeEndUnionCwr.EsFilaUnionContableCwr(row, PorcentajeEndUnionCwr.ObtenerContablesCwrDeTabla(row.Table))
    End Function

    ''' <summary>
    ''' Prefers a database lookup when a positive subject id and an id_isometrico column are
    ''' present. A lookup that returns nothing, or throws, falls back silently to the set already
    ''' read from the table. On success the set is attached to dt and returned, so later
    ''' UnionCuentaEnd calls on this table use it.
    ''' </summary>
    Public Function ResolverContablesCwrParaTabla(dt As DataTable, Optional idAsunto As Integer = 0) As HashSet(Of Integer)
        If dt Is Nothing Then Return New HashSet(Of Integer)()
        If idAsunto > 0 AndAlso dt.Columns.Contains("id_isometrico") Then
            Dim idsIso As New HashSet(Of Integer)()
            For Each row As DataRow In dt.Rows
                ' Deleted rows are skipped because reading their fields throws
                ' DeletedRowInaccessibleException; non-positive isometric ids are ignored.
                If row.RowState <> DataRowState.Deleted AndAlso Not row.IsNull("id_isometrico") Then
                    Dim idIso As Integer = Convert.ToInt32(row("id_isometrico"), CultureInfo.InvariantCulture)
                    If idIso > 0 Then idsIso.Add(idIso)
                End If
            Next
            If idsIso.Count > 0 Then
                Try
                    Dim contables = ObtenerIdsUnionContablesCwrPorIsometricos(idAsunto, idsIso)
                    If contables IsNot Nothing AndAlso contables.Count > 0 Then
                        PorcentajeEndUnionCwr.AdjuntarContablesCwrATabla(dt, contables)
                        Return contables
                    End If
                Catch
                End Try
            End If
        End If
        Return PorcentajeEndUnionCwr.ObtenerContablesCwrDeTabla(dt)
    End Function

    ''' <summary>
    ''' Returns the distinct ids of unions that are live, not cancelled, inside the given isometrics
    ''' of the subject, and countable by the CWR SQL expression. Isometric ids are filtered to
    ''' positive distinct values and queried in chunks of TamanoLoteUnionesDetalleMarcaje. With a
    ''' chunk size of 100, 250 ids would run three queries starting at 0, 100 and 200.
    ''' </summary>
    Public Function ObtenerIdsUnionContablesCwrPorIsometricos(idAsunto As Integer, idsIsometrico As IEnumerable(Of Integer)) As HashSet(Of Integer)
        Dim resultado As New HashSet(Of Integer)()
        If idAsunto <= 0 OrElse idsIsometrico Is Nothing Then Return resultado
        Dim ids = idsIsometrico.Where(Function(x) x > 0).Distinct().ToList()
        If ids.Count = 0 Then Return resultado

        For inicio = 0 To ids.Count - 1 Step TamanoLoteUnionesDetalleMarcaje
            Dim bloque = ids.Skip(inicio).Take(TamanoLoteUnionesDetalleMarcaje).ToList()
            ' The ids are integers formatted with the invariant culture, so the IN list is plain
            ' digits and commas with no parameters.
            Dim inIso = String.Join(",",
                bloque.Select(Function(x) x.ToString(CultureInfo.InvariantCulture)))

            ' The isometric join restricts results to the given subject and to isometrics whose
            ' f_eliminar is null. A null f_anular is treated as 0, so unions never cancelled are
            ' kept.
            Dim sql As String =
                "SELECT u.id_union" + vbCrLf +
                "FROM gstpr_wm_uniones u" + vbCrLf +
                "INNER JOIN gstpr_wm_isometricos i" + vbCrLf +
                "  ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " + idAsunto.ToString(CultureInfo.InvariantCulture) + vbCrLf +
                "WHERE u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0" + vbCrLf +
                "  AND u.id_isometrico IN (" + inIso + ")" + vbCrLf +
                "  AND " + PorcentajeEndUnionCwr.SqlExprUnionEsContableCwr("u")

            Dim dt = EjecutarConsulta(sql, Sub(cmd) ' sin params
                                           End Sub, 0)
            If dt IsNot Nothing Then
                For Each r As DataRow In dt.Rows
                    If Not r.IsNull("id_union") Then
                        ' The HashSet merges any union returned by more than one chunk.
                        resultado.Add(Convert.ToInt32(r("id_union"), CultureInfo.InvariantCulture))
                    End If
                Next
            End If
        Next
        Return resultado
    End Function

    ''' <summary>
    ''' Same result as UnionCuentaEnd, kept under a second name.
    ''' </summary>
    Public Function UnionCuentaSoldadas(row As DataRow) As Boolean
        Return UnionCuentaEnd(row)
    End Function

    ''' <summary>
    ''' Maps each id_union to the first row found for it; rows with a null union are skipped, and
    ''' later rows for the same union are ignored.
    ''' </summary>
    Private Function ConstruirRepPorUnionDetalleMarcaje(dt As DataTable) As Dictionary(Of Integer, DataRow)
        Dim rep As New Dictionary(Of Integer, DataRow)()
        If dt Is Nothing Then Return rep
        For Each row As DataRow In dt.Rows
            If row.IsNull("id_union") Then Continue For
            Dim idUnion As Integer = Convert.ToInt32(row("id_union"), CultureInfo.InvariantCulture)
            If Not rep.ContainsKey(idUnion) Then rep(idUnion) = row
        Next
        Return rep
    End Function

    ''' <summary>
    ''' A union qualifies for the marking requirement when it counts for the End and is either
    ''' welded or flagged cuenta_soportes = 1.
    ''' </summary>
    Private Function UnionElegibleReqMarcaje(row As DataRow) As Boolean
        If Not UnionCuentaEnd(row) Then Return False
        If TieneSoldadoValido(row) Then Return True
        If row.Table.Columns.Contains("cuenta_soportes") AndAlso
           Not row.IsNull("cuenta_soportes") AndAlso
           Convert.ToInt32(row("cuenta_soportes"), CultureInfo.InvariantCulture) = 1 Then
            Return True
        End If
        Return False
    End Function

    Private Function FilaPivotElegibleReqMarcaje(row As DataRow) As Boolean
        Return UnionElegibleReqMarcaje(row)
    End Function

    ''' <summary>
    ''' Sets the pivot column pref_req to 1 only when pct is at least 100, the column exists and the
    ''' row is eligible. Example: pct 50 leaves the row unchanged. The method never resets the flag
    ''' to 0.
    ''' </summary>
    Private Sub EstablecerReqPivotMarcajeTt(row As DataRow, pref As String, pct As Decimal)
        If row Is Nothing OrElse pct < 100D Then Return
        If Not row.Table.Columns.Contains(pref + "_req") Then Return
        If Not FilaPivotElegibleReqMarcaje(row) Then Return
        row(pref + "_req") = 1
    End Sub

    ''' <summary>
    ''' Groups long rows by isometric and then by trimmed cod_end, matched case-insensitively. For
    ''' every isometric with a positive PWHT end_requeridos, the RxATT, RxDTT, PMAtt, PMDtt and
    ''' Durezas rows are raised to that count when lower. Example: PWHT 3 and RxATT 1 make RxATT 3,
    ''' while Durezas 5 stays 5.
    ''' </summary>
    Private Sub AlinearAggAmbitoIsometricoTtBundle(dtLong As DataTable)
        If dtLong Is Nothing OrElse dtLong.Rows.Count = 0 OrElse Not dtLong.Columns.Contains("cod_end") Then Return
        Dim isoToEndRows As New Dictionary(Of Integer, Dictionary(Of String, DataRow))()
        For Each rowEnd As DataRow In dtLong.Rows
            If rowEnd.IsNull("id_isometrico") OrElse rowEnd.IsNull("cod_end") Then Continue For
            Dim idIso As Integer = Convert.ToInt32(rowEnd("id_isometrico"), CultureInfo.InvariantCulture)
            Dim codEnd As String = Convert.ToString(rowEnd("cod_end"), CultureInfo.InvariantCulture).Trim()
            Dim porCod As Dictionary(Of String, DataRow) = Nothing
            If Not isoToEndRows.TryGetValue(idIso, porCod) Then
                porCod = New Dictionary(Of String, DataRow)(StringComparer.OrdinalIgnoreCase)
                isoToEndRows(idIso) = porCod
            End If
            ' If an isometric has several rows with the same code, the last one read is the row
            ' that gets adjusted.
            porCod(codEnd) = rowEnd
        Next
        For Each kv In isoToEndRows
            Dim [end] As Dictionary(Of String, DataRow) = kv.Value
            Dim rowPwht As DataRow = Nothing
            If Not [end].TryGetValue("PWHT", rowPwht) OrElse rowPwht Is Nothing Then Continue For
            Dim nPwht As Integer = If(rowPwht.IsNull("end_requeridos"), 0, Convert.ToInt32(rowPwht("end_requeridos"), CultureInfo.InvariantCulture))
            If nPwht <= 0 Then Continue For
            For Each codEnd As String In {"RxATT", "RxDTT", "PMAtt", "PMDtt", "Durezas"}
                Dim rowObjetivo As DataRow = Nothing
                If Not [end].TryGetValue(codEnd, rowObjetivo) OrElse rowObjetivo Is Nothing Then Continue For
                Dim nActual As Integer = If(rowObjetivo.IsNull("end_requeridos"), 0, Convert.ToInt32(rowObjetivo("end_requeridos"), CultureInfo.InvariantCulture))
                If nActual < nPwht Then
                    rowObjetivo("end_requeridos") = nPwht
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Batch sampling applies only to a partial catalog percentage: 0 and 100 return False, 25
    ''' returns True.
    ''' </summary>
    Private Function UsaBatchMuestreo(row As DataRow) As Boolean
        If row Is Nothing OrElse row.IsNull("porcentaje") Then Return False
        Dim pct As Decimal = Convert.ToDecimal(row("porcentaje"), CultureInfo.InvariantCulture)
        Return pct > 0D AndAlso pct < 100D
    End Function

    ''' <summary>
    ''' Requires a complementary UT/RX End code, a group percentage strictly between 0 and 100, and
    ''' a non-empty group batch, all resolved through ctx.
    ''' </summary>
    Private Function ParticipaGrupoBatchUtRxCasado(row As DataRow,
                                                    ctx As ContextoMuestreoMarcaje) As Boolean
        If row Is Nothing OrElse Not EsEndUtRxComplementario(CodEndFilaMarcaje(row)) Then Return False
        Dim pct As Decimal = ResolverPctGrupoMuestreoRow(row, ctx)
        If pct <= 0D OrElse pct >= 100D Then Return False
        Return ResolverBatchGrupoUtRx(row, ctx) <> ""
    End Function

    ''' <summary>
    ''' Without a context, only the catalog percentage rule in UsaBatchMuestreo decides.
    ''' </summary>
    Private Function ParticipaMuestreoBatchRow(row As DataRow,
                                               Optional ctx As ContextoMuestreoMarcaje? = Nothing) As Boolean
        If ctx.HasValue AndAlso ParticipaGrupoBatchUtRxCasado(row, ctx.Value) Then Return True
        Return UsaBatchMuestreo(row)
    End Function

    ''' <summary>
    ''' Codes are trimmed and upper-cased, and a null code becomes empty, so " rxatt " matches while
    ''' Nothing matches nothing.
    ''' </summary>
    Private Function EsEndFamiliaRx(codEnd As String) As Boolean
        Dim c = If(codEnd, "").Trim().ToUpperInvariant()
        Return c = "RX" OrElse c = "RXATT" OrElse c = "RXDTT"
    End Function

    Private Function EsEndFamiliaPm(codEnd As String) As Boolean
        Dim c = If(codEnd, "").Trim().ToUpperInvariant()
        Return c = "PM" OrElse c = "PMATT" OrElse c = "PMDTT"
    End Function

    Public Function EsEndFamiliaPmPublico(codEnd As String) As Boolean
        Return EsEndFamiliaPm(codEnd)
    End Function

    Private Function EsDisparadorRadiografiaUnion(codEnd As String) As Boolean
        Return EsEndFamiliaRx(codEnd)
    End Function

    ''' <summary>
    ''' These single-code predicates trim the code and compare it to one literal ignoring case; a
    ''' null code never matches.
    ''' </summary>
    Public Function EsEndRxSimple(codEnd As String) As Boolean
        Return String.Equals(If(codEnd, "").Trim(), "Rx", StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function EsEndRxAttDtt(codEnd As String) As Boolean
        Dim c = If(codEnd, "").Trim().ToUpperInvariant()
        Return c = "RXATT" OrElse c = "RXDTT"
    End Function

    Public Function EsEndRxAtt(codEnd As String) As Boolean
        Return String.Equals(If(codEnd, "").Trim(), "RxATT", StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function EsEndRxDtt(codEnd As String) As Boolean
        Return String.Equals(If(codEnd, "").Trim(), "RxDTT", StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function EsEndPmSimple(codEnd As String) As Boolean
        Return String.Equals(If(codEnd, "").Trim(), "PM", StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function EsEndPmAttDtt(codEnd As String) As Boolean
        Dim c = If(codEnd, "").Trim().ToUpperInvariant()
        Return c = "PMATT" OrElse c = "PMDTT"
    End Function

    Public Function EsEndPmAtt(codEnd As String) As Boolean
        Return String.Equals(If(codEnd, "").Trim(), "PMAtt", StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function EsEndPmDtt(codEnd As String) As Boolean
        Return String.Equals(If(codEnd, "").Trim(), "PMDtt", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Covers the Rx, PWHT and PM codes with their ATT and DTT variants, but not Durezas.
    ''' </summary>
    Public Function EsEndPrevisionComplementario(codEnd As String) As Boolean
        Return EsEndRxSimple(codEnd) OrElse EsEndRxAtt(codEnd) OrElse EsEndRxDtt(codEnd) OrElse
               EsEndPwht(codEnd) OrElse EsEndPmSimple(codEnd) OrElse EsEndPmAtt(codEnd) OrElse EsEndPmDtt(codEnd)
    End Function

    Public Function EsEndPwht(codEnd As String) As Boolean
        Return String.Equals(If(codEnd, "").Trim(), "PWHT", StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function EsEndDurezas(codEnd As String) As Boolean
        Return String.Equals(If(codEnd, "").Trim(), "Durezas", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Reads the flag either as a Boolean or as text, where "1", "true" or "SI" in any case mean
    ''' True. Any other text, including "0", "2" or an empty value, means False, as does a missing
    ''' column or a null value.
    ''' </summary>
    Public Function EsUnionTratamientoTermico(row As DataRow) As Boolean
        If row Is Nothing OrElse row.Table Is Nothing OrElse Not row.Table.Columns.Contains("is_tratamiento_termico") OrElse
           row.IsNull("is_tratamiento_termico") Then
            Return False
        End If
        Dim v = row("is_tratamiento_termico")
        If TypeOf v Is Boolean Then
            Return CBool(v)
        End If
        Dim s = Convert.ToString(v, CultureInfo.InvariantCulture).Trim()
        If s = "" OrElse s = "0" Then Return False
        Return s = "1" OrElse String.Equals(s, "true", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(s, "SI", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function UsaColumnaAplicaReglaEnd(codEnd As String) As Boolean
        Return EndUsaExclusionMutuaUtRx(codEnd)
    End Function

    ''' <summary>
    ''' True for the complementary UT/RX codes, for PWHT, and for every PM family code.
    ''' </summary>
    Public Function EndUsaExclusionMutuaUtRx(codEnd As String) As Boolean
        Return EsEndUtRxComplementario(codEnd) OrElse EsEndPwht(codEnd) OrElse EsEndFamiliaPm(codEnd)
    End Function

    Private Function FilaTienePctCatalogoEnd(row As DataRow) As Boolean
        If row Is Nothing OrElse row.IsNull("porcentaje") Then Return False
        Return Convert.ToDecimal(row("porcentaje"), CultureInfo.InvariantCulture) > 0D
    End Function

    ''' <summary>
    ''' Falls back to batch_porcentaje_ep only when the catalog percentage is null or not positive.
    ''' A null row returns False.
    ''' </summary>
    Public Function FilaLongTienePorcentajeEndAplicable(row As DataRow) As Boolean
        If FilaTienePctCatalogoEnd(row) Then Return True
        If row Is Nothing OrElse Not row.Table.Columns.Contains("batch_porcentaje_ep") OrElse row.IsNull("batch_porcentaje_ep") Then
            Return False
        End If
        Return Convert.ToDecimal(row("batch_porcentaje_ep"), CultureInfo.InvariantCulture) > 0D
    End Function

    ''' <summary>
    ''' A pivot End applies when its pref_pct column exists and holds a value above zero.
    ''' </summary>
    Public Function FilaPivotTienePorcentajeEnd(row As DataRow, pref As String) As Boolean
        If row Is Nothing OrElse row.Table Is Nothing OrElse String.IsNullOrWhiteSpace(pref) Then Return False
        Dim colPct As String = pref & "_pct"
        If Not row.Table.Columns.Contains(colPct) OrElse row.IsNull(colPct) Then Return False
        Return Convert.ToDecimal(row(colPct), CultureInfo.InvariantCulture) > 0D
    End Function

    ''' <summary>
    ''' A pivot End counts as marked when pref_id_end_requerido exists and is not null, whatever its
    ''' value.
    ''' </summary>
    Public Function FilaPivotMarcadaEnd(row As DataRow, pref As String) As Boolean
        If row Is Nothing OrElse row.Table Is Nothing OrElse String.IsNullOrWhiteSpace(pref) Then Return False
        Dim colReq = pref & "_id_end_requerido"
        Return row.Table.Columns.Contains(colReq) AndAlso Not row.IsNull(colReq)
    End Function

    Public Function FilaPivotPwhtAplicable(row As DataRow) As Boolean
        Dim pwht = SafeCodEndCol("PWHT")
        Return FilaPivotTienePorcentajeEnd(row, pwht) OrElse FilaPivotMarcadaEnd(row, pwht)
    End Function

    ''' <summary>
    ''' Requires the union to be heat treated. If the table has pivot PWHT columns, those columns
    ''' decide. Otherwise a dictionary in ExtendedProperties under KeyPwhtAplicablePorUnion decides,
    ''' and a union missing from it gives False. With no dictionary, or with a null id_union, the
    ''' result is True.
    ''' </summary>
    Public Function EsUnionTratamientoTermicoEfectivoUtRx(row As DataRow) As Boolean
        If Not EsUnionTratamientoTermico(row) Then Return False
        Dim pwht = SafeCodEndCol("PWHT")
        If row.Table.Columns.Contains(pwht & "_pct") OrElse row.Table.Columns.Contains(pwht & "_id_end_requerido") Then
            Return FilaPivotPwhtAplicable(row)
        End If
        ' TryCast returns Nothing when the property is absent or is another type, which leads to
        ' the default True below.
        Dim ppt = TryCast(row.Table.ExtendedProperties(KeyPwhtAplicablePorUnion), Dictionary(Of Integer, Boolean))
        If ppt IsNot Nothing AndAlso row.Table.Columns.Contains("id_union") AndAlso Not row.IsNull("id_union") Then
            Dim aplica As Boolean = False
            If ppt.TryGetValue(Convert.ToInt32(row("id_union"), CultureInfo.InvariantCulture), aplica) Then
                Return aplica
            End If
            Return False
        End If
        Return True
    End Function

    Public Function UnionTieneRadiografiaActiva(utRxEfectivo As String) As Boolean
        ' The technique is trimmed and normalized first, so only the normalized values Rx and PAUT
        ' mean active radiography.
        Dim t = PorcentajeEndTecnicaRx.NormalizarTecnica((If(utRxEfectivo, "")).Trim())
        Return t = "Rx" OrElse t = "PAUT"
    End Function

    ''' <summary>Unión con APLICA_UT_RX=1 o fila marcada de alguna End de familia Rx (Rx / RxATT / RxDTT).</summary>
    Public Function UnionTieneCupoFamiliaRxEnPivot(row As DataRow) As Boolean
        If row Is Nothing OrElse row.Table Is Nothing Then Return False
        ' A percentage resolved for the union from the pivot is enough. Otherwise each Rx-family
        ' End is checked for a marked row, or for aplica_ut_rx = 1 together with a percentage
        ' above zero.
        If ResolverPctRadiografiaUnionPivot(row).HasValue Then Return True
        For Each cod In {"Rx", "RxATT", "RxDTT"}
            Dim pref = SafeCodEndCol(cod)
            If FilaPivotMarcadaEnd(row, pref) Then Return True
            Dim colApl = pref & "_aplica_ut_rx"
            Dim colPct = pref & "_pct"
            If row.Table.Columns.Contains(colApl) AndAlso Not row.IsNull(colApl) AndAlso
               Convert.ToInt32(row(colApl), CultureInfo.InvariantCulture) = 1 AndAlso
               row.Table.Columns.Contains(colPct) AndAlso Not row.IsNull(colPct) AndAlso
               Convert.ToDecimal(row(colPct), CultureInfo.InvariantCulture) > 0D Then
                Return True
            End If
        Next
        Return False
    End Function

End Module
