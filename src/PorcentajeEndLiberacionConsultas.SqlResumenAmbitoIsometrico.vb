' Builds MySQL query text that reports, per isometric or per circuit and per END, how many unions
' count, how many END are required, how many are done and how many remain. There are two sources.
' One reads the precomputed DodoM_porcentaje_end_ambito_estado table. The other aggregates live
' from rules, unions and batches, and SqlAggAmbitoIsometrico picks its branch through
' MarcajeIncluyeReglasPct100. PivotAmbitoPorIsometrico then turns the long rows into one row per
' isometric, with columns named by SafeCodEndCol. The smaller expression builders return fragments
' that only work inside FROM clauses exposing the aliases they name, such as u, r, rq, tu, bh and
' bl.
Imports System.Data
Imports MySqlConnector
Imports System.Globalization
Imports System.Text

Partial Public Module PorcentajeEndLiberacionConsultas

#Region "PctMarcaje — resumen por ámbito"

    ''' <summary>
    ''' Starts from the live isometrics of the matter and LEFT JOINs the state table, so an
    ''' isometric with no state rows still appears once, with id_end and cod_end null and every
    ''' count forced to 0 by IFNULL.
    ''' </summary>
    Private Function SqlResumenAmbitoIsometricoDesdeAmbitoEstado(
            ByVal idAsunto As Integer, ByVal f As FiltroMarcajeEnd, ByVal limiteIsometricos As Integer) As String
        Dim idAsuStr As String = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        ' The END code is left out here because it is applied inside the join condition below, not
        ' in WHERE.
        Dim filtroAmb As String = SqlFiltroMarcajeAmbitoEstadoSinCodEnd(f, idAsunto)
        Dim sqlExisteEnd As String = ""
        ' Putting the END filter in the ON clause keeps isometrics that lack that END in the
        ' result as a single null-END row, rather than dropping them as a WHERE condition would.
        If f IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(f.CodEnd) Then
            sqlExisteEnd =
                " AND ae.id_end IN (SELECT en_c.id_end FROM gstpr_wm_end en_c WHERE en_c.cod_end = " _
                & SqlLit(f.CodEnd.Trim()) & ")"
        End If
        Dim sqlLimitIso As String = ""
        ' The isometric page limit applies only when it is positive, when the scope is not already
        ' narrowed for the pivot, and when no single isometric code is requested; a limit of 0 or
        ' less returns every isometric.
        If limiteIsometricos > 0 AndAlso Not AmbitoMarcajeAcotadoParaPivot(f) Then
            If f Is Nothing OrElse String.IsNullOrWhiteSpace(f.CodIsometrico) Then
                ' MySQL rejects LIMIT directly inside an IN subquery, so the limited select is
                ' wrapped in the derived table sub. It sorts by the same key as the outer query,
                ' so with a limit of 50 the page holds exactly the first 50 isometric codes shown.
                sqlLimitIso =
                    vbCrLf & "  AND i.id_isometrico IN (" & vbCrLf &
                    "    SELECT sub.id_isometrico FROM (" & vbCrLf &
                    "      SELECT i.id_isometrico" & vbCrLf &
                    "      FROM gstpr_wm_isometricos i" & vbCrLf &
                    "      WHERE i.f_eliminar IS NULL AND i.id_asunto = " & idAsuStr & filtroAmb & vbCrLf &
                    "      ORDER BY IFNULL(i.cod_isometrico, '—')" & vbCrLf &
                    "      LIMIT " & limiteIsometricos.ToString(Globalization.CultureInfo.InvariantCulture) & vbCrLf &
                    "    ) sub" & vbCrLf & "  )"
            End If
        End If
        ' end_pendientes is clamped at zero, so 3 required and 5 done gives 0, not -2. Sorting by
        ' CAST(en.orden AS UNSIGNED) orders numerically ("2" before "10"); null-END rows have a
        ' null orden, which MySQL sorts first.
        Return vbCrLf & "SELECT" & vbCrLf &
               "  i.id_isometrico," & vbCrLf &
               "  IFNULL(i.cod_isometrico, '—') AS cod_isometrico," & vbCrLf &
               "  ae.id_end," & vbCrLf &
               "  en.cod_end," & vbCrLf &
               "  IFNULL(ae.total_uniones, 0) AS total_uniones," & vbCrLf &
               "  IFNULL(ae.end_requeridos, 0) AS end_requeridos," & vbCrLf &
               "  IFNULL(ae.end_realizados, 0) AS end_realizados," & vbCrLf &
               "  GREATEST(IFNULL(ae.end_requeridos, 0) - IFNULL(ae.end_realizados, 0), 0) AS end_pendientes" & vbCrLf &
               "FROM gstpr_wm_isometricos i" & vbCrLf &
               "LEFT JOIN DodoM_porcentaje_end_ambito_estado ae" & vbCrLf &
               "  ON ae.ambito_id = i.id_isometrico AND ae.id_asunto = " & idAsuStr &
               " AND ae.ambito = 'ISOMETRICO'" & sqlExisteEnd & vbCrLf &
               "LEFT JOIN gstpr_wm_end en ON en.id_end = ae.id_end" & vbCrLf &
               "WHERE i.f_eliminar IS NULL AND i.id_asunto = " & idAsuStr & filtroAmb & sqlLimitIso & vbCrLf &
               "ORDER BY IFNULL(i.cod_isometrico, '—'), CAST(en.orden AS UNSIGNED), en.cod_end"
    End Function

    ''' <summary>
    ''' Groups the state rows of the ISOMETRICO scope by circuit and END. The INNER JOINs keep only
    ''' isometrics that have state rows and a known END. The uc and ct aliases used here come from
    ''' SqlJoinUnionCircuitoIsometrico.
    ''' </summary>
    Private Function SqlResumenAmbitoCircuitoDesdeAmbitoEstado(
            ByVal idAsunto As Integer, ByVal f As FiltroMarcajeEnd, ByVal limiteCircuitos As Integer) As String
        Dim idAsuStr As String = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        ' The outer query uses the full filter, including the END code. The circuit page below
        ' uses the filter without the END code, so which circuits make the page does not depend on
        ' the chosen END.
        Dim filtro As String = SqlFiltroMarcajeAmbitoEstado(f, idAsunto)
        Dim sqlLimCirc As String = ""
        If limiteCircuitos > 0 AndAlso Not AmbitoMarcajeAcotadoParaPivot(f) Then
            If f Is Nothing OrElse String.IsNullOrWhiteSpace(f.CodCircuito) Then
                Dim filtroAmbCirc As String = SqlFiltroMarcajeAmbitoEstadoSinCodEnd(f, idAsunto)
                ' Assigns each isometric the lowest circuit id among its live, non-annulled
                ' unions. An isometric with no such union falls into circuit 0 with code '—'. The
                ' first N circuits by code are then kept, wrapped in a derived table because MySQL
                ' refuses LIMIT directly in IN.
                sqlLimCirc =
                    vbCrLf & "  AND IFNULL(uc.id_circuito, 0) IN (" & vbCrLf &
                    "    SELECT sub.id_circuito FROM (" & vbCrLf &
                    "      SELECT IFNULL(uc0.id_circuito, 0) AS id_circuito" & vbCrLf &
                    "      FROM DodoM_porcentaje_end_ambito_estado ae0" & vbCrLf &
                    "      INNER JOIN gstpr_wm_isometricos i0" & vbCrLf &
                    "        ON i0.id_isometrico = ae0.ambito_id AND i0.f_eliminar IS NULL AND i0.id_asunto = " _
                    & idAsuStr & vbCrLf &
                    "      LEFT JOIN (" & vbCrLf &
                    "        SELECT ux.id_isometrico, MIN(ux.id_circuito) AS id_circuito" & vbCrLf &
                    "        FROM gstpr_wm_uniones ux" & vbCrLf &
                    "        WHERE ux.f_eliminar IS NULL AND IFNULL(ux.f_anular, 0) = 0" & vbCrLf &
                    "        GROUP BY ux.id_isometrico" & vbCrLf &
                    "      ) uc0 ON uc0.id_isometrico = i0.id_isometrico" & vbCrLf &
                    "      LEFT JOIN gstpr_wm_circuitos ct0 ON ct0.id_circuito = uc0.id_circuito AND ct0.f_eliminar IS NULL" & vbCrLf &
                    "      WHERE ae0.id_asunto = " & idAsuStr & " AND ae0.ambito = 'ISOMETRICO'" & filtroAmbCirc & vbCrLf &
                    "      GROUP BY IFNULL(uc0.id_circuito, 0), IFNULL(ct0.cod_circuito, '—')" & vbCrLf &
                    "      ORDER BY IFNULL(ct0.cod_circuito, '—')" & vbCrLf &
                    "      LIMIT " & limiteCircuitos.ToString(Globalization.CultureInfo.InvariantCulture) & vbCrLf &
                    "    ) sub" & vbCrLf & "  )"
            End If
        End If
        ' Sums the isometric rows of each circuit. For example, required 2 and 1 with done 1 and
        ' null give required 3, done 1 and pending 2. HAVING drops circuit/END groups whose
        ' required and union totals are both 0.
        Return vbCrLf & "SELECT" & vbCrLf &
               "  IFNULL(uc.id_circuito, 0) AS id_circuito," & vbCrLf &
               "  IFNULL(ct.cod_circuito, '—') AS cod_circuito," & vbCrLf &
               "  ae.id_end," & vbCrLf &
               "  en.cod_end," & vbCrLf &
               "  SUM(ae.total_uniones) AS total_uniones," & vbCrLf &
               "  SUM(ae.end_requeridos) AS end_requeridos," & vbCrLf &
               "  SUM(IFNULL(ae.end_realizados, 0)) AS end_realizados," & vbCrLf &
               "  GREATEST(SUM(ae.end_requeridos) - SUM(IFNULL(ae.end_realizados, 0)), 0) AS end_pendientes" & vbCrLf &
               "FROM DodoM_porcentaje_end_ambito_estado ae" & vbCrLf &
               "INNER JOIN gstpr_wm_isometricos i" & vbCrLf &
               "  ON i.id_isometrico = ae.ambito_id AND i.f_eliminar IS NULL AND i.id_asunto = " & idAsuStr & vbCrLf &
               "INNER JOIN gstpr_wm_end en ON en.id_end = ae.id_end" & vbCrLf &
               SqlJoinUnionCircuitoIsometrico() & vbCrLf &
               "WHERE ae.id_asunto = " & idAsuStr & " AND ae.ambito = 'ISOMETRICO'" & filtro & sqlLimCirc & vbCrLf &
               "GROUP BY IFNULL(uc.id_circuito, 0), IFNULL(ct.cod_circuito, '—'), ae.id_end, en.cod_end, en.orden" & vbCrLf &
               "HAVING SUM(ae.end_requeridos) > 0 OR SUM(ae.total_uniones) > 0" & vbCrLf &
               "ORDER BY IFNULL(ct.cod_circuito, '—'), CAST(en.orden AS UNSIGNED), en.cod_end"
    End Function

    ''' <summary>
    ''' Live summary: the aggregate from SqlAggAmbitoIsometrico is joined back to isometrics and END
    ''' for codes and ordering. The INNER JOINs drop aggregate rows whose isometric is deleted or
    ''' whose END no longer exists.
    ''' </summary>
    Private Function SqlResumenAmbitoIsometrico(ByVal idAsunto As Integer, ByVal f As FiltroMarcajeEnd,
                                               Optional ByVal filtroExtra As String = "") As String
        Dim filtro As String = FiltrosMarcajeSql(f) & filtroExtra
        ' With no filter the batch number is empty, which lets MarcajeIncluyeReglasPct100 still
        ' choose the combined batch-rule and 100% path.
        Dim batchNo As String = If(f?.BatchNo, "")
        Return vbCrLf & "SELECT" & vbCrLf &
               "  agg.id_isometrico," & vbCrLf &
               "  IFNULL(i.cod_isometrico, '—') AS cod_isometrico," & vbCrLf &
               "  agg.id_end," & vbCrLf &
               "  en.cod_end," & vbCrLf &
               "  agg.total_uniones," & vbCrLf &
               "  agg.end_requeridos," & vbCrLf &
               "  IFNULL(agg.end_realizados, 0) AS end_realizados," & vbCrLf &
               "  GREATEST(agg.end_requeridos - IFNULL(agg.end_realizados, 0), 0) AS end_pendientes" & vbCrLf &
               "FROM (" & SqlAggAmbitoIsometrico(idAsunto, filtro, batchNo) & ") agg" & vbCrLf &
               "INNER JOIN gstpr_wm_isometricos i" & vbCrLf &
               "  ON i.id_isometrico = agg.id_isometrico AND i.f_eliminar IS NULL" & vbCrLf &
               "INNER JOIN gstpr_wm_end en ON en.id_end = agg.id_end" & vbCrLf &
               "ORDER BY IFNULL(i.cod_isometrico, '—'), CAST(en.orden AS UNSIGNED), en.cod_end"
    End Function

    ''' <summary>
    ''' Builds a fixed schema first: three base columns, then _req, _ok and _pte for each END in the
    ''' order given. An empty or null input therefore still returns the full schema with no rows.
    ''' Two END codes that reduce to the same safe name make Columns.Add throw a
    ''' DuplicateNameException.
    ''' </summary>
    Private Function PivotAmbitoPorIsometrico(ByVal codEnds As IList(Of String), ByVal dtLong As DataTable) As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("id_isometrico", GetType(Integer))
        dt.Columns.Add("cod_isometrico", GetType(String))
        dt.Columns.Add("total_uniones", GetType(Integer))
        For Each codEnd As String In codEnds
            Dim col As String = SafeCodEndCol(codEnd)
            dt.Columns.Add(col & "_req", GetType(Integer))
            dt.Columns.Add(col & "_ok", GetType(Integer))
            dt.Columns.Add(col & "_pte", GetType(Integer))
        Next
        If dtLong Is Nothing OrElse dtLong.Rows.Count = 0 Then Return dt

        ' Rows are keyed by id and code together ("15|ISO-A"), with an ordinal comparison. Each
        ' new key gets a zero-filled row, so END not reported for an isometric show 0 rather than
        ' DBNull.
        Dim filas As New Dictionary(Of String, DataRow)(StringComparer.Ordinal)
        For Each row As DataRow In dtLong.Rows
            ' A null isometric id is stored as 0.
            Dim idIso As Integer = If(row.IsNull("id_isometrico"), 0,
                                      Convert.ToInt32(row("id_isometrico"), Globalization.CultureInfo.InvariantCulture))
            Dim codIso As String = Convert.ToString(row("cod_isometrico"), Globalization.CultureInfo.InvariantCulture).Trim()
            Dim clave As String = idIso.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & codIso
            Dim fila As DataRow = Nothing
            If Not filas.TryGetValue(clave, fila) Then
                fila = dt.NewRow()
                fila("id_isometrico") = idIso
                fila("cod_isometrico") = codIso
                fila("total_uniones") = 0
                For Each codEnd As String In codEnds
                    Dim col As String = SafeCodEndCol(codEnd)
                    fila(col & "_req") = 0
                    fila(col & "_ok") = 0
                    fila(col & "_pte") = 0
                Next
                filas(clave) = fila
                dt.Rows.Add(fila)
            End If
            ' Keeps the largest union total seen across the END rows of an isometric instead of
            ' adding them. Rows reporting 12, 12 and 10 give 12, not 34.
            If Not row.IsNull("total_uniones") Then
                Dim totFila As Integer = Convert.ToInt32(row("total_uniones"), Globalization.CultureInfo.InvariantCulture)
                Dim totActual As Integer = If(fila.IsNull("total_uniones"), 0,
                                              Convert.ToInt32(fila("total_uniones"), Globalization.CultureInfo.InvariantCulture))
                If totFila > totActual Then
                    fila("total_uniones") = totFila
                End If
            End If
            ' A null cod_end becomes "" and then "END", so a null-END row fills nothing unless a
            ' column named END_req exists. END codes absent from codEnds are ignored. If two rows
            ' map to the same column, the later one overwrites the earlier.
            Dim colEnd As String = SafeCodEndCol(Convert.ToString(row("cod_end"), Globalization.CultureInfo.InvariantCulture).Trim())
            If dt.Columns.Contains(colEnd & "_req") Then
                fila(colEnd & "_req") = Convert.ToInt32(row("end_requeridos"), Globalization.CultureInfo.InvariantCulture)
                fila(colEnd & "_ok") = Convert.ToInt32(row("end_realizados"), Globalization.CultureInfo.InvariantCulture)
                fila(colEnd & "_pte") = Convert.ToInt32(row("end_pendientes"), Globalization.CultureInfo.InvariantCulture)
            End If
        Next
        Return dt
    End Function

#End Region

    ''' <summary>
    ''' Turns an END code into a column-name fragment. Every character that is not a Unicode letter
    ''' or digit becomes '_', and leading and trailing underscores are then trimmed. " UT-2 " gives
    ''' "UT_2", while null, blank or "--" all give "END".
    ''' </summary>
    Public Function SafeCodEndCol(ByVal codEnd As String) As String
        Dim s As String = If(codEnd, "").Trim()
        If s = "" Then Return "END"
        Dim sb As New StringBuilder()
        For Each ch As Char In s
            If Char.IsLetterOrDigit(ch) Then
                sb.Append(ch)
            Else
                sb.Append("_"c)
            End If
        Next
        Dim r As String = sb.ToString().Trim("_"c)
        Return If(String.IsNullOrEmpty(r), "END", r)
    End Function

    ''' <summary>
    ''' Aggregate expression for a grouped query exposing aliases r, u, tu and bh. The first
    ''' argument counts each countable union once, even when it is joined to several batch rows.
    ''' </summary>
    Private Function SqlExprEndRequeridosReglaBatch() As String
        ' Máximo entre el cálculo por porcentaje y los lotes EP distintos.
        Return "GREATEST(`fn_pe_end_requeridos`(" & SqlCountDistinctUnionesEndReq() & ", MAX(r.porcentaje))" & "," &
               " IFNULL(COUNT(DISTINCT " & SqlExprBatchNoEp("bh") & "), 0))"
    End Function

    ''' <summary>
    ''' True when the required END row rq has a non-deleted link row carrying a report; the caller
    ''' must expose alias rq.
    ''' </summary>
    Private Function SqlExprUnionEndInformeVinculado() As String
        Return "EXISTS (SELECT 1 FROM gstpr_wm_end_requeridos_r_i ri_i WHERE ri_i.f_eliminar IS NULL" &
               " AND ri_i.id_end_requerido = rq.id_end_requerido AND ri_i.id_end_informe IS NOT NULL)"
    End Function

    ''' <summary>
    ''' A linked report counts as accepted only if SqlExprInformeRechazadoEndUnion finds no
    ''' rejection for union u and the END of rq.
    ''' </summary>
    Private Function SqlExprUnionEndInformeAceptado() As String
        Return "(" & SqlExprUnionEndInformeVinculado() &
               " AND NOT " & SqlExprInformeRechazadoEndUnion("u.id_union", "rq.id_end") & ")"
    End Function

    ''' <summary>
    ''' Same as the accepted-report test, but it takes the required-row expression as a parameter. A
    ''' sector with a report link rejects only when resultado is not 1; a null resultado makes
    ''' &lt;&gt; yield NULL, so that sector does not block acceptance.
    ''' </summary>
    Private Function SqlExprEndInformeAceptadoPorRequerido(requeridoExpr As String) As String
        Return "(EXISTS (SELECT 1 FROM gstpr_wm_end_requeridos_r_i ri_i WHERE ri_i.f_eliminar IS NULL" &
               " AND ri_i.id_end_requerido = " & requeridoExpr & " AND ri_i.id_end_informe IS NOT NULL)" &
               " AND NOT EXISTS (SELECT 1 FROM gstpr_wm_end_sectores sc_e WHERE sc_e.id_end_requerido = " & requeridoExpr &
               " AND sc_e.f_eliminar IS NULL AND sc_e.id_end_requerido_r_i IS NOT NULL AND sc_e.resultado <> 1))"
    End Function

    ''' <summary>
    ''' True when a non-deleted link row of rq points to a remittance.
    ''' </summary>
    Private Function SqlExprUnionEnRemesaPendiente() As String
        Return "EXISTS (SELECT 1 FROM gstpr_wm_end_requeridos_r_i ri_r WHERE ri_r.f_eliminar IS NULL" &
               " AND ri_r.id_end_requerido = rq.id_end_requerido AND ri_r.id_end_remesa IS NOT NULL)"
    End Function

    ''' <summary>
    ''' Uses unqualified columns (liberado, id_end_remesa, v_b_ok, n_a), so the caller's FROM must
    ''' make them unambiguous. It tests the remittance on the row's own id_end_remesa column instead
    ''' of on link rows. YEAR(...) &gt; 1 rejects zero dates such as '0000-00-00', whose year is 0.
    ''' </summary>
    Private Function SqlExprUnionEndLiberadaAnalisisCol(requeridoExpr As String) As String
        Return "(IFNULL(liberado, 0) = 1 OR " & SqlExprEndInformeAceptadoPorRequerido(requeridoExpr) &
               " OR (id_end_remesa IS NULL AND ((v_b_ok IS NOT NULL AND YEAR(IFNULL(v_b_ok, '1900-01-01')) > 1)" &
               " OR (n_a IS NOT NULL AND YEAR(IFNULL(n_a, '1900-01-01')) > 1))))"
    End Function

    ''' <summary>
    ''' A union's END counts as done when any one holds: it is released; it has an accepted report;
    ''' or it has no pending remittance and carries a real v_b_ok or n_a date.
    ''' </summary>
    Private Function SqlExprUnionEndOk() As String
        Return "(IFNULL(rq.liberado, 0) = 1 OR " & SqlExprUnionEndInformeAceptado() &
               " OR (NOT " & SqlExprUnionEnRemesaPendiente() &
               " AND ((rq.v_b_ok IS NOT NULL AND YEAR(IFNULL(rq.v_b_ok, '1900-01-01')) > 1)" &
               " OR (rq.n_a IS NOT NULL AND YEAR(IFNULL(rq.n_a, '1900-01-01')) > 1))))"
    End Function

    ''' <summary>
    ''' Distinct countable unions of the group whose END counts as done by SqlExprUnionEndOk.
    ''' </summary>
    Private Function SqlCountDistinctUnionesEndOk() As String
        Return "COUNT(DISTINCT CASE WHEN " & SqlExprCuentaSoldadasUnion() &
               " AND " & SqlExprUnionEndOk() & " THEN u.id_union END)"
    End Function

    ''' <summary>
    ''' Done count under a batch rule. Each distinct EP batch that is released (bl) or tested counts
    ''' once, and countable done unions outside any released or tested batch are added one by one.
    ''' Two unions in tested batch B1 plus one done union with no batch give 1 + 1 = 2.
    ''' </summary>
    Private Function SqlExprEndRealizadosReglaBatch() As String
        Return "IFNULL(COUNT(DISTINCT CASE WHEN bl.id_batch IS NOT NULL OR IFNULL(bh.ensayo_realizado, 0) = 1" &
               " THEN " & SqlExprBatchNoEp("bh") & " END), 0)" &
               " + COUNT(DISTINCT CASE WHEN " & SqlExprCuentaSoldadasUnion() & " AND " & SqlExprUnionEndOk() &
               " AND bl.id_batch IS NULL AND IFNULL(bh.ensayo_realizado, 0) = 0 THEN u.id_union END)"
    End Function

    ''' <summary>
    ''' The bracketed inner join is LEFT JOINed as a unit, so a union with no batch of the rule's
    ''' END in this matter keeps its row with bu and bh null. A union in several batches multiplies
    ''' rows, and the COUNT DISTINCT expressions absorb that.
    ''' </summary>
    Private Function SqlJoinBatchReglaLeft(ByVal idAsunto As Integer) As String
        Dim idAsuStr As String = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        Return vbCrLf & "LEFT JOIN (DodoM_porcentaje_end_batch_union bu" & vbCrLf &
               "  INNER JOIN DodoM_porcentaje_end_batch bh" & vbCrLf &
               "    ON bh.id_batch = bu.id_batch AND bh.f_eliminar IS NULL AND bh.id_asunto = " & idAsuStr & ")" & vbCrLf &
               "  ON bu.id_union = u.id_union AND bh.id_end = r.id_end"
    End Function

    ''' <summary>
    ''' A batch number excludes the 100% rules. A positive matter id excludes them when
    ''' TieneEndsMarcajePct100 finds none. A matter id of 0 or less includes them without that
    ''' check.
    ''' </summary>
    Private Function MarcajeIncluyeReglasPct100(ByVal batchNo As String, ByVal idAsunto As Integer) As Boolean
        If Not String.IsNullOrWhiteSpace(batchNo) Then Return False
        If idAsunto > 0 AndAlso Not TieneEndsMarcajePct100(idAsunto) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Picks the first N circuits, ordered by circuit code, among welded, live unions that sit in
    ''' non-deleted batches of the matter. Unions with no circuit group under a null id sorted as
    ''' '—'. The filter text is appended after WHERE and may refer to u, i, p, en, ct and bh.
    ''' </summary>
    Private Function SqlTopCircuitosMarcaje(ByVal idAsunto As Integer, ByVal filtro As String,
                                           ByVal limite As Integer) As String
        Dim idAsuStr As String = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        Return vbCrLf & "SELECT u.id_circuito" & vbCrLf &
               "FROM DodoM_porcentaje_end_batch bh" & vbCrLf &
               "INNER JOIN DodoM_porcentaje_end_batch_union bu ON bu.id_batch = bh.id_batch" & vbCrLf &
               "INNER JOIN gstpr_wm_uniones u" & vbCrLf &
               "  ON u.id_union = bu.id_union AND u.f_eliminar IS NULL AND u.f_anular IS NULL" & vbCrLf &
               "INNER JOIN gstpr_wm_isometricos i" & vbCrLf &
               "  ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & idAsuStr & vbCrLf &
               "INNER JOIN gstpr_wm_datos_produccion_union p" & vbCrLf &
               "  ON p.id_union = u.id_union AND p.f_eliminar IS NULL" & vbCrLf &
               " AND p.fecha_soldado IS NOT NULL AND YEAR(p.fecha_soldado) > 1" & vbCrLf &
               "INNER JOIN gstpr_wm_end en ON en.id_end = bh.id_end" & vbCrLf &
               "LEFT JOIN gstpr_wm_circuitos ct" & vbCrLf &
               "  ON ct.id_circuito = u.id_circuito AND ct.f_eliminar IS NULL" & vbCrLf &
               "WHERE bh.id_asunto = " & idAsuStr & " AND bh.f_eliminar IS NULL" & filtro & vbCrLf &
               "GROUP BY u.id_circuito" & vbCrLf &
               "ORDER BY IFNULL(ct.cod_circuito, '—')" & vbCrLf &
               "LIMIT " & limite.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Function SqlTopIsometricosMarcaje(ByVal idAsunto As Integer, ByVal filtro As String,
                                             ByVal limite As Integer) As String
        Dim idAsuStr As String = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim limStr As String = limite.ToString(Globalization.CultureInfo.InvariantCulture)
        ' Batch branch of the isometric page: isometrics with welded, live unions in batches of
        ' the matter.
        Dim sqlBatch As String =
            vbCrLf & "SELECT u.id_isometrico" & vbCrLf &
            "FROM DodoM_porcentaje_end_batch bh" & vbCrLf &
            "INNER JOIN DodoM_porcentaje_end_batch_union bu ON bu.id_batch = bh.id_batch" & vbCrLf &
            "INNER JOIN gstpr_wm_uniones u" & vbCrLf &
            "  ON u.id_union = bu.id_union AND u.f_eliminar IS NULL AND u.f_anular IS NULL" & vbCrLf &
            "INNER JOIN gstpr_wm_isometricos i" & vbCrLf &
            "  ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & idAsuStr & vbCrLf &
            "INNER JOIN gstpr_wm_datos_produccion_union p" & vbCrLf &
            "  ON p.id_union = u.id_union AND p.f_eliminar IS NULL" & vbCrLf &
            " AND p.fecha_soldado IS NOT NULL AND YEAR(p.fecha_soldado) > 1" & vbCrLf &
            "INNER JOIN gstpr_wm_end en ON en.id_end = bh.id_end" & vbCrLf &
            "WHERE bh.id_asunto = " & idAsuStr & " AND bh.f_eliminar IS NULL" & filtro & vbCrLf &
            "GROUP BY u.id_isometrico"

        ' Only the matter decides here, because an empty batch number is passed. MIN wraps the
        ' code so that the ORDER BY is an aggregate over each isometric group.
        If Not MarcajeIncluyeReglasPct100("", idAsunto) Then
            Return sqlBatch & vbCrLf &
                   "ORDER BY MIN(IFNULL(i.cod_isometrico, '—'))" & vbCrLf &
                   "LIMIT " & limStr
        End If

        ' Adds isometrics matched by rules of 100% or more. UNION removes isometrics that both
        ' branches return, and the join back to isometrics supplies the code used for ordering the
        ' page.
        Return vbCrLf & "SELECT sub.id_isometrico" & vbCrLf &
               "FROM (" & vbCrLf & sqlBatch & vbCrLf &
               "  UNION" & vbCrLf &
               "SELECT u.id_isometrico" & vbCrLf &
               SqlFromUnionesReglaEnd(idAsunto) & vbCrLf &
               "WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL" & vbCrLf &
               "  AND IFNULL(r.porcentaje, 0) >= 100" & filtro & vbCrLf &
               "GROUP BY u.id_isometrico" & vbCrLf &
               ") sub" & vbCrLf &
               "INNER JOIN gstpr_wm_isometricos i" & vbCrLf &
               "  ON i.id_isometrico = sub.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & idAsuStr & vbCrLf &
               "ORDER BY IFNULL(i.cod_isometrico, '—')" & vbCrLf &
               "LIMIT " & limStr
    End Function

    ''' <summary>
    ''' Counts each countable union of the group once, whatever the number of joined batch or
    ''' required rows.
    ''' </summary>
    Private Function SqlExprUnionesSoldar() As String
        Return "COUNT(DISTINCT CASE WHEN " & SqlExprCuentaSoldadasUnion() & " THEN u.id_union END)"
    End Function

    ''' <summary>UNION contable para reglas END: cuenta_soldadas o cuenta_soportes.</summary>
    Public Function SqlExprUnionCuentaEnd(Optional ByVal aliasTu As String = "tu") As String
        ' A null flag counts as 0, so a union with both flags null is not countable.
        Return "(IFNULL(" & aliasTu & ".cuenta_soldadas, 0) = 1 OR IFNULL(" & aliasTu & ".cuenta_soportes, 0) = 1)"
    End Function

    ''' <summary>UNION contable para reglas batch (END): soldadas/soportes y contable CWR.</summary>
    Private Function SqlExprCuentaSoldadasUnion() As String
        ' Besides the tu flags, the union under alias u must be CWR-countable, so the caller must
        ' join both tu and u.
        Return "(" & SqlExprUnionCuentaEnd("tu") & " AND " &
               PorcentajeEndUnionCwr.SqlExprUnionEsContableCwr("u") & ")"
    End Function

    Private Function SqlCountDistinctUnionesEndReq() As String
        Return "COUNT(DISTINCT CASE WHEN " & SqlExprCuentaSoldadasUnion() & " THEN u.id_union END)"
    End Function

    ''' <summary>
    ''' The inner query groups by the full rule key, so fn_pe_end_requeridos is applied per rule.
    ''' The outer query sums those rules per isometric and END, so two rules for one END requiring 2
    ''' and 1 give 3. Rule fields left null act as wildcards in the join with g, and only rules for
    ''' which fn_pe_usa_batch returns 1 take part.
    ''' </summary>
    Private Function SqlAggAmbitoIsometricoReglasBatch(ByVal idAsunto As Integer, ByVal filtro As String) As String
        Dim idAsuStr As String = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        Return vbCrLf &
               "  SELECT sub.id_isometrico, sub.id_end," & vbCrLf &
               "         SUM(sub.cnt) AS total_uniones," & vbCrLf &
               "         SUM(sub.end_req) AS end_requeridos," & vbCrLf &
               "         SUM(sub.end_real) AS end_realizados" & vbCrLf &
               "  FROM (" & vbCrLf &
               "    SELECT u.id_isometrico, r.id_end," & vbCrLf &
               "           COUNT(DISTINCT CASE WHEN " & SqlExprCuentaSoldadasUnion() & " THEN u.id_union END) AS cnt," & vbCrLf &
               "           " & SqlExprEndRequeridosReglaBatch() & " AS end_req," & vbCrLf &
               "           " & SqlExprEndRealizadosReglaBatch() & " AS end_real" & vbCrLf &
               "    FROM dodom_especificacion_porcentaje_end r" & vbCrLf &
               "    INNER JOIN gstpr_wm_uniones u" & vbCrLf &
               "      ON u.f_eliminar IS NULL AND u.f_anular IS NULL" & vbCrLf &
               "    INNER JOIN gstpr_wm_isometricos i" & vbCrLf &
               "      ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & idAsuStr & vbCrLf &
               "    INNER JOIN gstpr_wm_datos_produccion_union p" & vbCrLf &
               "      ON p.id_union = u.id_union AND p.f_eliminar IS NULL" & vbCrLf &
               "     AND p.fecha_soldado IS NOT NULL AND YEAR(p.fecha_soldado) > 1" & vbCrLf &
               "    INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g" & vbCrLf &
               "      ON g.id_union = u.id_union AND g.f_eliminar IS NULL" & vbCrLf &
               "     AND (r.id_especificacion IS NULL OR r.id_especificacion = g.cod_especificacion)" &
               SqlCondReglaTipoUnionCoincide("r", "g") & vbCrLf &
               "     AND (r.id_ubicacion IS NULL OR r.id_ubicacion = g.zona_trabajo)" & vbCrLf &
               "     AND (r.id_diametro IS NULL OR r.id_diametro = g.diametro)" & vbCrLf &
               "    INNER JOIN gstpr_wm_end en ON en.id_end = r.id_end" & vbCrLf &
               "    LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union" & vbCrLf &
               "    LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo" & vbCrLf &
               SqlJoinTecnicoCalidad(idAsunto) & vbCrLf &
               "    LEFT JOIN gstpr_wm_end_requeridos rq" & vbCrLf &
               "      ON rq.id_union = u.id_union AND rq.id_end = r.id_end AND rq.f_eliminar IS NULL" & vbCrLf &
               SqlJoinBatchReglaLeft(idAsunto) & vbCrLf &
               SqlJoinBatchesLiberados(idAsunto, "bl", "bh") & vbCrLf &
               "    WHERE r.f_eliminar IS NULL AND r.id_asunto = " & idAsuStr & vbCrLf &
               "      AND `fn_pe_usa_batch`(r.porcentaje) = 1" & filtro & vbCrLf &
               "    GROUP BY u.id_isometrico, r.id_end, r.id_especificacion, r.id_tipo_union," & vbCrLf &
               "             r.id_ubicacion, r.id_diametro, r.porcentaje" & vbCrLf &
               "  ) sub" & vbCrLf &
               "  GROUP BY sub.id_isometrico, sub.id_end"
    End Function

    ''' <summary>
    ''' Batch-only aggregate. The INNER JOINs to the batch tables keep only unions placed in a batch
    ''' of the rule's END in this matter. Required is the number of distinct EP batches, and done is
    ''' the number of those released.
    ''' </summary>
    Private Function SqlAggAmbitoIsometricoBatch(ByVal idAsunto As Integer, ByVal filtro As String) As String
        Dim idAsuStr As String = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        Return vbCrLf &
               "  SELECT u.id_isometrico, r.id_end," & vbCrLf &
               "         " & SqlExprUnionesSoldar() & " AS total_uniones," & vbCrLf &
               "         " & SqlCountDistinctBatchNoEp("bh") & " AS end_requeridos," & vbCrLf &
               "         " & SqlCountDistinctBatchNoEpLiberado("bh", "bl") & " AS end_realizados" & vbCrLf &
               "  FROM dodom_especificacion_porcentaje_end r" & vbCrLf &
               "  INNER JOIN gstpr_wm_uniones u" & vbCrLf &
               "    ON u.f_eliminar IS NULL AND u.f_anular IS NULL" & vbCrLf &
               "  INNER JOIN gstpr_wm_isometricos i" & vbCrLf &
               "    ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & idAsuStr & vbCrLf &
               "  INNER JOIN gstpr_wm_datos_produccion_union p" & vbCrLf &
               "    ON p.id_union = u.id_union AND p.f_eliminar IS NULL" & vbCrLf &
               "   AND p.fecha_soldado IS NOT NULL AND YEAR(p.fecha_soldado) > 1" & vbCrLf &
               "  INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g" & vbCrLf &
               "    ON g.id_union = u.id_union AND g.f_eliminar IS NULL" & vbCrLf &
               "   AND (r.id_especificacion IS NULL OR r.id_especificacion = g.cod_especificacion)" &
               SqlCondReglaTipoUnionCoincide("r", "g") & vbCrLf &
               "   AND (r.id_ubicacion IS NULL OR r.id_ubicacion = g.zona_trabajo)" & vbCrLf &
               "   AND (r.id_diametro IS NULL OR r.id_diametro = g.diametro)" & vbCrLf &
               "  INNER JOIN gstpr_wm_end en ON en.id_end = r.id_end" & vbCrLf &
               "  LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union" & vbCrLf &
               "  LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo" & vbCrLf &
               SqlJoinTecnicoCalidad(idAsunto) & vbCrLf &
               "  INNER JOIN DodoM_porcentaje_end_batch_union bu ON bu.id_union = u.id_union" & vbCrLf &
               "  INNER JOIN DodoM_porcentaje_end_batch bh" & vbCrLf &
               "    ON bh.id_batch = bu.id_batch AND bh.f_eliminar IS NULL" & vbCrLf &
               "   AND bh.id_asunto = " & idAsuStr & " AND bh.id_end = r.id_end" & vbCrLf &
               SqlJoinBatchesLiberados(idAsunto, "bl", "bh") & vbCrLf &
               "  WHERE r.f_eliminar IS NULL AND r.id_asunto = " & idAsuStr & vbCrLf &
               "    AND `fn_pe_usa_batch`(r.porcentaje) = 1" & filtro & vbCrLf &
               "  GROUP BY u.id_isometrico, r.id_end"
    End Function

    ''' <summary>
    ''' For rules of 100% or more, every countable union is required and the done ones are counted
    ''' by SqlCountDistinctUnionesEndOk. The FROM comes from SqlFromUnionesReglaEnd, which must
    ''' expose the aliases used here and in the filter.
    ''' </summary>
    Private Function SqlAggAmbitoIsometricoPct100(ByVal idAsunto As Integer, ByVal filtro As String) As String
        Return vbCrLf &
               "  SELECT u.id_isometrico, r.id_end," & vbCrLf &
               "         " & SqlExprUnionesSoldar() & " AS total_uniones," & vbCrLf &
               "         COUNT(DISTINCT CASE WHEN " & SqlExprCuentaSoldadasUnion() & " THEN u.id_union END) AS end_requeridos," & vbCrLf &
               "         " & SqlCountDistinctUnionesEndOk() & " AS end_realizados" & vbCrLf &
               SqlFromUnionesReglaEnd(idAsunto) & vbCrLf &
               "  WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL" & vbCrLf &
               "    AND IFNULL(r.porcentaje, 0) >= 100" & filtro & vbCrLf &
               "  GROUP BY u.id_isometrico, r.id_end"
    End Function

    ''' <summary>
    ''' Without the 100% path this delegates to SqlAggBatchPorIsometrico. Otherwise it sums the
    ''' batch-rule and 100% aggregates per isometric and END. UNION ALL keeps identical rows from
    ''' both branches so both are added, and HAVING drops pairs whose requirement and union count
    ''' are both 0.
    ''' </summary>
    Private Function SqlAggAmbitoIsometrico(ByVal idAsunto As Integer, ByVal filtro As String,
                                            ByVal batchNo As String) As String
        If Not MarcajeIncluyeReglasPct100(batchNo, idAsunto) Then
            Return SqlAggBatchPorIsometrico(idAsunto, filtro)
        End If
        Return vbCrLf &
               "  SELECT id_isometrico, id_end," & vbCrLf &
               "         SUM(total_uniones) AS total_uniones," & vbCrLf &
               "         SUM(end_requeridos) AS end_requeridos," & vbCrLf &
               "         SUM(IFNULL(end_realizados, 0)) AS end_realizados" & vbCrLf &
               "  FROM (" & vbCrLf &
               SqlAggAmbitoIsometricoReglasBatch(idAsunto, filtro) & vbCrLf &
               "    UNION ALL" & vbCrLf &
               SqlAggAmbitoIsometricoPct100(idAsunto, filtro) & vbCrLf &
               "  ) combined" & vbCrLf &
               "  GROUP BY id_isometrico, id_end" & vbCrLf &
               "  HAVING SUM(end_requeridos) > 0 OR SUM(total_uniones) > 0"
    End Function

End Module
