' Runs second-phase import steps for one imported file (idFichero), working over two staging
' tables: CSV rows and an ids table joined on id_desglose_csv, with their names resolved by
' ObtenerNombresTablasControlImportacion. Stage dates are driven by dictionary rows, each applied
' as an UPDATE and then an INSERT into its destination table, or counted only in preview.
' Circuit/spool assignment reads distinct (id_tramo, Testpack No) pairs and calls
' AsignarCircuitoTramoNomenclatura once per pair. For WDUMP files, a stored-procedure
' recalculation is queued and batch matching is attempted. A union location fallback fills
' zona_trabajo from the Cat. column or from the most frequent Weld_Cat per ISO number; errors land
' in UltimoError, and the Fase 2 wrappers turn exceptions into a False result plus a log line.
Imports MySqlConnector
Imports JalnoVio.CircuitoSpoolAsignacion

Partial Public Class importacion_datos_cliente

#Region "FECHA_ETAPA por asunto"

    ''' <summary>
    ''' Returns (inserts, updates) summed over all dictionary rows. In preview the preview SQL is
    ''' run with ExecuteScalar and nothing is written; otherwise the counts are affected-row counts.
    ''' Returns (0, 0) without touching the database when idFichero is not positive or the
    ''' dictionary is empty.
    ''' </summary>
    Private Function EjecutarFechasEtapaPorAsuntoCore(idFichero As Long,
                                                     externalTrans As MySqlTransaction,
                                                     log As Action(Of String),
                                                     soloPreview As Boolean) As Tuple(Of Integer, Integer)
        ' Cleared first so a caller reading UltimoError after this call does not see a message
        ' left by an earlier operation.
        UltimoError = ""
        If idFichero <= 0 Then Return Tuple.Create(0, 0)

        Dim filasDiccionario = CargarFilasDiccionarioFechaEtapa(externalTrans)
        If filasDiccionario Is Nothing OrElse filasDiccionario.Count = 0 Then
            Return Tuple.Create(0, 0)
        End If

        Dim tablaCsv = ""
        Dim tablaIds = ""
        ' Both staging table names are required, so failure is fatal here. The exception text is
        ' UltimoError, or the default message only when UltimoError is Nothing.
        If Not ObtenerNombresTablasControlImportacion(tablaCsv, tablaIds, externalTrans) Then
            Throw New InvalidOperationException(If(UltimoError, "No se pudieron resolver tablas de control."))
        End If

        Dim schema = EsquemaActual()
        Dim totalInsert As Integer = 0
        Dim totalUpdate As Integer = 0

        Dim tx = externalTrans
        ' A transaction is owned here only for a real run with no caller transaction. Example:
        ' soloPreview=False with externalTrans=Nothing gives abrirTx=True; soloPreview=True gives
        ' False whatever externalTrans is. A caller's transaction is never committed or rolled
        ' back by this method.
        Dim abrirTx = (Not soloPreview AndAlso externalTrans Is Nothing)
        If abrirTx Then
            Try
                ' The connection must be open before the local transaction starts; an open failure
                ' is recorded and rethrown before any transaction exists.
                _cnx.AbrirConexion(True)
            Catch ex As Exception
                UltimoError = ex.Message
                Throw
            End Try
            tx = IniciarTransaccionServicioLocal()
        End If

        Try
            For Each fila In filasDiccionario
                If fila Is Nothing Then Continue For

                ' An empty key means the destination table is not supported, so only this
                ' dictionary row is skipped and the loop goes on.
                Dim pkDestino = ResolverPkTablaFechaDestino(fila.TablaDestino)
                If pkDestino.Length = 0 Then
                    log?.Invoke("AVISO FECHA_ETAPA: tabla destino no soportada '" & fila.TablaDestino & "' (campo " & fila.Campo & ").")
                    Continue For
                End If

                ' Every column the generated SQL refers to is checked first against the current
                ' schema. A missing column skips just this dictionary row instead of letting the
                ' statement fail and abort the whole run.
                If Not ExisteColumnaEnTabla(schema, tablaIds, fila.ColClaveEntidad, tx) Then
                    log?.Invoke("AVISO FECHA_ETAPA: columna ids." & fila.ColClaveEntidad & " inexistente (campo " & fila.Campo & ").")
                    Continue For
                End If
                If Not ExisteColumnaEnTabla(schema, fila.TablaDestino, fila.ColValorFecha, tx) OrElse
                   Not ExisteColumnaEnTabla(schema, fila.TablaDestino, fila.ColClaveEntidad, tx) OrElse
                   Not ExisteColumnaEnTabla(schema, fila.TablaDestino, fila.ColClaveEtapa, tx) Then
                    log?.Invoke("AVISO FECHA_ETAPA: columnas destino inválidas en " & fila.TablaDestino & " (campo " & fila.Campo & ").")
                    Continue For
                End If

                ' The dictionary's Campo holds the CSV header, so it is sanitized to match the
                ' staging column name before the existence check.
                Dim colCsv = SanearNombreColumnaMysql(fila.Campo)
                If Not ExisteColumnaEnTabla(schema, tablaCsv, colCsv, tx) Then
                    log?.Invoke("AVISO FECHA_ETAPA: columna csv." & colCsv & " inexistente (campo " & fila.Campo & ").")
                    Continue For
                End If

                ' The expression is written against alias o, so the SQL builders must alias the
                ' CSV staging table as o.
                Dim fechaExpr = ExpresionSqlFechaDesdeTexto("o.`" & colCsv & "`")
                Dim fUpd As Integer = 0
                Dim fIns As Integer = 0

                ' For each dictionary row the UPDATE runs before the INSERT, both inside the same
                ' transaction (if any) and both bound to @idFichero.
                Using cmdUpd = CrearComando(If(soloPreview, ConstruirSqlPreviewUpdateFechaEtapa(fila, tablaCsv, tablaIds, fechaExpr), ConstruirSqlUpdateFechaEtapa(fila, tablaCsv, tablaIds, fechaExpr)), tx)
                    cmdUpd.Parameters.AddWithValue("@idFichero", idFichero)
                    If soloPreview Then
                        Dim scalar = cmdUpd.ExecuteScalar()
                        ' A NULL or missing scalar leaves the count at 0 instead of failing the
                        ' conversion.
                        If scalar IsNot Nothing AndAlso scalar IsNot DBNull.Value Then
                            fUpd = Convert.ToInt32(scalar, System.Globalization.CultureInfo.InvariantCulture)
                        End If
                    Else
                        fUpd = cmdUpd.ExecuteNonQuery()
                    End If
                End Using

                Using cmdIns = CrearComando(If(soloPreview, ConstruirSqlPreviewInsertFechaEtapa(fila, tablaCsv, tablaIds, pkDestino, fechaExpr), ConstruirSqlInsertFechaEtapa(fila, tablaCsv, tablaIds, pkDestino, fechaExpr)), tx)
                    cmdIns.Parameters.AddWithValue("@idFichero", idFichero)
                    ' @auth is bound only for the real INSERT, since the preview statement takes
                    ' only @idFichero. A Nothing _auth_id is sent as an empty string.
                    If Not soloPreview Then
                        cmdIns.Parameters.AddWithValue("@auth", If(_auth_id, ""))
                    End If
                    If soloPreview Then
                        Dim scalarIns = cmdIns.ExecuteScalar()
                        If scalarIns IsNot Nothing AndAlso scalarIns IsNot DBNull.Value Then
                            fIns = Convert.ToInt32(scalarIns, System.Globalization.CultureInfo.InvariantCulture)
                        End If
                    Else
                        fIns = cmdIns.ExecuteNonQuery()
                    End If
                End Using

                totalUpdate += fUpd
                totalInsert += fIns

                ' Only rows with some effect are logged. Example: fIns=3, fUpd=0 logs "INSERT=3,
                ' UPDATE=0", with " (preview)" appended in preview mode.
                If log IsNot Nothing AndAlso (fIns > 0 OrElse fUpd > 0) Then
                    log.Invoke("FECHA_ETAPA " & fila.Campo & " → " & fila.TablaDestino &
                               "." & fila.ColClaveEtapa & "=" & fila.IdEtapaDestino.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                               ": INSERT=" & fIns.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                               ", UPDATE=" & fUpd.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                               If(soloPreview, " (preview)", "") & ".")
                End If
            Next

            ' Commits only a transaction this method opened; a caller's transaction stays open for
            ' the caller.
            If abrirTx AndAlso tx IsNot Nothing Then tx.Commit()
            Return Tuple.Create(totalInsert, totalUpdate)
        Catch ex As Exception
            ' Rollback is attempted only on a local transaction that still has a connection.
            ' Errors from it are swallowed so the rethrown exception is the original one.
            If abrirTx AndAlso tx IsNot Nothing Then
                Try
                    If tx.Connection IsNot Nothing Then tx.Rollback()
                Catch
                End Try
            End If
            UltimoError = ex.Message
            Throw
        End Try
    End Function

#End Region

#Region "Fase 2: FECHA_ETAPA por asunto"

    ''' <summary>
    ''' Fase 2 wrapper. A non-positive id falls back to UltimoIdFichero; with no usable id or an
    ''' empty dictionary it returns True and does nothing. It returns False only when the
    ''' FECHA_ETAPA run throws. A failure in the later isometric-tramo sync is logged as a warning
    ''' and still returns True.
    ''' </summary>
    Private Function EjecutarExtrasFase2FechasEtapa(idFichero As Long,
                                                    trans As MySqlTransaction,
                                                    log As Action(Of String)) As Boolean
        If idFichero <= 0 Then
            idFichero = UltimoIdFichero
        End If
        If idFichero <= 0 Then Return True

        ' The dictionary is loaded here as well, so an empty dictionary returns early without
        ' logging a totals line.
        Dim filasDiccionario = CargarFilasDiccionarioFechaEtapa(trans)
        If filasDiccionario Is Nothing OrElse filasDiccionario.Count = 0 Then Return True

        Try
            ' Item1 holds the insert total and Item2 the update total, matching the tuple order
            ' built by the core method.
            Dim totales = EjecutarFechasEtapaPorAsunto(idFichero, trans, log)
            log?.Invoke("Fase 2: FECHA_ETAPA total INSERT=" & totales.Item1.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                        ", UPDATE=" & totales.Item2.ToString(System.Globalization.CultureInfo.InvariantCulture) & ".")
            Dim tablaCsv = ""
            Dim tablaIds = ""
            ' If the table names cannot be resolved, the isometric-tramo sync is skipped silently
            ' and the result stays True.
            If ObtenerNombresTablasControlImportacion(tablaCsv, tablaIds, trans) Then
                Try
                    AsegurarEstadosYCaracteristicasIsometricoTramoPorFichero(idFichero, tablaCsv, tablaIds, trans, log)
                Catch exEstCar As Exception
                    log?.Invoke("WARNING: no se pudo sincronizar estados/características isométrico-tramo tras FECHA_ETAPA: " & exEstCar.Message)
                End Try
            End If
            Return True
        Catch ex As Exception
            UltimoError = ex.Message
            log?.Invoke("Fase 2: error FECHA_ETAPA: " & ex.Message)
            Return False
        End Try
    End Function

#End Region

#Region "Fase 2: CIRCUITO_SPOOL (Testpack No → sp_asignar_circuito_tramo_nomenclatura)"

    ''' <summary>
    ''' Tries the sanitized configured header first, then two literal spellings, and returns the
    ''' first one that exists in the staging table. Returns "" when none exists or the table name is
    ''' blank.
    ''' </summary>
    Private Function ResolverColumnaCsvTestpackNo(tablaCsv As String, trans As MySqlTransaction) As String
        If String.IsNullOrWhiteSpace(tablaCsv) Then Return ""
        Dim schema = EsquemaActual()
        Dim candidatos = New String() {
            SanearNombreColumnaMysql(CabeceraTestpackNo),
            "Testpack_No",
            "testpack_no"}
        For Each candidato In candidatos
            If ExisteColumnaEnTabla(schema, tablaCsv, candidato, trans) Then
                Return candidato
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Builds a SQL script as text and does not write anything. Returns "" for a non-positive id, a
    ''' non-SDUMP file or unresolved tables. It returns a single comment line when the contract is
    ''' not in spool mode or the Testpack column is missing. Query errors are turned into a comment
    ''' line instead of being thrown.
    ''' </summary>
    Public Function GenerarSqlPreviewCircuitosSpoolPorAsunto(idFichero As Long) As String
        If idFichero <= 0 OrElse Not EsTipoFicheroSdumpImportacion() Then Return ""
        If Not EsModoSpool(_asunto) Then Return "-- CIRCUITO_SPOOL: omitido (contrato en modo UNION)." & vbCrLf

        Dim tablaCsv = ""
        Dim tablaIds = ""
        If Not ObtenerNombresTablasControlImportacion(tablaCsv, tablaIds, Nothing) Then Return ""

        Dim colTestpack = ResolverColumnaCsvTestpackNo(tablaCsv, Nothing)
        If colTestpack.Length = 0 Then
            Return "-- CIRCUITO_SPOOL: columna 'Testpack No' no encontrada en staging " & tablaCsv & "." & vbCrLf
        End If

        Dim sbPrev As New System.Text.StringBuilder
        sbPrev.AppendLine("-- =============================================================================")
        sbPrev.AppendLine("-- CIRCUITO_SPOOL (SDUMP) — Testpack No → sp_asignar_circuito_tramo_nomenclatura")
        sbPrev.AppendLine("-- id_fichero: " & idFichero.ToString(System.Globalization.CultureInfo.InvariantCulture))
        sbPrev.AppendLine("-- Asunto: " & _asunto.ToString(System.Globalization.CultureInfo.InvariantCulture))
        sbPrev.AppendLine("-- =============================================================================")
        sbPrev.AppendLine()

        Try
            ' Opens the connection without a transaction; the preview only reads.
            _cnx.AbrirConexion(True)
            ' Counts distinct tramos, while the core method works on distinct (tramo, testpack)
            ' pairs. Example: a tramo listed under two different Testpack values counts 1 here but
            ' produces 2 assignment calls.
            Dim sqlCount = "SELECT COUNT(DISTINCT d.`id_tramo`) " &
                           "FROM `" & tablaCsv & "` o " &
                           "INNER JOIN `" & tablaIds & "` d ON d.`id_desglose_csv` = o.`id_desglose_csv` " &
                           "WHERE o.`id_fichero` = @idFichero " &
                           "AND d.`id_tramo` IS NOT NULL " &
                           "AND TRIM(IFNULL(o.`" & colTestpack & "`,'')) <> ''"
            Dim n As Integer = 0
            Using cmd = CrearComando(sqlCount, Nothing)
                cmd.Parameters.AddWithValue("@idFichero", idFichero)
                Dim scalar = cmd.ExecuteScalar()
                If scalar IsNot Nothing AndAlso scalar IsNot DBNull.Value Then
                    n = Convert.ToInt32(scalar, System.Globalization.CultureInfo.InvariantCulture)
                End If
            End Using
            sbPrev.AppendLine("-- Spools distintos con Testpack No: " & n.ToString(System.Globalization.CultureInfo.InvariantCulture))
            ' The CALL line is emitted as a comment. It shows the user value, which here falls
            ' back to "import" only when _auth_id is Nothing.
            sbPrev.AppendLine(
                "-- CALL sp_asignar_circuito_tramo_nomenclatura(id_tramo, TRIM(Testpack_No), '" & If(_auth_id, "import") & "', 1)")
            ' The id is written as a literal because the script is returned as text and never
            ' executed with bound parameters. LIMIT 200 caps the listed rows, not the count above.
            sbPrev.AppendLine(
                "SELECT DISTINCT d.`id_tramo`, TRIM(o.`" & colTestpack & "`) AS testpack_no " &
                "FROM `" & tablaCsv & "` o " &
                "INNER JOIN `" & tablaIds & "` d ON d.`id_desglose_csv` = o.`id_desglose_csv` " &
                "WHERE o.`id_fichero` = " & idFichero.ToString(System.Globalization.CultureInfo.InvariantCulture) & " " &
                "AND d.`id_tramo` IS NOT NULL " &
                "AND TRIM(IFNULL(o.`" & colTestpack & "`,'')) <> '' " &
                "ORDER BY d.`id_tramo` LIMIT 200;")
        Catch ex As Exception
            sbPrev.AppendLine("-- ERROR preview CIRCUITO_SPOOL: " & ex.Message)
        End Try
        Return sbPrev.ToString
    End Function

    ''' <summary>
    ''' Fase 2: asigna circuito/spool a tramos SDUMP a partir de la columna Testpack No del staging.
    ''' </summary>
    Public Function EjecutarCircuitosSpoolPorAsunto(idFichero As Long,
                                                    Optional externalTrans As MySqlTransaction = Nothing,
                                                    Optional log As Action(Of String) = Nothing) As ResultadoImportCircuitosSpool
        Return EjecutarCircuitosSpoolPorAsuntoCore(idFichero, externalTrans, log)
    End Function

    ''' <summary>
    ''' Returns Ok and Fallos counts; every early return leaves both at zero. Errors while reading
    ''' the pairs are logged and recorded in UltimoError rather than thrown. Each failed assignment
    ''' is counted and logged, and the loop continues with the next pair.
    ''' </summary>
    Private Function EjecutarCircuitosSpoolPorAsuntoCore(idFichero As Long,
                                                         externalTrans As MySqlTransaction,
                                                         log As Action(Of String)) As ResultadoImportCircuitosSpool
        Dim resultado As New ResultadoImportCircuitosSpool
        UltimoError = ""

        If idFichero <= 0 OrElse Not EsTipoFicheroSdumpImportacion() Then Return resultado
        If Not EsModoSpool(_asunto) Then
            log?.Invoke("Fase 2: CIRCUITO_SPOOL omitido (modo UNION).")
            Return resultado
        End If

        Dim tablaCsv = ""
        Dim tablaIds = ""
        If Not ObtenerNombresTablasControlImportacion(tablaCsv, tablaIds, externalTrans) Then Return resultado

        Dim colTestpack = ResolverColumnaCsvTestpackNo(tablaCsv, externalTrans)
        If colTestpack.Length = 0 Then
            log?.Invoke("Fase 2: CIRCUITO_SPOOL omitido (sin columna 'Testpack No' en staging).")
            Return resultado
        End If

        Dim pares As New List(Of Tuple(Of Integer, String))
        Try
            ' Opens the connection only when it is closed, and reads inside externalTrans when one
            ' is given.
            If Not _cnx.IsOpen() Then _cnx.AbrirConexion(True)
            Dim sqlTestpack =
                "SELECT DISTINCT d.`id_tramo`, TRIM(o.`" & colTestpack & "`) AS testpack_no " &
                "FROM `" & tablaCsv & "` o " &
                "INNER JOIN `" & tablaIds & "` d ON d.`id_desglose_csv` = o.`id_desglose_csv` " &
                "WHERE o.`id_fichero` = @idFichero " &
                "AND d.`id_tramo` IS NOT NULL " &
                "AND TRIM(IFNULL(o.`" & colTestpack & "`,'')) <> ''"
            Using cmd = CrearComando(sqlTestpack, externalTrans)
                cmd.Parameters.AddWithValue("@idFichero", idFichero)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        ' Rows with a non-positive id_tramo, or with a value that is blank after
                        ' trimming, are dropped. DISTINCT applies to the (id_tramo, trimmed
                        ' testpack) pair, so one tramo can appear more than once.
                        Dim idTramo = Convert.ToInt32(rd("id_tramo"), System.Globalization.CultureInfo.InvariantCulture)
                        Dim testpack = Convert.ToString(rd("testpack_no"), System.Globalization.CultureInfo.InvariantCulture).Trim()
                        If idTramo > 0 AndAlso testpack.Length > 0 Then
                            pares.Add(Tuple.Create(idTramo, testpack))
                        End If
                    End While
                End Using
            End Using
        Catch ex As Exception
            UltimoError = ex.Message
            log?.Invoke("Fase 2: error leyendo Testpack No: " & ex.Message)
            Return resultado
        End Try

        If pares.Count = 0 Then
            log?.Invoke("Fase 2: CIRCUITO_SPOOL sin filas aplicables.")
            Return resultado
        End If

        ' A Nothing or whitespace-only _auth_id becomes "import"; any other value is passed
        ' trimmed.
        Dim usuarioSp = If(String.IsNullOrWhiteSpace(_auth_id), "import", _auth_id.Trim())
        ' All pairs are collected first, so the reader is closed before any assignment call runs.
        For Each par In pares
            If AsignarCircuitoTramoNomenclatura(par.Item1, par.Item2, usuarioSp, True, False) Then
                resultado.Ok += 1
            Else
                resultado.Fallos += 1
                log?.Invoke("CIRCUITO_SPOOL fallo tramo " & par.Item1.ToString(System.Globalization.CultureInfo.InvariantCulture) & " / " & par.Item2)
            End If
        Next

        log?.Invoke("Fase 2: CIRCUITO_SPOOL total OK=" & resultado.Ok.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                    ", fallos=" & resultado.Fallos.ToString(System.Globalization.CultureInfo.InvariantCulture) & ".")
        Return resultado
    End Function

    ''' <summary>
    ''' The counts returned by the core method are discarded. False is returned only when the core
    ''' throws from outside its own read try, for example during table resolution or an assignment
    ''' call.
    ''' </summary>
    Private Function EjecutarExtrasFase2CircuitosSpool(idFichero As Long,
                                                       trans As MySqlTransaction,
                                                       log As Action(Of String)) As Boolean
        If idFichero <= 0 Then
            idFichero = UltimoIdFichero
        End If
        If idFichero <= 0 Then Return True

        Try
            EjecutarCircuitosSpoolPorAsuntoCore(idFichero, trans, log)
            Return True
        Catch ex As Exception
            UltimoError = ex.Message
            log?.Invoke("Fase 2: error CIRCUITO_SPOOL: " & ex.Message)
            Return False
        End Try
    End Function

#End Region

#Region "Fase 2: Porcentaje fin (WDUMP / END)"

    ''' <summary>
    ''' Does nothing for non-WDUMP files. Every path, including errors, returns True, so a failure
    ''' here only produces a warning and never stops phase 2.
    ''' </summary>
    Private Function EjecutarExtrasFase2PorcentajeEnd(trans As MySqlTransaction,
                                                      log As Action(Of String)) As Boolean
        If Not String.Equals(CodTipoFicheroImportacion, "WDUMP", StringComparison.OrdinalIgnoreCase) Then Return True
        Try
            If Not _cnx.IsOpen() Then _cnx.AbrirConexion(True)
            Dim cnt As Integer
            ' Only batch configuration rows whose mode is not 'NINGUNO' count; with none, nothing
            ' is queued.
            Using cmdCount = CrearComando("SELECT COUNT(*) FROM DodoM_asunto_porcentaje_end_config WHERE id_asunto = @a AND modo_batch <> 'NINGUNO'", trans)
                cmdCount.Parameters.AddWithValue("@a", _asunto)
                cnt = Convert.ToInt32(cmdCount.ExecuteScalar(), System.Globalization.CultureInfo.InvariantCulture)
            End Using
            If cnt = 0 Then Return True
            ' The recalculation is queued first. Matching runs afterwards in its own try, so a
            ' matching failure keeps the queued entry and is only logged as deferred.
            Using cmdEncolar = CrearComando("CALL sp_pe_encolar_recalc(@a, NULL, 'IMPORT_EP', 'lornerel_fase2_dml')", trans)
                cmdEncolar.Parameters.AddWithValue("@a", _asunto)
                cmdEncolar.ExecuteNonQuery()
            End Using
            log?.Invoke("Fase 2: encolado recalc liberación END (IMPORT_EP) asunto " & _asunto.ToString(System.Globalization.CultureInfo.InvariantCulture) & ".")
            Try
                Using cmdMatch = CrearComando("CALL sp_pe_casar_batch_ep(@a, NULL)", trans)
                    cmdMatch.Parameters.AddWithValue("@a", _asunto)
                    ' The batch match uses the longer sync timeout instead of the command default.
                    cmdMatch.CommandTimeout = TimeoutSegundosSincronizarControlCsvSql
                    cmdMatch.ExecuteNonQuery()
                End Using
                log?.Invoke("Fase 2: casado batch LorneRel + patch cache backlog asunto " & _asunto.ToString(System.Globalization.CultureInfo.InvariantCulture) & ".")
            Catch exMatch As Exception
                log?.Invoke("WARNING: casado batch LorneRel diferido a cola/EVENT: " & exMatch.Message)
            End Try
            Return True
        Catch ex As Exception
            log?.Invoke("WARNING: no se pudo encolar recalc liberación END: " & ex.Message)
            Return True
        End Try
    End Function

#End Region

#Region "Fallback ubicación de uniones: Cat. → gstpr_wm_ubicacion.cod_ubicacion (FJDUMP)"

    ''' <summary>
    ''' Returns the number of union rows updated. It returns 0 when the FJ inputs are blank, the
    ''' WDUMP staging tables cannot be resolved, the WDUMP CSV table does not exist, or the FJ CSV
    ''' lacks the Commissioning Package column.
    ''' </summary>
    Private Function AplicarUbicacionFjdumpFallbackWdump(idFichero As Long,
                                                         tablaFjCsv As String,
                                                         tablaFjIds As String,
                                                         trans As MySqlTransaction) As Long
        If idFichero <= 0 OrElse String.IsNullOrWhiteSpace(tablaFjCsv) OrElse String.IsNullOrWhiteSpace(tablaFjIds) Then
            Return 0
        End If

        Dim tablaWdCsv = ""
        Dim tablaWdIds = ""
        If Not ObtenerNombresTablasControlImportacionPorCodTipo("WDUMP", tablaWdCsv, tablaWdIds, trans) Then
            Return 0
        End If

        Dim schema = EsquemaActual()
        If Not ExisteTabla(schema, tablaWdCsv, trans) Then Return 0

        Dim colCpFj = SanearNombreColumnaMysql("Commissioning Package")
        Dim colCatFj = SanearNombreColumnaMysql("Cat.")
        If Not ExisteColumnaEnTabla(schema, tablaFjCsv, colCpFj, trans) Then Return 0

        ' For unions of this file not marked deleted, zona_trabajo takes the location whose
        ' cod_ubicacion (group 2, trimmed, case-insensitive, latin1) equals the row's Cat. value.
        ' Otherwise it takes the location chosen for its Commissioning Package in WDUMP, the
        ' Weld_Cat location seen most often for that ISO_Number across the WDUMP staging rows,
        ' with no file filter. Example: ISO A-1 with 5 rows mapping to location 7 and 2 to
        ' location 9 picks 7. ROW_NUMBER breaks equal counts in no fixed order. Rows with neither
        ' match are left untouched.
        Dim sqlUbiFallback =
            "UPDATE `gstpr_wm_datos_caracteristicas_union_generales` g " &
            "INNER JOIN `" & tablaFjIds & "` d ON d.`id_union` = g.`id_union` " &
            "INNER JOIN `" & tablaFjCsv & "` c ON c.`id_desglose_csv` = d.`id_desglose_csv`  " &
            " AND c.`id_fichero` = @idFichero " &
            "LEFT JOIN `gstpr_wm_ubicacion` ub_cat ON ub_cat.`id_grupo_tu` = 2  " &
            " AND NULLIF(TRIM(c.`" & colCatFj & "`), '') IS NOT NULL  " &
            " AND UPPER(TRIM(CONVERT(ub_cat.`cod_ubicacion` USING latin1))) = " &
            "      UPPER(TRIM(CONVERT(c.`" & colCatFj & "` USING latin1))) " &
            "LEFT JOIN ( " &
            "  SELECT iso_key, id_ubicacion FROM ( " &
            "    SELECT UPPER(TRIM(CONVERT(o.`ISO_Number` USING latin1))) AS iso_key, " &
            "           ub.`id_ubicacion`, " &
            "           COUNT(*) AS cnt, " &
            "           ROW_NUMBER() OVER (PARTITION BY UPPER(TRIM(CONVERT(o.`ISO_Number` USING latin1))) ORDER BY COUNT(*) DESC) AS rn " &
            "    FROM `" & tablaWdCsv & "` o " &
            "    INNER JOIN `gstpr_wm_ubicacion` ub ON ub.`id_grupo_tu` = 2 " &
            "      AND UPPER(TRIM(CONVERT(ub.`cod_ubicacion` USING latin1))) = UPPER(TRIM(CONVERT(o.`Weld_Cat` USING latin1))) " &
            "    WHERE NULLIF(TRIM(o.`Weld_Cat`), '') IS NOT NULL AND NULLIF(TRIM(o.`ISO_Number`), '') IS NOT NULL " &
            "    GROUP BY iso_key, ub.`id_ubicacion` " &
            "  ) ranked WHERE rn = 1 " &
            ") w ON w.iso_key = UPPER(TRIM(CONVERT(c.`" & colCpFj & "` USING latin1))) " &
            "SET g.`zona_trabajo` = COALESCE(ub_cat.`id_ubicacion`, w.`id_ubicacion`, g.`zona_trabajo`) " &
            "WHERE g.`f_eliminar` IS NULL AND d.`id_union` IS NOT NULL " &
            "AND (ub_cat.`id_ubicacion` IS NOT NULL OR w.`id_ubicacion` IS NOT NULL)"

        ' Runs inside the caller's transaction; the affected-row count is returned directly as the
        ' result.
        Using cmdUbiFb = CrearComando(sqlUbiFallback, trans)
            cmdUbiFb.Parameters.AddWithValue("@idFichero", idFichero)
            Return cmdUbiFb.ExecuteNonQuery()
        End Using
    End Function

#End Region

End Class
