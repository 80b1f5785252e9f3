' Keeps per-field conflict decisions for an import file that is still open in a MySQL table, one
' row per file, breakdown row, destination table and column. Saved decisions are later read back
' to strip columns from proposed UPDATE operations where the database value is to be kept; an
' UPDATE left with nothing to change becomes a no-op. Both public decision methods share the
' _syncConflictosTemporales lock, scope rows by _asunto, create the table on demand before
' touching it, and report failures through UltimoError rather than by throwing. The remaining
' helpers read the current destination row for an operation, build matching keys, pick a
' modification-date column, convert dates and derive the companion and conflict table names.
Imports System.Globalization
Imports System.Text
Imports MySqlConnector

Partial Public Class importacion_datos_cliente

    ' Decisiones en vuelo de conflictos no consolidadas (ficheros abiertos).


    Public Function GuardarDecisionesConflictosTemporales(idFichero As Long, decisiones As DataTable, authDecisor As String) As Integer
        ' A non-positive file id or a null table returns 0 at once, without opening the connection
        ' or clearing UltimoError.
        If idFichero <= 0 OrElse decisiones Is Nothing Then Return 0
        Dim aplicadas As Integer = 0
        UltimoError = ""
        Try
            ' The lock covers opening the connection, creating the table and every upsert, so this
            ' method and the plan-applying method never interleave.
            SyncLock _syncConflictosTemporales
                ' Everything below runs with no transaction (Nothing), so each upsert takes effect
                ' as soon as it executes.
                _cnx.AbrirConexion(True)
                EnsureTablaConflictosTemporales(Nothing)
                For Each rw As DataRow In decisiones.Rows
                    Dim idDesglose As Long = 0
                    ' Without the id column, idDesglose stays 0 and the row is skipped below. A
                    ' DBNull id makes Convert.ToInt64 throw, which ends the loop through the
                    ' Catch.
                    If decisiones.Columns.Contains(ColValoresIdDesgloseCsv) Then
                        idDesglose = Convert.ToInt64(rw(ColValoresIdDesgloseCsv), CultureInfo.InvariantCulture)
                    End If
                    Dim tabla As String = Convert.ToString(rw("tabla_destino"), CultureInfo.InvariantCulture)
                    Dim columna As String = Convert.ToString(rw("columna_destino"), CultureInfo.InvariantCulture)
                    If idDesglose <= 0 OrElse String.IsNullOrWhiteSpace(tabla) OrElse String.IsNullOrWhiteSpace(columna) Then Continue For
                    ' Names failing EsIdentificadorSqlSeguro are skipped silently and are not
                    ' counted.
                    If Not EsIdentificadorSqlSeguro(tabla) OrElse Not EsIdentificadorSqlSeguro(columna) Then Continue For

                    ' A missing column or a NULL flag means "use the file value", matching the
                    ' table's DEFAULT 1. Any nonzero integer counts as true: 2 gives True and 0
                    ' keeps the database value.
                    Dim usarFichero As Boolean = True
                    If decisiones.Columns.Contains("usar_valor_fichero") Then
                        If rw.IsNull("usar_valor_fichero") Then
                            usarFichero = True
                        Else
                            usarFichero = Convert.ToInt32(rw("usar_valor_fichero"), CultureInfo.InvariantCulture) <> 0
                        End If
                    End If
                    ' If the value columns are absent, empty strings are stored.
                    Dim vf As String = If(decisiones.Columns.Contains("valor_fichero"), Convert.ToString(rw("valor_fichero"), CultureInfo.InvariantCulture), "")
                    Dim vb As String = If(decisiones.Columns.Contains("valor_bbdd"), Convert.ToString(rw("valor_bbdd"), CultureInfo.InvariantCulture), "")

                    ' Upsert on the unique key (id_fichero, id_desglose_csv, tabla_destino,
                    ' columna_destino), so a repeated decision overwrites the earlier one.
                    ' id_asunto is not in the key and is not updated on a duplicate. MySQL reports
                    ' 2 affected rows for an updating upsert, so aplicadas can exceed the number
                    ' of rows processed.
                    Dim sql As String =
                        "INSERT INTO `DodoM_import_conflictos_temporales` " &
                        "(`id_fichero`,`id_asunto`,`id_desglose_csv`,`tabla_destino`,`columna_destino`,`valor_fichero`,`valor_bbdd`,`usar_valor_fichero`,`auth_decisor`,`f_decision`,`f_mod`) " &
                        "VALUES (@idf,@asunto,@idd,@tabla,@col,@vf,@vb,@usar,@auth,NOW(),NOW()) " &
                        "ON DUPLICATE KEY UPDATE " &
                        "`valor_fichero`=VALUES(`valor_fichero`),`valor_bbdd`=VALUES(`valor_bbdd`)," &
                        "`usar_valor_fichero`=VALUES(`usar_valor_fichero`),`auth_decisor`=VALUES(`auth_decisor`)," &
                        "`f_decision`=NOW(),`f_mod`=NOW();"
                    Using cmd = CrearComando(sql, Nothing)
                        cmd.Parameters.AddWithValue("@idf", idFichero)
                        cmd.Parameters.AddWithValue("@asunto", _asunto)
                        cmd.Parameters.AddWithValue("@idd", idDesglose)
                        cmd.Parameters.AddWithValue("@tabla", tabla)
                        cmd.Parameters.AddWithValue("@col", columna)
                        cmd.Parameters.AddWithValue("@vf", vf)
                        cmd.Parameters.AddWithValue("@vb", vb)
                        cmd.Parameters.AddWithValue("@usar", If(usarFichero, 1, 0))
                        ' A blank decisor falls back to the instance's _auth_id.
                        cmd.Parameters.AddWithValue("@auth", If(String.IsNullOrWhiteSpace(authDecisor), _auth_id, authDecisor))
                        aplicadas += cmd.ExecuteNonQuery()
                    End Using
                Next
            End SyncLock
        Catch ex As Exception
            ' Upserts that already ran stay written, and the partial count is returned.
            UltimoError = "Guardar decisiones conflicto: " & ex.Message
        End Try

        Return aplicadas
    End Function

    ''' <summary>
    ''' Marca como Ninguna las operaciones UPDATE que se quedan sin cambios pendientes tras las decisiones
    ''' tomadas en la pestaña "Conflictos" (sin persistir en tabla _conflictos).
    ''' </summary>
    Public Function AplicarDecisionesConflictosTemporalesAPlanes(idFichero As Long, planes As List(Of LorneRelPlanFilaImportacion)) As Integer
        ' Invalid input returns 0 and leaves the plans untouched.
        If idFichero <= 0 OrElse planes Is Nothing Then Return 0
        UltimoError = ""
        Dim quitadas As Integer = 0
        Try
            SyncLock _syncConflictosTemporales
                _cnx.AbrirConexion(True)
                EnsureTablaConflictosTemporales(Nothing)

                ' Only "keep database value" decisions are loaded. The keys are normalised by
                ' BuildDecisionKey, and the set also ignores case.
                Dim decisiones As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Const sqlDec As String = "SELECT id_desglose_csv, tabla_destino, columna_destino " &
                                         "FROM `DodoM_import_conflictos_temporales` " &
                                         "WHERE id_fichero=@idf AND id_asunto=@asunto AND usar_valor_fichero=0;"
                Using cmd = CrearComando(sqlDec, Nothing)
                    cmd.Parameters.AddWithValue("@idf", idFichero)
                    cmd.Parameters.AddWithValue("@asunto", _asunto)
                    Using rd = cmd.ExecuteReader()
                        While rd.Read()
                            ' The column is read through ColValoresIdDesgloseCsv, which has to
                            ' name a column returned by the SELECT above.
                            Dim idDesglose As Long = Convert.ToInt64(rd(ColValoresIdDesgloseCsv), CultureInfo.InvariantCulture)
                            Dim tabla As String = Convert.ToString(rd("tabla_destino"), CultureInfo.InvariantCulture)
                            Dim columna As String = Convert.ToString(rd("columna_destino"), CultureInfo.InvariantCulture)
                            decisiones.Add(BuildDecisionKey(idFichero, idDesglose, tabla, columna))
                        End While
                    End Using
                End Using

                ' With no keep-database decisions, nothing in the plans changes; the Return also
                ' releases the lock.
                If decisiones.Count = 0 Then Return 0

                For Each plan In planes
                    If plan Is Nothing OrElse plan.Operaciones Is Nothing Then Continue For
                    For Each op In plan.Operaciones
                        ' Only Update operations are trimmed; inserts and other types keep all
                        ' their columns.
                        If op Is Nothing OrElse op.ColumnasValores Is Nothing OrElse op.Tipo <> LorneRelTipoOperacionDml.Update Then Continue For

                        ' Removals are gathered first and applied in a second loop, so
                        ' ColumnasValores is not changed while it is being enumerated.
                        Dim clavesQuitar As New List(Of String)()
                        For Each kv In op.ColumnasValores
                            Dim c As String = If(kv.Key, "").Trim()
                            If c.Length = 0 Then Continue For
                            Dim k As String = BuildDecisionKey(idFichero, op.IdDesglose, op.TablaDestino, c)
                            ' The key is built from the trimmed name, but the original kv.Key is
                            ' what gets removed. The table-key column and the reference filter
                            ' column are never removed, even when a decision names them.
                            If decisiones.Contains(k) AndAlso Not String.Equals(c, op.ColumnaClaveTabla, StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(c, op.ColumnaFiltroReferenciaEnDestino, StringComparison.OrdinalIgnoreCase) Then
                                clavesQuitar.Add(kv.Key)
                            End If
                        Next
                        For Each ck In clavesQuitar
                            op.ColumnasValores.Remove(ck)
                            ' quitadas counts removed columns across all operations, not
                            ' operations.
                            quitadas += 1
                        Next

                        ' Any remaining named column other than the key or filter column counts as
                        ' a pending change.
                        Dim tieneCambiosPendientes As Boolean = False
                        For Each kv In op.ColumnasValores
                            Dim c As String = If(kv.Key, "").Trim()
                            If c.Length = 0 Then Continue For
                            If Not String.Equals(c, op.ColumnaClaveTabla, StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(c, op.ColumnaFiltroReferenciaEnDestino, StringComparison.OrdinalIgnoreCase) Then
                                tieneCambiosPendientes = True
                                Exit For
                            End If
                        Next
                        ' Example: an Update with {id, precio}, where id is ColumnaClaveTabla and
                        ' precio has a keep-database decision. precio is removed, only id remains,
                        ' so Tipo becomes Ninguna.
                        If Not tieneCambiosPendientes Then
                            op.Tipo = LorneRelTipoOperacionDml.Ninguna
                            op.Comentario = "Sin cambios tras decisiones de conflicto temporal (se conserva valor BD)."
                        End If
                    Next
                Next
            End SyncLock
        Catch ex As Exception
            ' Plans may already be partly modified when an error is caught here.
            UltimoError = "Aplicar decisiones conflicto: " & ex.Message
        End Try
        Return quitadas
    End Function

    ''' <summary>
    ''' Returns an empty dictionary for no row, invalid input or any query error. A query error
    ''' also sets UltimoError.
    ''' </summary>
    Private Function LeerFilaDestinoParaConflicto(op As LorneRelOperacionDmlPropuesta, colFecha As String, trans As MySqlTransaction, Optional omitirValidacionColumnas As Boolean = False, Optional cnExterna As MySqlConnection = Nothing) As Dictionary(Of String, Object)
        ' The dictionary ignores case in column names and is left empty in every early-exit and
        ' error path.
        Dim fila As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        If op Is Nothing Then Return fila
        ' Without any WHERE keys the SELECT would match an arbitrary row, so an empty row is
        ' returned instead.
        If String.IsNullOrWhiteSpace(op.TablaDestino) OrElse Not EsIdentificadorSqlSeguro(op.TablaDestino) OrElse op.ClavesWhere Is Nothing OrElse op.ClavesWhere.Count = 0 Then Return fila

        ' Each column is checked against the schema with ExisteColumnaEnTabla unless
        ' omitirValidacionColumnas skips those lookups.
        Dim esquema As String = EsquemaActual()
        Dim columnas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' The date column is added first. The HashSet drops it if it is also one of the value
        ' columns.
        If Not String.IsNullOrWhiteSpace(colFecha) AndAlso EsIdentificadorSqlSeguro(colFecha) Then
            If omitirValidacionColumnas OrElse ExisteColumnaEnTabla(esquema, op.TablaDestino, colFecha, trans) Then
                columnas.Add(colFecha)
            End If
        End If
        For Each kv In op.ColumnasValores
            Dim c As String = If(kv.Key, "").Trim()
            If c.Length = 0 OrElse Not EsIdentificadorSqlSeguro(c) Then Continue For
            If omitirValidacionColumnas OrElse ExisteColumnaEnTabla(esquema, op.TablaDestino, c, trans) Then
                columnas.Add(c)
            End If
        Next
        ' Nothing valid to select, so no query is run.
        If columnas.Count = 0 Then Return fila

        Dim sb As New StringBuilder()
        sb.Append("SELECT ")
        Dim primera As Boolean = True
        For Each c In columnas
            If Not primera Then sb.Append(", ")
            sb.Append("t.`").Append(c).Append("`")
            primera = False
        Next
        ' WHERE 1=1 lets every condition below be appended uniformly with " AND ".
        sb.Append(" FROM `").Append(op.TablaDestino).Append("` t WHERE 1=1")

        Dim parametros As New List(Of KeyValuePair(Of String, Object))()
        Dim idx As Integer = 0
        For Each kv In op.ClavesWhere
            Dim c As String = If(kv.Key, "").Trim()
            If c.Length = 0 OrElse Not EsIdentificadorSqlSeguro(c) Then Continue For
            ' idx advances only for accepted keys, so the parameters stay contiguous (@p0, @p1, …)
            ' even when some keys are skipped.
            Dim nombreParam As String = "@p" & idx.ToString(CultureInfo.InvariantCulture)
            idx += 1
            ' <=> is MySQL's NULL-safe equality: a NULL key value matches a NULL column, where =
            ' would match nothing.
            sb.Append(" AND t.`").Append(c).Append("` <=> ").Append(nombreParam)
            parametros.Add(New KeyValuePair(Of String, Object)(nombreParam, If(kv.Value, DBNull.Value)))
        Next
        If Not String.IsNullOrWhiteSpace(op.ColumnaFiltroReferenciaEnDestino) AndAlso EsIdentificadorSqlSeguro(op.ColumnaFiltroReferenciaEnDestino) Then
            Dim paramFiltro As String = "@pf"
            sb.Append(" AND t.`").Append(op.ColumnaFiltroReferenciaEnDestino).Append("` <=> ").Append(paramFiltro)
            parametros.Add(New KeyValuePair(Of String, Object)(paramFiltro, If(op.ValorFiltroReferencia, DBNull.Value)))
        End If
        ' Soft-deleted rows are excluded when the table has an f_eliminar column.
        If TablaTieneFeliminar(op.TablaDestino, Nothing) Then
            sb.Append(" AND t.`f_eliminar` IS NULL")
        End If
        ' If the keys are not unique, only the first matching row is read.
        sb.Append(" LIMIT 1")

        Dim sql As String = sb.ToString()
        Dim cmd As MySqlCommand = Nothing
        Try
            ' An open external connection takes precedence, and trans is not used in that case;
            ' otherwise CrearComando builds the command with trans.
            If cnExterna IsNot Nothing AndAlso cnExterna.State = ConnectionState.Open Then
                cmd = New MySqlCommand(sql, cnExterna)
            Else
                cmd = CrearComando(sql, trans)
            End If
            For Each par In parametros
                cmd.Parameters.AddWithValue(par.Key, par.Value)
            Next
            Using rd = cmd.ExecuteReader()
                If rd.Read() Then
                    For Each c In columnas
                        ' Values are stored exactly as returned, so NULL columns appear as
                        ' DBNull.Value.
                        fila(c) = rd(c)
                    Next
                End If
            End Using
        Catch ex As Exception
            ' Errors are reported through UltimoError and return an empty row.
            UltimoError = "Leer fila destino conflicto: " & ex.Message
            ' Partially filled values are discarded so that callers see either a full row or none.
            fila.Clear()
        Finally
            ' The command is not in a Using block, so it is disposed here on every path.
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
        Return fila
    End Function

    ''' <summary>
    ''' Identifies a destination row as "idDesglose|table|w:key=value…|f:filter=value", in lower
    ''' case. For example, IdDesglose 5, table "T" and ClavesWhere {B:2, a:1} give
    ''' "5|t|w:a=…|w:b=…". Sorting the keys case-insensitively makes the result independent of their
    ''' insertion order. A null op gives an empty key.
    ''' </summary>
    Private Shared Function ConstruirClaveCacheFilaDestinoDesdeOp(op As LorneRelOperacionDmlPropuesta) As String
        If op Is Nothing Then Return ""
        Dim sb As New StringBuilder()
        sb.Append(op.IdDesglose.ToString(CultureInfo.InvariantCulture)).Append("|").Append(If(op.TablaDestino, "").Trim().ToLowerInvariant())
        If op.ClavesWhere IsNot Nothing Then
            For Each clave In op.ClavesWhere.Keys.OrderBy(Function(k) k, StringComparer.OrdinalIgnoreCase)
                sb.Append("|w:").Append(clave.Trim().ToLowerInvariant()).Append("=").Append(NormalizarValorImportacion(op.ClavesWhere(clave)))
            Next
        End If
        If Not String.IsNullOrWhiteSpace(op.ColumnaFiltroReferenciaEnDestino) Then
            sb.Append("|f:").Append(op.ColumnaFiltroReferenciaEnDestino.Trim().ToLowerInvariant()).Append("=").Append(NormalizarValorImportacion(op.ValorFiltroReferencia))
        End If
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Returns the first candidate that exists in the table, in the listed priority order, with one
    ''' schema check per candidate. It returns an empty string for an invalid table name or when no
    ''' candidate exists.
    ''' </summary>
    Private Function ObtenerColumnaFechaModificacion(tabla As String, trans As MySqlTransaction) As String
        If String.IsNullOrWhiteSpace(tabla) OrElse Not EsIdentificadorSqlSeguro(tabla) Then Return ""
        Dim esquema As String = EsquemaActual()
        Dim candidatas As String() = {"f_mod", "f_editar", "f_actualizar", "fecha_modificacion", "f_crear", "fecha"}
        For Each candidata In candidatas
            If ExisteColumnaEnTabla(esquema, tabla, candidata, trans) Then Return candidata
        Next
        Return ""
    End Function

    ''' <summary>
    ''' A DateTime is returned as is. Anything else is parsed from its invariant string, first with
    ''' the invariant culture and then with the current culture, treating zone-less text as local.
    ''' On failure, result stays DateTime.MinValue.
    ''' </summary>
    Private Shared Function TryConvertToDateTime(o As Object, ByRef result As DateTime) As Boolean
        result = DateTime.MinValue
        If o Is Nothing OrElse o Is DBNull.Value Then Return False
        If TypeOf o Is DateTime Then
            result = DirectCast(o, DateTime)
            Return True
        End If
        Dim s As String = Convert.ToString(o, CultureInfo.InvariantCulture)
        Return DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, result) OrElse DateTime.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.AssumeLocal, result)
    End Function

    ''' <summary>
    ''' Trims and lower-cases the table and column, so reading decisions and matching plan columns
    ''' agree regardless of case or padding. For example, (7, 42, " T1 ", "Col") gives
    ''' "7|42|t1|col".
    ''' </summary>
    Private Shared Function BuildDecisionKey(idFichero As Long, idDesglose As Long, tabla As String, columna As String) As String
        Return idFichero.ToString(CultureInfo.InvariantCulture) & "|" &
               idDesglose.ToString(CultureInfo.InvariantCulture) & "|" &
               If(tabla, "").Trim().ToLowerInvariant() & "|" &
               If(columna, "").Trim().ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Loads every decision (both flags) for the file and _asunto, keyed by BuildDecisionKey; a
    ''' later row with the same key overwrites an earlier one. This method does not create the
    ''' table, so it must already exist. A NULL f_decision leaves FechaDecision at its default
    ''' value.
    ''' </summary>
    Private Function CargarDecisionesConflicto(idFichero As Long, trans As MySqlTransaction) As Dictionary(Of String, DecisionConflictoTemporal)
        Dim result As New Dictionary(Of String, DecisionConflictoTemporal)(StringComparer.OrdinalIgnoreCase)
        Const sql As String = "SELECT id_desglose_csv, tabla_destino, columna_destino, usar_valor_fichero, auth_decisor, f_decision " &
                              "FROM `DodoM_import_conflictos_temporales` WHERE id_fichero=@idf AND id_asunto=@asunto;"
        Using cmd = CrearComando(sql, trans)
            cmd.Parameters.AddWithValue("@idf", idFichero)
            cmd.Parameters.AddWithValue("@asunto", _asunto)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    Dim idDesglose As Long = Convert.ToInt64(rd(ColValoresIdDesgloseCsv), CultureInfo.InvariantCulture)
                    Dim tabla As String = Convert.ToString(rd("tabla_destino"), CultureInfo.InvariantCulture)
                    Dim columna As String = Convert.ToString(rd("columna_destino"), CultureInfo.InvariantCulture)
                    Dim k As String = BuildDecisionKey(idFichero, idDesglose, tabla, columna)
                    Dim dec As New DecisionConflictoTemporal() With {
                        .UsarValorFichero = Convert.ToInt32(rd("usar_valor_fichero"), CultureInfo.InvariantCulture) <> 0,
                        .AuthDecisor = Convert.ToString(rd("auth_decisor"), CultureInfo.InvariantCulture)
                    }
                    If Not rd.IsDBNull(rd.GetOrdinal("f_decision")) Then
                        dec.FechaDecision = Convert.ToDateTime(rd("f_decision"), CultureInfo.InvariantCulture)
                    End If
                    result(k) = dec
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' CREATE TABLE IF NOT EXISTS makes this safe to repeat, so it runs before every save and
    ''' apply. The unique key ux_conflicto_campo is what the save upsert relies on to overwrite
    ''' earlier decisions.
    ''' </summary>
    Private Sub EnsureTablaConflictosTemporales(trans As MySqlTransaction)
        Dim sql As String =
            "CREATE TABLE IF NOT EXISTS `DodoM_import_conflictos_temporales` (" &
            "`id_conflicto` BIGINT UNSIGNED NOT NULL AUTO_INCREMENT," &
            "`id_fichero` BIGINT NOT NULL," &
            "`id_asunto` INT NOT NULL," &
            "`id_desglose_csv` BIGINT NOT NULL," &
            "`tabla_destino` VARCHAR(128) NOT NULL," &
            "`columna_destino` VARCHAR(128) NOT NULL," &
            "`valor_fichero` LONGTEXT NULL," &
            "`valor_bbdd` LONGTEXT NULL," &
            "`usar_valor_fichero` TINYINT(1) NOT NULL DEFAULT 1," &
            "`auth_decisor` VARCHAR(64) NULL," &
            "`f_decision` DATETIME NULL," &
            "`f_mod` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP," &
            "PRIMARY KEY (`id_conflicto`)," &
            "UNIQUE KEY `ux_conflicto_campo` (`id_fichero`,`id_desglose_csv`,`tabla_destino`,`columna_destino`)," &
            "KEY `ix_conflicto_asunto` (`id_asunto`,`id_fichero`)," &
            "KEY `ix_conflicto_decision` (`usar_valor_fichero`,`f_decision`)" &
            ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;"
        Using cmd = CrearComando(sql, trans)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Alias de cuando la columna Excel no coincide literalmente con la tabla _excel_companero
    ''' (CreateTableImportacion almacena los textos tal cual vienen en la primera fila).
    ''' </summary>
    Private Shared Function CrearAliasesCabeceraExcelCompanero() As Dictionary(Of String, String)
        ' Maps header text to the stored column name, ignoring case; entries that map to
        ' themselves let already-correct headers resolve through the same lookup.
        Dim [alias] As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"BeveliNAg Date", "Beveling Date"},
            {"Beveling Date", "Beveling Date"},
            {"ISO Number", "ISO Number"},
            {"Iso Rev No.", "Iso Rev No."},
            {"Spool No.", "Spool No."},
            {"Weld No.", "Weld No."},
            {"WPS No.", "WPS No."},
            {"DWIR No.", "DWIR No."},
            {"Weld Date", "Weld Date"},
            {"WEEK", "WEEK"},
            {"easypiping", "easypiping"}
        }

        Return [alias]
    End Function

    ''' <summary>
    ''' Both outputs are cleared first, so a False result leaves them empty. A trailing "_csv" is
    ''' removed, ignoring case, before the suffixes are added: "imp_csv" gives "imp_companero" and
    ''' "imp_conflictos". A name without that suffix gets the suffixes appended to the whole name.
    ''' </summary>
    Public Function ObtenerNombresTablasCompaneroConflictos(ByRef tablaCompanero As String, ByRef tablaConflictos As String, Optional trans As MySqlTransaction = Nothing) As Boolean
        tablaCompanero = ""
        tablaConflictos = ""
        Dim tabla_csv As String = ""
        Dim tabla_log As String = ""
        If Not ObtenerNombresTablasControlImportacion(tabla_csv, tabla_log, trans) Then
            Return False
        End If
        Dim tablaCsvSinSufijo As String = tabla_csv
        If tablaCsvSinSufijo.EndsWith("_csv", StringComparison.OrdinalIgnoreCase) Then
            tablaCsvSinSufijo = tablaCsvSinSufijo.Substring(0, tablaCsvSinSufijo.Length - 4)
        End If
        tablaCompanero = tablaCsvSinSufijo & "_companero"
        tablaConflictos = tablaCsvSinSufijo & "_conflictos"
        Return True
    End Function

    ''' <summary>Tabla de conflictos (gestión/UI), a partir de _mapeo_tablas_csv.</summary>
    Public Function ObtenerNombreTablaConflictosImportacion(Optional ByVal trans As MySqlTransaction = Nothing) As String
        ' The companion name is discarded, and an empty string is returned when the control tables
        ' cannot be resolved.
        Dim tabla_comp_dummy As String = ""
        Dim tabla_conf As String = ""
        If Not ObtenerNombresTablasCompaneroConflictos(tabla_comp_dummy, tabla_conf, trans) Then
            Return ""
        End If
        Return tabla_conf
    End Function

End Class
