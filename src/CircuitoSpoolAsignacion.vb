' Decides which circuit each union belongs to, by building SQL fragments and by running updates
' and stored procedures. A union normally takes the circuit of its tramo, but when its override
' flag is set it keeps its own circuit. Whether that tramo rule applies to an asunto comes from
' the database function fn_modo_circuito_asunto, read once and kept in ModoCache until
' InvalidarCacheModo drops it. Every SQL builder that takes an asunto checks that cached mode and
' otherwise falls back to the plain u.id_circuito column, and all builders expect the caller's
' query to alias the unions table as u. The write methods open their own Conexion and close it in
' Finally, and string id lists pass through ParseIds before being spliced into IN clauses.
Imports System.Globalization
Imports MySqlConnector

Public Module CircuitoSpoolAsignacion

    ''' <summary>Resultado de asignación masiva de circuito a tramos.</summary>
    Public Structure ResultadoAsignacionTramos
        ''' <summary>
        ''' Ok counts tramos whose procedure call completed and Fallos counts those whose call
        ''' threw; both start at zero.
        ''' </summary>
        Public Ok As Integer
        Public Fallos As Integer
    End Structure

    ''' <summary>Resultado de importación masiva de circuitos.</summary>
    Public Structure ResultadoImportCircuitosSpool
        Public Ok As Integer
        Public Omitidos As Integer
        Public Fallos As Integer
    End Structure

    ''' <summary>
    ''' Keyed by asunto id, the value is True when the mode is SPOOL; failed lookups are never
    ''' stored, so only successful reads are cached.
    ''' </summary>
    Private ReadOnly ModoCache As New Dictionary(Of Integer, Boolean)

    ''' <summary>Invalida el cache de modo circuito (llamar al cambiar asunto).</summary>
    Public Sub InvalidarCacheModo(Optional idAsunto As Integer = 0)
        ' A positive id forgets just that asunto; zero or any negative value empties the whole
        ' cache.
        If idAsunto > 0 Then
            ModoCache.Remove(idAsunto)
        Else
            ModoCache.Clear()
        End If
    End Sub

    ''' <summary>Indica si la regla es TRAMO/SPOOL para el asunto actual.</summary>
    Public Function EsModoSpool(idAsunto As Integer) As Boolean
        ' Non-positive ids are treated as non-SPOOL without a query and without being cached.
        If idAsunto <= 0 Then Return False
        Dim cached As Boolean
        If ModoCache.TryGetValue(idAsunto, cached) Then
            Return cached
        End If

        Dim modo As String = Nothing
        Dim cnl As New Conexion(Nothing)
        Try
            If Not cnl.IsOpen() Then cnl.AbrirConexion(True)
            Using cmd As New MySqlCommand("SELECT fn_modo_circuito_asunto(@a) AS modo", cnl.conexion)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                Dim v = cmd.ExecuteScalar()
                ' A NULL or DBNull result leaves modo as Nothing, which later compares as an empty
                ' string and caches False.
                If v IsNot Nothing AndAlso v IsNot DBNull.Value Then modo = Convert.ToString(v, CultureInfo.InvariantCulture)
            End Using
        Catch ex As Exception
            ' On a query error False is returned before the cache line, so the next call for the
            ' same asunto queries the database again.
            Return False
        Finally
            cnl.CerrarConexion()
        End Try

        ' The check trims and ignores case, so " spool " counts as SPOOL; any other text, or no
        ' value, caches False.
        Dim spool = String.Equals((If(modo, "")).Trim(), "SPOOL", StringComparison.OrdinalIgnoreCase)
        ModoCache(idAsunto) = spool
        Return spool
    End Function

    ''' <summary>Expresión SQL para obtener id_circuito efectivo en unión (respeta override y tramo).</summary>
    Public Function SqlExprIdCircuitoEfectivo(Optional aliasTramo As String = "trm") As String
        ' Override = 1 uses the union's own circuit; otherwise the tramo's circuit is used,
        ' falling back to u.id_circuito when the tramo is missing or has none. Example: override
        ' 0, tramo circuit 7, union circuit 3 gives 7; override 0 with no matching tramo row gives
        ' 3. The alias must match the join from SqlJoinTramoUnion.
        Return "IF(IFNULL(u.circuito_override, 0) = 1, u.id_circuito, IFNULL(" & aliasTramo & ".id_circuito, u.id_circuito))"
    End Function

    ''' <summary>JOIN opcional a gstpr_wm_tramos para resolver circuito heredado (sin override).</summary>
    Public Function SqlJoinTramoUnion(Optional aliasTramo As String = "trm") As String
        ' Soft-deleted tramos are excluded inside ON, so such unions behave as having no tramo;
        ' the trailing space lets callers append the next clause directly.
        Return "LEFT JOIN gstpr_wm_tramos " & aliasTramo & " ON " & aliasTramo & ".id_tramo = u.id_tramo AND " & aliasTramo & ".f_eliminar IS NULL "
    End Function

    ''' <summary>En modo SPOOL incluye prefijo JOIN de tramo; en otro modo devuelve cadena vacía.</summary>
    Public Function SqlPrefijoTramoUnion(idAsunto As Integer, Optional aliasTramo As String = "trm") As String
        ' Outside SPOOL nothing is joined, so callers in that mode must not reference the tramo
        ' alias.
        If Not EsModoSpool(idAsunto) Then Return ""
        Return SqlJoinTramoUnion(aliasTramo)
    End Function

    Public Function SqlColIdCircuitoUnion(idAsunto As Integer, Optional aliasTramo As String = "trm") As String
        ' Pair this with SqlPrefijoTramoUnion using the same alias, since the SPOOL expression
        ' reads the tramo columns.
        If Not EsModoSpool(idAsunto) Then Return "u.id_circuito"
        Return SqlExprIdCircuitoEfectivo(aliasTramo)
    End Function

    ''' <summary>Subconsulta de uniones con circuito efectivo (union + tramo opcional por UNION ALL) para contar/agrupar en modo SPOOL.</summary>
    Public Function SqlSubqueryUnionesCircuitoEfectivo(idAsunto As Integer, Optional aliasTramo As String = "trm") As String
        ' Invariant formatting keeps the asunto id as plain digits when it is concatenated into
        ' the SQL text.
        Dim a = idAsunto.ToString(CultureInfo.InvariantCulture)
        ' The two branches test IFNULL(override,0) = 1 and = 0, so a union appears in at most one
        ' of them. Unlike SqlExprIdCircuitoEfectivo there is no fallback: a non-override union
        ' whose tramo has no circuit appears in neither branch. Only id_union, id_isometrico and
        ' id_circuito_efectivo are exposed.
        Return "( " &
               "SELECT u.id_union, u.id_isometrico, u.id_circuito AS id_circuito_efectivo " &
               "FROM gstpr_wm_uniones u " &
               "INNER JOIN gstpr_wm_isometricos i_ef ON i_ef.id_isometrico = u.id_isometrico AND i_ef.f_eliminar IS NULL " &
               "WHERE u.f_eliminar IS NULL AND i_ef.id_asunto = " & a & " AND IFNULL(u.circuito_override, 0) = 1 AND u.id_circuito IS NOT NULL " &
               "UNION ALL " &
               "SELECT u.id_union, u.id_isometrico, " & aliasTramo & ".id_circuito AS id_circuito_efectivo " &
               "FROM gstpr_wm_uniones u " &
               SqlJoinTramoUnion(aliasTramo) &
               "INNER JOIN gstpr_wm_isometricos i_ef ON i_ef.id_isometrico = u.id_isometrico AND i_ef.f_eliminar IS NULL " &
               "WHERE u.f_eliminar IS NULL AND i_ef.id_asunto = " & a & " AND IFNULL(u.circuito_override, 0) = 0 AND " & aliasTramo & ".id_circuito IS NOT NULL " &
               ") "
    End Function

    ''' <summary>Reemplaza "LEFT JOIN gstpr_wm_uniones u ON u.id_circuito = x.id_circuito" por versión modo-aware.</summary>
    Public Function SqlLeftJoinUnionesPorCircuito(aliasCircuito As String, idAsunto As Integer, Optional aliasTramo As String = "trm") As String
        ' Deleted unions are filtered in ON rather than WHERE, so circuits without unions still
        ' produce a row with NULL union columns.
        If Not EsModoSpool(idAsunto) Then
            Return "LEFT JOIN gstpr_wm_uniones u ON u.id_circuito = " & aliasCircuito & ".id_circuito AND u.f_eliminar IS NULL "
        End If
        ' The derived table keeps the alias u but exposes id_circuito_efectivo instead of
        ' id_circuito, so outer SQL written against u.id_circuito will not resolve in SPOOL mode.
        Return "LEFT JOIN " & SqlSubqueryUnionesCircuitoEfectivo(idAsunto, aliasTramo) & "u ON u.id_circuito_efectivo = " & aliasCircuito & ".id_circuito "
    End Function

    ''' <summary>Consulta el top de circuitos con conteos de uniones e isométricos respetando modo SPOOL para el asunto dado.</summary>
    Public Function SqlSelectConteoUnionesIsoPorCircuito(idAsunto As Integer, Optional limite As Integer = 20) As String
        Dim a = idAsunto.ToString(CultureInfo.InvariantCulture)
        ' A limit of zero or less adds no LIMIT clause; for example, 20 yields " LIMIT 20".
        Dim lim = If(limite > 0, " LIMIT " & limite.ToString(CultureInfo.InvariantCulture), "")
        If Not EsModoSpool(idAsunto) Then
            ' COUNT(DISTINCT) over a LEFT JOIN gives circuits with no unions a count of 0. Results
            ' are ordered by union count, highest first.
            Return "SELECT c.id_circuito, CONVERT(c.cod_circuito USING latin1) AS cod, " &
                   "COUNT(DISTINCT u.id_union) AS n_uniones, COUNT(DISTINCT u.id_isometrico) AS n_iso " &
                   "FROM gstpr_wm_circuitos c " &
                   "LEFT JOIN gstpr_wm_uniones u ON u.id_circuito = c.id_circuito AND u.f_eliminar IS NULL " &
                   "WHERE c.id_asunto = " & a & " AND c.f_eliminar IS NULL " &
                   "GROUP BY c.id_circuito, c.cod_circuito ORDER BY n_uniones DESC" & lim
        End If
        ' The SPOOL variant has the same columns and ordering but counts from the
        ' effective-circuit subquery aliased ue, with the tramo alias fixed to trm.
        Return "SELECT c.id_circuito, CONVERT(c.cod_circuito USING latin1) AS cod, " &
               "COUNT(DISTINCT ue.id_union) AS n_uniones, COUNT(DISTINCT ue.id_isometrico) AS n_iso " &
               "FROM gstpr_wm_circuitos c " &
               "LEFT JOIN " & SqlSubqueryUnionesCircuitoEfectivo(idAsunto, "trm") & "ue ON ue.id_circuito_efectivo = c.id_circuito " &
               "WHERE c.id_asunto = " & a & " AND c.f_eliminar IS NULL " &
               "GROUP BY c.id_circuito, c.cod_circuito ORDER BY n_uniones DESC" & lim
    End Function

    ''' <summary>JOIN de circuitos desde unión (ct); en modo SPOOL incluye prefijo de tramo y circuito efectivo.</summary>
    Public Function SqlJoinCircuitosDesdeUnion(idAsunto As Integer, Optional aliasCircuito As String = "ct", Optional aliasTramo As String = "trm") As String
        ' Outside SPOOL, the circuit is joined directly on the union's stored id_circuito,
        ' skipping deleted circuits.
        If Not EsModoSpool(idAsunto) Then
            Return "LEFT JOIN gstpr_wm_circuitos " & aliasCircuito & " ON " & aliasCircuito & ".id_circuito = u.id_circuito AND " & aliasCircuito & ".f_eliminar IS NULL "
        End If
        ' The tramo join must come first because the circuit ON clause reads the tramo alias. The
        ' result already contains that join, so callers must not add SqlPrefijoTramoUnion as well.
        Return SqlJoinTramoUnion(aliasTramo) &
               "LEFT JOIN gstpr_wm_circuitos " & aliasCircuito & " ON " & aliasCircuito & ".id_circuito = " & SqlExprIdCircuitoEfectivo(aliasTramo) & " AND " & aliasCircuito & ".f_eliminar IS NULL "
    End Function

    ''' <summary>Cláusula FROM uniones + tramo (SPOOL) para WHERE por circuito.</summary>
    Public Function SqlFromUnionesConTramo(idAsunto As Integer, Optional aliasTramo As String = "trm") As String
        ' Produces the FROM that SqlFiltroUnionPorCircuito expects when the same alias is passed
        ' to both.
        Return "FROM gstpr_wm_uniones u " & SqlPrefijoTramoUnion(idAsunto, aliasTramo)
    End Function

    ''' <summary>Condición WHERE: uniones de un circuito (u.id_circuito = @id o equivalente SPOOL).</summary>
    Public Function SqlFiltroUnionPorCircuito(idCircuitoExpr As String, idAsunto As Integer, Optional aliasTramo As String = "trm") As String
        ' idCircuitoExpr is inserted verbatim, so it can be a parameter name such as @id or a
        ' column reference.
        If Not EsModoSpool(idAsunto) Then
            Return "u.id_circuito = " & idCircuitoExpr
        End If
        ' Override unions match on their own circuit and the rest match on their tramo's circuit.
        ' As in the subquery, there is no fallback to u.id_circuito when the tramo has no circuit.
        Return "((IFNULL(u.circuito_override, 0) = 1 AND u.id_circuito = " & idCircuitoExpr & ") OR " &
               "(IFNULL(u.circuito_override, 0) = 0 AND " & aliasTramo & ".id_circuito = " & idCircuitoExpr & "))"
    End Function

    ''' <summary>
    ''' Same rule as SqlFiltroUnionPorCircuito, but matches against a comma-separated id list that
    ''' is inserted verbatim inside IN ( ).
    ''' </summary>
    Public Function SqlFiltroUnionPorCircuitoIn(idCircuitosLista As String, idAsunto As Integer, Optional aliasTramo As String = "trm") As String
        If Not EsModoSpool(idAsunto) Then
            Return "u.id_circuito IN (" & idCircuitosLista & ")"
        End If
        Return "((IFNULL(u.circuito_override, 0) = 1 AND u.id_circuito IN (" & idCircuitosLista & ")) OR " &
               "(IFNULL(u.circuito_override, 0) = 0 AND " & aliasTramo & ".id_circuito IN (" & idCircuitosLista & ")))"
    End Function

    ''' <summary>
    ''' Counts the given live unions whose id_tramo is NULL or 0, i.e. unions that cannot inherit a
    ''' circuit from a tramo.
    ''' </summary>
    Public Function ContarUnionesSinSpool(unionIds As IEnumerable(Of String)) As Integer
        Dim ids = ParseIds(unionIds)
        ' An input with no valid ids returns 0 without opening a connection.
        If ids.Count = 0 Then Return 0
        Dim cnl As New Conexion(Nothing)
        Try
            If Not cnl.IsOpen() Then cnl.AbrirConexion(True)
            Using cmd As New MySqlCommand(
                "SELECT COUNT(*) FROM gstpr_wm_uniones u " &
                "WHERE u.f_eliminar IS NULL AND u.id_union IN (" & String.Join(",", ids) & ") " &
                "AND (u.id_tramo IS NULL OR u.id_tramo = 0)", cnl.conexion)
                ' The IN list is built from integers produced by ParseIds, so it contains only
                ' digits and commas.
                Return Convert.ToInt32(cmd.ExecuteScalar(), CultureInfo.InvariantCulture)
            End Using
        Catch
            ' On any failure every parsed id is counted, as if none of those unions had a tramo.
            Return ids.Count
        Finally
            cnl.CerrarConexion()
        End Try
    End Function

    ''' <summary>
    ''' A non-positive idCircuito is sent as NULL, and a blank authId is recorded as "sistema"; the
    ''' procedure's last argument is always 0.
    ''' </summary>
    Public Function AsignarCircuitoTramo(idTramo As Integer, idCircuito As Integer, authId As String, Optional mostrarError As Boolean = True) As Boolean
        If idTramo <= 0 Then Return False
        Return EjecutarSp("CALL sp_asignar_circuito_tramo(@t, @c, @e, 0)", Sub(cmd)
                                                                              cmd.Parameters.AddWithValue("@t", idTramo)
                                                                              cmd.Parameters.AddWithValue("@c", If(idCircuito > 0, CType(idCircuito, Object), DBNull.Value))
                                                                              cmd.Parameters.AddWithValue("@e", If(String.IsNullOrWhiteSpace(authId), "sistema", authId.Trim()))
                                                                          End Sub, mostrarError)
    End Function

    ''' <summary>
    ''' Assigns one circuit to many tramos inside a single transaction and reports how many calls
    ''' succeeded and failed.
    ''' </summary>
    Public Function AsignarCircuitoTramos(idTramos As IEnumerable(Of Integer), idCircuito As Integer, authId As String, Optional mostrarError As Boolean = False) As ResultadoAsignacionTramos
        Dim resultado As New ResultadoAsignacionTramos
        If idTramos Is Nothing Then Return resultado
        ' Non-positive ids and duplicates are dropped, e.g. {3, 0, 3, 5} becomes {3, 5}.
        Dim ids = idTramos.Where(Function(x) x > 0).Distinct().ToList()
        If ids.Count = 0 Then Return resultado

        Dim cnl As New Conexion(Nothing)
        Try
            If Not cnl.IsOpen() Then cnl.AbrirConexion(True)
            ' There is no Catch here, so this exception reaches the caller after Finally has run.
            If Not cnl.IsOpen() Then Throw New InvalidOperationException("No hay conexión con la base de datos.")
            ' Paired with ReanudarAutoCierreConexion in Finally, which runs before the connection
            ' is closed.
            cnl.SuspenderAutoCierreConexion()
            cnl.BeginTransaction()
            For Each idTramo In ids
                ' Each call has its own Try, so a failing tramo is counted and the loop continues
                ' with the next one.
                Try
                    Using cmd As New MySqlCommand("CALL sp_asignar_circuito_tramo(@t, @c, @e, 0)", cnl.conexion)
                        ' Every command is enlisted in the transaction opened above, so commit or
                        ' rollback covers all of them.
                        cmd.Transaction = cnl.myTrans
                        cmd.CommandTimeout = 120
                        cmd.Parameters.AddWithValue("@t", idTramo)
                        cmd.Parameters.AddWithValue("@c", If(idCircuito > 0, CType(idCircuito, Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@e", If(String.IsNullOrWhiteSpace(authId), "sistema", authId.Trim()))
                        cmd.ExecuteNonQuery()
                        resultado.Ok += 1
                    End Using
                Catch ex As Exception
                    resultado.Fallos += 1
                    If mostrarError Then MsgBox(ex.Message)
                End Try
            Next
            ' Rollback happens only when every call failed. With any success the transaction
            ' commits; for example, 3 ok and 1 failure commits with Ok = 3 and Fallos = 1.
            If resultado.Fallos > 0 AndAlso resultado.Ok = 0 Then
                cnl.RollbackTransaction()
                Return resultado
            End If
            cnl.CommitTransaction()
        Finally
            cnl.ReanudarAutoCierreConexion()
            cnl.CerrarConexion()
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Runs the isometric-wide procedure with the same conventions: a non-positive circuit becomes
    ''' NULL and a blank authId becomes "sistema".
    ''' </summary>
    Public Function AsignarCircuitoIsometrico(idIsometrico As Integer, idCircuito As Integer, authId As String, Optional mostrarError As Boolean = True) As Boolean
        If idIsometrico <= 0 Then Return False
        Return EjecutarSp("CALL sp_asignar_circuito_isometrico_todos_tramos(@i, @c, @e)", Sub(cmd)
                                                                                              cmd.Parameters.AddWithValue("@i", idIsometrico)
                                                                                              cmd.Parameters.AddWithValue("@c", If(idCircuito > 0, CType(idCircuito, Object), DBNull.Value))
                                                                                              cmd.Parameters.AddWithValue("@e", If(String.IsNullOrWhiteSpace(authId), "sistema", authId.Trim()))
                                                                                          End Sub, mostrarError)
    End Function

    Public Function AsignarCircuitoTramoNomenclatura(idTramo As Integer, testpackNomenclatura As String, authId As String, Optional crearSiAusente As Boolean = True, Optional mostrarError As Boolean = False) As Boolean
        If idTramo <= 0 Then Return False
        ' The nomenclature is trimmed, and a null or blank value returns False without calling the
        ' database.
        Dim nom = (If(testpackNomenclatura, "")).Trim()
        If nom.Length = 0 Then Return False
        Dim auth = authId
        ' crearSiAusente is sent to the procedure as 1 or 0.
        Dim crear = crearSiAusente
        Return EjecutarSp("CALL sp_asignar_circuito_tramo_nomenclatura(@t, @n, @e, @c)", Sub(cmd)
                                                                                             cmd.Parameters.AddWithValue("@t", idTramo)
                                                                                             cmd.Parameters.AddWithValue("@n", nom)
                                                                                             cmd.Parameters.AddWithValue("@e", If(String.IsNullOrWhiteSpace(auth), "sistema", auth.Trim()))
                                                                                             cmd.Parameters.AddWithValue("@c", If(crear, 1, 0))
                                                                                         End Sub, mostrarError)
    End Function

    ''' <summary>
    ''' Setting circuito_override = 1 makes the union keep this circuit whatever its tramo has; a
    ''' non-positive idCircuito stores NULL while still marking the override. The result is True
    ''' when ExecuteNonQuery reports more than zero rows.
    ''' </summary>
    Public Function AsignarCircuitoUnionExcepcion(unionIds As IEnumerable(Of String), idCircuito As Integer, authId As String, Optional mostrarError As Boolean = True) As Boolean
        Dim ids = ParseIds(unionIds)
        If ids.Count = 0 Then Return False
        Dim cnl As New Conexion(Nothing)
        Try
            If Not cnl.IsOpen() Then cnl.AbrirConexion(True)
            Using cmd As New MySqlCommand(
                "UPDATE gstpr_wm_uniones SET id_circuito=@c, circuito_override=1, e_crear=@e, f_crear=NOW() " &
                "WHERE f_eliminar IS NULL AND id_union IN (" & String.Join(",", ids) & ")", cnl.conexion)
                cmd.Parameters.AddWithValue("@c", If(idCircuito > 0, CType(idCircuito, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@e", If(String.IsNullOrWhiteSpace(authId), "sistema", authId.Trim()))
                Return cmd.ExecuteNonQuery() > 0
            End Using
        Catch ex As Exception
            If mostrarError Then MsgBox("Error al asignar circuito por excepción: " & ex.Message)
            Return False
        Finally
            cnl.CerrarConexion()
        End Try
    End Function

    ''' <summary>
    ''' Clears the override and copies the circuit of the union's current live tramo into
    ''' u.id_circuito. Because of the LEFT JOIN, a union without a live tramo ends up with NULL.
    ''' </summary>
    Public Function RestaurarCircuitoHeredado(unionIds As IEnumerable(Of String), authId As String, Optional mostrarError As Boolean = True) As Boolean
        Dim ids = ParseIds(unionIds)
        If ids.Count = 0 Then Return False
        Dim cnl As New Conexion(Nothing)
        Try
            If Not cnl.IsOpen() Then cnl.AbrirConexion(True)
            Using cmd As New MySqlCommand(
                "UPDATE gstpr_wm_uniones u " &
                "LEFT JOIN gstpr_wm_tramos t ON t.id_tramo = u.id_tramo AND t.f_eliminar IS NULL " &
                "SET u.circuito_override = 0, u.id_circuito = t.id_circuito, u.e_crear = @e, u.f_crear = NOW() " &
                "WHERE u.f_eliminar IS NULL AND u.id_union IN (" & String.Join(",", ids) & ")", cnl.conexion)
                cmd.Parameters.AddWithValue("@e", If(String.IsNullOrWhiteSpace(authId), "sistema", authId.Trim()))
                Return cmd.ExecuteNonQuery() > 0
            End Using
        Catch ex As Exception
            If mostrarError Then MsgBox("Error al restaurar circuito heredado: " & ex.Message)
            Return False
        Finally
            cnl.CerrarConexion()
        End Try
    End Function

    ''' <summary>
    ''' Restoring joins on the u.id_tramo already stored rather than on idTramoNuevo, so the union's
    ''' tramo must be updated before calling this. Any errors from the two branches are not shown.
    ''' </summary>
    Public Sub HeredarCircuitoAlCambiarTramo(unionIds As IEnumerable(Of String), idTramoNuevo As Integer, authId As String)
        If unionIds Is Nothing Then Return
        If idTramoNuevo > 0 Then
            RestaurarCircuitoHeredado(unionIds, authId, False)
        Else
            ' A non-positive new tramo means there is nothing to inherit from, so the circuit is
            ' cleared instead.
            LimpiarCircuitoSinSpool(unionIds, authId, False)
        End If
    End Sub

    ''' <summary>
    ''' Sets both the override flag and the circuit to empty for the given live unions; errors are
    ''' swallowed unless mostrarError is True.
    ''' </summary>
    Public Sub LimpiarCircuitoSinSpool(unionIds As IEnumerable(Of String), authId As String, Optional mostrarError As Boolean = False)
        Dim ids = ParseIds(unionIds)
        If ids.Count = 0 Then Exit Sub
        Dim cnl As New Conexion(Nothing)
        Try
            If Not cnl.IsOpen() Then cnl.AbrirConexion(True)
            Using cmd As New MySqlCommand(
                "UPDATE gstpr_wm_uniones SET circuito_override=0, id_circuito=NULL, e_crear=@e, f_crear=NOW() " &
                "WHERE f_eliminar IS NULL AND id_union IN (" & String.Join(",", ids) & ")", cnl.conexion)
                cmd.Parameters.AddWithValue("@e", If(String.IsNullOrWhiteSpace(authId), "sistema", authId.Trim()))
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            If mostrarError Then MsgBox("Error al limpiar circuito: " & ex.Message)
        Finally
            cnl.CerrarConexion()
        End Try
    End Sub

    ''' <summary>
    ''' Shared runner for single procedure calls: opens a connection, sets a 120-second timeout and
    ''' lets configurar add the parameters before executing. MySQL errors are shown as they come and
    ''' other errors with a prefix; either way the result is False and the connection is closed in
    ''' Finally.
    ''' </summary>
    Private Function EjecutarSp(sql As String, configurar As Action(Of MySqlCommand), mostrarError As Boolean) As Boolean
        Dim cnl As New Conexion(Nothing)
        Try
            If Not cnl.IsOpen() Then cnl.AbrirConexion(True)
            Using cmd As New MySqlCommand(sql, cnl.conexion)
                cmd.CommandTimeout = 120
                configurar(cmd)
                cmd.ExecuteNonQuery()
                Return True
            End Using
        Catch ex As MySqlException
            If mostrarError Then MsgBox(ex.Message)
            Return False
        Catch ex As Exception
            If mostrarError Then MsgBox("Error en asignación de circuito: " & ex.Message)
            Return False
        Finally
            cnl.CerrarConexion()
        End Try
    End Function

    ''' <summary>
    ''' Trims each entry and parses it with the invariant culture, dropping nulls, non-numeric and
    ''' non-positive values, then removes duplicates. For example, {" 12", "abc", "0", "12", "7"}
    ''' gives {12, 7}.
    ''' </summary>
    Private Function ParseIds(unionIds As IEnumerable(Of String)) As List(Of Integer)
        Dim ids As New List(Of Integer)()
        If unionIds Is Nothing Then Return ids
        For Each s In unionIds
            Dim idUnion As Integer
            If Integer.TryParse((If(s, "")).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, idUnion) AndAlso idUnion > 0 Then
                ids.Add(idUnion)
            End If
        Next
        Return ids.Distinct().ToList()
    End Function

End Module
