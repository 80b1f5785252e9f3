' Resolves which staging tables and GROUP_1/GROUP_2 columns apply to an asunto, keeping both
' answers in dictionaries guarded by one shared lock, and decides from a marcaje detail grid
' whether wdump or UT/RX group data still has to be fetched. It also writes per-row production
' warnings and completes the grid with live required END rows. In that completion, the grid's
' unions are gathered, their required ENDs are loaded in chunks and matched by (union, END), and
' the status of every matched requirement is loaded in one batched pass. The changes are then
' written inside a single BeginLoadData/EndLoadData block.
Imports System.Globalization
Imports MySqlConnector

Partial Public Module PorcentajeEndLiberacionConsultas

    ''' <summary>
    ''' Looks in the per-asunto cache under the lock, and on a miss queries the config row outside
    ''' the lock, so two threads can both query and the later assignment wins. Entries are never
    ''' refreshed here once stored.
    ''' </summary>
    Private Function ObtenerTablasStagingWdump(idAsunto As Integer) As (csv As String, ids As String)
        SyncLock _cacheStagingWdumpLock
            Dim enCache As (csv As String, ids As String) = Nothing
            If _cacheStagingWdump.TryGetValue(idAsunto, enCache) Then
                Return enCache
            End If
        End SyncLock
        Dim tablaCsv As String = ""
        Dim tablaIds As String = ""
        Dim dt = EjecutarConsulta(
            "SELECT tabla_staging_csv, tabla_staging_ids FROM DodoM_asunto_porcentaje_end_config WHERE id_asunto = @a",
            Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto), 0)
        ' A missing config row, a NULL column and a blank value all end in the same default names
        ' below.
        If dt.Rows.Count > 0 Then
            If dt.Rows(0).IsNull("tabla_staging_csv") = False Then
                tablaCsv = Convert.ToString(dt.Rows(0)("tabla_staging_csv"), CultureInfo.InvariantCulture).Trim()
            End If
            If dt.Rows(0).IsNull("tabla_staging_ids") = False Then
                tablaIds = Convert.ToString(dt.Rows(0)("tabla_staging_ids"), CultureInfo.InvariantCulture).Trim()
            End If
        End If
        ' Both defaults are applied independently, so a row with only tabla_staging_csv set still
        ' gets the default ids table.
        If String.IsNullOrWhiteSpace(tablaCsv) Then tablaCsv = "DodoM_import_pm25_005_wdump_csv"
        If String.IsNullOrWhiteSpace(tablaIds) Then tablaIds = "DodoM_import_pm25_005_wdump_ids"
        SyncLock _cacheStagingWdumpLock
            _cacheStagingWdump(idAsunto) = (tablaCsv, tablaIds)
        End SyncLock
        Return (tablaCsv, tablaIds)
    End Function

    ''' <summary>
    ''' Returns the column names exactly as the schema stores them, or "" for each one that is
    ''' absent. Example: a table whose only matching column is Group_1 yields ("Group_1", ""). Blank
    ''' input returns ("", "") without touching the cache or the database.
    ''' </summary>
    Private Function ResolverColumnasGrupoWdump(tablaCsv As String) As (g1 As String, g2 As String)
        Dim tbl As String = If(tablaCsv, "").Trim()
        If tbl = "" Then Return ("", "")

        ' Shares the staging lock but uses a separate dictionary keyed by the trimmed table name,
        ' and an empty result is cached like any other.
        SyncLock _cacheStagingWdumpLock
            Dim enCache As (g1 As String, g2 As String) = Nothing
            If _cacheWdumpGrupos.TryGetValue(tbl, enCache) Then
                Return enCache
            End If
        End SyncLock

        Dim g1 As String = ""
        Dim g2 As String = ""
        Dim cx As New Conexion(Nothing)
        Try
            If Not cx.IsOpen() Then cx.AbrirConexion(False)
            ' Returning here skips the cache store, so a later call retries the lookup, while the
            ' Finally block still closes the connection.
            If cx.conexion Is Nothing OrElse Not cx.IsOpen() Then Return ("", "")
            ' DATABASE() limits the lookup to the schema the connection is currently using.
            Using cmd As New MySqlConnector.MySqlCommand(
                "SELECT COLUMN_NAME FROM information_schema.COLUMNS " &
                "WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @t " &
                "AND UPPER(COLUMN_NAME) IN ('GROUP_1', 'GROUP_2')", cx.conexion)
                cmd.Parameters.AddWithValue("@t", tbl)
                Using rd As MySqlConnector.MySqlDataReader = cmd.ExecuteReader()
                    While rd.Read()
                        Dim n As String = Convert.ToString(rd(0), CultureInfo.InvariantCulture)
                        ' The match ignores case but keeps the stored spelling, so callers can
                        ' quote the name exactly.
                        If String.Equals(n, "GROUP_1", StringComparison.OrdinalIgnoreCase) Then g1 = n
                        If String.Equals(n, "GROUP_2", StringComparison.OrdinalIgnoreCase) Then g2 = n
                    End While
                End Using
            End Using
        Finally
            cx.CerrarConexion()
        End Try

        Dim resultado = (g1, g2)
        SyncLock _cacheStagingWdumpLock
            _cacheWdumpGrupos(tbl) = resultado
        End SyncLock
        Return resultado
    End Function

    ''' <summary>
    ''' The fragment begins with a line break and assumes the outer query aliases the union table as
    ''' u. LEFT JOINs keep unions that have no live configuration (f_eliminar IS NULL), leaving pz1
    ''' and pz2 NULL.
    ''' </summary>
    Private Function SqlJoinTipoPiezaUnion() As String
        Return vbCrLf & "LEFT JOIN gstpr_wm_datos_caracteristicas_union_configuracion cc" & vbCrLf &
               "  ON cc.id_union = u.id_union AND cc.f_eliminar IS NULL" & vbCrLf &
               "LEFT JOIN gstpr_prod_list_tipos_piezas pz1 ON pz1.id_tipo_pieza = cc.id_elemento1" & vbCrLf &
               "LEFT JOIN gstpr_prod_list_tipos_piezas pz2 ON pz2.id_tipo_pieza = cc.id_elemento2"
    End Function

    Private Function LimiteUnionesScopeDetalleMarcaje(f As FiltroMarcajeEnd, limiteFilas As Integer) As Integer
        ' Any non-positive limit collapses to 0, which callers here treat as no limit.
        If limiteFilas <= 0 Then Return 0
        Return limiteFilas
    End Function

    Private Function TimeoutConsultaMarcaje(limiteFilas As Integer) As Integer
        ' Unlimited queries (limit 0 or less) get the separate, longer-running timeout constant.
        If limiteFilas <= 0 Then Return TimeoutConsultaPeSinLimiteSeg
        Return TimeoutConsultaPeSeg
    End Function

    ''' <summary>
    ''' True as soon as one row has a porcentaje strictly between 0 and 100 and a non-blank
    ''' batch_no_ep. Example: 50 with batch "B1" gives True, while 100 or 0 is skipped whatever the
    ''' batch. A grid without batch_no_ep always gives False.
    ''' </summary>
    Private Function NecesitaGruposWdumpDetalleMarcaje(dt As DataTable) As Boolean
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return False
        If dt.Columns.Contains("batch_no_ep") = False Then Return False
        For Each r As DataRow In dt.Rows
            If r.IsNull("porcentaje") Then Continue For
            Dim pct As Decimal = Convert.ToDecimal(r("porcentaje"), CultureInfo.InvariantCulture)
            If pct <= 0 OrElse pct >= 100 Then Continue For
            If r.IsNull("batch_no_ep") Then Continue For
            If Convert.ToString(r("batch_no_ep"), CultureInfo.InvariantCulture).Trim() = "" Then Continue For
            Return True
        Next
        Return False
    End Function

    Private Function NecesitaGruposUtRxDetalleMarcaje(dt As DataTable) As Boolean
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return False
        ' Without either element-type column the grid cannot show the types, so group data is
        ' always requested.
        If dt.Columns.Contains("tipo_elem1") = False OrElse dt.Columns.Contains("tipo_elem2") = False Then
            Return True
        End If
        Dim unionesTratadas As New HashSet(Of Integer)()
        For Each r As DataRow In dt.Rows
            If r.IsNull("id_union") Then Continue For
            Dim idUni As Integer = Convert.ToInt32(r("id_union"), CultureInfo.InvariantCulture)
            ' Only the first row of each union is examined, and the first union lacking data ends
            ' the scan with True.
            If unionesTratadas.Add(idUni) = False Then Continue For
            If UnionSinGruposElementoUtRx(r) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' A union counts as lacking groups when either element type is blank and the EP group columns
    ''' are absent or either of them is blank. Example: tipo_elem1 "PL", tipo_elem2 "" with
    ''' group_1_ep "A" and group_2_ep "B" gives False, but with group_2_ep blank gives True.
    ''' </summary>
    Private Function UnionSinGruposElementoUtRx(row As DataRow) As Boolean
        If row Is Nothing Then Return False
        Dim t1 As String = LeerTextoColumnaFila(row, "tipo_elem1")
        Dim t2 As String = LeerTextoColumnaFila(row, "tipo_elem2")
        If t1 <> "" AndAlso t2 <> "" Then Return False
        If row.Table.Columns.Contains("group_1_ep") AndAlso row.Table.Columns.Contains("group_2_ep") Then
            If LeerTextoColumnaFila(row, "group_1_ep") <> "" AndAlso LeerTextoColumnaFila(row, "group_2_ep") <> "" Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Detached rows, missing columns and NULLs all read as "", so callers can test for blank text
    ''' only.
    ''' </summary>
    Private Function LeerTextoColumnaFila(row As DataRow, col As String) As String
        If row Is Nothing OrElse row.Table Is Nothing Then Return ""
        If row.Table.Columns.Contains(col) = False OrElse row.IsNull(col) Then Return ""
        Return Convert.ToString(row(col), CultureInfo.InvariantCulture).Trim()
    End Function

    ''' <summary>
    ''' Adds aviso_produccion if needed and overwrites it on every row, with "" when there is
    ''' nothing to report.
    ''' </summary>
    Private Sub EnriquecerAvisoProduccionDetalleMarcaje(dt As DataTable)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return
        If dt.Columns.Contains("aviso_produccion") = False Then
            dt.Columns.Add("aviso_produccion", GetType(String))
        End If
        For Each r As DataRow In dt.Rows
            Dim avisos As New List(Of String)()
            ' Year 1 or earlier catches default DateTime values stored instead of NULL.
            If r.IsNull("fecha_soldado") OrElse Convert.ToDateTime(r("fecha_soldado"), CultureInfo.InvariantCulture).Year <= 1 Then
                avisos.Add("Sin fecha soldadura")
            End If
            Dim idSoldadorBatch As Integer = If(r.IsNull("batch_id_soldador"), 0, Convert.ToInt32(r("batch_id_soldador"), CultureInfo.InvariantCulture))
            Dim idSoldadorProd As Integer = If(r.IsNull("n_soldador_prod"), 0, Convert.ToInt32(r("n_soldador_prod"), CultureInfo.InvariantCulture))
            ' NULL is read as 0, and a side at 0 disables the comparison. Example: batch welder 12
            ' with production welder 15 gives "Soldador prod. (15) distinto del batch (12)".
            If idSoldadorBatch > 0 AndAlso idSoldadorProd > 0 AndAlso idSoldadorBatch <> idSoldadorProd Then
                avisos.Add("Soldador prod. (" & idSoldadorProd.ToString(CultureInfo.InvariantCulture) & _
                           ") distinto del batch (" & idSoldadorBatch.ToString(CultureInfo.InvariantCulture) & ")")
            End If
            Dim idWpsBatch As Integer = If(r.IsNull("batch_id_wps"), 0, Convert.ToInt32(r("batch_id_wps"), CultureInfo.InvariantCulture))
            Dim idWpsProd As Integer = If(r.IsNull("id_wps_prod"), 0, Convert.ToInt32(r("id_wps_prod"), CultureInfo.InvariantCulture))
            If idWpsBatch > 0 AndAlso idWpsProd > 0 AndAlso idWpsBatch <> idWpsProd Then
                Dim txtWpsProd As String = If(r.IsNull("wps_produccion"), "", Convert.ToString(r("wps_produccion"), CultureInfo.InvariantCulture).Trim())
                Dim txtWpsBatch As String = If(r.IsNull("wps_batch"), "", Convert.ToString(r("wps_batch"), CultureInfo.InvariantCulture).Trim())
                avisos.Add("WPS prod. (" & txtWpsProd & ") distinto del batch (" & txtWpsBatch & ")")
            End If
            ' Warnings are joined in the fixed order date, welder, WPS, separated by "; ".
            r("aviso_produccion") = If(avisos.Count = 0, "", String.Join("; ", avisos))
        Next
    End Sub

    ''' <summary>
    ''' Fills id_end_requerido and status on rows whose (union, END) pair already exists but lacks
    ''' it, and appends a cloned row for each live required END not yet in the grid. A non-positive
    ''' asunto or any missing key column leaves the grid unchanged.
    ''' </summary>
    Private Sub CompletarFilasRequeridoSinReglaMarcaje(idAsunto As Integer, dt As DataTable)
        If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse idAsunto <= 0 Then Return
        If dt.Columns.Contains("id_union") = False OrElse dt.Columns.Contains("id_end") = False OrElse dt.Columns.Contains("id_end_requerido") = False Then Return
        Dim ids As New List(Of Integer)()
        Dim setUni As New HashSet(Of Integer)()
        Dim templBy As New Dictionary(Of Integer, DataRow)()
        Dim yaEnGrid As New HashSet(Of (Integer, Integer))()
        For Each r As DataRow In dt.Rows
            If r.IsNull("id_union") Then Continue For
            Dim iu As Integer = Convert.ToInt32(r("id_union"), CultureInfo.InvariantCulture)
            ' The first row seen for each union becomes the template that new END rows are cloned
            ' from.
            If setUni.Add(iu) Then
                ids.Add(iu)
                templBy(iu) = r
            End If
            If r.IsNull("id_end") = False Then
                yaEnGrid.Add((iu, Convert.ToInt32(r("id_end"), CultureInfo.InvariantCulture)))
            End If
        Next
        If ids.Count = 0 Then Return
        Dim dtRq As DataTable = CargarRequeridosVivosPorUniones(ids)
        If dtRq Is Nothing OrElse dtRq.Rows.Count = 0 Then Return
        Dim rowExistente As New Dictionary(Of (Integer, Integer), DataRow)()
        For Each r As DataRow In dt.Rows
            If r.IsNull("id_union") = False AndAlso r.IsNull("id_end") = False Then
                Dim su As Integer = Convert.ToInt32(r("id_union"), CultureInfo.InvariantCulture)
                Dim se As Integer = Convert.ToInt32(r("id_end"), CultureInfo.InvariantCulture)
                ' When a pair repeats, only its first row receives the requirement data.
                If Not rowExistente.ContainsKey((su, se)) Then
                    rowExistente((su, se)) = r
                End If
            End If
        Next
        ' Changes are collected first so the status of all requirements can be loaded in one
        ' chunked batch before anything is written.
        Dim cambios As New List(Of (R As DataRow, Q As DataRow, esNueva As Boolean))()
        For Each r As DataRow In dtRq.Rows
            If r.IsNull("id_union") OrElse r.IsNull("id_end") Then Continue For
            Dim su As Integer = Convert.ToInt32(r("id_union"), CultureInfo.InvariantCulture)
            Dim se As Integer = Convert.ToInt32(r("id_end"), CultureInfo.InvariantCulture)
            Dim filaExistente As DataRow = Nothing
            If rowExistente.TryGetValue((su, se), filaExistente) Then
                ' Rows that already carry a requirement id are left untouched.
                If filaExistente.IsNull("id_end_requerido") Then
                    cambios.Add((filaExistente, r, False))
                End If
            Else
                Dim templ As DataRow = Nothing
                ' Every union returned came from this grid, so a template normally exists; a
                ' failed clone is simply dropped.
                If templBy.TryGetValue(su, templ) AndAlso templ IsNot Nothing Then
                    Dim nueva As DataRow = ClonarFilaUnionParaEndMarcaje(dt, templ, su, se, TextoCeldaPivot(r, "cod_end"))
                    If nueva IsNot Nothing Then
                        cambios.Add((nueva, r, True))
                    End If
                End If
            End If
        Next
        If cambios.Count = 0 Then Return
        ' Ids of 0, meaning NULL or missing, are filtered out, and duplicates are removed by the
        ' loader.
        Dim idsRq As List(Of Integer) = cambios.Select(Function(p) EnteroDeCelda(p.Q, "id_end_requerido")).Where(Function(x) x > 0).ToList()
        Dim estadoRq As Dictionary(Of Integer, (Remesa As String, Informe As String, EstadoEnd As String)) =
            CargarEstadoRequeridosMarcaje(idsRq)
        ' BeginLoadData suspends notifications, index upkeep and constraints during the bulk add,
        ' and EndLoadData in Finally restores them even if an add fails.
        dt.BeginLoadData()
        Try
            For Each item In cambios
                ' Status is written before Add so new rows enter the table already complete.
                VolcarEstadoRequeridoEnFilaMarcaje(item.R, item.Q, estadoRq)
                If item.esNueva Then
                    dt.Rows.Add(item.R)
                End If
            Next
        Finally
            dt.EndLoadData()
        End Try
    End Sub

    ''' <summary>
    ''' Ids go in chunks of TamanoChunkEnriquecimientoMarcaje, one IN list per query, and GROUP BY
    ''' collapses duplicate requirement rows per (union, END, code) using MAX, with a NULL liberado
    ''' read as 0. Chunk results are imported into the first non-empty table, and Nothing comes back
    ''' when no chunk has rows.
    ''' </summary>
    Private Function CargarRequeridosVivosPorUniones(ids As IList(Of Integer)) As DataTable
        If ids Is Nothing OrElse ids.Count = 0 Then Return Nothing
        Dim acc As DataTable = Nothing
        For Each tr As List(Of Integer) In TrocearIds(ids, TamanoChunkEnriquecimientoMarcaje)
            Dim enList As String = String.Join(",", tr.[Select](Function(x) x.ToString(CultureInfo.InvariantCulture)))
            Dim sqlRq As String = "SELECT " &
                                  "rq.id_union, " &
                                  "rq.id_end, " &
                                  "en.cod_end, " &
                                  "MAX(rq.id_end_requerido) AS id_end_requerido, " &
                                  "MAX(IFNULL(rq.liberado, 0)) AS liberado, " &
                                  "MAX(rq.v_b_ok) AS v_b_ok, " &
                                  "MAX(rq.n_a) AS n_a " &
                                  "FROM gstpr_wm_end_requeridos rq " &
                                  "INNER JOIN gstpr_wm_end en ON en.id_end = rq.id_end " &
                                  "WHERE rq.f_eliminar IS NULL " &
                                  "AND rq.id_union IN (" & enList & ") " &
                                  "GROUP BY rq.id_union, rq.id_end, en.cod_end"
            Dim dt As DataTable = EjecutarConsulta(sqlRq,
                Sub(cmd)
                    cmd.CommandType = CommandType.Text
                End Sub, 0)
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Continue For
            If acc Is Nothing Then
                acc = dt
            Else
                For Each r As DataRow In dt.Rows
                    acc.ImportRow(r)
                Next
            End If
        Next
        Return acc
    End Function

    Private Function CargarEstadoRequeridosMarcaje(idsRq As IList(Of Integer)) As Dictionary(Of Integer, (Remesa As String, Informe As String, EstadoEnd As String))
        Dim dic As New Dictionary(Of Integer, (Remesa As String, Informe As String, EstadoEnd As String))()
        If idsRq Is Nothing OrElse idsRq.Count = 0 Then Return dic
        ' Ids are deduplicated and chunked by LimiteFilasGridMarcaje, and if two rows share an id
        ' the later one overwrites the dictionary entry.
        For Each tr As List(Of Integer) In TrocearIds(idsRq.Distinct().ToList(), LimiteFilasGridMarcaje)
            Dim enList As String = String.Join(",", tr.[Select](Function(x) x.ToString(CultureInfo.InvariantCulture)))
            Dim sql As String =
                "SELECT " &
                "rq.id_end_requerido, " &
                SqlSubqueryRemesaUnionEnd("rq.id_union", "rq.id_end") & " AS remesa, " &
                SqlSubqueryInformeUnionEnd("rq.id_union", "rq.id_end") & " AS informe, " &
                SqlExprEstadoEndUnion("rq.id_union", "rq.id_end") & " AS estado_end " &
                "FROM gstpr_wm_end_requeridos rq " &
                "WHERE rq.f_eliminar IS NULL " &
                "AND rq.id_end_requerido IN (" & enList & ")"
            ' Each requirement's remesa, informe and END state come from the shared subquery
            ' builders, evaluated on its own union and END.
            Dim dt As DataTable = EjecutarConsulta(sql,
                Sub(cmd)
                    cmd.CommandType = CommandType.Text
                End Sub, 0)
            If dt IsNot Nothing Then
                For Each r As DataRow In dt.Rows
                    If r.IsNull("id_end_requerido") Then Continue For
                    dic(Convert.ToInt32(r("id_end_requerido"), CultureInfo.InvariantCulture)) = (
                        TextoCeldaPivot(r, "remesa"), TextoCeldaPivot(r, "informe"), TextoCeldaPivot(r, "estado_end"))
                Next
            End If
        Next
        Return dic
    End Function

    Private Function EnteroDeCelda(row As DataRow, col As String) As Integer
        ' Missing column, NULL or a Nothing row all give 0, which callers treat as no id.
        If row Is Nothing OrElse row.Table.Columns.Contains(col) = False OrElse row.IsNull(col) Then Return 0
        Return Convert.ToInt32(row(col), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Builds a detached row (the caller adds it) by copying every column of the union's template,
    ''' then overriding the union, END and code. Porcentaje and the batch columns are cleared so the
    ''' new END does not inherit another END's batch, and aplica_ut_rx is forced to 1. A
    ''' non-positive idEnd returns Nothing.
    ''' </summary>
    Private Function ClonarFilaUnionParaEndMarcaje(dt As DataTable, plantilla As DataRow, idUnion As Integer, idEnd As Integer, codEnd As String) As DataRow
        If dt Is Nothing OrElse plantilla Is Nothing OrElse idEnd <= 0 Then Return Nothing
        Dim nr As DataRow = dt.NewRow()
        For Each col As DataColumn In dt.Columns
            nr(col) = plantilla(col)
        Next
        nr("id_union") = idUnion
        nr("id_end") = idEnd
        If dt.Columns.Contains("cod_end") Then
            nr("cod_end") = If(codEnd, "")
        End If
        If dt.Columns.Contains("porcentaje") Then
            nr("porcentaje") = DBNull.Value
        End If
        For Each nom In New String() {
            "batch_no_ep", "posicion_en_batch", "batch_id_soldador", "batch_id_wps",
            "batch_ensayado", "batch_porcentaje_ep", "sectores_end"
        }
            If dt.Columns.Contains(nom) Then nr(nom) = DBNull.Value
        Next
        If dt.Columns.Contains("aplica_ut_rx") Then
            nr("aplica_ut_rx") = 1
        End If
        ' Marking and report fields are reset last, after the copy, so template values cannot
        ' survive into the new row.
        LimpiarMarcajeInformeEnFilaSintetica(nr)
        Return nr
    End Function

End Module
