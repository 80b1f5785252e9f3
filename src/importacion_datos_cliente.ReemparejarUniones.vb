' Re-matches the rows of one imported file to existing isometrics, spools (tramos) and unions of
' the current subject, and pushes the resolved union ids into the DML operations planned for each
' row. Set-based UPDATEs fill empty ids in the file's IDs table, and only when a normalized text
' match yields exactly one candidate. CargarMapaIdsPorDesgloseFichero then reads those ids keyed
' by desglose row, and ActualizarIdsUnionEnPlanesDesdeTablaIds rewrites the operations from that
' map. Single-operation lookups resolve one active union from an (isometric id, weld code) pair,
' taking the weld from the operation or from a per-row cache built by
' CargarWeldPorDesgloseFichero.
Imports MySqlConnector
Imports System.Globalization

Partial Public Class importacion_datos_cliente

    ''' <summary>
    ''' Returns the number of operations changed, not the number of plans. Each plan's row is found
    ''' by IdDesglose, and rows whose union id is Nothing or DBNull leave their operations
    ''' untouched. Because every map entry carries all three id keys, id_tramo is copied even when
    ''' it is Nothing, while id_isometrico is copied only when it has a value.
    ''' </summary>
    Private Function ActualizarIdsUnionEnPlanesDesdeTablaIds(idFichero As Long, planes As List(Of LorneRelPlanFilaImportacion)) As Integer
        ' Invalid or empty input changes nothing and reports 0.
        If idFichero <= 0 OrElse planes Is Nothing OrElse planes.Count = 0 Then Return 0
        ' No transaction is passed, so the map reflects whatever the re-match updates had written
        ' to the IDs table when it was read.
        Dim mapaIdsDesglose As Dictionary(Of Long, Dictionary(Of String, Object)) = CargarMapaIdsPorDesgloseFichero(idFichero, Nothing)
        ' With no matched rows for the file, there is nothing to apply.
        If mapaIdsDesglose.Count = 0 Then Return 0
        Dim actualizados As Integer = 0
        For Each plan As LorneRelPlanFilaImportacion In planes
            If plan Is Nothing Then Continue For
            Dim idsFila As Dictionary(Of String, Object) = Nothing
            If mapaIdsDesglose.TryGetValue(plan.IdDesglose, idsFila) AndAlso idsFila IsNot Nothing Then
                ' The indexer does not throw here, because each map entry is built with the union
                ' key, possibly holding Nothing.
                Dim idUnionReal As Object = idsFila(ColCompaneroIdUnion)
                If idUnionReal IsNot Nothing AndAlso Not TypeOf idUnionReal Is DBNull Then
                    For Each op As LorneRelOperacionDmlPropuesta In plan.Operaciones
                        ' Only operations keyed on the union column or setting it are rewritten.
                        If op Is Nothing OrElse Not OperacionUsaClaveIdUnion(op) Then Continue For
                        Dim idActual As Object = Nothing
                        ' The current value is taken from the SET values first and from the WHERE
                        ' keys only when the values lack it.
                        If op.ColumnasValores IsNot Nothing AndAlso op.ColumnasValores.ContainsKey(ColCompaneroIdUnion) Then
                            idActual = op.ColumnasValores(ColCompaneroIdUnion)
                        ElseIf op.ClavesWhere IsNot Nothing AndAlso op.ClavesWhere.ContainsKey(ColCompaneroIdUnion) Then
                            idActual = op.ClavesWhere(ColCompaneroIdUnion)
                        End If
                        ' Operations that already hold the real id are skipped and not counted.
                        ' For example, a current 15 against a real 15 is skipped, while a current
                        ' Nothing against a real 15 is rewritten.
                        If idActual IsNot Nothing AndAlso Not TypeOf idActual Is DBNull AndAlso ValoresImportacionEquivalentes(idActual, idUnionReal) Then Continue For
                        If op.ColumnasValores IsNot Nothing Then
                            ' This adds the union column to the values even when the operation
                            ' only matched through ColumnaClaveTabla.
                            op.ColumnasValores(ColCompaneroIdUnion) = idUnionReal
                        End If
                        ' The WHERE keys are updated only when they already key on the union, so a
                        ' filter is never added to an operation that had none.
                        If op.ClavesWhere IsNot Nothing AndAlso op.ClavesWhere.ContainsKey(ColCompaneroIdUnion) Then
                            op.ClavesWhere(ColCompaneroIdUnion) = idUnionReal
                        End If
                        If idsFila.ContainsKey("id_isometrico") AndAlso idsFila("id_isometrico") IsNot Nothing AndAlso Not TypeOf idsFila("id_isometrico") Is DBNull AndAlso op.ColumnasValores IsNot Nothing Then
                            op.ColumnasValores("id_isometrico") = idsFila("id_isometrico")
                        End If
                        If idsFila.ContainsKey("id_tramo") AndAlso op.ColumnasValores IsNot Nothing Then
                            op.ColumnasValores("id_tramo") = idsFila("id_tramo")
                        End If
                        ' Each rewritten operation counts once, even when several operations of
                        ' one plan are rewritten.
                        actualizados += 1
                    Next
                End If
            End If
        Next
        Return actualizados
    End Function

    ''' <summary>
    ''' True when the table key column is the union column, compared without regard to case, or when
    ''' the SET values contain it.
    ''' </summary>
    Private Shared Function OperacionUsaClaveIdUnion(op As LorneRelOperacionDmlPropuesta) As Boolean
        If op Is Nothing Then Return False
        If String.Equals(op.ColumnaClaveTabla, ColCompaneroIdUnion, StringComparison.OrdinalIgnoreCase) Then Return True
        If op.ColumnasValores IsNot Nothing AndAlso op.ColumnasValores.ContainsKey(ColCompaneroIdUnion) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Builds a map from desglose id to a case-insensitive dictionary holding the union, isometric
    ''' and tramo ids, with NULLs stored as Nothing. The INNER JOIN keeps only this file's rows that
    ''' also have a row in the IDs table. If a desglose id repeated, the last row read would win.
    ''' Unresolved table names give an empty map.
    ''' </summary>
    Private Function CargarMapaIdsPorDesgloseFichero(idFichero As Long, trans As MySqlConnector.MySqlTransaction) As Dictionary(Of Long, Dictionary(Of String, Object))
        Dim resultado As New Dictionary(Of Long, Dictionary(Of String, Object))
        If idFichero <= 0 Then Return resultado
        Dim tablaCsv As String = ""
        Dim tablaIds As String = ""
        ' This call provides both table names used in the query, and failure yields an empty map.
        If Not ObtenerNombresTablasControlImportacion(tablaCsv, tablaIds, trans) Then Return resultado

        'Devolver id_isometrico e id_tramo tambien.
        Dim sql = "SELECT c.`id_desglose_csv`, d." & "`id_union`, d.`id_isometrico`, d.`id_tramo` FROM `" & tablaCsv & "` c INNER JOIN `" & tablaIds & "` d ON d.`id_desglose_csv`=c.`id_desglose_csv` WHERE c.`id_fichero`=@id;"
        ' Only the file id is parameterized, while the table names are concatenated into the SQL.
        Using cmd = CrearComando(sql, trans)
            cmd.Parameters.AddWithValue("@id", idFichero)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    ' The desglose id is the join column, so it is never NULL here.
                    Dim idDesg As Long = Convert.ToInt64(dr(ColValoresIdDesgloseCsv), CultureInfo.InvariantCulture)
                    Dim idUnion As Object = Nothing
                    Dim idIso As Object = Nothing
                    Dim idTr As Object = Nothing
                    ' Columns are read by ColCompaneroIdUnion, so that name must match a selected
                    ' column or GetOrdinal throws.
                    If Not dr.IsDBNull(dr.GetOrdinal(ColCompaneroIdUnion)) Then idUnion = dr(ColCompaneroIdUnion)
                    If Not dr.IsDBNull(dr.GetOrdinal("id_isometrico")) Then idIso = dr("id_isometrico")
                    If Not dr.IsDBNull(dr.GetOrdinal("id_tramo")) Then idTr = dr("id_tramo")
                    Dim ids As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    ids(ColCompaneroIdUnion) = idUnion
                    ids("id_isometrico") = idIso
                    ids("id_tramo") = idTr
                    resultado(idDesg) = ids
                End While
            End Using
        End Using
        Return resultado
    End Function

    ''' <summary>
    ''' Maps each desglose row of the file to its trimmed weld code. The code is read from the
    ''' column that import key index 1 resolves to, the same column the union re-match compares
    ''' against cod_union. Rows with a blank code are omitted.
    ''' </summary>
    Private Function CargarWeldPorDesgloseFichero(idFichero As Long, tablaCsv As String, trans As MySqlConnector.MySqlTransaction) As Dictionary(Of Long, String)
        Dim resultado As New Dictionary(Of Long, String)
        If idFichero <= 0 OrElse String.IsNullOrWhiteSpace(tablaCsv) Then Return resultado
        Dim colWeld As String = ResolverColumnaCsvClaveImportacion(1)
        ' If the column is missing from the staging table, the result is empty instead of the
        ' query failing.
        If colWeld.Length = 0 OrElse Not ExisteColumnaEnTabla(EsquemaActual(), tablaCsv, colWeld, trans) Then Return resultado
        Dim sqlW = "SELECT `id_desglose_csv`, `" & colWeld & "` AS weld FROM `" & tablaCsv & "` WHERE `id_fichero`=@id;"
        Using cmdW = CrearComando(sqlW, trans)
            cmdW.Parameters.AddWithValue("@id", idFichero)
            Using dr = cmdW.ExecuteReader()
                While dr.Read()
                    Dim idDesg As Long = Convert.ToInt64(dr(ColValoresIdDesgloseCsv), CultureInfo.InvariantCulture)
                    ' The alias lets the reader use a fixed name whatever the resolved column is
                    ' called.
                    Dim w As String = If(dr.IsDBNull(dr.GetOrdinal("weld")), "", Convert.ToString(dr("weld"), CultureInfo.InvariantCulture).Trim())
                    If w.Length > 0 Then resultado(idDesg) = w
                End While
            End Using
        End Using
        Return resultado
    End Function

    ''' <summary>
    ''' Returns (isometric id, weld) or Nothing if either part is missing. For example, an operation
    ''' with id_isometrico 7, no cod_union and IdDesglose 120 takes its weld from the cache entry
    ''' for 120, giving (7, that weld).
    ''' </summary>
    Private Function ObtenerIdIsometricoYWeldOperacion(op As LorneRelOperacionDmlPropuesta, cacheWeldPorDesglose As Dictionary(Of Long, String)) As Tuple(Of Object, String)
        If op Is Nothing Then Return Nothing
        Dim idIso As Object = Nothing
        Dim weld As String = ""
        If op.ColumnasValores IsNot Nothing Then
            If op.ColumnasValores.ContainsKey("id_isometrico") Then idIso = op.ColumnasValores("id_isometrico")
            If op.ColumnasValores.ContainsKey("cod_union") Then weld = NormalizarValorImportacion(op.ColumnasValores("cod_union"))
        End If
        ' The cache is consulted only when the operation's own cod_union normalizes to empty.
        If weld.Length = 0 AndAlso cacheWeldPorDesglose IsNot Nothing AndAlso op.IdDesglose > 0 Then
            cacheWeldPorDesglose.TryGetValue(op.IdDesglose, weld)
            ' TryGetValue sets weld to Nothing on a miss, and the Length checks below need a
            ' string.
            If weld Is Nothing Then weld = ""
        End If
        ' The WHERE keys are a fallback for updates or deletes whose SET values omit the
        ' isometric.
        If idIso Is Nothing OrElse TypeOf idIso Is DBNull Then
            If op.ClavesWhere IsNot Nothing AndAlso op.ClavesWhere.ContainsKey("id_isometrico") Then
                idIso = op.ClavesWhere("id_isometrico")
            End If
        End If
        If idIso Is Nothing OrElse TypeOf idIso Is DBNull OrElse weld.Length = 0 Then Return Nothing
        Return Tuple.Create(idIso, weld)
    End Function

    ''' <summary>
    ''' Both ByRef outputs are reset first, so callers see Nothing whenever the result is False. On
    ''' success, valoresBd is the full row from the operation's own target table.
    ''' </summary>
    Private Function TryResolverUnionActivaPorIsometricoWeld(op As LorneRelOperacionDmlPropuesta, cacheWeldPorDesglose As Dictionary(Of Long, String), cnLookup As MySqlConnector.MySqlConnection, ByRef idUnionActiva As Object, ByRef valoresBd As Dictionary(Of String, Object)) As Boolean
        idUnionActiva = Nothing
        valoresBd = Nothing
        If op Is Nothing OrElse String.IsNullOrWhiteSpace(op.TablaDestino) Then Return False
        Dim par As Tuple(Of Object, String) = ObtenerIdIsometricoYWeldOperacion(op, cacheWeldPorDesglose)
        If par Is Nothing Then Return False
        Dim fila As Dictionary(Of String, Object) = LeerUnionActivaUnicaPorIsometricoWeld(op.TablaDestino, par.Item1, par.Item2, cnLookup)
        ' The row must expose the union column to yield an id.
        If fila Is Nothing OrElse Not fila.ContainsKey(ColCompaneroIdUnion) Then Return False
        idUnionActiva = fila(ColCompaneroIdUnion)
        valoresBd = fila
        Return True
    End Function

    ''' <summary>
    ''' Works like TryResolverUnionActivaPorIsometricoWeld but always reads from TablaWmUniones,
    ''' needs no target table on the operation and returns only the id.
    ''' </summary>
    Private Function ExisteUnionActivaUnicaPorIsometricoWeld(op As LorneRelOperacionDmlPropuesta, cacheWeldPorDesglose As Dictionary(Of Long, String), cnLookup As MySqlConnector.MySqlConnection, ByRef idUnionActiva As Object) As Boolean
        idUnionActiva = Nothing
        Dim par As Tuple(Of Object, String) = ObtenerIdIsometricoYWeldOperacion(op, cacheWeldPorDesglose)
        If par Is Nothing Then Return False
        Dim fila As Dictionary(Of String, Object) = LeerUnionActivaUnicaPorIsometricoWeld(TablaWmUniones, par.Item1, par.Item2, cnLookup)
        If fila Is Nothing OrElse Not fila.ContainsKey(ColCompaneroIdUnion) Then Return False
        idUnionActiva = fila(ColCompaneroIdUnion)
        Return True
    End Function

    ''' <summary>Lookup fino: UNA union activa (`f_eliminar` IS NULL) por par (iso, weld); devuelve la fila
    ''' de la tabla indicada solo si la union es unica y esta activa en ella.</summary>
    Private Function LeerUnionActivaUnicaPorIsometricoWeld(tablaDestino As String, idIsometrico As Object, weld As String, cnLookup As MySqlConnector.MySqlConnection) As Dictionary(Of String, Object)
        ' The table name is checked because the second query concatenates it.
        If String.IsNullOrWhiteSpace(tablaDestino) OrElse Not EsIdentificadorSqlSeguro(tablaDestino) Then Return Nothing
        If idIsometrico Is Nothing OrElse TypeOf idIsometrico Is DBNull Then Return Nothing
        ' The weld is trimmed, and a blank weld cannot identify a union.
        Dim w As String = If(weld, "").Trim()
        If w.Length = 0 Then Return Nothing
        ' The active filter applies to the unions table, which always has an f_eliminar column.
        Dim extraActivo As String = " AND u.`f_eliminar` IS NULL"
        Dim wNorm As String = "@weld"
        ' Both the stored cod_union and the parameter go through the same normalization
        ' expression, so codes that differ only in what it normalizes still match. Candidates
        ' always come from gstpr_wm_uniones, whatever the target table is.
        Dim sqlIds = "SELECT u.* FROM `gstpr_wm_uniones` u WHERE u.`id_isometrico`=@iso AND " & ExprComparacionCodUnionNormalizado("u.`cod_union`") & "=" & ExprComparacionCodUnionNormalizado(wNorm) & extraActivo
        Dim cn = cnLookup
        ' Without an explicit connection, the class's shared connection is used.
        If cn Is Nothing AndAlso _cnx IsNot Nothing Then cn = _cnx.conexion
        If cn Is Nothing Then Return Nothing
        ' A closed connection is opened here and left open on return.
        If cn.State <> ConnectionState.Open Then cn.Open()
        Dim idsEncontrados As New List(Of Long)
        Using cmd = New MySqlConnector.MySqlCommand(sqlIds, cn)
            cmd.Parameters.AddWithValue("@iso", ObjetoSqlParam(idIsometrico))
            cmd.Parameters.AddWithValue("@weld", w)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    ' A NULL union id would make Convert.ToInt64 throw.
                    idsEncontrados.Add(Convert.ToInt64(dr(ColCompaneroIdUnion), CultureInfo.InvariantCulture))
                End While
            End Using
        End Using
        ' No match or an ambiguous match gives Nothing. For example, two active unions on
        ' isometric 7 whose codes normalize alike give a count of 2, and no row is read.
        If idsEncontrados.Count <> 1 Then Return Nothing
        Dim sqlFila = "SELECT * FROM `" & tablaDestino & "` WHERE `id_union`=@u"
        ' The deletion filter applies only when the target table has that column, and LIMIT 1 then
        ' returns at most one row.
        If TablaTieneFeliminar(tablaDestino, Nothing) Then sqlFila += " AND `f_eliminar` IS NULL"
        sqlFila += " LIMIT 1"
        Using cmd = New MySqlConnector.MySqlCommand(sqlFila, cn)
            cmd.Parameters.AddWithValue("@u", idsEncontrados(0))
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then Return Nothing
                Dim fila = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                For i As Integer = 0 To dr.FieldCount - 1
                    ' Every column is copied, and NULLs remain DBNull.Value rather than Nothing.
                    fila(dr.GetName(i)) = dr.GetValue(i)
                Next
                Return fila
            End Using
        End Using
    End Function


    ''' <summary>
    ''' Fills id_tramo in the IDs table for this file's rows that lack one. It matches the ISO
    ''' Number column to an active isometric of the subject and the Spool No. column to an active
    ''' tramo of that isometric, both compared normalized. A row is updated only when exactly one
    ''' distinct tramo matches, so MIN just extracts that single id. For example, spool S2 found
    ''' under two isometrics coded A-1 gives a count of 2, and the row stays empty.
    ''' </summary>
    Private Sub ReemparejarTramosPendientesEnTablaIds(idFichero As Long, tablaCsv As String, tablaIds As String, trans As MySqlConnector.MySqlTransaction)
        If idFichero <= 0 OrElse String.IsNullOrWhiteSpace(tablaCsv) OrElse String.IsNullOrWhiteSpace(tablaIds) Then Return
        ' The staging columns are named after sanitized headers, so the same sanitizer yields the
        ' names to query.
        Dim colI As String = SanearNombreColumnaMysql("ISO Number")
        Dim colS As String = SanearNombreColumnaMysql("Spool No.")
        ' Rows with a blank ISO or spool never enter the subquery, and an existing id_isometrico
        ' is preserved through COALESCE.
        Dim sql As String = "UPDATE `" & tablaIds & "` d INNER JOIN `" & tablaCsv & "` c ON c.`id_desglose_csv`=d.`id_desglose_csv` AND c.`id_fichero`=@id " &
            "INNER JOIN ( " &
            " SELECT c2.`id_desglose_csv`, MIN(t.`id_tramo`) AS id_tramo, MIN(i.`id_isometrico`) AS id_isometrico " &
            " FROM `" & tablaCsv & "` c2 " &
            "  INNER JOIN `gstpr_wm_isometricos` i ON i.`id_asunto`=@asunto AND i.`f_eliminar` IS NULL " &
            "    AND " & ExprComparacionTextoNormalizado("i.`cod_isometrico`") & "=" & ExprComparacionTextoNormalizado("c2.`" & colI & "`") & " " &
            "  INNER JOIN `gstpr_wm_tramos` t ON t.`id_isometrico`=i.`id_isometrico` AND t.`f_eliminar` IS NULL " &
            "    AND " & ExprComparacionTextoNormalizado("t.`cod_tramo`") & "=" & ExprComparacionTextoNormalizado("c2.`" & colS & "`") & " " &
            " WHERE c2.`id_fichero`=@id AND c2.`" & colI & "` IS NOT NULL AND c2.`" & colI & "`<>'' AND c2.`" & colS & "` IS NOT NULL AND c2.`" & colS & "`<>'' " &
            " GROUP BY c2.`id_desglose_csv` HAVING COUNT(DISTINCT t.`id_tramo`)=1) x ON x.`id_desglose_csv`=d.`id_desglose_csv` " &
            "SET d.`id_tramo`=x.`id_tramo`, d.`id_isometrico`=COALESCE(d.`id_isometrico`, x.`id_isometrico`) " &
            "WHERE d.`id_tramo` IS NULL;"
        Using cmd = CrearComando(sql, trans)
            cmd.Parameters.AddWithValue("@id", idFichero)
            ' The subject restricts candidate isometrics to the current one.
            cmd.Parameters.AddWithValue("@asunto", _asunto)
            ' Set-based updates over a whole file can be slow, so the larger of the two configured
            ' timeouts is used.
            cmd.CommandTimeout = Math.Max(ParametrosInCacheFkPorConsulta, TimeoutSegundosSincronizarControlCsv)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Same scheme as ReemparejarTramosPendientesEnTablaIds, but against unions. It matches import
    ''' key index 0 to the isometric code and index 1 to cod_union, and updates only rows with no
    ''' id_union when exactly one active union matches. id_isometrico and id_tramo are filled only
    ''' where empty, and the union's own id_tramo may itself be NULL.
    ''' </summary>
    Private Sub ReemparejarUnionesPendientesEnTablaIds(idFichero As Long, tablaCsv As String, tablaIds As String, trans As MySqlConnector.MySqlTransaction)
        If idFichero <= 0 OrElse String.IsNullOrWhiteSpace(tablaCsv) OrElse String.IsNullOrWhiteSpace(tablaIds) Then Return
        Dim clvIso As String = ResolverColumnaCsvClaveImportacion(0)
        Dim clvUni As String = ResolverColumnaCsvClaveImportacion(1)
        Dim sql As String = "UPDATE `" & tablaIds & "` d INNER JOIN `" & tablaCsv & "` c ON c.`id_desglose_csv`=d.`id_desglose_csv` AND c.`id_fichero`=@id " &
            "INNER JOIN ( " &
            " SELECT c2.`id_desglose_csv`, MIN(u.`id_union`) AS id_union, MIN(i.`id_isometrico`) AS id_isometrico, MIN(u.`id_tramo`) AS id_tramo " &
            " FROM `" & tablaCsv & "` c2 " &
            "  INNER JOIN `gstpr_wm_isometricos` i ON i.`id_asunto`=@asunto AND i.`f_eliminar` IS NULL " &
            "    AND " & ExprComparacionTextoNormalizado("i.`cod_isometrico`") & "=" & ExprComparacionTextoNormalizado("c2.`" & clvIso & "`") & " " &
            "  INNER JOIN `gstpr_wm_uniones` u ON u.`id_isometrico`=i.`id_isometrico` AND u.`f_eliminar` IS NULL " &
            "    AND " & ExprComparacionCodUnionNormalizado("u.`cod_union`") & "=" & ExprComparacionCodUnionNormalizado("c2.`" & clvUni & "`") & " " &
            " WHERE c2.`id_fichero`=@id AND c2.`" & clvIso & "` IS NOT NULL AND c2.`" & clvIso & "`<>'' AND c2.`" & clvUni & "` IS NOT NULL AND c2.`" & clvUni & "`<>'' " &
            " GROUP BY c2.`id_desglose_csv` HAVING COUNT(DISTINCT u.`id_union`)=1) x ON x.`id_desglose_csv`=d.`id_desglose_csv` " &
            "SET d.`id_union`=x.`id_union`, d.`id_isometrico`=COALESCE(d.`id_isometrico`, x.`id_isometrico`), " &
            "d.`id_tramo`=COALESCE(d.`id_tramo`, x.`id_tramo`) " &
            "WHERE d.`id_union` IS NULL;"
        Using cmd = CrearComando(sql, trans)
            cmd.Parameters.AddWithValue("@id", idFichero)
            cmd.Parameters.AddWithValue("@asunto", _asunto)
            ' The file id and subject parameters match those of the tramo re-match, and so does
            ' the timeout.
            cmd.CommandTimeout = Math.Max(ParametrosInCacheFkPorConsulta, TimeoutSegundosSincronizarControlCsv)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Completa el `id_tramo` de las uniones activas del asunto que no lo tienen, a partir de las filas del fichero:
    ''' primero con el `id_tramo` de la ultima fila de la tabla de IDs de cada union (si el tramo es del mismo isometrico),
    ''' despues casando la columna de spool del CSV con un `cod_tramo` unico dentro del isometrico (HAVING COUNT(*)=1).
    ''' Por ultimo copia el `id_tramo` de la union a esa ultima fila de la tabla de IDs.
    ''' </summary>
    Private Sub CasarSpoolUnionesHuecasDesdeWdump(idFichero As Long, tablaCsv As String, tablaIds As String, trans As MySqlConnector.MySqlTransaction, Optional log As Action(Of String) = Nothing)
        If idFichero <= 0 OrElse String.IsNullOrWhiteSpace(tablaCsv) OrElse String.IsNullOrWhiteSpace(tablaIds) Then Return
        ' Both table names are concatenated into three statements, so unsafe identifiers abort the
        ' whole step.
        If Not EsIdentificadorSqlSeguro(tablaCsv) OrElse Not EsIdentificadorSqlSeguro(tablaIds) Then Return
        Dim colSpool As String = ResolverColumnaSpoolImportacion()
        ' Without a spool column, none of the three updates runs.
        If String.IsNullOrWhiteSpace(colSpool) Then Return
        ' The "last row" of a union is its highest id_desglose_csv among this file's rows. Its
        ' tramo is copied only when that tramo is active and belongs to the union's own isometric,
        ' and only onto active unions that still lack a tramo.
        Dim sqlHijoTr As String = "UPDATE `gstpr_wm_uniones` u " &
            "INNER JOIN `gstpr_wm_isometricos` i ON i.`id_isometrico`=u.`id_isometrico` " &
            "AND i.`f_eliminar` IS NULL AND i.`id_asunto`=@asunto " &
            "INNER JOIN ( " &
            " SELECT d.`id_union`, MAX(d.`id_desglose_csv`) AS id_desglose_max " &
            " FROM `" & tablaIds & "` d " &
            " INNER JOIN `" & tablaCsv & "` c ON c.`id_desglose_csv`=d.`id_desglose_csv` " &
            "   AND c.`id_fichero`=@id " &
            " WHERE d.`id_union` IS NOT NULL AND d.`id_union`>0 " &
            " GROUP BY d.`id_union`) ult ON ult.`id_union`=u.`id_union` " &
            "INNER JOIN `" & tablaIds & "` d ON d.`id_desglose_csv`=ult.`id_desglose_max` " &
            "INNER JOIN `gstpr_wm_tramos` t ON t.`id_tramo`=d.`id_tramo` AND t.`f_eliminar` IS NULL " &
            "  AND t.`id_isometrico`=u.`id_isometrico` " &
            "SET u.`id_tramo`=d.`id_tramo` " &
            "WHERE u.`f_eliminar` IS NULL AND u.`id_tramo` IS NULL " &
            "  AND d.`id_tramo` IS NOT NULL AND d.`id_tramo`>0;"
        ' Affected-row counts are kept only for the final log line.
        Dim agrHijoTr As Long = 0
        Using cmd = CrearComando(sqlHijoTr, trans)
            cmd.Parameters.AddWithValue("@id", idFichero)
            cmd.Parameters.AddWithValue("@asunto", _asunto)
            cmd.CommandTimeout = Math.Max(ParametrosInCacheFkPorConsulta, TimeoutSegundosSincronizarControlCsv)
            agrHijoTr = cmd.ExecuteNonQuery()
        End Using
        ' This runs after the first pass and filters on u.id_tramo IS NULL, so it only touches
        ' unions the IDs table could not fill. A spool key that appears on two active tramos of
        ' one isometric is excluded, so such unions stay empty.
        Dim sqlSpool As String = "UPDATE `gstpr_wm_uniones` u " &
            "INNER JOIN `gstpr_wm_isometricos` i ON i.`id_isometrico`=u.`id_isometrico` " &
            "AND i.`f_eliminar` IS NULL AND i.`id_asunto`=@asunto " &
            "INNER JOIN ( " &
            " SELECT d.`id_union`, MAX(d.`id_desglose_csv`) AS id_desglose_max " &
            " FROM `" & tablaIds & "` d " &
            " INNER JOIN `" & tablaCsv & "` c ON c.`id_desglose_csv`=d.`id_desglose_csv` " &
            "   AND c.`id_fichero`=@id " &
            " WHERE d.`id_union` IS NOT NULL AND d.`id_union`>0 " &
            " GROUP BY d.`id_union`) ult ON ult.`id_union`=u.`id_union` " &
            "INNER JOIN `" & tablaCsv & "` c ON c.`id_desglose_csv`=ult.`id_desglose_max` " &
            "INNER JOIN ( " &
            " SELECT t.`id_isometrico`, " & ExprComparacionTextoNormalizado("t.`cod_tramo`") & " AS spool_key, " &
            "        MIN(t.`id_tramo`) AS id_tramo_min, COUNT(*) AS n_tramos " &
            "  FROM `gstpr_wm_tramos` t WHERE t.`f_eliminar` IS NULL " &
            "  GROUP BY t.`id_isometrico`, " & ExprComparacionTextoNormalizado("t.`cod_tramo`") & " " &
            "  HAVING COUNT(*)=1) tcod ON tcod.`id_isometrico`=u.`id_isometrico` " &
            "  AND tcod.`spool_key`=" & ExprComparacionTextoNormalizado("c.`" & colSpool & "`") & " " &
            "SET u.`id_tramo`=tcod.`id_tramo_min` " &
            "WHERE u.`f_eliminar` IS NULL AND u.`id_tramo` IS NULL " &
            "  AND NULLIF(TRIM(c.`" & colSpool & "`),'') IS NOT NULL;"
        ' Same parameters and timeout as the first pass.
        Dim agrSpool As Long = 0
        Using cmd = CrearComando(sqlSpool, trans)
            cmd.Parameters.AddWithValue("@id", idFichero)
            cmd.Parameters.AddWithValue("@asunto", _asunto)
            cmd.CommandTimeout = Math.Max(ParametrosInCacheFkPorConsulta, TimeoutSegundosSincronizarControlCsv)
            agrSpool = cmd.ExecuteNonQuery()
        End Using
        ' This also overwrites a differing id_tramo, so each union's last row ends up agreeing
        ' with the union. Earlier rows of the same union are left as they were.
        Dim sqlTablaIds As String = "UPDATE `" & tablaIds & "` d " &
            "INNER JOIN `" & tablaCsv & "` c ON c.`id_desglose_csv`=d.`id_desglose_csv` " &
            "  AND c.`id_fichero`=@id " &
            "INNER JOIN ( " &
            " SELECT d2.`id_union`, MAX(d2.`id_desglose_csv`) AS id_desglose_max " &
            " FROM `" & tablaIds & "` d2 " &
            " INNER JOIN `" & tablaCsv & "` c2 ON c2.`id_desglose_csv`=d2.`id_desglose_csv` " &
            "   AND c2.`id_fichero`=@id " &
            " WHERE d2.`id_union` IS NOT NULL AND d2.`id_union`>0 " &
            " GROUP BY d2.`id_union`) ult ON ult.`id_desglose_max`=d.`id_desglose_csv` " &
            "INNER JOIN `gstpr_wm_uniones` u ON u.`id_union`=d.`id_union` AND u.`f_eliminar` IS NULL " &
            "SET d.`id_tramo`=u.`id_tramo` " &
            "WHERE u.`id_tramo` IS NOT NULL " &
            "  AND (d.`id_tramo` IS NULL OR d.`id_tramo`<>u.`id_tramo`);"
        ' Only the file id is needed here, because the union join already limits the rows to
        ' active unions.
        Using cmd = CrearComando(sqlTablaIds, trans)
            cmd.Parameters.AddWithValue("@id", idFichero)
            cmd.CommandTimeout = Math.Max(ParametrosInCacheFkPorConsulta, TimeoutSegundosSincronizarControlCsv)
            cmd.ExecuteNonQuery()
        End Using
        If log IsNot Nothing Then
            ' Only the two union updates decide whether to log, and the IDs-table sync is not
            ' counted.
            If agrHijoTr > 0 OrElse agrSpool > 0 Then
                log("Control IDs: spool casado en uniones huecas — staging=" & agrHijoTr.ToString(CultureInfo.InvariantCulture) & ", Spool_No→tramo=" & agrSpool.ToString(CultureInfo.InvariantCulture) & ".")
            End If
        End If
    End Sub


End Class
