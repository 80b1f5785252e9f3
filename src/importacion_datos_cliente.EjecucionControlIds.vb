' Runs the ID-matching step of an import for one file and records which CSV rows are excluded from
' it. The public entry points check their input and then call EjecutarControlIdsPorAsunto, which
' keeps the connection from auto-closing while the core runs. The core prepares the control tables
' and, for non-SDUMP files, writes WDUMP exclusion rows into the conflicts table. It then builds
' the matching SQL and either returns it (generate-only mode) or runs it statement by statement,
' splitting large UPDATEs into id ranges. Command and action retries happen only when no
' transaction is passed in. Results come back through UltimoError, UltimoSqlControlIdsGenerado and
' the two insert-masters flags, which are set according to the segment being run.
Imports System.Globalization
Imports System.Text
Imports MySqlConnector
Partial Public Class importacion_datos_cliente


    ''' <summary>
    ''' Records the CSV rows of one WDUMP file that must not be imported, as conflict rows already
    ''' decided as IGNORAR/IGNORADO. It returns the total rows reported by its INSERT statements. It
    ''' returns 0 for a non-positive id, for an SDUMP file, or when either table name is blank.
    ''' </summary>
    Private Function InsertarExclusionesImportacionWdump(idFichero As Long, tablaCsv As String, tablaIds As String, tablaConflictos As String, trans As MySqlTransaction, Optional incluirUnionEliminadaBd As Boolean = True, Optional log As Action(Of String) = Nothing) As Integer
        ' Both early exits happen before any database access, so the conflicts table is left
        ' untouched in these cases.
        If idFichero <= 0 OrElse EsTipoFicheroSdumpImportacion() Then Return 0
        If String.IsNullOrWhiteSpace(tablaCsv) OrElse String.IsNullOrWhiteSpace(tablaConflictos) Then Return 0
        Dim total As Integer = 0
        ' Positions 0 and 1 give the CSV columns of the key. If either one comes back empty, the
        ' deleted-union step below is skipped, because that step joins and concatenates on both.
        Dim colIso As String = ResolverColumnaCsvClaveImportacion(0)
        Dim colWeld As String = ResolverColumnaCsvClaveImportacion(1)
        Dim colSpool As String = ResolverColumnaSpoolImportacion()
        ' The INSERTs below group by id_desglose_csv, so each key column is selected through these
        ' expressions built for alias c instead of as a bare column.
        Dim exprIso As String = SqlExprMaxColumnaCsv("c", colIso)
        Dim exprSpool As String = SqlExprMaxColumnaCsv("c", colSpool)
        Dim exprWeld As String = SqlExprMaxColumnaCsv("c", colWeld)
        If log IsNot Nothing Then log("Exclusiones WDUMP: limpiando conflictos cancelled/eliminada previos...")
        ' Previous REVISION_CANCELADA and UNION_ELIMINADA_BD rows for this file are deleted first,
        ' so a rerun reflects the current CSV and block table instead of keeping stale rows.
        ' Conflict rows of any other type are left alone.
        Using cmdDelete = CrearComando("DELETE FROM `" & tablaConflictos & "` WHERE `id_fichero`=@id AND `tipo_conflicto` IN ('REVISION_CANCELADA','UNION_ELIMINADA_BD');", trans)
            cmdDelete.Parameters.AddWithValue("@id", idFichero)
            Dim eliminados As Integer = cmdDelete.ExecuteNonQuery()
            If log IsNot Nothing Then
                log("Exclusiones WDUMP: conflictos previos eliminados=" & eliminados.ToString(CultureInfo.InvariantCulture) & ".")
            End If
        End Using
        ' The cancelled INSERT reads c.`Revision_Status`, and this check decides whether it is
        ' built at all.
        If TablaCsvTieneRevisionStatusWdump(tablaCsv, trans) Then
            If log IsNot Nothing Then log("Exclusiones WDUMP: insertando Revision_Status cancelled...")
            ' Writes one conflict row per id_desglose_csv whose status matches the
            ' cancelled-status expression. The status text goes into both valor_fichero and
            ' valor_excel. INSERT IGNORE skips a row that collides with a unique key instead of
            ' failing the statement.
            Dim sqlCancelled As String = "INSERT IGNORE INTO `" & tablaConflictos & "` (`id_fichero`,`id_companero_carga`,`id_asunto`,`id_desglose_csv`,`iso_number`,`spool_no`,`weld_no`,`campo_diccionario`,`tipo_conflicto`,`valor_fichero`,`valor_excel`,`sugerencia`,`motivo_sugerencia`,`decision_usuario`,`estado`) SELECT @id,0,@asunto,c.`id_desglose_csv`," & exprIso & "," & exprSpool & "," & exprWeld & ", '(registro)','REVISION_CANCELADA',MAX(IFNULL(c.`Revision_Status`,'')),MAX(IFNULL(c.`Revision_Status`,'')),'REVISAR','Revision_Status cancelled en LorneRel: no importar','IGNORAR','IGNORADO' FROM `" & tablaCsv & "` c WHERE c.`id_fichero`=@id AND (" & SqlExprRevisionStatusCanceladaWdump("c") & ") GROUP BY c.`id_desglose_csv`;"
            Using cmdCancelled = CrearComando(sqlCancelled, trans)
                cmdCancelled.Parameters.AddWithValue("@id", idFichero)
                cmdCancelled.Parameters.AddWithValue("@asunto", _asunto)
                Dim nCancelled As Integer = cmdCancelled.ExecuteNonQuery()
                ' With INSERT IGNORE, rows that were skipped are not counted by ExecuteNonQuery,
                ' so total counts only rows actually written.
                total += nCancelled
                If log IsNot Nothing Then
                    log("Exclusiones WDUMP: cancelled insertadas=" & nCancelled.ToString(CultureInfo.InvariantCulture) & ".")
                End If
            End Using
        End If
        If colIso.Length > 0 AndAlso colWeld.Length > 0 Then
            ' The caller passes False for the SoloCasamiento segment, so on that run only the
            ' cancelled exclusions are written.
            If incluirUnionEliminadaBd Then
                If log IsNot Nothing Then log("Exclusiones WDUMP: insertando uniones eliminadas (tabla bloqueo)...")
                ' The INNER JOIN fragment keeps only CSV rows that match an active block for this
                ' asunto on the iso and weld columns. Both value fields store the key as iso, a
                ' pipe, then weld; for example, iso A-100 and weld W7 become "A-100|W7".
                Dim sqlEliminadas As String = "INSERT IGNORE INTO `" & tablaConflictos & "` (`id_fichero`,`id_companero_carga`,`id_asunto`,`id_desglose_csv`,`iso_number`,`spool_no`,`weld_no`,`campo_diccionario`,`tipo_conflicto`,`valor_fichero`,`valor_excel`,`sugerencia`,`motivo_sugerencia`,`decision_usuario`,`estado`) SELECT @id,0,@asunto,c.`id_desglose_csv`," & exprIso & "," & exprSpool & "," & exprWeld & ", '(registro)','UNION_ELIMINADA_BD',CONCAT(" & exprIso & ",'|'," & exprWeld & "),CONCAT(" & exprIso & ",'|'," & exprWeld & "),'REVISAR','Unión eliminada en BD; no recrear desde WDUMP','IGNORAR','IGNORADO' FROM `" & tablaCsv & "` c " & LorneRelWdumpUnionBloqueo.SqlInnerJoinBloqueoWdumpActivo(_asunto, "c", colIso, colWeld, "b_wdump_blk") & "WHERE c.`id_fichero`=@id GROUP BY c.`id_desglose_csv`;"
                Using cmdEliminadas = CrearComando(sqlEliminadas, trans)
                    cmdEliminadas.Parameters.AddWithValue("@id", idFichero)
                    cmdEliminadas.Parameters.AddWithValue("@asunto", _asunto)
                    Dim nEliminadas As Integer = cmdEliminadas.ExecuteNonQuery()
                    total += nEliminadas
                    If log IsNot Nothing Then
                        log("Exclusiones WDUMP: union eliminada insertadas=" & nEliminadas.ToString(CultureInfo.InvariantCulture) & ".")
                    End If
                End Using
            End If
        End If
        Return total
    End Function

    ''' <summary>
    ''' Clears the error and last-SQL outputs first, so a failed or generate-only run leaves only
    ''' its own results. Auto-close is suspended so the connection stays open across the many
    ''' commands of the core. The Finally block resumes it even when the core throws. When _cnx is
    ''' Nothing, both calls are skipped.
    ''' </summary>
    Public Function EjecutarControlIdsPorAsunto(idFichero As Long, Optional soloGenerarSql As Boolean = False, Optional trans As MySqlTransaction = Nothing, Optional log As Action(Of String) = Nothing, Optional segmento As ControlIdsSegmentoEjecucion = ControlIdsSegmentoEjecucion.Completo) As Boolean
        UltimoError = ""
        UltimoSqlControlIdsGenerado = ""
        If _cnx IsNot Nothing Then _cnx.SuspenderAutoCierreConexion()
        Try
            Return EjecutarControlIdsPorAsuntoCore(idFichero, soloGenerarSql, trans, log, segmento)
        Finally
            If _cnx IsNot Nothing Then _cnx.ReanudarAutoCierreConexion()
        End Try
    End Function

    ' Se invoca ya en modo suspendido (desde EjecutarControlIdsPorAsunto).
    Private Function EjecutarControlIdsPorAsuntoCore(idFichero As Long, soloGenerarSql As Boolean, trans As MySqlTransaction, log As Action(Of String), segmento As ControlIdsSegmentoEjecucion) As Boolean
        ' Each preparation step that returns False ends the run right away, before any exclusion
        ' or generated SQL is written.
        If Not AsegurarTablasControlImportacionPorAsunto(trans) Then Return False
        If log IsNot Nothing Then log("Control IDs: tablas de control aseguradas.")
        If Not SincronizarTablaControlCsvPorAsunto(idFichero, trans) Then Return False
        If log IsNot Nothing Then log("Control IDs: tabla csv de control sincronizada.")
        ' The dictionary rows are loaded here; whether the list is empty later decides which SQL
        ' generator is used.
        Dim filasDicc As List(Of FilaDiccionarioImport) = CargarFilasDiccionarioImport(trans)
        Dim tablaCsv As String = "" ' default inicializado
        Dim tablaIds As String = "" ' default inicializado
        If Not ObtenerNombresTablasControlImportacion(tablaCsv, tablaIds, trans) Then Return False
        Dim sql As String = ""
        Try
            ' Exclusions are written before the matching SQL is generated, and this also happens
            ' in generate-only mode. Any failure here ends the run with False and puts script
            ' hints in UltimoError.
            ' The conflicts table is needed for every file type: the generated SQL filters on it
            ' (ConstruirFiltroSqlControlIdsRespetandoConflictos) and the review lists from it.
            EnsureTablaConflictosImportacion(ObtenerNombreTablaConflictosImportacion(trans), trans)
            If Not EsTipoFicheroSdumpImportacion() Then
                ' SoloCasamiento defers the deleted-union exclusions; every other segment includes
                ' them.
                Dim incluirUnionEliminadaBd As Boolean = Not (segmento = ControlIdsSegmentoEjecucion.SoloCasamiento)
                Try
                    ' The block-table calls receive _cnx rather than trans.
                    LorneRelWdumpUnionBloqueo.EnsureTablaWdumpUnionBloqueo(_cnx)
                    ' La sincronización completa de bloqueos solo se hace si el asunto aún no tiene
                    ' bloqueos activos en BD.
                    Dim nBloqueosActivos As Long = LorneRelWdumpUnionBloqueo.ContarBloqueosActivosAsunto(_asunto, _cnx)
                    If nBloqueosActivos > 0 Then
                        If log IsNot Nothing Then
                            log("Control IDs: bloqueos WDUMP ya en BD (" & nBloqueosActivos.ToString(CultureInfo.InvariantCulture) & " activos); sync completa omitida.")
                        End If
                    Else
                        If log IsNot Nothing Then log("Control IDs: sincronizando bloqueos WDUMP desde uniones eliminadas (1ª vez)...")
                        ' The returned row count is logged only when it is positive; the False
                        ' argument is passed through as it stands.
                        Dim syncBloq As Integer = LorneRelWdumpUnionBloqueo.SincronizarBloqueosAsunto(_asunto, _auth_id, _cnx, False)
                        If log IsNot Nothing AndAlso syncBloq > 0 Then
                            log("Control IDs: bloqueos WDUMP sincronizados (" & syncBloq.ToString(CultureInfo.InvariantCulture) & " filas).")
                        End If
                    End If
                    If log IsNot Nothing Then
                        log("Control IDs: exclusiones WDUMP (Revision_Status cancelled" & If(incluirUnionEliminadaBd, " + union eliminada BD", ", union eliminada pospuesta") & ")...")
                    End If
                    ' The conflicts table name is resolved again here and passed through, together
                    ' with the caller's log delegate.
                    Dim nExcluidasWdump As Integer = InsertarExclusionesImportacionWdump(idFichero, tablaCsv, tablaIds, ObtenerNombreTablaConflictosImportacion(trans), trans, incluirUnionEliminadaBd, log)
                    If log IsNot Nothing AndAlso nExcluidasWdump > 0 Then
                        log("Control IDs: " & nExcluidasWdump.ToString(CultureInfo.InvariantCulture) & " filas WDUMP excluidas (cancelled / unión eliminada en BD).")
                    End If
                Catch exWdump As Exception
                    ' Any exception in the WDUMP block, including block-table creation or
                    ' counting, is turned into a message with script hints and returns False. The
                    ' outer Catch and its database log entry are not reached in that case.
                    UltimoError = "Exclusiones WDUMP (Revision_Status cancelled / unión eliminada): " & exWdump.Message &
                                  ". Si el error menciona tipo_conflicto, ejecute db/import_wdump_excluir_cancelled_union_eliminada_pre.sql en PRE. Si falta la tabla de bloqueo, ejecute db/import_wdump_union_bloqueo_pre.sql."
                    If log IsNot Nothing Then log(UltimoError)
                    Return False
                End Try
            End If
            ' GenerarSqlCasamientoIds is used whenever dictionary rows exist. Otherwise the per-asunto
            ' dictionary generator is used. A failure while creating indexes is only logged and
            ' does not stop the run.
            If filasDicc IsNot Nothing AndAlso filasDicc.Count > 0 Then
                Try
                    ' A failure while ensuring indexes is caught here and only logged, so
                    ' generation still goes ahead.
                    AsegurarIndicesRendimientoControlIds(EsquemaActual(), tablaCsv, filasDicc, trans, log)
                Catch exIdx As Exception
                    If log IsNot Nothing Then log("Control IDs: aviso asegurando índices de rendimiento: " & exIdx.Message)
                End Try
                ' Only this generator receives the segment; the per-asunto dictionary path below
                ' is called without it.
                sql = GenerarSqlCasamientoIds(idFichero, tablaCsv, tablaIds, filasDicc, segmento)
                If log IsNot Nothing Then log("Control IDs: SQL V2 generada (segmento=" & segmento.ToString() & ").")
            Else
                sql = GenerarSqlCasamientoIdsPorDiccionarioAsunto(idFichero, trans)
            End If
            ' The SQL is stored before the emptiness check. When generation yields nothing, an
            ' error message already set by the generator is kept and the generic message is used
            ' only if none exists.
            UltimoSqlControlIdsGenerado = sql
            If String.IsNullOrWhiteSpace(sql) Then
                If String.IsNullOrWhiteSpace(UltimoError) Then UltimoError = "No se pudo generar SQL de casamiento para control IDs."
                Return False
            End If
            ' Generate-only mode returns True without running anything. It still marks master
            ' inserts as pending for SoloCasamiento with postponement, matching what the executed
            ' path does further down.
            If soloGenerarSql Then
                If segmento = ControlIdsSegmentoEjecucion.SoloCasamiento AndAlso PosponerInsertMaestrosControlIdsHastaConflictos Then
                    InsertMaestrosControlIdsPendiente = True
                End If
                If log IsNot Nothing Then log("Control IDs: SQL generado (modo solo generar).")
                Return True
            End If
            ' Removes whole lines whose first non-blank characters are "--", together with their
            ' line break; a "--" comment that follows code on the same line is kept. For example,
            ' "  -- paso 1" followed by a newline and "UPDATE ..." leaves just "UPDATE ...".
            Dim sqlSinComentarios = Text.RegularExpressions.Regex.Replace(sql, "(?m)^[ \t]*--.*(?:\r?\n|$)", "", Text.RegularExpressions.RegexOptions.CultureInvariant)
            Dim sentencias = PartirSentenciasSqlBasicas(sqlSinComentarios)
            ' Statements run one after another in order. An exception in one of them jumps to the
            ' outer Catch, and the statements before it have already run.
            For i As Integer = 0 To sentencias.Count - 1
                Dim s As String = sentencias(i)
                If log IsNot Nothing Then
                    Dim preview = If(s.Length > 120, s.Substring(0, 120) & "...", s)
                    log("Control IDs: ejecutando sentencia " & (i + 1).ToString(CultureInfo.InvariantCulture) & "/" & sentencias.Count.ToString(CultureInfo.InvariantCulture) & " SQL=" & preview)
                End If
                Dim afectadas As Long = 0
                Dim ms As Long = 0
                ' Batching is tried first. When it returns False, the statement did not qualify
                ' and nothing was executed, so the whole statement is run once with retries.
                ' Either way, ms and afectadas come from the path that actually ran.
                Dim ejecutadaPorLotes = EjecutarSentenciaControlIdsPorLotesSiAplica(s, trans, log, i + 1, sentencias.Count, afectadas, ms)
                If Not ejecutadaPorLotes Then
                    Dim msCmd As Long = 0
                    afectadas = EjecutarComandoControlIdsConReintento(s, trans, log, i + 1, sentencias.Count, msCmd)
                    ms = msCmd
                End If
                If log IsNot Nothing Then
                    log("Control IDs: sentencia " & (i + 1).ToString(CultureInfo.InvariantCulture) & "/" & sentencias.Count.ToString(CultureInfo.InvariantCulture) &
                        " completada en " & ms.ToString(CultureInfo.InvariantCulture) & " ms; filas afectadas=" & afectadas.ToString(CultureInfo.InvariantCulture) & ".")
                End If
            Next
            ' The post-matching synchronisations are skipped for SoloCasamiento. Each one is
            ' retried on transient errors, and union production runs only for non-SDUMP files.
            If segmento <> ControlIdsSegmentoEjecucion.SoloCasamiento Then
                EjecutarAccionControlIdsConReintento(Sub() AsegurarEstadosInicialesImportadorPorAsunto(trans, log), "sincronizar estados iniciales", trans, log)
                EjecutarAccionControlIdsConReintento(Sub() AsegurarCaracteristicasGeneralesImportadorPorAsunto(trans, log), "sincronizar características generales", trans, log)
                EjecutarAccionControlIdsConReintento(Sub() AsegurarEstadosYCaracteristicasIsometricoTramoPorFichero(idFichero, tablaCsv, tablaIds, trans, log), "sincronizar estados/características isométrico-tramo del fichero", trans, log)
                If Not EsTipoFicheroSdumpImportacion() Then
                    EjecutarAccionControlIdsConReintento(Sub() AsegurarProduccionUnionImportadorPorAsunto(trans, log), "sincronizar producción de uniones", trans, log)
                End If
            End If
            If log IsNot Nothing Then log("Control IDs: SQL de casamiento ejecutado.")
            ' Re-pairing runs for every segment except SoloInsertMaestros. SDUMP files re-pair
            ' pending tramos; other files re-pair pending and deleted unions. These calls are not
            ' wrapped in the retry helper.
            If segmento <> ControlIdsSegmentoEjecucion.SoloInsertMaestros Then
                If EsTipoFicheroSdumpImportacion() Then
                    ReemparejarTramosPendientesEnTablaIds(idFichero, tablaCsv, tablaIds, trans)
                Else
                    ReemparejarUnionesPendientesEnTablaIds(idFichero, tablaCsv, tablaIds, trans)
                    ReemparejarUnionesEliminadasEnTablaIds(idFichero, tablaCsv, tablaIds, trans)
                End If
            End If
            If Not EsTipoFicheroSdumpImportacion() Then
                ' Filling spool gaps from WDUMP runs for non-SDUMP files whatever the segment.
                EjecutarAccionControlIdsConReintento(Sub() CasarSpoolUnionesHuecasDesdeWdump(idFichero, tablaCsv, tablaIds, trans, log), "casar spool WM desde WDUMP (solo huecos)", trans, log)
            End If
            ' SoloCasamiento with postponement leaves master inserts pending. SoloInsertMaestros
            ' or Completo clears the pending flag and marks the last insert as successful. Any
            ' other combination leaves both flags as they were.
            If segmento = ControlIdsSegmentoEjecucion.SoloCasamiento AndAlso PosponerInsertMaestrosControlIdsHastaConflictos Then
                InsertMaestrosControlIdsPendiente = True
            ElseIf segmento = ControlIdsSegmentoEjecucion.SoloInsertMaestros OrElse segmento = ControlIdsSegmentoEjecucion.Completo Then
                InsertMaestrosControlIdsPendiente = False
                UltimoInsertMaestrosControlIdsOk = True
            End If
            Return True
        Catch ex As Exception
            ' Exceptions from generation, statement execution, re-pairing or retries that give up
            ' all end here. The message prefix shows which stage of the run failed.
            UltimoError = "Ejecutar SQL de control IDs: " & ex.Message
            'solo registramos error en bbdd si no tenemos transaccion
            If trans Is Nothing Then
                RegistrarLogImportacion("CONTROL_IDS", Nothing, ex.Message, Nothing, idFichero)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs one statement and returns the rows it affected. A first timeout under a positive
    ''' configured limit is retried once with CommandTimeout 0 (unlimited), and that retry does not
    ''' count toward intentos. Lock and transient connection errors are retried up to 6 times, only
    ''' when trans is Nothing. Any other error is rethrown.
    ''' </summary>
    Private Function EjecutarComandoControlIdsConReintento(sql As String, trans As MySqlTransaction, log As Action(Of String), indice As Integer, total As Integer, ByRef elapsedMs As Long) As Long
        Dim intentos As Integer = 0
        Dim sinTimeout As Boolean = False
        While True
            Try
                Dim inicio As DateTime = DateTime.UtcNow
                Using cmd = CrearComando(sql, trans)
                    ' Zero means no limit. It is used after the first timeout, or when the
                    ' configured value is zero or negative.
                    If sinTimeout Then
                        cmd.CommandTimeout = 0
                    ElseIf TimeoutSegundosControlIds <= 0 Then
                        cmd.CommandTimeout = 0
                    Else
                        cmd.CommandTimeout = TimeoutSegundosControlIds
                    End If
                    Dim filas As Integer = cmd.ExecuteNonQuery()
                    ' elapsedMs is set only on success and covers only the attempt that succeeded,
                    ' not earlier failed ones.
                    elapsedMs = CLng((DateTime.UtcNow - inicio).TotalMilliseconds)
                    Return filas
                End Using
            Catch ex As Exception
                ' A timeout when the configured limit is already zero or negative skips this retry
                ' and the wrapped throw below. It then reaches the lock/transient check, which
                ' rethrows it.
                If EsErrorTimeoutComandoMySql(ex) AndAlso Not sinTimeout AndAlso TimeoutSegundosControlIds > 0 Then
                    sinTimeout = True
                    If log IsNot Nothing Then
                        log("Control IDs: timeout en sentencia " & indice.ToString(CultureInfo.InvariantCulture) & "/" & total.ToString(CultureInfo.InvariantCulture) & "; reintento con timeout ilimitado.")
                    End If
                    Continue While
                End If
                If EsErrorTimeoutComandoMySql(ex) Then
                    If sinTimeout Then
                        ' The wrapped exception keeps the original as InnerException and shows at
                        ' most the first 220 characters of the SQL.
                        Throw New Exception("Timeout incluso con timeout ilimitado en sentencia " & indice.ToString(CultureInfo.InvariantCulture) & "/" & total.ToString(CultureInfo.InvariantCulture) & ". SQL=" & If(sql.Length > 220, sql.Substring(0, 220) & "...", sql), ex)
                    End If
                End If
                If Not EsErrorBloqueoMySql(ex) AndAlso Not EsErrorConexionTransitorioMySql(ex) Then Throw
                ' Inside a caller's transaction, no error is retried; it goes straight back to the
                ' caller.
                If trans IsNot Nothing Then Throw
                intentos += 1
                If intentos > 6 Then Throw
                If log IsNot Nothing Then
                    log("Control IDs: error transitorio en sentencia " & indice.ToString(CultureInfo.InvariantCulture) & "/" & total.ToString(CultureInfo.InvariantCulture) & ", reintento " & intentos.ToString(CultureInfo.InvariantCulture) & " (" & ex.Message & ") SQL=" & If(sql.Length > 220, sql.Substring(0, 220) & "...", sql))
                End If
                ' The wait grows linearly with the attempt number. If the base wait were 500 ms,
                ' the six retries would wait 500, 1000, 1500, 2000, 2500 and 3000 ms, 10.5 s in
                ' total.
                System.Threading.Thread.Sleep(EsperaMsReintentoBloqueoControlIdsSql * intentos)
                Try
                    ' A failed reopen is ignored; the next attempt then fails and is counted like
                    ' any other transient error.
                    _cnx.AbrirConexion(True)
                Catch
                End Try
            End Try
        End While
    End Function

    ''' <summary>
    ''' Splits a qualifying statement into id ranges and returns True only when it ran that way. It
    ''' qualifies when it is an UPDATE of a table aliased d, inner-joined to a CSV table aliased o,
    ''' with o.`id_fichero` equal to a positive literal and a reference to o.`id_desglose_csv`.
    ''' Cheap IndexOf checks reject most statements before the regexes run. On False nothing has
    ''' been executed, and both totals are 0.
    ''' </summary>
    Private Function EjecutarSentenciaControlIdsPorLotesSiAplica(sql As String, trans As MySqlTransaction, log As Action(Of String), indice As Integer, total As Integer, ByRef totalAfectadas As Long, ByRef totalMs As Long) As Boolean
        totalAfectadas = 0
        totalMs = 0
        Dim sentencia As String = If(sql, "").Trim()
        If sentencia.Length = 0 Then Return False
        If Not sentencia.StartsWith("UPDATE `", StringComparison.OrdinalIgnoreCase) Then Return False
        If sentencia.IndexOf("INNER JOIN `", StringComparison.OrdinalIgnoreCase) < 0 Then Return False
        If sentencia.IndexOf(" o ON ", StringComparison.OrdinalIgnoreCase) < 0 Then Return False
        If sentencia.IndexOf("o.`id_fichero` =", StringComparison.OrdinalIgnoreCase) < 0 Then Return False
        If sentencia.IndexOf("o.`id_desglose_csv`", StringComparison.OrdinalIgnoreCase) < 0 Then Return False
        Dim rxUpdate As New Text.RegularExpressions.Regex("UPDATE\s+`(?<ids>[^`]+)`\s+d\s+INNER\s+JOIN\s+`(?<csv>[^`]+)`\s+o\s+ON", Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.CultureInvariant)
        Dim mUpdate As Text.RegularExpressions.Match = rxUpdate.Match(sentencia)
        If Not mUpdate.Success Then Return False
        Dim tablaCsv As String = mUpdate.Groups("csv").Value.Trim()
        If tablaCsv.Length = 0 Then Return False
        Dim rxIdFichero As New Text.RegularExpressions.Regex("o\.`id_fichero`\s*=\s*(?<idf>[0-9]+)", Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.CultureInvariant)
        Dim mIdFichero As Text.RegularExpressions.Match = rxIdFichero.Match(sentencia)
        If Not mIdFichero.Success Then Return False
        Dim idFichero As Long = 0
        If Not Long.TryParse(mIdFichero.Groups("idf").Value, NumberStyles.Integer, CultureInfo.InvariantCulture, idFichero) OrElse idFichero <= 0 Then Return False
        Dim minId As Long = 0
        Dim maxId As Long = 0
        ' IFNULL turns an empty file into 0, 0, which the next check rejects, so the statement
        ' then runs unbatched.
        Dim sqlRango As String = "SELECT IFNULL(MIN(`id_desglose_csv`),0), IFNULL(MAX(`id_desglose_csv`),0) FROM `" & tablaCsv & "` WHERE `id_fichero` = @id"
        Using cmd = CrearComando(sqlRango, trans)
            cmd.Parameters.AddWithValue("@id", idFichero)
            AplicarTimeoutComandoImportacion(cmd)
            Using rd = cmd.ExecuteReader()
                If rd.Read() Then
                    minId = If(rd.IsDBNull(0), 0L, Convert.ToInt64(rd(0), CultureInfo.InvariantCulture))
                    maxId = If(rd.IsDBNull(1), 0L, Convert.ToInt64(rd(1), CultureInfo.InvariantCulture))
                End If
            End Using
        End Using
        If minId <= 0 OrElse maxId <= 0 OrElse maxId < minId Then Return False
        ' Each batch appends an AND ... BETWEEN clause after the trailing semicolons are removed,
        ' so the statement has to end with its WHERE condition.
        Dim sentenciaBase As String = sentencia.TrimEnd(";"c)
        Dim lote As Integer = 0
        Dim desde As Long = minId
        While desde <= maxId
            lote += 1
            ' The ranges are inclusive and the last one is cut at maxId. For example, min 1, max
            ' 25000 and a batch size of 10000 give 1-10000, 10001-20000 and 20001-25000.
            Dim hasta As Long = Math.Min(desde + TamLoteSentenciaMasivaControlIds - 1, maxId)
            Dim sqlLote As String = sentenciaBase & " AND o.`id_desglose_csv` BETWEEN " & desde.ToString(CultureInfo.InvariantCulture) & " AND " & hasta.ToString(CultureInfo.InvariantCulture) & ";"
            If log IsNot Nothing Then
                log("Control IDs: sentencia " & indice.ToString(CultureInfo.InvariantCulture) & "/" & total.ToString(CultureInfo.InvariantCulture) & " lote " & lote.ToString(CultureInfo.InvariantCulture) & " (" & desde.ToString(CultureInfo.InvariantCulture) & "-" & hasta.ToString(CultureInfo.InvariantCulture) & ").")
            End If
            Dim msLote As Long = 0
            ' Each batch goes through the command retry helper on its own, so a timeout or
            ' transient error repeats only that batch.
            Dim afectadasLote As Long = EjecutarComandoControlIdsConReintento(sqlLote, trans, log, indice, total, msLote)
            totalAfectadas += afectadasLote
            totalMs += msLote
            If log IsNot Nothing Then
                log("Control IDs: sentencia " & indice.ToString(CultureInfo.InvariantCulture) & "/" & total.ToString(CultureInfo.InvariantCulture) & " lote " & lote.ToString(CultureInfo.InvariantCulture) & " completado en " & msLote.ToString(CultureInfo.InvariantCulture) & " ms; filas afectadas=" & afectadasLote.ToString(CultureInfo.InvariantCulture) & ".")
            End If
            desde = hasta + 1
        End While
        Return True
    End Function

    ''' <summary>
    ''' Retries an action that has no timeout of its own to widen, so command timeouts are treated
    ''' like lock and transient connection errors. It allows up to 6 retries, uses the same growing
    ''' wait and reopen, and retries only when trans is Nothing. A Nothing action returns without
    ''' doing anything.
    ''' </summary>
    Private Sub EjecutarAccionControlIdsConReintento(accion As Action, descripcion As String, trans As MySqlTransaction, log As Action(Of String))
        If accion Is Nothing Then Return
        Dim intentos As Integer = 0
        While True
            Try
                accion()
                Exit While
            Catch ex As Exception
                If Not EsErrorBloqueoMySql(ex) AndAlso Not EsErrorConexionTransitorioMySql(ex) AndAlso Not EsErrorTimeoutComandoMySql(ex) Then Throw
                If trans IsNot Nothing Then Throw
                intentos += 1
                If intentos > 6 Then Throw
                If log IsNot Nothing Then
                    log("Control IDs: error transitorio al " & If(descripcion, "ejecutar acción") & ", reintento " & intentos.ToString(CultureInfo.InvariantCulture) & " (" & ex.Message & ")")
                End If
                System.Threading.Thread.Sleep(EsperaMsReintentoBloqueoControlIdsSql * intentos)
                Try
                    _cnx.AbrirConexion(True)
                Catch
                End Try
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Checks the id and syncs the file type from it before the tables are resolved. The table
    ''' names are resolved here only for the log line; the core resolves them again. A resolution
    ''' failure keeps any UltimoError already set, and otherwise sets a generic one.
    ''' </summary>
    Public Function EjecutarProcedimientoControlIdsPorAsunto(idFichero As Long, Optional soloGenerarSql As Boolean = False, Optional trans As MySqlTransaction = Nothing, Optional log As Action(Of String) = Nothing, Optional segmento As ControlIdsSegmentoEjecucion = ControlIdsSegmentoEjecucion.Completo) As Boolean
        If idFichero <= 0 Then
            UltimoError = "id_fichero no válido para procedimiento de control IDs."
            Return False
        End If
        SincronizarTipoFicheroImportacionDesdeIdFichero(idFichero, trans)
        Dim tablaCsv As String = ""
        Dim tablaIds As String = ""
        If Not ObtenerNombresTablasControlImportacion(tablaCsv, tablaIds, trans) Then
            If String.IsNullOrWhiteSpace(UltimoError) Then
                UltimoError = "No se pudieron resolver tablas de control por asunto."
            End If
            Return False
        End If
        If log IsNot Nothing Then
            log("Control IDs procedimiento: asunto=" & _asunto.ToString(CultureInfo.InvariantCulture) & ", id_fichero=" & idFichero.ToString(CultureInfo.InvariantCulture) & ", tabla_csv=" & tablaCsv & ", tabla_ids=" & tablaIds)
        End If
        Return EjecutarControlIdsPorAsunto(idFichero, soloGenerarSql, trans, log, segmento)
    End Function

    ''' <summary>
    ''' Runs only the insert-masters segment, and refuses to start while blocking conflicts remain
    ''' for the file. The blocking count is taken without the caller's transaction. For this segment
    ''' the core still writes both WDUMP exclusions and runs the synchronisations, skips re-pairing,
    ''' and clears the pending flag on success.
    ''' </summary>
    Public Function EjecutarControlIdsInsertMaestrosPorAsunto(idFichero As Long, Optional soloGenerarSql As Boolean = False, Optional trans As MySqlTransaction = Nothing, Optional log As Action(Of String) = Nothing) As Boolean
        If idFichero <= 0 Then
            UltimoError = "id_fichero no válido."
            Return False
        End If
        Dim nBloqueantes As Integer = ContarConflictosBloqueantesImportacion(idFichero)
        If nBloqueantes > 0 Then
            UltimoError = "Hay " & nBloqueantes.ToString(CultureInfo.InvariantCulture) & " conflictos bloqueantes pendientes (SOLO_EN_EXCEL, CLAVE_DUPLICADA, TRAMO_DUPLICADO_BD)." & vbCrLf & "Resuélvalos antes de INSERT maestros (pasos 2/7-7/7)."
            Return False
        End If
        Return EjecutarControlIdsPorAsunto(idFichero, soloGenerarSql, trans, log, ControlIdsSegmentoEjecucion.SoloInsertMaestros)
    End Function

End Class
