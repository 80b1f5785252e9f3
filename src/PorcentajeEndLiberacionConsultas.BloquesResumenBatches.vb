' Loads batch data for one asunto from the database and returns it as DataTables, short warning
' text or resolved ids. CargarBloquesBatchNo groups the batch headers that share a batch number by
' soldador and WPS, and two functions build on its result: TextoAvisoBloquesBatch describes the
' groups and ObtenerBloqueMayoritarioBatch picks the largest one. The summary and listing loaders
' get their SQL text from shared builder functions, filter it through FiltroMarcajeEnd or the
' legacy filter helper, and run it with EjecutarConsulta, binding idAsunto as @a.
' SqlDetalleBatchUnionesBase builds the per-union detail query, with columns and joins chosen by
' its flags. Optional text filters that are blank or whitespace add no condition.
Imports System.Globalization
Imports MySqlConnector

Partial Public Module PorcentajeEndLiberacionConsultas

    ''' <summary>
    ''' Returns one row per batch header with the given batch number, optionally narrowed to one
    ''' cod_end, with the soldador name, the WPS procedure and the count of distinct linked unions.
    ''' A blank batch number returns a DataTable with no columns and no rows.
    ''' </summary>
    Public Function CargarBloquesBatchNo(idAsunto As Integer, batchNo As String, Optional codEnd As String = "") As DataTable
        Dim batchNoU As String = batchNo
        If String.IsNullOrWhiteSpace(batchNoU) Then Return New DataTable()

        Dim filtroEnd As String = ""
        If Not String.IsNullOrWhiteSpace(codEnd) Then
            ' codEnd is trimmed and written into the SQL through SqlLit instead of being bound
            ' like @a and @b.
            filtroEnd = " AND en.cod_end = " & SqlLit(codEnd.Trim())
        End If

        ' The LEFT JOIN to the batch unions keeps headers with no linked unions, and COUNT
        ' DISTINCT gives them 0. en.orden is in the GROUP BY so it can drive the ORDER BY, and the
        ' cast to unsigned makes '10' sort after '9'.
        Return EjecutarConsulta(
            "SELECT bh.id_batch, bh.batch_no_ep, en.cod_end, bh.id_soldador, bh.id_wps, " &
            "TRIM(CONCAT(IFNULL(e.apellidos,''), ', ', IFNULL(e.nombre,''))) AS soldador, " &
            "IFNULL(w.procedimiento, '') AS wps, " &
            "COUNT(DISTINCT bu.id_union) AS uniones " &
            "FROM DodoM_porcentaje_end_batch bh " &
            "INNER JOIN gstpr_wm_end en ON en.id_end = bh.id_end " &
            "LEFT JOIN empleados e ON e.cod_empleado = bh.id_soldador " &
            "LEFT JOIN gstpr_calidad_wps w ON w.id_wps = bh.id_wps AND w.f_eliminar IS NULL " &
            "LEFT JOIN DodoM_porcentaje_end_batch_union bu ON bu.id_batch = bh.id_batch " &
            "WHERE bh.id_asunto = @a AND bh.f_eliminar IS NULL AND bh.batch_no_ep = @b" & filtroEnd &
            " GROUP BY bh.id_batch, bh.batch_no_ep, en.cod_end, bh.id_soldador, bh.id_wps, " &
            "soldador, wps, en.orden " &
            "ORDER BY CAST(en.orden AS UNSIGNED), en.cod_end, bh.id_soldador, wps",
            Sub(c)
                c.Parameters.AddWithValue("@a", idAsunto)
                c.Parameters.AddWithValue("@b", batchNoU)
            End Sub, 0)
    End Function

    ''' <summary>
    ''' Returns an empty string for a null table or for one with at most one row, so text is
    ''' produced only when a batch number is split across two or more soldador/WPS blocks.
    ''' </summary>
    Public Function TextoAvisoBloquesBatch(dtBloques As DataTable) As String
        If dtBloques Is Nothing OrElse dtBloques.Rows.Count <= 1 Then Return ""

        Dim lineas As New List(Of String)
        For Each r As DataRow In dtBloques.Rows
            Dim sol As String = Convert.ToString(r("soldador"), CultureInfo.InvariantCulture).Trim()
            ' Falls back to '#' followed by id_soldador when the name text is blank.
            If String.IsNullOrWhiteSpace(sol) Then sol = "#" & Convert.ToString(r("id_soldador"), CultureInfo.InvariantCulture)
            Dim wps As String = Convert.ToString(r("wps"), CultureInfo.InvariantCulture).Trim()
            Dim n As Integer = Convert.ToInt32(r("uniones"), CultureInfo.InvariantCulture)
            ' Each entry reads "<soldador> · <wps> (3 u.)", and the separator and WPS are left out
            ' when the WPS is blank.
            lineas.Add(sol & If(String.IsNullOrWhiteSpace(wps), "", " · " & wps) & " (" & n.ToString(CultureInfo.InvariantCulture) & " u.)")
        Next

        ' The batch number is read from the first row only; the other rows carry the same value
        ' because CargarBloquesBatchNo filters on batch_no_ep.
        Return "Varios soldadores/WPS en batch " &
               Convert.ToString(dtBloques.Rows(0)("batch_no_ep"), CultureInfo.InvariantCulture).Trim() & ": " &
               String.Join(" | ", lineas)
    End Function

    ''' <summary>
    ''' Returns (id_soldador, id_wps) of the block with the most unions for the batch number, or (0,
    ''' 0) when no header matches.
    ''' </summary>
    Public Function ObtenerBloqueMayoritarioBatch(idAsunto As Integer, batchNo As String, Optional codEnd As String = "") As (Integer, Integer)
        Dim dt As DataTable = CargarBloquesBatchNo(idAsunto, batchNo, codEnd)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return (0, 0)

        Dim bestSol As Integer = 0
        Dim bestWps As Integer = 0
        ' best starts at -1, so the first row is always taken, even when it has 0 unions.
        Dim best As Integer = -1

        For Each r As DataRow In dt.Rows
            Dim n As Integer = Convert.ToInt32(r("uniones"), CultureInfo.InvariantCulture)
            ' On a tie the earlier row in query order is kept, unless the kept row has soldador 0.
            ' For example, rows (sol 0, 5 u.) then (sol 12, 5 u.) end with soldador 12, because
            ' the second row matches best while bestSol is still 0.
            If n > best OrElse (n = best AndAlso bestSol = 0) Then
                best = n
                bestSol = Convert.ToInt32(r("id_soldador"), CultureInfo.InvariantCulture)
                bestWps = Convert.ToInt32(r("id_wps"), CultureInfo.InvariantCulture)
            End If
        Next

        Return (bestSol, bestWps)
    End Function

    ''' <summary>
    ''' Resolves a batch number to one id_batch. It returns 0 when nothing matches or the batch
    ''' number is blank, returns the id when exactly one header matches, and returns -1 when several
    ''' match, so callers can tell "not found" from "ambiguous".
    ''' </summary>
    Public Function ResolverIdBatchUnico(idAsunto As Integer, batchNo As String, Optional codEnd As String = "") As Integer
        Dim batchNoU As String = batchNo
        If String.IsNullOrWhiteSpace(batchNoU) Then Return 0

        ' The END table is LEFT JOINed here, so without a codEnd filter a header counts even when
        ' its id_end has no END row. With a codEnd filter, the WHERE condition on en.cod_end drops
        ' such headers.
        Dim dtB As DataTable = EjecutarConsulta(
            "SELECT bh.id_batch FROM DodoM_porcentaje_end_batch bh " &
            "LEFT JOIN gstpr_wm_end en ON en.id_end = bh.id_end " &
            "WHERE bh.id_asunto = @a AND bh.f_eliminar IS NULL AND bh.batch_no_ep = @b" &
            If(String.IsNullOrWhiteSpace(codEnd), "", " AND en.cod_end = " & SqlLit(codEnd.Trim())),
            Sub(c)
                c.Parameters.AddWithValue("@a", idAsunto)
                c.Parameters.AddWithValue("@b", batchNoU)
            End Sub, 0)

        If dtB.Rows.Count = 0 Then Return 0
        If dtB.Rows.Count = 1 Then Return Convert.ToInt32(dtB.Rows(0)("id_batch"), CultureInfo.InvariantCulture)
        Return -1
    End Function

    ''' <summary>
    ''' Passes an empty batch number both to the legacy filter builder and to
    ''' SqlTotalesEnsayoMarcaje, so the totals are not limited to one batch.
    ''' </summary>
    Public Function CargarResumenLiberacionGlobal(idAsunto As Integer, Optional idContratoUnidad As Integer = 0, Optional codIsometrico As String = "", Optional codEnd As String = "") As DataTable
        Dim sqlF As String = FiltrosMarcajeSqlLegacy(idContratoUnidad, codIsometrico, "", codEnd, idAsunto)
        Return EjecutarConsulta(SqlTotalesEnsayoMarcaje(idAsunto, sqlF, ""), Sub(c) c.Parameters.AddWithValue("@a", idAsunto), 0)
    End Function

    ''' <summary>
    ''' An explicit fm is combined with the loose arguments by ResolverFiltroMarcaje. batchNo goes
    ''' both into that filter and directly to SqlTotalesEnsayoMarcaje.
    ''' </summary>
    Public Function CargarTotalesEnsayoMarcaje(idAsunto As Integer, Optional idContratoUnidad As Integer = 0, Optional codIsometrico As String = "", Optional codEnd As String = "", Optional batchNo As String = "", Optional fm As FiltroMarcajeEnd = Nothing) As DataTable
        Dim filtro As FiltroMarcajeEnd = ResolverFiltroMarcaje(idAsunto, fm, idContratoUnidad, codIsometrico, batchNo, codEnd)
        Return EjecutarConsulta(SqlTotalesEnsayoMarcaje(idAsunto, FiltrosMarcajeSql(filtro), batchNo), Sub(c) c.Parameters.AddWithValue("@a", idAsunto), 0)
    End Function

    Public Function CargarListadoBatches(idAsunto As Integer, Optional idContratoUnidad As Integer = 0, Optional codIsometrico As String = "", Optional codEnd As String = "", Optional batchNo As String = "") As DataTable
        Return EjecutarConsulta(SqlListadoBatchesRapido(idAsunto, idContratoUnidad, codIsometrico, codEnd, batchNo, ""),
            Sub(c) c.Parameters.AddWithValue("@a", idAsunto), 0)
    End Function

    ''' <summary>
    ''' Runs two queries in order: first the cod_end list for the asunto, then the counts per state
    ''' and END. PivotResumenBatchTotal then spreads the counts over the cod_end list.
    ''' </summary>
    Public Function CargarResumenTotalesBatchGlobal(idAsunto As Integer) As DataTable
        Dim codEndsAsunto As List(Of String) = CargarCodEndsBatchAsunto(idAsunto)
        Dim dtConteos As DataTable = EjecutarConsulta(SqlConteosBatchPorEstadoYEnd(idAsunto), Sub(c) c.Parameters.AddWithValue("@a", idAsunto), 0)
        Return PivotResumenBatchTotal(codEndsAsunto, dtConteos)
    End Function

    ''' <summary>
    ''' Trims each cod_end and drops blank ones. Duplicates are not removed here, and the list keeps
    ''' the query's row order.
    ''' </summary>
    Private Function CargarCodEndsBatchAsunto(idAsunto As Integer) As List(Of String)
        Dim codEnds As New List(Of String)
        Dim dt As DataTable = EjecutarConsulta(SqlCodEndsBatchAsunto(idAsunto), Sub(c) c.Parameters.AddWithValue("@a", idAsunto), 0)
        For Each r As DataRow In dt.Rows
            Dim codEnd As String = Convert.ToString(r("cod_end"), CultureInfo.InvariantCulture).Trim()
            If Not String.IsNullOrWhiteSpace(codEnd) Then codEnds.Add(codEnd)
        Next
        Return codEnds
    End Function

    ''' <summary>
    ''' grupoEstado is turned into a condition on ep_s.estado_batch_cod, so that alias must exist in
    ''' the SQL that SqlListadoBatchesGlobal produces.
    ''' </summary>
    Public Function CargarListadoBatchesGlobal(idAsunto As Integer, Optional grupoEstado As String = "", Optional codEnd As String = "") As DataTable
        Return EjecutarConsulta(SqlListadoBatchesGlobal(idAsunto, FiltroEstadoBatchGlobal(grupoEstado, "ep_s.estado_batch_cod"), codEnd),
            Sub(c) c.Parameters.AddWithValue("@a", idAsunto), 0)
    End Function

    ''' <summary>
    ''' Detail rows for one batch in panel form. A blank batch number returns a DataTable with no
    ''' columns, and a positive idBatch takes precedence over the batch number inside the builder.
    ''' </summary>
    Public Function CargarDetalleUnionesBatchGlobal(idAsunto As Integer, batchNo As String, Optional codEnd As String = "", Optional idBatch As Integer = 0) As DataTable
        Dim batchNoU As String = batchNo
        If String.IsNullOrWhiteSpace(batchNoU) Then Return New DataTable()

        ' The filter holds only IdAsunto, so codEnd reaches the SQL through the builder's fill-in
        ' step rather than through the caller.
        Dim dt As DataTable = EjecutarConsulta(SqlDetalleBatchUnionesBase(idAsunto, batchNoU.Trim(), codEnd, "", New FiltroMarcajeEnd() With {.IdAsunto = idAsunto}, soloSugeridas:=False, soloBatchPend:=False, soloPanel:=True, idBatch:=idBatch),
            Sub(c) c.Parameters.AddWithValue("@a", idAsunto), 0)

        ' An empty result is returned as it is. Its columns are kept, which the column-less early
        ' return above does not do.
        If dt.Rows.Count = 0 Then Return dt

        Dim dv As DataView = dt.DefaultView
        ' The in-memory order puts cod_isometrico before posicion_en_batch, unlike the SQL ORDER
        ' BY. ToTable returns a new table in the view's order.
        dv.Sort = "sugerida DESC, cod_isometrico, posicion_en_batch, cod_union"
        Return dv.ToTable()
    End Function

    ''' <summary>
    ''' The same panel query as CargarDetalleUnionesBatchGlobal, but it has no idBatch, so it always
    ''' filters by batch number.
    ''' </summary>
    Private Function SqlDetalleBatchUnionesPanel(idAsunto As Integer, batchNo As String, codEnd As String) As String
        Return SqlDetalleBatchUnionesBase(idAsunto, batchNo, codEnd, "", New FiltroMarcajeEnd() With {.IdAsunto = idAsunto}, soloSugeridas:=False, soloBatchPend:=False, soloPanel:=True)
    End Function

    Private Function SqlDetalleBatchUnionesBase(idAsunto As Integer, batchNo As String, codEnd As String, codIsometrico As String,
                                                 f As FiltroMarcajeEnd, soloSugeridas As Boolean, soloBatchPend As Boolean,
                                                 soloPanel As Boolean, Optional idBatch As Integer = 0, Optional limiteFilas As Integer = 0) As String
        Dim sa As String = idAsunto.ToString(CultureInfo.InvariantCulture)
        ' Without f, a filter is built from the loose arguments. With f, codEnd and codIsometrico
        ' fill only its blank fields, so values already set in f win.
        If f Is Nothing Then f = New FiltroMarcajeEnd() With {.IdAsunto = idAsunto, .CodIsometrico = codIsometrico, .CodEnd = codEnd, .BatchNo = batchNo}
        If Not String.IsNullOrWhiteSpace(codEnd) AndAlso String.IsNullOrWhiteSpace(f.CodEnd) Then f.CodEnd = codEnd
        If Not String.IsNullOrWhiteSpace(codIsometrico) AndAlso String.IsNullOrWhiteSpace(f.CodIsometrico) Then
            f.CodIsometrico = codIsometrico
        End If

        Dim filtroBatch As String = ""
        ' idBatch takes precedence over the batch number. For example, idBatch 42 adds " AND
        ' bh.id_batch = 42", and batchNo is then ignored.
        If idBatch > 0 Then
            filtroBatch = " AND bh.id_batch = " & idBatch.ToString(CultureInfo.InvariantCulture)
        ElseIf Not String.IsNullOrWhiteSpace(batchNo) Then
            filtroBatch = " AND bh.batch_no_ep = " & SqlLit(batchNo.Trim())
        End If

        Dim sqlF As String = FiltrosMarcajeSql(f)
        Dim sqlPend As String = ""
        ' With soloBatchPend, a batch is excluded when the liberated-batch subquery finds a row
        ' for its id_batch and id_end.
        If soloBatchPend Then sqlPend = " AND NOT EXISTS (" & SqlSubqueryBatchLiberado("bh.id_batch", "bh.id_end") & ")"
        Dim selExtraPanel As String = ""
        Dim selExtraDetalle As String = ""
        ' Detail mode adds classification and batch columns. Each fragment ends with a comma
        ' because the fixed batch_no_ep column comes next.
        If Not soloPanel Then
            selExtraPanel = vbCrLf &
                "  l.linea AS cod_linea," & vbCrLf &
                "  IFNULL(esp.cod_especificacion, '—') AS especificacion," & vbCrLf &
                "  IFNULL(tu.tipo_union, '—') AS tipo_union," & vbCrLf &
                "  IFNULL(ub.cod_ubicacion, '—') AS zona," & vbCrLf &
                "  IFNULL(dia.diametro_pulgadas, '—') AS diametro," & vbCrLf &
                "  IFNULL(sch.`schedule`, '—') AS schedule," & vbCrLf &
                "  bh.id_soldador," & vbCrLf &
                "  bh.id_wps," & vbCrLf &
                "  bh.uniones_asignadas," & vbCrLf &
                "  bh.tamano_bloque," & vbCrLf &
                "  IFNULL(bh.ensayo_realizado, 0) AS ensayo_realizado,"
            ' These columns use the aliases w_bh, w_prod and p, which are joined only in the
            ' non-panel branch of the FROM clause.
            selExtraDetalle = vbCrLf &
                "  bh.id_batch," & vbCrLf &
                "  " & SqlExprCodSoldadorDetalle("p", "bh.id_soldador") & " AS cod_soldado," & vbCrLf &
                "  IFNULL(w_bh.procedimiento, '') AS wps_batch," & vbCrLf &
                "  IFNULL(w_prod.procedimiento, '') AS wps_produccion," & vbCrLf &
                "  IFNULL(NULLIF(p.wps, 0), 0) AS id_wps_prod," & vbCrLf &
                "  " & SqlExprIdSoldador("p") & " AS n_soldador_prod," & vbCrLf &
                "  " & SqlExprFMarcadoEnd("u.id_union", "en.id_end") & " AS f_marcado," & vbCrLf &
                "  " & SqlExprAvisoProduccionBatch("bh", "p", "w_bh", "w_prod", idAsunto) & " AS aviso_produccion,"
        Else
            ' Panel mode shows the production soldador and WPS through e_prod and w_prod, and
            ' returns NULL for a fecha_soldado whose year is below 2.
            selExtraDetalle = vbCrLf &
                "  IFNULL(NULLIF(p.soldador1, 0), 0) AS n_soldador_prod," & vbCrLf &
                "  TRIM(CONCAT(IFNULL(e_prod.apellidos,''), ', ', IFNULL(e_prod.nombre,''))) AS soldador_prod," & vbCrLf &
                "  IFNULL(w_prod.procedimiento, '') AS wps_produccion," & vbCrLf &
                "  CASE WHEN p.fecha_soldado IS NULL OR YEAR(IFNULL(p.fecha_soldado,'1900-01-01')) < 2 THEN NULL" & vbCrLf &
                "       ELSE p.fecha_soldado END AS fecha_soldado,"
        End If
        Dim sqlIsoMatch As String = ""
        Dim sqlSub As String = ""
        ' By default only the header's recommended union is marked as sugerida.
        Dim selSug As String = "IF(u.id_union = bh.id_union_ensayo_recomendada, 1, 0) AS sugerida, " &
            "IF(u.id_union = bh.id_union_ensayo_recomendada, 'Sugerida', '') AS sugerencia"

        ' With soloSugeridas, a row is also marked when it ranks first in the isometric suggestion
        ' subquery. sqlIsoMatch then keeps only marked rows.
        If soloSugeridas Then
            sqlSub = vbCrLf & "LEFT JOIN " & SqlSubquerySugerenciaIsometrica(idAsunto) & " sug_iso" & vbCrLf &
                "  ON sug_iso.id_batch = bh.id_batch AND sug_iso.id_union = u.id_union"
            selSug = "IF(IFNULL(sug_iso.rn_iso, 0) = 1 OR u.id_union = bh.id_union_ensayo_recomendada, 1, 0) AS sugerida, " &
                "IF(IFNULL(sug_iso.rn_iso, 0) = 1 OR u.id_union = bh.id_union_ensayo_recomendada, 'Sugerida', '') AS sugerencia"
            sqlIsoMatch = " AND (IFNULL(sug_iso.rn_iso, 0) = 1 OR u.id_union = bh.id_union_ensayo_recomendada)"
        End If

        ' Column order is the base columns, then the extra fragments, then batch, remesa, informe,
        ' estado and suggestion columns. The INNER JOIN to production data drops unions without a
        ' fecha_soldado whose year is above 1. The second join set is chosen by soloPanel and must
        ' match the aliases used in selExtraDetalle.
        Return vbCrLf & "SELECT" & vbCrLf &
            "  u.id_union," & vbCrLf &
            "  en.id_end," & vbCrLf &
            "  i.cod_isometrico," & vbCrLf &
            "  u.cod_union," & vbCrLf &
            "  en.cod_end," & vbCrLf &
            "  bh.porcentaje," &
            selExtraPanel &
            selExtraDetalle & vbCrLf &
            "  bh.batch_no_ep," & vbCrLf &
            "  bu.posicion_en_batch," & vbCrLf &
            "  " & SqlSubqueryRemesaUnionEnd("u.id_union", "bh.id_end") & " AS remesa," & vbCrLf &
            "  " & SqlSubqueryInformeUnionEnd("u.id_union", "bh.id_end") & " AS informe," & vbCrLf &
            "  " & SqlExprEstadoEndUnion("u.id_union", "bh.id_end") & " AS estado_end," & vbCrLf &
            "  " & selSug & vbCrLf &
            "FROM DodoM_porcentaje_end_batch bh" & vbCrLf &
            "INNER JOIN DodoM_porcentaje_end_batch_union bu ON bu.id_batch = bh.id_batch" & vbCrLf &
            "INNER JOIN gstpr_wm_uniones u" & vbCrLf &
            "  ON u.id_union = bu.id_union AND u.f_eliminar IS NULL AND u.f_anular IS NULL" & vbCrLf &
            "INNER JOIN gstpr_wm_isometricos i" & vbCrLf &
            "  ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & sa & vbCrLf &
            "INNER JOIN gstpr_wm_end en ON en.id_end = bh.id_end" & vbCrLf &
            "INNER JOIN gstpr_wm_datos_produccion_union p" & vbCrLf &
            "  ON p.id_union = u.id_union AND p.f_eliminar IS NULL" & vbCrLf &
            " AND p.fecha_soldado IS NOT NULL AND YEAR(p.fecha_soldado) > 1" & vbCrLf &
            "LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g" & vbCrLf &
            "  ON g.id_union = u.id_union AND g.f_eliminar IS NULL" & vbCrLf &
            "LEFT JOIN gstpr_wm_uniones_especificacion esp ON esp.id_especificacion = g.cod_especificacion" & vbCrLf &
            "LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union" & vbCrLf &
            "LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo" & vbCrLf &
            "LEFT JOIN gstpr_iso_diametros dia ON dia.id_diametro = g.diametro" & vbCrLf &
            "LEFT JOIN gstpr_iso_schedule sch ON sch.id_schedule = g.schedule AND sch.f_eliminar IS NULL" & vbCrLf &
            "LEFT JOIN gstpr_wm_datos_caracteristicas_isometrico_generales gi" & vbCrLf &
            "  ON gi.id_isometrico = i.id_isometrico AND gi.f_eliminar IS NULL" & vbCrLf &
            "LEFT JOIN gstpr_iso_linea l ON l.id_linea = gi.linea AND l.f_eliminar IS NULL" & vbCrLf &
            If(soloPanel,
               vbCrLf & "LEFT JOIN gstpr_calidad_wps w_prod ON w_prod.id_wps = p.wps AND w_prod.f_eliminar IS NULL" & vbCrLf &
               "LEFT JOIN empleados e_prod ON e_prod.cod_empleado = p.soldador1",
               If(Not soloPanel,
                  vbCrLf & "LEFT JOIN empleados e_bh ON e_bh.cod_empleado = bh.id_soldador" & vbCrLf &
                  "LEFT JOIN gstpr_calidad_wps w_bh ON w_bh.id_wps = bh.id_wps AND w_bh.f_eliminar IS NULL" & vbCrLf &
                  "LEFT JOIN gstpr_calidad_wps w_prod ON w_prod.id_wps = p.wps AND w_prod.f_eliminar IS NULL",
                  "")) & sqlSub & vbCrLf &
            "WHERE bh.id_asunto = " & sa & " AND bh.f_eliminar IS NULL" & filtroBatch & sqlF & sqlPend & sqlIsoMatch & vbCrLf &
            "ORDER BY sugerida DESC, bu.posicion_en_batch, i.cod_isometrico, u.cod_union" & SqlLimitFilas(limiteFilas)
    End Function

    ''' <summary>
    ''' Keeps one row per (id_union, id_end): the row whose estado_end has the highest rank. Unknown
    ''' states rank 0, like sin_marcar, and on equal rank the first row seen stays. For example,
    ''' marcado then liberado keeps liberado, and informe then rechazado keeps informe, because both
    ''' rank 3.
    ''' </summary>
    Private Function DedupDetallePorUnionEnd(dt As DataTable) As DataTable
        ' A table with 0 or 1 rows is returned as the same instance, not a copy.
        If dt.Rows.Count <= 1 Then Return dt

        Dim mejorPorUnionEnd As New Dictionary(Of String, DataRow)(StringComparer.Ordinal)
        Dim rank As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase) From {
            {"sin_marcar", 0}, {"marcado", 1}, {"remesa", 2}, {"informe", 3}, {"informe_rechazado", 3}, {"rechazado", 3}, {"liberado", 4}
        }

        For Each row As DataRow In dt.Rows
            Dim key As String = Convert.ToString(row("id_union"), CultureInfo.InvariantCulture) & "|" &
                                Convert.ToString(row("id_end"), CultureInfo.InvariantCulture)
            Dim estado As String = Convert.ToString(row("estado_end"), CultureInfo.InvariantCulture).Trim().ToLowerInvariant()
            ' On a miss TryGetValue sets score to 0, which gives the lowest rank.
            Dim score = 0 : rank.TryGetValue(estado, score)

            If Not mejorPorUnionEnd.ContainsKey(key) Then
                mejorPorUnionEnd(key) = row
            Else
                Dim estAct As String = Convert.ToString(mejorPorUnionEnd(key)("estado_end"), CultureInfo.InvariantCulture).Trim().ToLowerInvariant()
                Dim scoreAct = 0 : rank.TryGetValue(estAct, scoreAct)
                If score > scoreAct Then mejorPorUnionEnd(key) = row
            End If
        Next

        ' Clone copies only the schema, and ImportRow copies each kept row's values into the new
        ' table.
        Dim dtOut As DataTable = dt.Clone()
        For Each kv As KeyValuePair(Of String, DataRow) In mejorPorUnionEnd
            dtOut.ImportRow(kv.Value)
        Next

        Return dtOut
    End Function

    Public Function CargarResumenBatchPorAmbito(idAsunto As Integer, Optional idContratoUnidad As Integer = 0, Optional codIsometrico As String = "", Optional codEnd As String = "", Optional batchNo As String = "") As DataTable
        ' The ambito defaults to ISOMETRICO and is replaced by the non-null, upper-cased value
        ' from the first row of CargarEstadoRuntime.
        Dim ambito As String = "ISOMETRICO"
        Dim dt As DataTable = CargarEstadoRuntime(idAsunto)
        If dt.Rows.Count > 0 AndAlso Not dt.Rows(0).IsNull("ambito") Then
            ambito = Convert.ToString(dt.Rows(0)("ambito"), CultureInfo.InvariantCulture).Trim().ToUpperInvariant()
        End If

        ' Unlike CargarResumenLiberacionGlobal, the legacy filter here receives batchNo.
        Dim sqlF As String = FiltrosMarcajeSqlLegacy(idContratoUnidad, codIsometrico, batchNo, codEnd, idAsunto)
        Return EjecutarConsulta(SqlResumenBatchPorAmbito(idAsunto, ambito, sqlF), Sub(c) c.Parameters.AddWithValue("@a", idAsunto), 0)
    End Function

    ''' <summary>
    ''' Summarises unions by especificacion, tipo_union, zona, diametro, END and percentage, with
    ''' required and completed END counts. The first SELECT covers rules for which fn_pe_usa_batch
    ''' returns 1 and joins batch and liberated-batch data.
    ''' </summary>
    Public Function CargarResumenPorClasificacion(idAsunto As Integer, Optional idContratoUnidad As Integer = 0, Optional codIsometrico As String = "", Optional codEnd As String = "", Optional batchNo As String = "", Optional fm As FiltroMarcajeEnd = Nothing) As DataTable
        Dim sa As String = idAsunto.ToString(CultureInfo.InvariantCulture)
        Dim f As FiltroMarcajeEnd = ResolverFiltroMarcaje(idAsunto, fm, idContratoUnidad, codIsometrico, batchNo, codEnd)
        Dim sqlF As String = FiltrosMarcajeSql(f)

        Dim sql As String =
            vbCrLf & "SELECT" & vbCrLf &
            "  IFNULL(esp.cod_especificacion, '—') AS especificacion," & vbCrLf &
            "  IFNULL(tu.tipo_union, '—') AS tipo_union," & vbCrLf &
            "  IFNULL(ub.cod_ubicacion, '—') AS zona," & vbCrLf &
            "  IFNULL(dia.diametro_pulgadas, '—') AS diametro," & vbCrLf &
            "  en.cod_end," & vbCrLf &
            "  r.porcentaje," & vbCrLf &
            "  COUNT(DISTINCT u.id_union) AS uniones," & vbCrLf &
            "  " & SqlExprEndRequeridosReglaBatch() & " AS end_requeridos," & vbCrLf &
            "  " & SqlExprEndRealizadosReglaBatch() & " AS end_realizados" & vbCrLf &
            SqlFromUnionesReglaEnd(idAsunto) & vbCrLf &
            SqlJoinBatchReglaLeft(idAsunto) & vbCrLf &
            SqlJoinBatchesLiberados(idAsunto, "bl", "bh") & vbCrLf &
            "WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL" & vbCrLf &
            "  AND `fn_pe_usa_batch`(r.porcentaje) = 1" & sqlF & vbCrLf &
            "GROUP BY r.id_especificacion, esp.cod_especificacion, r.id_tipo_union, tu.tipo_union," & vbCrLf &
            "         r.id_ubicacion, ub.cod_ubicacion, r.id_diametro, dia.diametro_pulgadas," & vbCrLf &
            "         r.id_end, en.cod_end, r.porcentaje"

        ' When MarcajeIncluyeReglasPct100 holds, rules of 100% or more are appended. For these
        ' every union is required, so end_requeridos equals the union count. UNION ALL matches
        ' columns by position, so both SELECT lists must stay in the same order.
        If MarcajeIncluyeReglasPct100(batchNo, idAsunto) Then
            sql &= vbCrLf & "UNION ALL" & vbCrLf &
                "SELECT" & vbCrLf &
                "  IFNULL(esp.cod_especificacion, '—') AS especificacion," & vbCrLf &
                "  IFNULL(tu.tipo_union, '—') AS tipo_union," & vbCrLf &
                "  IFNULL(ub.cod_ubicacion, '—') AS zona," & vbCrLf &
                "  IFNULL(dia.diametro_pulgadas, '—') AS diametro," & vbCrLf &
                "  en.cod_end," & vbCrLf &
                "  r.porcentaje," & vbCrLf &
                "  COUNT(DISTINCT u.id_union) AS uniones," & vbCrLf &
                "  COUNT(DISTINCT u.id_union) AS end_requeridos," & vbCrLf &
                "  " & SqlCountDistinctUnionesEndOk() & " AS end_realizados" & vbCrLf &
                SqlFromUnionesReglaEnd(idAsunto) & vbCrLf &
                "WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL" & vbCrLf &
                "  AND IFNULL(r.porcentaje, 0) >= 100" & sqlF & vbCrLf &
                "GROUP BY r.id_especificacion, esp.cod_especificacion, r.id_tipo_union, tu.tipo_union," & vbCrLf &
                "         r.id_ubicacion, ub.cod_ubicacion, r.id_diametro, dia.diametro_pulgadas," & vbCrLf &
                "         r.id_end, en.cod_end, r.porcentaje"
        End If

        ' This ORDER BY applies to the combined result and uses the output aliases.
        sql &= vbCrLf & "ORDER BY especificacion, tipo_union, zona, diametro, cod_end, porcentaje"

        Return EjecutarConsulta(sql, Sub(c) c.Parameters.AddWithValue("@a", idAsunto), 0)
    End Function

    ''' <summary>
    ''' A blank batch number returns an empty table. Otherwise the trimmed batch number is passed
    ''' with fm Nothing, so the filter is built only from the loose arguments.
    ''' </summary>
    Public Function CargarResumenClasificacionBatch(idAsunto As Integer, batchNo As String, Optional idContratoUnidad As Integer = 0, Optional codIsometrico As String = "", Optional codEnd As String = "") As DataTable
        Dim batchNoU As String = batchNo
        If String.IsNullOrWhiteSpace(batchNoU) Then Return New DataTable()
        Return CargarResumenPorClasificacion(idAsunto, idContratoUnidad, codIsometrico, codEnd, batchNoU.Trim(), Nothing)
    End Function

End Module
