' Keeps a MySQL table of blocks keyed by subject id plus normalized ISO and WELD codes. A block is
' recorded for a joint whose row is marked deleted and that has no active counterpart, and the
' table feeds query fragments that exclude or select blocked rows. The SQL normalizers build keys
' inside queries, and the VB normalizers build the same key shape from values read in code.
' SincronizarBloqueosAsunto reconciles a whole subject, while RegistrarBloqueosTrasEliminarUniones
' and RevocarBloqueosTrasCrearUniones react to specific joints being deleted or created. A block
' is active while f_baja is NULL, and revoking stamps f_baja instead of deleting the row. Every
' database routine takes an optional Conexion and opens and closes its own when none is passed.
Imports MySqlConnector

''' <summary>
''' Bloqueos WDUMP por union: tabla <c>gstpr_wm_uniones_wdump_bloqueo</c>,
''' fragmentos SQL para excluir/join con union activa y utilidades de normalizacion.
''' Semantica: ISO e WELD se comparan normalizados (latin1, trim, mayuscula; WELD numerico con LPAD a 3);
''' la capa de bloqueo conserva un alta en historial cuando la union eliminada deja de
''' existir como registro activo en <c>gstpr_wm_uniones</c>.
''' </summary>
Public Module LorneRelWdumpUnionBloqueo

    ''' <summary>
    ''' Both SQL normalizers convert through this charset, so the comparison does not depend on each
    ''' column's own charset.
    ''' </summary>
    Private Const CharsetComparacionImportacion As String = "latin1"

    Public Const TablaWdumpUnionBloqueo As String = "gstpr_wm_uniones_wdump_bloqueo"
    ''' <summary>
    ''' The only member of the motivo ENUM created by EnsureTablaWdumpUnionBloqueo; UpsertBloqueo
    ''' writes it through this constant.
    ''' </summary>
    Public Const MotivoBloqueoUnionEliminada As String = "UNION_ELIMINADA"

    ''' <summary>
    ''' Expresion SQL ISO normalizada (charset latin1 + trim + mayuscula).
    ''' </summary>
    Public Function SqlExprIsoNormalizado(exprSql As String) As String
        ' A null or blank expression yields the SQL literal '' so the surrounding comparison still
        ' forms valid SQL.
        Dim raw As String = If(exprSql, "").Trim()
        If raw.Length = 0 Then Return "''"
        ' exprSql is pasted in as SQL text, not bound as a parameter, so it must be a column or
        ' expression; e.g. i.`cod_isometrico` becomes UPPER(TRIM(CONVERT((i.`cod_isometrico`)
        ' USING latin1))).
        Return "UPPER(TRIM(CONVERT((" & raw & ") USING " & CharsetComparacionImportacion & ")))"
    End Function

    ''' <summary>
    ''' Expresion SQL WELD normalizada (numerico -> LPAD 3; texto -> UPPER trim).
    ''' </summary>
    Public Function SqlExprWeldNormalizado(exprSql As String) As String
        Dim raw As String = If(exprSql, "").Trim()
        If raw.Length = 0 Then Return "''"
        ' sTrim is reused in the REGEXP test, the numeric branch and the text branch, so all three
        ' see the same converted, trimmed value.
        Dim sTrim As String = "TRIM(CONVERT((" & raw & ") USING " & CharsetComparacionImportacion & "))"
        ' Stripping leading zeros before padding keeps long numbers intact: "0042" gives "42" then
        ' "042", "1234" stays "1234" since GREATEST picks 4, and "000" strips to "" which LPAD
        ' turns back into "000".
        Dim sNum As String = "TRIM(LEADING '0' FROM " & sTrim & ")"
        ' Only when the trimmed value is all digits are its leading zeros dropped and the rest padded
        ' to at least 3, so "7" becomes "007". Text such as "w7" is only uppercased to "W7".
        Return "UPPER(CASE WHEN " & sTrim & " REGEXP '^[0-9]+$' THEN LPAD(" & sNum & ", GREATEST(3, CHAR_LENGTH(" & sNum & ")), '0') ELSE " & sTrim & " END)"
    End Function

    ''' <summary>Variantes sobre columnas <c>alias.`col`</c>.</summary>
    Public Function SqlExprIsoNormalizadoDesdeColumna(aliasCsv As String, colName As String) As String
        ' A blank alias falls back to c; the column name is wrapped in backticks but otherwise
        ' inserted as given.
        Dim pfx As String = If(String.IsNullOrWhiteSpace(aliasCsv), "c", aliasCsv.Trim())
        Return SqlExprIsoNormalizado(pfx & ".`" & colName & "`")
    End Function

    Public Function SqlExprWeldNormalizadoDesdeColumna(aliasCsv As String, colName As String) As String
        Dim pfx As String = If(String.IsNullOrWhiteSpace(aliasCsv), "c", aliasCsv.Trim())
        Return SqlExprWeldNormalizado(pfx & ".`" & colName & "`")
    End Function

    ''' <summary>
    ''' Subquery AND NOT EXISTS para filtrar candidatos WDUMP cuya union este bloqueada.
    ''' Requiere alias <c>o</c> de <c>gstpr_wm_cajas</c>.
    ''' </summary>
    Public Function SqlFiltroExcluirBloqueoWdumpActivo(idAsunto As Integer, aliasCsv As String, colIso As String, colWeld As String) As String
        ' Returns an empty string when the subject id or either column is missing, so appending it
        ' to a WHERE clause leaves the query unfiltered.
        If idAsunto <= 0 OrElse String.IsNullOrWhiteSpace(colIso) OrElse String.IsNullOrWhiteSpace(colWeld) Then Return ""
        Dim aliasO As String = If(String.IsNullOrWhiteSpace(aliasCsv), "o", aliasCsv.Trim())
        ' The id is inlined as invariant-culture digits rather than bound, which is why it is
        ' formatted explicitly.
        Dim idStr As String = idAsunto.ToString(System.Globalization.CultureInfo.InvariantCulture)
        ' The subquery correlates with the outer row through the alias, and only active blocks
        ' (f_baja NULL) count. The last two conditions make NOT EXISTS true for rows whose ISO or
        ' WELD is null or empty, so such rows are never excluded.
        Return " AND NOT EXISTS (" &
               "SELECT 1 FROM `" & TablaWdumpUnionBloqueo & "` b " &
               "WHERE b.`id_asunto`=" & idStr &
               " AND b.`f_baja` IS NULL" &
               " AND b.`iso_norm`=" & SqlExprIsoNormalizadoDesdeColumna(aliasO, colIso) &
               " AND b.`weld_norm`=" & SqlExprWeldNormalizadoDesdeColumna(aliasO, colWeld) &
               " AND " & aliasO & ".`" & colIso & "` IS NOT NULL AND " & aliasO & ".`" & colIso & "`<>''" &
               " AND " & aliasO & ".`" & colWeld & "` IS NOT NULL AND " & aliasO & ".`" & colWeld & "`<>''" &
               ")"
    End Function

    ''' <summary>
    ''' Fragmento INNER JOIN sobre el bloqueo para vistas operativas: solo casa contra
    ''' uniones NO existentes en <c>gstpr_wm_uniones</c> (registro eliminado con bloqueo activo).
    ''' Requiere alias <c>c</c> de <c>gstpr_wm_uniones</c>.
    ''' </summary>
    Public Function SqlInnerJoinBloqueoWdumpActivo(idAsunto As Integer, aliasCsv As String, colIso As String, colWeld As String, Optional aliasBloqueo As String = "b_wdump_blk") As String
        ' An empty return here means the caller's query gets no join and its rows are not
        ' restricted to blocked keys.
        If idAsunto <= 0 OrElse String.IsNullOrWhiteSpace(colIso) OrElse String.IsNullOrWhiteSpace(colWeld) Then Return ""
        Dim aliasC As String = If(String.IsNullOrWhiteSpace(aliasCsv), "c", aliasCsv.Trim())
        ' The default alias is distinct from the b used by the exclusion filter, so both fragments
        ' can appear in one statement.
        Dim aliasB As String = If(String.IsNullOrWhiteSpace(aliasBloqueo), "b_wdump_blk", aliasBloqueo.Trim())
        Dim idStr As String = idAsunto.ToString(System.Globalization.CultureInfo.InvariantCulture)
        ' Being an INNER JOIN, it keeps only rows of the given alias whose normalized key has an
        ' active block. Rows with a null or empty ISO or WELD always drop out.
        Return " INNER JOIN `" & TablaWdumpUnionBloqueo & "` " & aliasB &
               " ON " & aliasB & ".`id_asunto`=" & idStr &
               " AND " & aliasB & ".`f_baja` IS NULL " &
               " AND " & aliasB & ".`iso_norm`=" & SqlExprIsoNormalizadoDesdeColumna(aliasC, colIso) &
               " AND " & aliasB & ".`weld_norm`=" & SqlExprWeldNormalizadoDesdeColumna(aliasC, colWeld) &
               " AND " & aliasC & ".`" & colIso & "` IS NOT NULL AND " & aliasC & ".`" & colIso & "`<>'' " &
               " AND " & aliasC & ".`" & colWeld & "` IS NOT NULL AND " & aliasC & ".`" & colWeld & "`<>'' "
    End Function

    ''' <summary>Normalizacion en codigo alineada con las columnas `_norm` (invariante, mayusculas).</summary>
    Public Function NormalizarIsoImportacion(valor As String) As String
        Dim s2 As String = If(valor, "").Trim()
        If s2.Length = 0 Then Return ""
        ' Uses invariant uppercasing so the key does not depend on the thread's culture; blank
        ' input returns "" and callers treat that as "no key".
        Return s2.ToUpperInvariant()
    End Function

    Public Function NormalizarWeldImportacion(valor As String) As String
        Dim s3 As String = If(valor, "").Trim()
        If s3.Length = 0 Then Return ""
        ' Only ASCII 0-9 count as numeric, so "-7" or "7a" take the text branch and are just
        ' uppercased.
        Dim esNumerico As Boolean = True
        For Each ch As Char In s3
            If ch < "0"c OrElse ch > "9"c Then
                esNumerico = False
                Exit For
            End If
        Next
        Dim numVal As Long
        ' TryParse can still fail for all-digit strings too long for Long; such values fall
        ' through to the text branch and are returned unchanged.
        If esNumerico AndAlso Long.TryParse(s3, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, numVal) Then
            ' Parsing drops leading zeros before padding to 3, so "0042" gives "042", "7" gives
            ' "007" and "0" gives "000", matching the numeric branch of SqlExprWeldNormalizado.
            Return Math.Abs(numVal).ToString(System.Globalization.CultureInfo.InvariantCulture).PadLeft(3, "0"c)
        End If
        Return s3.ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Crea la tabla de bloqueos si no existe (idempotente).
    ''' </summary>
    Public Sub EnsureTablaWdumpUnionBloqueo(Optional cnx As Conexion = Nothing)
        Dim lc As Conexion = Nothing
        ' lcLocal marks a connection created here, so only that one is closed; a caller's
        ' connection is left open.
        Dim lcLocal As Boolean = False
        Try
            If cnx Is Nothing Then
                lc = New Conexion(Nothing)
                cnx = lc
                lcLocal = True
            End If
            cnx.AbrirConexion(True)
            ' IF NOT EXISTS makes repeat calls no-ops. The unique key allows one row per
            ' (id_asunto, iso_norm, weld_norm), which the INSERT IGNORE and ON DUPLICATE KEY
            ' UPDATE statements below rely on.
            EjecutarNonQuery("CREATE TABLE IF NOT EXISTS `" & TablaWdumpUnionBloqueo & "` " &
                             "(`id_bloqueo` BIGINT UNSIGNED NOT NULL AUTO_INCREMENT," &
                             "`id_asunto` INT NOT NULL," &
                             "`iso_norm` VARCHAR(128) NOT NULL," &
                             "`weld_norm` VARCHAR(32) NOT NULL," &
                             "`motivo` ENUM('" & MotivoBloqueoUnionEliminada & "') NOT NULL DEFAULT '" & MotivoBloqueoUnionEliminada & "'," &
                             "`id_union_eliminada` BIGINT NULL," &
                             "`id_isometrico` INT NULL," &
                             "`e_alta` INT NULL," &
                             "`f_alta` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                             "`f_baja` DATETIME NULL," &
                             "PRIMARY KEY (`id_bloqueo`)," &
                             "UNIQUE KEY `ux_wdump_bloqueo_asunto_iso_weld` (`id_asunto`,`iso_norm`,`weld_norm`)," &
                             "KEY `ix_wdump_bloqueo_asunto_activo` (`id_asunto`,`f_baja`)" &
                             ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;", Nothing, cnx)
        Catch
        Finally
            If lcLocal AndAlso lc IsNot Nothing Then lc.CerrarConexion()
        End Try
    End Sub

    ''' <summary>
    ''' Reconcilia el bloqueo con los datos actuales del asunto:
    ''' revoca bloqueos con union activa y crea bloqueos para uniones eliminadas
    ''' que ya no existen como registro activo.
    ''' </summary>
    Public Function SincronizarBloqueosAsunto(idAsunto As Integer,
                                              Optional authId As String = Nothing,
                                              Optional cnx As Conexion = Nothing,
                                              Optional omitirSiHayBloqueosActivos As Boolean = False) As Integer
        ' Non-positive subject ids return 0 before the table is touched.
        If idAsunto <= 0 Then Return 0
        EnsureTablaWdumpUnionBloqueo(cnx)
        ' With the flag set, any active block for the subject skips the reconciliation entirely
        ' and reports 0.
        If omitirSiHayBloqueosActivos AndAlso ContarBloqueosActivosAsunto(idAsunto, cnx) > 0 Then Return 0
        Dim total As Integer = 0
        ' Revocation runs before insertion. INSERT IGNORE then skips any key that already has a
        ' row, active or revoked, so this sync never reactivates a revoked key; only UpsertBloqueo
        ' does that.
        total += RevocarBloqueosConUnionActivaAsunto(idAsunto, cnx)
        total += InsertarBloqueosDesdeUnionesEliminadasAsunto(idAsunto, authId, cnx)
        ' The total is the sum of affected-row counts, and a failed statement contributes 0.
        Return total
    End Function

    ''' <summary>Cuenta bloqueos activos para un asunto en <c>gstpr_wm_uniones_wdump_bloqueo</c>.</summary>
    Public Function ContarBloqueosActivosAsunto(idAsunto As Integer, Optional cnx As Conexion = Nothing) As Long
        If idAsunto <= 0 Then Return 0
        ' Counts only rows with f_baja NULL; a failed query also yields 0, which lets the caller's
        ' skip check proceed.
        Return ConsultaEscalarLong(
            "SELECT COUNT(*) FROM `" & TablaWdumpUnionBloqueo & "` WHERE `id_asunto`=@asunto AND `f_baja` IS NULL;",
            New Dictionary(Of String, Object) From {{"@asunto", idAsunto}}, cnx)
    End Function

    ''' <summary>
    ''' Registra bloqueos inmediatamente tras eliminar uniones (revoca previos de la misma clave
    ''' si la union de fusion sigue activa, y crea bloqueo para la union retirada del esquema).
    ''' </summary>
    Public Sub RegistrarBloqueosTrasEliminarUniones(idAsunto As Integer, authId As String, idUniones As IEnumerable(Of String), Optional cnx As Conexion = Nothing)
        If idAsunto <= 0 OrElse idUniones Is Nothing Then Return
        ' Blank ids are dropped and the rest trimmed and deduplicated, e.g. {" 5", "5", ""}
        ' becomes {"5"}.
        Dim claves As List(Of String) = idUniones.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) x.Trim()).Distinct().ToList()
        If claves.Count = 0 Then Return
        EnsureTablaWdumpUnionBloqueo(cnx)
        Dim sqlIn As New Text.StringBuilder()
        For Each s As String In claves
            Dim p As Long
            ' Only positive integers enter the IN list, and they are rewritten from the parsed
            ' Long, so the list holds only digits and commas.
            If Long.TryParse(s, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, p) AndAlso p > 0 Then
                If sqlIn.Length > 0 Then sqlIn.Append(",")
                sqlIn.Append(p.ToString(System.Globalization.CultureInfo.InvariantCulture))
            End If
        Next
        If sqlIn.Length = 0 Then Return
        ' Reads the joints whatever their own f_eliminar, since the deleted rows are the target,
        ' but only those whose isometric is not marked deleted.
        Dim dt As DataTable = ConsultaDataTable(
            "SELECT u.`id_union`, u.`cod_union`, u.`id_isometrico`, i.`cod_isometrico`, i.`id_asunto` " &
            "FROM `gstpr_wm_uniones` u INNER JOIN `gstpr_wm_isometricos` i ON i.`id_isometrico`=u.`id_isometrico` AND i.`f_eliminar` IS NULL " &
            "WHERE u.`id_union` IN (" & sqlIn.ToString() & ");", Nothing, cnx)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return
        For Each r As DataRow In dt.Rows
            Dim idAsuntoRow As Integer = Convert.ToInt32(r("id_asunto"), Globalization.CultureInfo.InvariantCulture)
            ' Rows that belong to another subject are ignored even if their id was passed in.
            If idAsuntoRow <> idAsunto Then Continue For
            Dim isoNorm As String = NormalizarIsoImportacion(Convert.ToString(r("cod_isometrico"), Globalization.CultureInfo.InvariantCulture))
            Dim weldNorm As String = NormalizarWeldImportacion(Convert.ToString(r("cod_union"), Globalization.CultureInfo.InvariantCulture))
            If isoNorm.Length = 0 OrElse weldNorm.Length = 0 Then Continue For
            ' If another active joint in the subject still has the same normalized key, the key is
            ' unblocked instead of blocked.
            If ExisteUnionActivaPorClave(idAsunto, isoNorm, weldNorm, cnx) Then
                RevocarBloqueoPorClave(idAsunto, isoNorm, weldNorm, cnx)
            Else
                Dim idUnion As Long = Convert.ToInt64(r("id_union"), Globalization.CultureInfo.InvariantCulture)
                Dim idIsoRow As Integer = Convert.ToInt32(r("id_isometrico"), Globalization.CultureInfo.InvariantCulture)
                ' The upsert creates the block or reactivates an existing row for the key.
                UpsertBloqueo(idAsunto, isoNorm, weldNorm, idUnion, idIsoRow, authId, cnx)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Revoca bloqueos cuando se crean uniones tras un reset (importacion DUMP, etc.).
    ''' </summary>
    Public Sub RevocarBloqueosTrasCrearUniones(idAsunto As Integer, idIsometrico As Integer, codigosUnion As IEnumerable(Of String), Optional cnx As Conexion = Nothing)
        If idAsunto <= 0 OrElse idIsometrico <= 0 OrElse codigosUnion Is Nothing Then Return
        ' The isometric code is read once and shared by every joint code; a missing or deleted
        ' isometric gives "" and ends the routine.
        Dim isoNorm As String = NormalizarIsoImportacion(ConsultaEscalarString(
            "SELECT `cod_isometrico` FROM `gstpr_wm_isometricos` WHERE `id_isometrico`=" & idIsometrico.ToString(System.Globalization.CultureInfo.InvariantCulture) & " AND `f_eliminar` IS NULL LIMIT 1;", Nothing, cnx))
        If isoNorm.Length = 0 Then Return
        For Each cod As String In codigosUnion
            Dim weldNorm As String = NormalizarWeldImportacion(If(cod, ""))
            If weldNorm.Length = 0 Then Continue For
            ' Each normalized code revokes the active block for its key, without checking whether
            ' the new joint row exists.
            RevocarBloqueoPorClave(idAsunto, isoNorm, weldNorm, cnx)
        Next
    End Sub

    ''' <summary>
    ''' Revoca bloqueos para claves cuya union vuelve a existir como registro activo.
    ''' </summary>
    Private Function RevocarBloqueosConUnionActivaAsunto(idAsunto As Integer, Optional cnx As Conexion = Nothing) As Integer
        ' Correlated EXISTS: a block is revoked when any active joint in an active isometric of
        ' the same subject normalizes to its stored iso_norm and weld_norm. Returns the number of
        ' rows updated.
        Dim sql As String =
            "UPDATE `" & TablaWdumpUnionBloqueo & "` b " &
            "SET b.`f_baja`=NOW() " &
            "WHERE b.`id_asunto`=@asunto AND b.`f_baja` IS NULL" &
            " AND EXISTS (SELECT 1 FROM `gstpr_wm_uniones` u_a INNER JOIN `gstpr_wm_isometricos` i ON i.`id_isometrico`=u_a.`id_isometrico` AND i.`f_eliminar` IS NULL " &
            "WHERE i.`id_asunto`=b.`id_asunto` AND u_a.`f_eliminar` IS NULL " &
            "AND " & SqlExprIsoNormalizado("i.`cod_isometrico`") & "=b.`iso_norm` " &
            "AND " & SqlExprWeldNormalizado("u_a.`cod_union`") & "=b.`weld_norm`);"
        Dim pars As New Dictionary(Of String, Object) From {{"@asunto", idAsunto}}
        Return EjecutarNonQuery(sql, pars, cnx)
    End Function

    ''' <summary>
    ''' Crea bloqueos solo para uniones eliminadas ya ausentes del esquema activo.
    ''' Las uniones aun materializadas no generan bloqueo (ISO/WELD se normalizan
    ''' y no se bloquea la fila concreta).
    ''' </summary>
    Private Function InsertarBloqueosDesdeUnionesEliminadasAsunto(idAsunto As Integer, authId As String, Optional cnx As Conexion = Nothing) As Integer
        Dim eAltaVal As String = "NULL"
        Dim ea As Integer
        ' A non-integer authId leaves the SQL literal NULL, so only digits or NULL are inlined
        ' into the statement.
        If Not String.IsNullOrWhiteSpace(authId) AndAlso Integer.TryParse(authId.Trim(), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, ea) Then
            eAltaVal = ea.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End If
        ' The LEFT JOIN with u_a IS NULL keeps a deleted joint only when its isometric has no
        ' active joint with the same normalized WELD. For example, a deleted "7" beside an active
        ' "007" gives no block. INSERT IGNORE keeps only the first row per key when several
        ' deleted joints share one.
        Dim sql As String =
            "INSERT IGNORE INTO `" & TablaWdumpUnionBloqueo & "` " &
            "(`id_asunto`,`iso_norm`,`weld_norm`,`motivo`,`id_union_eliminada`,`id_isometrico`,`e_alta`,`f_alta`) " &
            "SELECT i.`id_asunto`, " & SqlExprIsoNormalizado("i.`cod_isometrico`") & ", " & SqlExprWeldNormalizado("u.`cod_union`") & ", 'UNION_ELIMINADA', " &
            "u.`id_union`, u.`id_isometrico`, " & eAltaVal & ", NOW() " &
            "FROM `gstpr_wm_uniones` u INNER JOIN `gstpr_wm_isometricos` i ON i.`id_isometrico`=u.`id_isometrico` AND i.`f_eliminar` IS NULL " &
            "LEFT JOIN `gstpr_wm_uniones` u_a ON u_a.`id_isometrico`=u.`id_isometrico` AND u_a.`f_eliminar` IS NULL" &
            " AND " & SqlExprWeldNormalizado("u_a.`cod_union`") & "=" & SqlExprWeldNormalizado("u.`cod_union`") & " " &
            "WHERE u.`f_eliminar` IS NOT NULL AND i.`id_asunto`=@asunto AND u_a.`id_union` IS NULL;"
        Dim pars As New Dictionary(Of String, Object) From {{"@asunto", idAsunto}}
        Return EjecutarNonQuery(sql, pars, cnx)
    End Function

    ''' <summary>
    ''' Compares SQL-normalized codes against the code-normalized keys bound as parameters; true
    ''' when at least one active joint in an active isometric matches.
    ''' </summary>
    Private Function ExisteUnionActivaPorClave(idAsunto As Integer, isoNorm As String, weldNorm As String, Optional cnx As Conexion = Nothing) As Boolean
        Dim sql As String =
            "SELECT COUNT(*) AS n FROM `gstpr_wm_uniones` u_a " &
            "INNER JOIN `gstpr_wm_isometricos` i ON i.`id_isometrico`=u_a.`id_isometrico` AND i.`f_eliminar` IS NULL " &
            "WHERE i.`id_asunto`=@asunto AND u_a.`f_eliminar` IS NULL" &
            " AND " & SqlExprIsoNormalizado("i.`cod_isometrico`") & "=@iso" &
            " AND " & SqlExprWeldNormalizado("u_a.`cod_union`") & "=@weld;"
        Dim pars As New Dictionary(Of String, Object) From {
            {"@asunto", idAsunto},
            {"@iso", isoNorm},
            {"@weld", weldNorm}
        }
        Return ConsultaEscalarLong(sql, pars, cnx) > 0
    End Function

    ''' <summary>
    ''' On a duplicate key the row is reactivated: f_baja is cleared, the ids and f_alta are
    ''' refreshed, and IFNULL keeps the previous e_alta when no valid authId is given.
    ''' </summary>
    Private Sub UpsertBloqueo(idAsunto As Integer, isoNorm As String, weldNorm As String, idUnionEliminada As Long, idIsometrico As Integer, authId As String, Optional cnx As Conexion = Nothing)
        Dim sql As String =
            "INSERT INTO `" & TablaWdumpUnionBloqueo & "` " &
            "(`id_asunto`,`iso_norm`,`weld_norm`,`motivo`,`id_union_eliminada`,`id_isometrico`,`e_alta`,`f_alta`,`f_baja`) " &
            "VALUES (@asunto,@iso,@weld,'" & MotivoBloqueoUnionEliminada & "',@idUnion,@idIso,@eAlta,NOW(),NULL) " &
            "ON DUPLICATE KEY UPDATE " &
            "`f_baja`=NULL, `id_union_eliminada`=@idUnion, `id_isometrico`=@idIso, " &
            "`e_alta`=IFNULL(@eAlta,`e_alta`), `f_alta`=NOW();"
        Dim pars As New Dictionary(Of String, Object) From {
            {"@asunto", idAsunto},
            {"@iso", isoNorm},
            {"@weld", weldNorm},
            {"@idUnion", idUnionEliminada},
            {"@idIso", idIsometrico}
        }
        Dim ea As Integer
        ' @eAlta is always added, as an integer or DBNull, because the statement references it in
        ' both the VALUES and UPDATE parts.
        If Not String.IsNullOrWhiteSpace(authId) AndAlso Integer.TryParse(authId.Trim(), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, ea) Then
            pars("@eAlta") = ea
        Else
            pars("@eAlta") = DBNull.Value
        End If
        EjecutarNonQuery(sql, pars, cnx)
    End Sub

    ''' <summary>
    ''' Only active rows are updated, so a key already revoked keeps its original f_baja.
    ''' </summary>
    Private Sub RevocarBloqueoPorClave(idAsunto As Integer, isoNorm As String, weldNorm As String, Optional cnx As Conexion = Nothing)
        Dim sql As String =
            "UPDATE `" & TablaWdumpUnionBloqueo & "` SET `f_baja`=NOW() " &
            "WHERE `id_asunto`=@asunto AND `f_baja` IS NULL AND `iso_norm`=@iso AND `weld_norm`=@weld;"
        Dim pars As New Dictionary(Of String, Object) From {
            {"@asunto", idAsunto},
            {"@iso", isoNorm},
            {"@weld", weldNorm}
        }
        EjecutarNonQuery(sql, pars, cnx)
    End Sub

    ''' <summary>
    ''' A blank statement returns 0 without opening a connection.
    ''' </summary>
    Private Function EjecutarNonQuery(sql As String, Optional pars As Dictionary(Of String, Object) = Nothing, Optional cnx As Conexion = Nothing) As Integer
        If String.IsNullOrWhiteSpace(sql) Then Return 0
        Dim lc As Conexion = Nothing
        Dim lcLocal As Boolean = False
        Try
            If cnx Is Nothing Then
                lc = New Conexion(Nothing)
                cnx = lc
                lcLocal = True
            End If
            cnx.AbrirConexion(True)
            Using cmd As New MySqlCommand(sql, cnx.conexion)
                ' A timeout of 0 makes the command wait without limit.
                cmd.CommandTimeout = 0
                If pars IsNot Nothing Then
                    For Each prm In pars
                        ' Null dictionary values are sent as DBNull so the driver receives SQL
                        ' NULL.
                        cmd.Parameters.AddWithValue(prm.Key, If(prm.Value, DBNull.Value))
                    Next
                End If
                Return cmd.ExecuteNonQuery()
            End Using
        Catch
            ' Any exception returns 0, which callers cannot tell apart from "no rows affected".
            Return 0
        Finally
            If lcLocal AndAlso lc IsNot Nothing Then lc.CerrarConexion()
        End Try
    End Function

    Private Function ConsultaDataTable(sql As String, Optional pars As Dictionary(Of String, Object) = Nothing, Optional cnx As Conexion = Nothing) As DataTable
        Dim dt As New DataTable()
        If String.IsNullOrWhiteSpace(sql) Then Return dt
        Dim lc As Conexion = Nothing
        Dim lcLocal As Boolean = False
        Try
            If cnx Is Nothing Then
                lc = New Conexion(Nothing)
                cnx = lc
                lcLocal = True
            End If
            cnx.AbrirConexion(True)
            Using cmd As New MySqlCommand(sql, cnx.conexion)
                cmd.CommandTimeout = 0
                If pars IsNot Nothing Then
                    For Each prm In pars
                        cmd.Parameters.AddWithValue(prm.Key, If(prm.Value, DBNull.Value))
                    Next
                End If
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        Catch
            ' On error a fresh empty table replaces any partially filled one, so callers see zero
            ' rows.
            dt = New DataTable()
        Finally
            If lcLocal AndAlso lc IsNot Nothing Then lc.CerrarConexion()
        End Try
        Return dt
    End Function

    Private Function ConsultaEscalarLong(sql As String, Optional pars As Dictionary(Of String, Object) = Nothing, Optional cnx As Conexion = Nothing) As Long
        Dim lc As Conexion = Nothing
        Dim lcLocal As Boolean = False
        Try
            If cnx Is Nothing Then
                lc = New Conexion(Nothing)
                cnx = lc
                lcLocal = True
            End If
            cnx.AbrirConexion(True)
            Using cmd As New MySqlCommand(sql, cnx.conexion)
                cmd.CommandTimeout = 0
                If pars IsNot Nothing Then
                    For Each prm In pars
                        cmd.Parameters.AddWithValue(prm.Key, If(prm.Value, DBNull.Value))
                    Next
                End If
                Dim obj As Object = cmd.ExecuteScalar()
                ' A NULL or missing scalar maps to 0, as does any exception below.
                If obj Is Nothing OrElse obj Is DBNull.Value Then Return 0
                Return Convert.ToInt64(obj, System.Globalization.CultureInfo.InvariantCulture)
            End Using
        Catch
            Return 0
        Finally
            If lcLocal AndAlso lc IsNot Nothing Then lc.CerrarConexion()
        End Try
    End Function

    Private Function ConsultaEscalarString(sql As String, Optional pars As Dictionary(Of String, Object) = Nothing, Optional cnx As Conexion = Nothing) As String
        Dim lc As Conexion = Nothing
        Dim lcLocal As Boolean = False
        Try
            If cnx Is Nothing Then
                lc = New Conexion(Nothing)
                cnx = lc
                lcLocal = True
            End If
            cnx.AbrirConexion(True)
            Using cmd As New MySqlCommand(sql, cnx.conexion)
                cmd.CommandTimeout = 0
                If pars IsNot Nothing Then
                    For Each prm In pars
                        cmd.Parameters.AddWithValue(prm.Key, If(prm.Value, DBNull.Value))
                    Next
                End If
                Dim obj As Object = cmd.ExecuteScalar()
                ' A NULL or missing scalar maps to "", which RevocarBloqueosTrasCrearUniones
                ' treats as no isometric.
                If obj Is Nothing OrElse obj Is DBNull.Value Then Return ""
                Return Convert.ToString(obj, System.Globalization.CultureInfo.InvariantCulture)
            End Using
        Catch
            Return ""
        Finally
            If lcLocal AndAlso lc IsNot Nothing Then lc.CerrarConexion()
        End Try
    End Function

End Module
