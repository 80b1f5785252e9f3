' Batches the lookups needed to register internal-report marks and to remove tests from a remesa.
' CargarContextoRegistroInformeInterno runs four set-based queries over the distinct (union, end)
' pairs and fills dictionaries keyed by ClaveParUnionEndInformeInterno. The three Resolver
' functions read those dictionaries first and fall back to per-pair calls on Funciones or module
' helpers only when the cache has no positive value, so a context that is empty or Nothing still
' gives correct results, just with more queries. EliminarEnsayosDeRemesaBulk soft-deletes the open
' r_i rows of one remesa with one read and one UPDATE. The nested classes hold prefetched lookups
' or edit data.
Option Strict On
Option Explicit On

Imports MySqlConnector
Partial Public Module PorcentajeEndMarcajeAcciones

    Private Function CargarContextoRegistroInformeInterno(funciones As Funciones,
                                                          idAsunto As Integer,
                                                          lista As IList(Of MarcajeItemInforme)) As ContextoRegistroInformeInterno
        Dim ctx As New ContextoRegistroInformeInterno()
        ' Invalid input yields an empty context rather than Nothing, so callers can pass it on and
        ' every resolver simply falls through to its per-pair lookup.
        If funciones Is Nothing OrElse idAsunto <= 0 OrElse lista Is Nothing OrElse lista.Count = 0 Then Return ctx

        ' Keeps only pairs with both ids positive, and Distinct on value tuples drops repeats:
        ' items (5,7), (5,7), (5,0) give the single pair (5,7).
        Dim paresValidos = lista.
            Where(Function(it) it.IdUnion > 0 AndAlso it.IdEnd > 0).
            Select(Function(it) (it.IdUnion, it.IdEnd)).
            Distinct().
            ToList()
        If paresValidos.Count = 0 Then Return ctx

        ' The union and end ids go into separate IN lists, so the queries match their cross
        ' product: pairs (5,7) and (6,9) give inUn "5,6" and inEd "7,9", and rows for (5,9) or
        ' (6,7) may come back. Those extra keys do no harm because lookups use the exact pair key.
        Dim idsUnion = paresValidos.Select(Function(p) p.Item1).Distinct().ToList()
        Dim idsEnd = paresValidos.Select(Function(p) p.Item2).Distinct().ToList()
        ' Invariant formatting of integers yields bare digits, which are concatenated straight
        ' into the SQL text.
        Dim inUn = String.Join(",", idsUnion.Select(Function(x) x.ToString(Globalization.CultureInfo.InvariantCulture)))
        Dim inEd = String.Join(",", idsEnd.Select(Function(x) x.ToString(Globalization.CultureInfo.InvariantCulture)))
        Dim asuntoTxt = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)

        Dim dtReq = funciones.Consulta_datatable(
            "SELECT id_union, id_end, id_end_requerido FROM gstpr_wm_end_requeridos WHERE " &
            "f_eliminar IS NULL AND id_union IN (" & inUn & ") AND id_end IN (" & inEd & ")")
        ' The indexer overwrites, so if several live requerido rows share a pair, the one read
        ' last is kept.
        For Each dr As DataRow In dtReq.Rows
            Dim k As String = ClaveParUnionEndInformeInterno(Convert.ToInt32(dr("id_union"), Globalization.CultureInfo.InvariantCulture),
                                                             Convert.ToInt32(dr("id_end"), Globalization.CultureInfo.InvariantCulture))
            ctx.ReqPorPar(k) = Convert.ToInt32(dr("id_end_requerido"), Globalization.CultureInfo.InvariantCulture)
        Next

        ' For each pair, the subquery picks the highest r_i id among live r_i that have a remesa
        ' and no informe. The outer join then returns that r_i's remesa, so each pair gets at most
        ' one open remesa.
        Dim dtRemAbierta = funciones.Consulta_datatable(
            "SELECT rq.id_union, rq.id_end, ri.id_end_remesa FROM gstpr_wm_end_requeridos rq " &
            "INNER JOIN gstpr_wm_end_requeridos_r_i ri ON ri.id_end_requerido = rq.id_end_requerido AND ri.f_eliminar IS NULL " &
            "INNER JOIN (" &
            "  SELECT rq2.id_union, rq2.id_end, MAX(ri2.id_end_requerido_r_i) AS id_ri " &
            "  FROM gstpr_wm_end_requeridos rq2 " &
            "  INNER JOIN gstpr_wm_end_requeridos_r_i ri2 ON ri2.id_end_requerido = rq2.id_end_requerido AND ri2.f_eliminar IS NULL " &
            "  WHERE rq2.f_eliminar IS NULL AND rq2.id_union IN (" & inUn & ") AND rq2.id_end IN (" & inEd & ") " &
            "  AND ri2.id_end_remesa IS NOT NULL AND ri2.id_end_informe IS NULL " &
            "  GROUP BY rq2.id_union, rq2.id_end) ult ON ult.id_union = rq.id_union AND ult.id_end = rq.id_end " &
            "AND ult.id_ri = ri.id_end_requerido_r_i " &
            "WHERE rq.f_eliminar IS NULL AND ri.id_end_remesa IS NOT NULL AND ri.id_end_informe IS NULL")
        For Each dr As DataRow In dtRemAbierta.Rows
            Dim k As String = ClaveParUnionEndInformeInterno(Convert.ToInt32(dr("id_union"), Globalization.CultureInfo.InvariantCulture),
                                                             Convert.ToInt32(dr("id_end"), Globalization.CultureInfo.InvariantCulture))
            ctx.RemesaAbiertaPorPar(k) = Convert.ToInt32(dr("id_end_remesa"), Globalization.CultureInfo.InvariantCulture)
        Next

        ' Same latest-open-r_i rule, but at batch level. The second batch_union alias (bu2) finds
        ' the r_i of any union in the same batch of this asunto for the batch's end, and the
        ' remesa found is credited to every union in that batch. A union with no r_i of its own
        ' can therefore inherit a batch-mate's remesa.
        Dim dtBatchRemesa = funciones.Consulta_datatable(
            "SELECT bu.id_union, bh.id_end, ri.id_end_remesa " &
            "FROM DodoM_porcentaje_end_batch bh " &
            "INNER JOIN DodoM_porcentaje_end_batch_union bu ON bu.id_batch = bh.id_batch " &
            "INNER JOIN DodoM_porcentaje_end_batch_union bu2 ON bu2.id_batch = bh.id_batch " &
            "INNER JOIN gstpr_wm_end_requeridos rq ON rq.id_union = bu2.id_union AND rq.id_end = bh.id_end AND rq.f_eliminar IS NULL " &
            "INNER JOIN gstpr_wm_end_requeridos_r_i ri ON ri.id_end_requerido = rq.id_end_requerido AND ri.f_eliminar IS NULL " &
            "INNER JOIN (" &
            "  SELECT bu3.id_union, bh3.id_end, MAX(ri3.id_end_requerido_r_i) AS id_ri " &
            "  FROM DodoM_porcentaje_end_batch bh3 " &
            "  INNER JOIN DodoM_porcentaje_end_batch_union bu3 ON bu3.id_batch = bh3.id_batch " &
            "  INNER JOIN DodoM_porcentaje_end_batch_union bu2b ON bu2b.id_batch = bh3.id_batch " &
            "  INNER JOIN gstpr_wm_end_requeridos rq3 ON rq3.id_union = bu2b.id_union AND rq3.id_end = bh3.id_end AND rq3.f_eliminar IS NULL " &
            "  INNER JOIN gstpr_wm_end_requeridos_r_i ri3 ON ri3.id_end_requerido = rq3.id_end_requerido AND ri3.f_eliminar IS NULL " &
            "  WHERE bh3.f_eliminar IS NULL AND bh3.id_asunto = " & asuntoTxt & " " &
            "AND bu3.id_union IN (" & inUn & ") AND bh3.id_end IN (" & inEd & ") " &
            "  AND ri3.id_end_remesa IS NOT NULL AND ri3.id_end_informe IS NULL " &
            "  GROUP BY bu3.id_union, bh3.id_end) ult ON ult.id_union = bu.id_union AND ult.id_end = bh.id_end " &
            "AND ult.id_ri = ri.id_end_requerido_r_i " &
            "WHERE bh.f_eliminar IS NULL AND bh.id_asunto = " & asuntoTxt & " " &
            "AND bu.id_union IN (" & inUn & ") AND bh.id_end IN (" & inEd & ") " &
            "AND ri.id_end_remesa IS NOT NULL AND ri.id_end_informe IS NULL")
        For Each dr As DataRow In dtBatchRemesa.Rows
            Dim k As String = ClaveParUnionEndInformeInterno(Convert.ToInt32(dr("id_union"), Globalization.CultureInfo.InvariantCulture),
                                                             Convert.ToInt32(dr("id_end"), Globalization.CultureInfo.InvariantCulture))
            ' A pair's own open remesa takes precedence, so a batch remesa is stored only for
            ' pairs missing from RemesaAbiertaPorPar.
            If Not ctx.RemesaAbiertaPorPar.ContainsKey(k) Then
                ctx.RemesaBatchPorPar(k) = Convert.ToInt32(dr("id_end_remesa"), Globalization.CultureInfo.InvariantCulture)
            End If
        Next

        ' Latest live batch per pair within this asunto, chosen by highest id_batch.
        Dim dtBatch = funciones.Consulta_datatable(
            "SELECT bu.id_union, bh.id_end, MAX(bh.id_batch) AS id_batch " &
            "FROM DodoM_porcentaje_end_batch_union bu " &
            "INNER JOIN DodoM_porcentaje_end_batch bh ON bh.id_batch = bu.id_batch AND bh.f_eliminar IS NULL " &
            "WHERE bh.id_asunto = " & asuntoTxt & " AND bu.id_union IN (" & inUn & ") AND bh.id_end IN (" & inEd & ") " &
            "GROUP BY bu.id_union, bh.id_end")
        For Each dr As DataRow In dtBatch.Rows
            Dim k As String = ClaveParUnionEndInformeInterno(Convert.ToInt32(dr("id_union"), Globalization.CultureInfo.InvariantCulture),
                                                             Convert.ToInt32(dr("id_end"), Globalization.CultureInfo.InvariantCulture))
            ctx.BatchPorPar(k) = Convert.ToInt32(dr("id_batch"), Globalization.CultureInfo.InvariantCulture)
        Next

        Return ctx
    End Function

    ''' <summary>
    ''' Priority is the id already on the item, then the cached requerido, then a single-pair query
    ''' through Funciones.
    ''' </summary>
    Private Function ResolverIdReqInformeInterno(funciones As Funciones, ctx As ContextoRegistroInformeInterno, it As MarcajeItemInforme) As Integer
        If it.IdEndRequerido > 0 Then Return it.IdEndRequerido
        Dim k As String = ClaveParUnionEndInformeInterno(it.IdUnion, it.IdEnd)
        Dim v As Integer = 0
        If ctx IsNot Nothing AndAlso ctx.ReqPorPar.TryGetValue(k, v) AndAlso v > 0 Then Return v
        Return funciones.id_end_requerido(it.IdUnion, it.IdEnd)
    End Function

    ''' <summary>
    ''' Checks the same two sources in the same order as the prefetch: the pair's own open remesa,
    ''' then the batch remesa, first from the cache and then by per-pair calls. A cached 0 is
    ''' treated as missing.
    ''' </summary>
    Private Function ResolverIdRemesaInformeInterno(ctx As ContextoRegistroInformeInterno, funciones As Funciones, idAsunto As Integer, it As MarcajeItemInforme) As Integer
        Dim k As String = ClaveParUnionEndInformeInterno(it.IdUnion, it.IdEnd)
        Dim v As Integer = 0
        If ctx IsNot Nothing AndAlso ctx.RemesaAbiertaPorPar.TryGetValue(k, v) AndAlso v > 0 Then Return v
        If ctx IsNot Nothing AndAlso ctx.RemesaBatchPorPar.TryGetValue(k, v) AndAlso v > 0 Then Return v
        v = IdRemesaAbiertaUnionEnd(funciones, it.IdUnion, it.IdEnd)
        If v > 0 Then Return v
        Return IdRemesaBatchUnionEnd(funciones, idAsunto, it.IdUnion, it.IdEnd)
    End Function

    ''' <summary>
    ''' Falls back to IdBatchUnionEnd when the pair was not prefetched or its cached value is not
    ''' positive.
    ''' </summary>
    Private Function ResolverIdBatchInformeInterno(ctx As ContextoRegistroInformeInterno, funciones As Funciones, idAsunto As Integer, it As MarcajeItemInforme) As Integer
        Dim k As String = ClaveParUnionEndInformeInterno(it.IdUnion, it.IdEnd)
        Dim v As Integer = 0
        If ctx IsNot Nothing AndAlso ctx.BatchPorPar.TryGetValue(k, v) AndAlso v > 0 Then Return v
        Return IdBatchUnionEnd(funciones, idAsunto, it.IdUnion, it.IdEnd)
    End Function

    ''' <summary>Prefetch en bloque para las validaciones de marcajes de remesa.</summary>
    Private NotInheritable Class ValidacionMarcajeRemesaPrefetch
        ''' <summary>
        ''' Keys here are built by ClaveParUnionEnd, not ClaveParUnionEndInformeInterno, so anything
        ''' that fills ParesConRequerido must use that same function or TieneRequerido will not
        ''' match.
        ''' </summary>
        Public ReadOnly UnionesConDiametro As New HashSet(Of Integer)()
        Public ReadOnly ParesConRequerido As New HashSet(Of String)(StringComparer.Ordinal)

        Public Function TieneDiametro(idUnion As Integer) As Boolean
            Return UnionesConDiametro.Contains(idUnion)
        End Function

        Public Function TieneRequerido(idUnion As Integer, idEnd As Integer) As Boolean
            Return ParesConRequerido.Contains(ClaveParUnionEnd(idUnion, idEnd))
        End Function
    End Class

    ''' <summary>
    ''' Elimina en bloque los r_i abiertos de una remesa para una lista de pares (<c>Id_union</c>, <c>cod_end</c>).
    ''' Una consulta de lectura + un solo UPDATE. Retorna el número de r_i afectados.
    ''' </summary>
    Public Function EliminarEnsayosDeRemesaBulk(funciones As Funciones,
                                                 authId As String,
                                                 idEndRemesa As Integer,
                                                 paresUnionEnd As IEnumerable(Of (Integer, String))) As (Integer, List(Of String), String)
        ' Invalid input returns zero, an empty list and an empty message, the same shape as a call
        ' that found nothing.
        If funciones Is Nothing OrElse idEndRemesa <= 0 Then Return (0, New List(Of String)(), "")
        ' Normalizar claves para comparar (U|CODIGO mayúsculas).
        Dim pares = (If(paresUnionEnd, Enumerable.Empty(Of (Integer, String))())) _
            .Where(Function(p) p.Item1 > 0 AndAlso Not String.IsNullOrWhiteSpace(p.Item2)) _
            .GroupBy(Function(p) p.Item1.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & p.Item2.Trim().ToUpperInvariant()) _
            .Select(Function(g) g.First()) _
            .ToList()
        ' After normalisation, (3," ab ") and (3,"AB") collapse into one group and the first is
        ' kept. Its code is only trimmed, not upper-cased, before going into the SQL.
        If pares.Count = 0 Then Return (0, New List(Of String)(), "")

        Try
            Dim condiciones As New List(Of String)()
            For Each par In pares
                ' Backslashes and single quotes are doubled so the code stays a single string
                ' literal inside the WHERE clause.
                Dim cod = par.Item2.Trim().Replace("\", "\\").Replace("'", "''")
                condiciones.Add("(r.id_union = " & par.Item1.ToString(Globalization.CultureInfo.InvariantCulture) &
                                " AND e.cod_end = '" & cod & "')")
            Next

            ' Seleccionamos los r_i abiertos cuya (union, cod_end) pertenece al conjunto.
            Dim sq As String =
                "SELECT DISTINCT ri.id_end_requerido_r_i, r.id_union " &
                "FROM gstpr_wm_end_requeridos AS r " &
                "INNER JOIN gstpr_wm_end AS e ON e.id_end = r.id_end " &
                "INNER JOIN gstpr_wm_end_requeridos_r_i AS ri ON ri.id_end_requerido = r.id_end_requerido " &
                "WHERE r.f_eliminar IS NULL AND ri.f_eliminar IS NULL AND ri.cerrado = 0 AND " &
                "ri.id_end_remesa = " & idEndRemesa.ToString(Globalization.CultureInfo.InvariantCulture) & " AND " &
                "(" & String.Join(" OR ", condiciones) & ")"
            ' The read limits matches to live, uncerrado r_i of this remesa, so already deleted or
            ' closed rows are never counted.
            Dim dt As DataTable = funciones.Consulta_datatable(sq)
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                ' When nothing matches, the list still holds every requested union id, whereas the
                ' success path lists only the unions whose rows were selected.
                Return (0, (pares.Select(Function(p) p.Item1.ToString(Globalization.CultureInfo.InvariantCulture))).Distinct().ToList(), "")
            End If

            Dim ids As New List(Of String)()
            Dim idsUn As New List(Of String)()
            For Each r As DataRow In dt.Rows
                ' Ids go through Int32 and back to invariant text, so the IN list contains only
                ' digits.
                ids.Add(Convert.ToInt32(r("id_end_requerido_r_i"), Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture))
                idsUn.Add(Convert.ToInt32(r("id_union"), Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture))
            Next
            Dim idAuth As Long
            ' The user id is checked after the read but before any write, so an unparsable authId
            ' produces an error message and no UPDATE.
            If Not Long.TryParse(authId, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, idAuth) Then
                Return (0, New List(Of String)(), "Identificador de usuario no válido.")
            End If
            Dim up As String =
                "UPDATE gstpr_wm_end_requeridos_r_i SET f_eliminar = NOW(), e_eliminar = " & idAuth.ToString(Globalization.CultureInfo.InvariantCulture) &
                " WHERE id_end_requerido_r_i IN (" & String.Join(",", ids) & ")"
            ' This is a soft delete: it stamps f_eliminar with NOW() and e_eliminar with the user
            ' id. The returned count is the number of rows selected earlier, not a count reported
            ' by the UPDATE.
            funciones.ejecutar_update(up)
            Return (ids.Count, idsUn.Distinct().ToList(), "")
        Catch ex As Exception
            ' Every exception is turned into the message element with a zero count, so callers
            ' check the third element instead of catching.
            Return (0, New List(Of String)(), ex.Message)
        End Try
    End Function

    ''' <summary>Datos en edición de una remesa.</summary>
    Public NotInheritable Class DatosRemesaEdicion
        ''' <summary>
        ''' String properties start as "" rather than Nothing, and Fecha takes today's date when the
        ''' object is built.
        ''' </summary>
        Public Property IdRemesa As Integer
        Public Property CodRemesa As String = ""
        Public Property IdLaboratorio As Integer
        Public Property TxtLaboratorio As String = ""
        Public Property Fecha As Date = Date.Today
        Public Property IdVentana As Integer
        Public Property TxtVentana As String = ""
        Public Property CodEmpleadoTecnico As Integer
        Public Property NombreTecnico As String = ""
        Public Property EsGeneral As Boolean
    End Class

    ''' <summary>Prefetch en bloque para mover marcajes a otra remesa.</summary>
    Private NotInheritable Class ContextoCambiarRemesaPrefetch
        ''' <summary>
        ''' All three dictionaries use the ordinal pair-string key, so lookups are case- and
        ''' culture-exact.
        ''' </summary>
        Public ReadOnly RequeridoPorPar As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        Public ReadOnly LiberadoPorPar As New Dictionary(Of String, Boolean)(StringComparer.Ordinal)
        ''' <summary>
        ''' Each entry pairs an r_i Key with its remesa id for the (union, end) key.
        ''' </summary>
        Public ReadOnly RiRemesaPorPar As New Dictionary(Of String, (Key As Integer, IdRemesa As Integer))(StringComparer.Ordinal)
    End Class

    ''' <summary>Prefetch en bloque para reasignar el informe en marcajes de remesa.</summary>
    Private NotInheritable Class ContextoCambiarInformePrefetch
        ''' <summary>
        ''' Same layout as the move-remesa prefetch, but RiInformePorPar also carries the informe
        ''' id, so one lookup gives both the current remesa and the current informe.
        ''' </summary>
        Public ReadOnly RequeridoPorPar As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        Public ReadOnly LiberadoPorPar As New Dictionary(Of String, Boolean)(StringComparer.Ordinal)
        Public ReadOnly RiInformePorPar As New Dictionary(Of String, (Key As Integer, IdRemesa As Integer, IdInforme As Integer))(StringComparer.Ordinal)
    End Class

End Module
