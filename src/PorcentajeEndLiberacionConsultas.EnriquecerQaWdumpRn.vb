' Enriches the rows of a marking-detail DataTable in place with extra columns: an internal QA
' summary and production warnings per (union, END) pair, EP groups from the latest WDUMP import
' per union, and a welder RN value for rows whose percentage is strictly between 0 and 100. Each
' enrichment collects the distinct id_union values, loads data for them, indexes the result in a
' dictionary and writes back only the rows it finds there. The RN step first resolves a union
' universe from explicit ids or from the filter's scope criteria. With neither, that universe is
' Nothing. A separate routine copies a requirement row and its remittance, report and status entry
' into a target row.
Imports MySqlConnector
Imports System.Globalization

Partial Public Module PorcentajeEndLiberacionConsultas

    ''' <summary>
    ''' Copies requirement data from q into destino, but only into columns that exist in destino's
    ''' table. The id is written only when positive, and liberado only when q holds a value, so
    ''' existing values survive otherwise.
    ''' </summary>
    Private Sub VolcarEstadoRequeridoEnFilaMarcaje(destino As DataRow, q As DataRow,
                                                   estadoPorRq As Dictionary(Of Integer, (Remesa As String, Informe As String, EstadoEnd As String)))
        If destino Is Nothing OrElse q Is Nothing Then Return

        Dim dt = destino.Table
        Dim idRq = EnteroDeCelda(q, "id_end_requerido")

        If dt.Columns.Contains("id_end_requerido") AndAlso idRq > 0 Then
            destino("id_end_requerido") = idRq
        End If

        If dt.Columns.Contains("liberado") AndAlso Not q.IsNull("liberado") Then
            destino("liberado") = q("liberado")
        End If

        For Each colCrud In {"v_b_ok", "n_a"}
            If dt.Columns.Contains(colCrud) Then
                ' v_b_ok and n_a are copied as they are, DBNull included, so they always mirror q.
                destino(colCrud) = q(colCrud)
            End If
        Next

        ' st starts as a tuple of Nothing strings, and idRq 0 is still looked up in the
        ' dictionary.
        Dim st As (Remesa As String, Informe As String, EstadoEnd As String) = Nothing
        If estadoPorRq IsNot Nothing AndAlso estadoPorRq.TryGetValue(idRq, st) Then
            ' In VB a Nothing string compares equal to "", so both a missing and an empty
            ' remittance or report become DBNull. An empty status, however, leaves the existing
            ' estado_end in place instead of clearing it.
            If dt.Columns.Contains("remesa") Then destino("remesa") = If(st.Remesa <> "", CType(st.Remesa, Object), DBNull.Value)
            If dt.Columns.Contains("informe") Then destino("informe") = If(st.Informe <> "", CType(st.Informe, Object), DBNull.Value)
            If dt.Columns.Contains("estado_end") AndAlso st.EstadoEnd <> "" Then
                destino("estado_end") = st.EstadoEnd
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns without touching the table unless it has rows, a positive asunto, and both id_union
    ''' and id_end columns.
    ''' </summary>
    Private Sub EnriquecerQaInternoDetalleMarcaje(idAsunto As Integer, dt As DataTable)
        If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse idAsunto <= 0 _
           OrElse Not dt.Columns.Contains("id_union") OrElse Not dt.Columns.Contains("id_end") Then Return
        ' The columns are added before the early returns below, so callers find them even when no
        ' QA data exists.
        If Not dt.Columns.Contains("qa_interno") Then dt.Columns.Add("qa_interno", GetType(String))
        If Not dt.Columns.Contains("aviso_produccion") Then dt.Columns.Add("aviso_produccion", GetType(String))
        Dim ids As New List(Of Integer)
        Dim visto As New HashSet(Of Integer)
        For Each row As DataRow In dt.Rows
            If row.IsNull("id_union") Then Continue For
            Dim idU = Convert.ToInt32(row("id_union"), CultureInfo.InvariantCulture)
            If visto.Add(idU) Then ids.Add(idU)
        Next
        If ids.Count = 0 Then Return
        ' One call loads the QA summary for all distinct unions of the table.
        Dim raw = PorcentajeEndMarcajeAcciones.CargarResumenQaInternoPorUniones(New Funciones(CStr(idAsunto), "", CStr(0)), idAsunto, ids)
        If raw Is Nothing OrElse raw.Rows.Count = 0 Then Return
        ' The key is the (union, END) pair, and Orden holds n_qa. A duplicate pair in raw
        ' overwrites the earlier entry.
        Dim qaMap As New Dictionary(Of (Integer, Integer), (Orden As Integer, Cod As String, TieneRechazo As Boolean))
        For Each r As DataRow In raw.Rows
            If r.IsNull("id_union") OrElse r.IsNull("id_end") Then Continue For
            Dim idU = Convert.ToInt32(r("id_union"), CultureInfo.InvariantCulture)
            Dim idE = Convert.ToInt32(r("id_end"), CultureInfo.InvariantCulture)
            Dim nQa = If(r.IsNull("n_qa"), 0, Convert.ToInt32(r("n_qa"), CultureInfo.InvariantCulture))
            Dim cod = If(r.IsNull("ultimo_cod"), "", Convert.ToString(r("ultimo_cod"), CultureInfo.InvariantCulture).Trim())
            Dim tieneRej = Not r.IsNull("aviso_pendiente") AndAlso Convert.ToInt32(r("aviso_pendiente"), CultureInfo.InvariantCulture) > 0
            qaMap((idU, idE)) = (nQa, cod, tieneRej)
        Next
        For Each row As DataRow In dt.Rows
            If row.IsNull("id_union") OrElse row.IsNull("id_end") Then Continue For
            Dim idU = Convert.ToInt32(row("id_union"), CultureInfo.InvariantCulture)
            Dim idE = Convert.ToInt32(row("id_end"), CultureInfo.InvariantCulture)
            Dim qa As (Orden As Integer, Cod As String, TieneRechazo As Boolean) = (0, "", False)
            ' Rows with no match, or with a count of zero or less, keep their current qa_interno
            ' and warning.
            If Not qaMap.TryGetValue((idU, idE), qa) OrElse qa.Orden <= 0 Then Continue For
            ' A single QA shows the last code, e.g. cod "R1" gives "R1". Three QAs give "QA×3"
            ' whatever the code.
            row("qa_interno") = If(qa.Orden = 1, qa.Cod, "QA×" & qa.Orden.ToString(CultureInfo.InvariantCulture))
            If qa.TieneRechazo Then
                ' A blank code is shown as "interno", e.g. "Informe rechazado QA (interno)".
                Dim aviso = "Informe rechazado QA (" & If(String.IsNullOrWhiteSpace(qa.Cod), "interno", qa.Cod) & ")"
                Dim actual = If(row.IsNull("aviso_produccion"), "", Convert.ToString(row("aviso_produccion"), CultureInfo.InvariantCulture).Trim())
                ' The warning is appended with "; " only if not already present
                ' (case-insensitive), so a second run does not duplicate it. For example, "X"
                ' becomes "X; Informe rechazado QA (interno)".
                If actual.IndexOf(aviso, StringComparison.OrdinalIgnoreCase) < 0 Then
                    row("aviso_produccion") = If(actual = "", aviso, actual & "; " & aviso)
                End If
            End If
        Next
    End Sub

    ''' <summary>GROUP_1_EP / GROUP_2_EP del ultimo WDUMP por union. Carga por lotes en SQL, con progreso opcional.</summary>
    Private Sub EnriquecerGruposWdumpDetalleMarcaje(idAsunto As Integer, dt As DataTable, Optional progreso As Action(Of String) = Nothing)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return
        ' Group columns are created before any early return, so they exist even when no union id
        ' is found.
        If Not dt.Columns.Contains("group_1_ep") Then dt.Columns.Add("group_1_ep", GetType(String))
        If Not dt.Columns.Contains("group_2_ep") Then dt.Columns.Add("group_2_ep", GetType(String))

        Dim ids As New List(Of Integer)
        Dim visto As New HashSet(Of Integer)
        For Each row As DataRow In dt.Rows
            If row.IsNull("id_union") Then Continue For
            Dim idU = Convert.ToInt32(row("id_union"), CultureInfo.InvariantCulture)
            If visto.Add(idU) Then ids.Add(idU)
        Next
        If ids.Count = 0 Then Return

        Dim grupos As New Dictionary(Of Integer, (Group1 As String, Group2 As String))
        ' The batch count is a ceiling. If the batch size were 100, 250 unions would give
        ' Ceiling(2.5) = 3 batches.
        Dim nLotes = CInt(Math.Ceiling(ids.Count / CDbl(TamanoLoteUnionesAnalisisEnd)))

        For i As Integer = 0 To ids.Count - 1 Step TamanoLoteUnionesAnalisisEnd
            Dim nLote = Math.Min(TamanoLoteUnionesAnalisisEnd, ids.Count - i)
            Dim idsLote = ids.Skip(i).Take(nLote).ToList()
            ' Progress is reported only for more than one batch. The label number is 1-based, e.g.
            ' i = 200 with size 100 gives "lote 3/3".
            If progreso IsNot Nothing AndAlso nLotes > 1 Then
                progreso.Invoke("Analisis: grupos WDUMP lote " & (1 + i \ TamanoLoteUnionesAnalisisEnd).ToString(CultureInfo.InvariantCulture) &
                                "/" & nLotes.ToString(CultureInfo.InvariantCulture))
            End If
            ' Ids are distinct, so batches never overwrite each other's entries.
            For Each kv In CargarGruposWdumpPorUniones(idAsunto, idsLote)
                grupos(kv.Key) = kv.Value
            Next
        Next

        For Each row As DataRow In dt.Rows
            If row.IsNull("id_union") Then Continue For
            Dim idU = Convert.ToInt32(row("id_union"), CultureInfo.InvariantCulture)
            Dim g As (Group1 As String, Group2 As String) = Nothing
            If Not grupos.TryGetValue(idU, g) Then Continue For
            ' Blank or whitespace groups are stored as DBNull. Unions absent from the map keep
            ' their previous values.
            row("group_1_ep") = If(String.IsNullOrWhiteSpace(g.Group1), DBNull.Value, CObj(g.Group1))
            row("group_2_ep") = If(String.IsNullOrWhiteSpace(g.Group2), DBNull.Value, CObj(g.Group2))
        Next
    End Sub

    ' Ultimo WDUMP por id_union (mayor id_desglose_csv) -> grupos EP
    Private Function CargarGruposWdumpPorUniones(idAsunto As Integer, ids As IList(Of Integer)) As Dictionary(Of Integer, (Group1 As String, Group2 As String))
        Dim grupos As New Dictionary(Of Integer, (Group1 As String, Group2 As String))
        If ids Is Nothing OrElse ids.Count = 0 Then Return grupos

        ' Item1 is used as the CSV table holding the group columns, and Item2 as the breakdown
        ' table carrying id_union and id_desglose_csv.
        Dim tablas = ObtenerTablasStagingWdump(idAsunto)
        Dim cols = ResolverColumnasGrupoWdump(tablas.Item1)
        ' Without a resolvable first group column, an empty map is returned, so the caller leaves
        ' both group columns untouched.
        If String.IsNullOrWhiteSpace(cols.Item1) Then Return grupos

        ' Backticks are stripped from the names before they are wrapped in backticks below, so
        ' each identifier sits inside exactly one pair of backticks.
        Dim tCsvSql = tablas.Item1.Replace("`", "")
        Dim tDesgSql = tablas.Item2.Replace("`", "")
        Dim col1Sql = cols.Item1.Replace("`", "")
        Dim col2Sql = If(String.IsNullOrWhiteSpace(cols.Item2), cols.Item1, cols.Item2).Replace("`", "")
        ' Without a second column, group_2_ep is selected as a NULL literal. The fallback col2Sql
        ' is then not used in the query.
        Dim sel2 = If(String.IsNullOrWhiteSpace(cols.Item2), "NULL", "NULLIF(TRIM(c.`" & col2Sql & "`), '')")

        ' Each caller batch is split again into chunks of TamanoChunkEnriquecimientoMarcaje. The
        ' ids are inlined as invariant-culture integers.
        For i As Integer = 0 To ids.Count - 1 Step TamanoChunkEnriquecimientoMarcaje
            Dim nChunk = Math.Min(TamanoChunkEnriquecimientoMarcaje, ids.Count - i)
            Dim inUnions = String.Join(", ", ids.Skip(i).Take(nChunk).Select(Function(x) x.ToString(CultureInfo.InvariantCulture)))
            ' The derived table ult picks the highest id_desglose_csv per union, and the join
            ' keeps only breakdown rows of that latest import. If several rows match, the last one
            ' read wins in the dictionary.
            Dim sql =
"SELECT d.id_union, NULLIF(TRIM(c.`" & col1Sql & "`), '') AS group_1_ep, " & sel2 & " AS group_2_ep " &
"FROM `" & tDesgSql & "` d " &
"INNER JOIN `" & tCsvSql & "` c ON c.id_desglose_csv = d.id_desglose_csv " &
"INNER JOIN (" &
"  SELECT d2.id_union, MAX(d2.id_desglose_csv) AS id_desglose_csv" &
"   FROM `" & tDesgSql & "` d2" &
"   WHERE d2.id_union IN (" & inUnions & ")" &
"   GROUP BY d2.id_union" &
") ult ON ult.id_union = d.id_union AND ult.id_desglose_csv = d.id_desglose_csv " &
"WHERE d.id_union IN (" & inUnions & ")"

            Dim tabla = EjecutarConsulta(sql, Sub(cmd) cmd.Parameters.AddWithValue("@asunto", idAsunto), 0)
            For Each row As DataRow In tabla.Rows
                Dim idU = Convert.ToInt32(row("id_union"), CultureInfo.InvariantCulture)
                ' SQL NULL, which includes blanks after NULLIF/TRIM, becomes "" here. The caller
                ' then turns it into DBNull.
                Dim g1 = If(row.IsNull("group_1_ep"), "", Convert.ToString(row("group_1_ep"), CultureInfo.InvariantCulture))
                Dim g2 = If(row.IsNull("group_2_ep"), "", Convert.ToString(row("group_2_ep"), CultureInfo.InvariantCulture))
                grupos(idU) = (g1, g2)
            Next
        Next


        Return grupos
    End Function

    ''' <summary>
    ''' True as soon as any scope criterion is set: isometric, circuit, batch, remittance, report or
    ''' scope id. CodEnd and asunto alone do not count.
    ''' </summary>
    Private Function DebeAcotarRnAlcanceDetalleMarcaje(f As FiltroMarcajeEnd) As Boolean
        If f Is Nothing Then Return False
        If Not String.IsNullOrWhiteSpace(f.CodIsometrico) _
           OrElse Not String.IsNullOrWhiteSpace(f.CodCircuito) _
           OrElse Not String.IsNullOrWhiteSpace(f.BatchNo) _
           OrElse f.IdEndRemesaFiltro > 0 _
           OrElse f.IdEndInformeFiltro > 0 _
           OrElse f.IdAlcanceFiltro > 0 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Builds a fresh filter carrying only the trimmed scope criteria. Other settings of f, such as
    ''' CodEnd, therefore do not narrow the universe listing.
    ''' </summary>
    Private Function FiltroMarcajeUniversoRnScope(idAsunto As Integer, f As FiltroMarcajeEnd) As FiltroMarcajeEnd
        Dim fu As New FiltroMarcajeEnd With {.IdAsunto = idAsunto}
        If f Is Nothing Then Return fu
        If Not String.IsNullOrWhiteSpace(f.CodIsometrico) Then fu.CodIsometrico = f.CodIsometrico.Trim()
        If Not String.IsNullOrWhiteSpace(f.CodCircuito) Then fu.CodCircuito = f.CodCircuito.Trim()
        If Not String.IsNullOrWhiteSpace(f.BatchNo) Then fu.BatchNo = f.BatchNo.Trim()
        If f.IdEndRemesaFiltro > 0 Then fu.IdEndRemesaFiltro = f.IdEndRemesaFiltro
        If f.IdEndInformeFiltro > 0 Then fu.IdEndInformeFiltro = f.IdEndInformeFiltro
        If f.IdAlcanceFiltro > 0 Then fu.IdAlcanceFiltro = f.IdAlcanceFiltro
        Return fu
    End Function

    ''' <summary>
    ''' Precedence runs explicit ids first (positive and deduplicated), then batch, then
    ''' remittance/report, then the generic detail listing. Nothing means no narrowing. Only the
    ''' batch listing receives f.CodEnd.
    ''' </summary>
    Private Function ResolverUniversoUnionesRnMarcaje(idAsunto As Integer,
                                                     f As FiltroMarcajeEnd,
                                                     Optional idsUnionesExplicitas As ICollection(Of Integer) = Nothing) As List(Of Integer)
        If idsUnionesExplicitas IsNot Nothing AndAlso idsUnionesExplicitas.Count > 0 Then
            Return idsUnionesExplicitas.Where(Function(x) x > 0).Distinct().ToList()
        End If
        If f Is Nothing OrElse Not DebeAcotarRnAlcanceDetalleMarcaje(f) Then Return Nothing
        If Not String.IsNullOrWhiteSpace(f.BatchNo) Then
            Return ListarUnionesBatchMarcaje(idAsunto, f.BatchNo, f.CodEnd)
        End If
        If f.TieneFiltroRemesaInformeDetalle Then
            Return ListarUnionesRemesaInformeMarcaje(idAsunto, f)
        End If
        Return ListarUnionesDetalleMarcaje(idAsunto, FiltroMarcajeUniversoRnScope(idAsunto, f))
    End Function

    ''' <summary>
    ''' The key uses asunto, the count and the smallest and largest positive ids. For example,
    ''' asunto 7 with {5, 3, 3, 9} gives "7|s3|3|9", and an empty or null set gives "7|s0".
    ''' </summary>
    Private Function ClaveRnSoldadorScope(idAsunto As Integer, idsUniverso As ICollection(Of Integer)) As String
        Dim ordenados = If(idsUniverso Is Nothing, New List(Of Integer)(),
            idsUniverso.Where(Function(x) x > 0).Distinct().OrderBy(Function(x) x).ToList())
        If ordenados.Count = 0 Then Return idAsunto.ToString(CultureInfo.InvariantCulture) & "|s0"
        Return idAsunto.ToString(CultureInfo.InvariantCulture) & "|s" & ordenados.Count.ToString(CultureInfo.InvariantCulture) &
               "|" & ordenados(0).ToString(CultureInfo.InvariantCulture) &
               "|" & ordenados(ordenados.Count - 1).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Blank input gives an empty clause. Otherwise the clause refers to alias u, which the
    ''' surrounding query must define.
    ''' </summary>
    Private Function SqlFiltroUnionesEnUniversoRn(inUniones As String) As String
        If String.IsNullOrWhiteSpace(inUniones) Then Return ""
        Return " AND u.id_union IN (" & inUniones & ")"
    End Function

    ''' <summary>
    ''' RN is computed only for unions of rows whose percentage lies strictly between 0 and 100. A
    ''' row at 10 is included, while rows at 0, at 100 or with a null percentage are never written.
    ''' </summary>
    Private Sub EnriquecerRnSoldadorDetalleMarcaje(idAsunto As Integer, dt As DataTable, Optional f As FiltroMarcajeEnd = Nothing, Optional idsUniversoRn As ICollection(Of Integer) = Nothing)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return
        If Not dt.Columns.Contains("rn_soldador") Then dt.Columns.Add("rn_soldador", GetType(Integer))

        Dim idsParaRn As New HashSet(Of Integer)
        For Each row As DataRow In dt.Rows
            If row.IsNull("porcentaje") Then Continue For
            Dim pct = Convert.ToDecimal(row("porcentaje"), CultureInfo.InvariantCulture)
            If pct > 0D AndAlso pct < 100D AndAlso Not row.IsNull("id_union") Then
                idsParaRn.Add(Convert.ToInt32(row("id_union"), CultureInfo.InvariantCulture))
            End If
        Next
        If idsParaRn.Count = 0 Then Return

        ' An explicit universe takes priority over the filter, and it bounds the welder RN map
        ' together with the unions that need a value.
        Dim alcance = ResolverUniversoUnionesRnMarcaje(idAsunto, f, idsUniversoRn)
        Dim mapaRn = ObtenerMapaRnSoldadorAsunto(idAsunto, idsParaRn, alcance)

        For Each row As DataRow In dt.Rows
            If row.IsNull("id_union") Then Continue For
            Dim idU = Convert.ToInt32(row("id_union"), CultureInfo.InvariantCulture)
            If Not idsParaRn.Contains(idU) Then Continue For
            Dim rn As Integer = 0
            ' Unions missing from the map keep their prior value, which is DBNull when the column
            ' was just added.
            If mapaRn.TryGetValue(idU, rn) Then
                row("rn_soldador") = rn
            End If
        Next
    End Sub

End Module
