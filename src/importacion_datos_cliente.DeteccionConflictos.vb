' Imports a client Excel sheet by exporting it to a temporary CSV, normalising that CSV and
' sending it through the same staging and control-ID processing as a plain CSV, then deletes both
' temporary files. Conflict detection for an already loaded file then runs on one pinned
' connection whose session sql_mode is relaxed first and restored in Finally, so those two calls
' must always come in pairs. The flags _strictRelajadoImportacion and _strictRelajadoConnId let
' ReaplicarSqlModeRelajadoSiReconectado apply the relaxed mode again if the connection changes.
' The remaining members log failures to a table created on demand, count pending or blocking
' conflicts, and build the row schema, keys and per-row context used for phase-2 DML review.
Imports MySqlConnector
Imports System.Data.OleDb
Imports System.Net.Mail
Imports System
Imports System.IO

Partial Public Class importacion_datos_cliente

    ' ================================================================
    ' VERSIÓN HOMOLOGADA AL FLUJO COMPAÑERO (_c)
    ' Tablas canónicas: gstpr_wm_isometricos / gstpr_wm_tramos / gstpr_wm_uniones
    ' ================================================================

    ''' <summary>
    ''' Adaptador mínimo del Excel de origen al pipeline de ficheros importados:
    ''' exporta la hoja a CSV temporal, llama a ConvertirCsvExcelAFicheroImportacion
    ''' (cabeceras normalizadas + separador ';') y encadena con
    ''' ProcesarFicheroCompleto (fase 1 staging + control IDs).
    ''' El CSV/XLSX origen NO se importa "al crudo" (no va al bucle FicheroCSV).
    ''' </summary>
    ''' <param name="rutaXlsx">Fichero origen en Excel.</param>
    ''' <param name="hojaExcel">Nombre de la pestaña; si está vacío se usa CodTipoFicheroImportacion.</param>
    Public Function ProcesarExcelComoFicheroImportacion(rutaXlsx As String, Optional hojaExcel As String = Nothing, Optional limpiarDesgloseAntes As Boolean = False, Optional progreso As IProgress(Of String) = Nothing, Optional progresoFilas As IProgress(Of LorneRelProgresoFilas) = Nothing) As LorneRelCompaneroCargaResultado
        ' Every early return hands back this result with only Mensaje filled in, so callers must
        ' read Mensaje rather than assume the other fields were set.
        Dim r As New LorneRelCompaneroCargaResultado
        ' Cleared at the start so the fallbacks further down only pick up messages produced during
        ' this call, not text left over from an earlier operation.
        UltimoError = ""
        If String.IsNullOrWhiteSpace(rutaXlsx) OrElse Not File.Exists(rutaXlsx) Then
            UltimoError = "No se encontró el fichero Excel."
            r.Mensaje = UltimoError
            Return r
        End If

        ' Both paths are declared outside the Try so the Finally block can delete whichever
        ' temporary files exist, including when an early Return inside the Try exits the method.
        Dim rutaCsvExcel As String = Nothing
        Dim rutaTemp As String = Nothing
        Try
            Dim h = If(String.IsNullOrWhiteSpace(hojaExcel), CodTipoFicheroImportacion, hojaExcel)
            If progreso IsNot Nothing Then progreso.Report("Exportando hoja " & h & " a CSV...")
            rutaCsvExcel = ExportarHojaExcelCompaneroACsv(rutaXlsx, h)
            ' An empty path means the export failed, and the message is taken from UltimoError, so
            ' the exporter is expected to have set it.
            If String.IsNullOrWhiteSpace(rutaCsvExcel) Then
                r.Mensaje = UltimoError
                Return r
            End If

            If progreso IsNot Nothing Then progreso.Report("Normalizando CSV (cabeceras + separador ;)...")
            ' The result object is passed in so the converter can write its own Mensaje, and on
            ' failure that message is preferred over UltimoError.
            rutaTemp = ConvertirCsvExcelAFicheroImportacion(rutaCsvExcel, r)
            If String.IsNullOrWhiteSpace(rutaTemp) Then
                r.Mensaje = If(String.IsNullOrWhiteSpace(r.Mensaje), UltimoError, r.Mensaje)
                Return r
            End If

            ' Misma ruta que CSV crudo: fase 1 staging + control IDs.
            If progreso IsNot Nothing Then progreso.Report("Importando fichero (fase 1 staging + control IDs)...")
            If Not ProcesarFicheroCompleto(rutaTemp, limpiarDesgloseAntes, Nothing, progresoFilas) Then
                r.Mensaje = If(String.IsNullOrWhiteSpace(UltimoError), "Error en importación del CSV exportado desde Excel.", UltimoError)
                Return r
            End If

            ' After processing, the summary describes the temporary normalised CSV, so its path
            ' and name are overwritten to point at the Excel file the caller supplied.
            If UltimoResumen IsNot Nothing Then
                UltimoResumen.RutaFicheroCompleta = rutaXlsx
                UltimoResumen.NombreFichero = Path.GetFileName(rutaXlsx)
            End If

            r.IdFichero = UltimoIdFichero
            ' Both identifiers receive the same value, the id_fichero produced by
            ' ProcesarFicheroCompleto.
            r.IdCompaneroCarga = UltimoIdFichero
            r.TotalFilas = If(UltimoResumen Is Nothing, 0, UltimoResumen.FilasStagingInsertadas)
            r.FilasMapeadas = r.TotalFilas
            ' Success needs a positive id and at least one staging row; for example id 42 with 0
            ' rows inserted gives Ok False and the message "No se generó id_fichero válido." even
            ' though no step threw.
            r.Ok = r.IdFichero > 0 AndAlso r.TotalFilas > 0
            r.Mensaje = If(r.Ok,
                "Importación completada: id_fichero=" & r.IdFichero.ToString(Globalization.CultureInfo.InvariantCulture) & ", filas=" & r.TotalFilas.ToString(Globalization.CultureInfo.InvariantCulture) & ".",
                "No se generó id_fichero válido.")
        Catch ex As Exception
            UltimoError = "Import Excel como fichero: " & ex.Message
            r.Mensaje = UltimoError
            r.Ok = False
        Finally
            ' Deletion errors are swallowed so a locked temporary file cannot replace the import
            ' result or the message already placed in r.
            For Each f In {rutaCsvExcel, rutaTemp}
                If Not String.IsNullOrWhiteSpace(f) AndAlso File.Exists(f) Then
                    Try
                        File.Delete(f)
                    Catch
                    End Try
                End If
            Next
        End Try

        Return r
    End Function

    ''' <summary>
    ''' Detecta conflictos de importación para un fichero ya cargado en
    ''' staging y control (gstpr_fichero_importado + desglose + dodo_desglose).
    ''' Rellena gstpr_fichero_importado_conflicto en modo idempotente.
    ''' </summary>
    ''' <param name="idFichero">Id del fichero ya procesado.</param>
    ''' <param name="progreso">Progreso opcional.</param>
    ''' <returns>Número de conflictos detectados. 0 si no hay o si el fichero no es válido.</returns>
    Public Function DetectarConflictosImportacion(idFichero As Long, Optional progreso As IProgress(Of String) = Nothing) As Integer
        UltimoError = Nothing
        If idFichero <= 0 Then
            UltimoError = "id_fichero no válido."
            Return 0
        End If
        ' Runs before validation so that the type-dependent checks below, including the SDUMP
        ' branches, work after the type has been synchronised from this id.
        SincronizarTipoFicheroImportacionDesdeIdFichero(idFichero, Nothing)
        Dim msgIdValidacionConflictos As String = Nothing
        If Not ValidarIdFicheroParaImportacion(idFichero, msgIdValidacionConflictos) Then
            UltimoError = msgIdValidacionConflictos
            Return 0
        End If

        Dim tablaConflictos = ObtenerNombreTablaConflictosImportacion(Nothing)
        Dim tc As String = ""
        Dim td As String = ""
        ' A missing conflict table or control tables returns 0 without setting UltimoError, which
        ' callers cannot tell apart from "no conflicts found".
        If String.IsNullOrWhiteSpace(tablaConflictos) OrElse Not ObtenerNombresTablasControlImportacion(tc, td, Nothing) Then
            Return 0
        End If

        Dim total As Integer = 0
        Dim sqlModePrevio As String = Nothing
        Try
            ' Auto-close is suspended so every step shares one connection, because the relaxed
            ' sql_mode set next is a session setting that would be lost on a fresh connection.
            _cnx.SuspenderAutoCierreConexion()
            _cnx.AbrirConexion(True)
            ' Returns Nothing when relaxation fails; detection still continues, and the restore in
            ' Finally then skips its SET.
            sqlModePrevio = RelajarSqlModeStrictImportacion()
            EnsureTablaConflictosImportacion(tablaConflictos, Nothing)

            ' SDUMP: dos bloques distintos
            '  - uniones: reutiliza la lógica de exclusiones (ISOs/uniones canceladas o eliminadas)
            '  - tramos: re-casa tramos pendientes usando la fila de uniones recién importada
            If Not EsTipoFicheroSdumpImportacion() Then
                If progreso IsNot Nothing Then
                    progreso.Report("Marcando filas cancelled / uniones eliminadas (no importar)...")
                End If
                ' Adapts the optional IProgress into an Action, and stays Nothing when there is no
                ' progress sink.
                Dim reportar As Action(Of String) = Nothing
                If progreso IsNot Nothing Then
                    reportar = Sub(m) progreso.Report(m)
                End If
                InsertarExclusionesImportacionWdump(idFichero, tc, td, tablaConflictos, Nothing, True, reportar)
            End If

            ' Non-SDUMP files have already had their exclusions recorded above; here SDUMP files
            ' re-match pending tramos (stretches), while other types re-match pending uniones
            ' (welds) and then deleted ones.
            If EsTipoFicheroSdumpImportacion() Then
                If progreso IsNot Nothing Then
                    progreso.Report("Re-casando tramos pendientes (ISO + Spool)...")
                End If
                ReemparejarTramosPendientesEnTablaIds(idFichero, tc, td, Nothing)
            Else
                If progreso IsNot Nothing Then
                    progreso.Report("Re-casando uniones pendientes (ISO + Weld)...")
                End If
                ReemparejarUnionesPendientesEnTablaIds(idFichero, tc, td, Nothing)
                ReemparejarUnionesEliminadasEnTablaIds(idFichero, tc, td, Nothing)
            End If

            progreso?.Report("Detectando registros solo en BD / solo en fichero...")
            ' The three inserters run in order (record level, then fields, then stage dates) and
            ' their counts are summed; if a later one throws, the counts already added are still
            ' returned, with UltimoError set.
            total += InsertarConflictosRegistroImportacion(idFichero, tc, td, tablaConflictos, Nothing)
            progreso?.Report("Comparando campos importables (fichero vs BD)...")
            total += InsertarConflictosCamposImportacion(idFichero, tc, td, tablaConflictos, Nothing, progreso)
            progreso?.Report("Comparando fechas etapa (FABRICATED / PAINTED / ...)...")
            total += InsertarConflictosFechaEtapaImportacion(idFichero, tc, td, tablaConflictos, Nothing, progreso)
        Catch ex As Exception
            UltimoError = "Detectar conflictos importación: " & ex.Message
            RegistrarLogImportacion("DETECCION", Nothing, ex.Message, Nothing, idFichero)
        Finally
            ' The sql_mode is restored before auto-close resumes, so the SET runs on the same
            ' session that was relaxed.
            RestaurarSqlModeImportacion(sqlModePrevio)
            _cnx.ReanudarAutoCierreConexion()
        End Try

        Return total
    End Function


    ''' <summary>
    ''' Reads the current session sql_mode, applies SqlRelajarStrictSesion, and records the server
    ''' thread id of that connection. Any failure is only traced and yields Nothing, which tells
    ''' RestaurarSqlModeImportacion to do nothing.
    ''' </summary>
    Private Function RelajarSqlModeStrictImportacion() As String
        Try
            Dim modoPrevio As String
            Using cmdRead = CrearComando("SELECT @@SESSION.sql_mode;", Nothing)
                modoPrevio = Convert.ToString(cmdRead.ExecuteScalar(), Globalization.CultureInfo.InvariantCulture)
            End Using
            Using cmd = CrearComando(SqlRelajarStrictSesion, Nothing)
                cmd.ExecuteNonQuery()
                ' These two fields are what ReaplicarSqlModeRelajadoSiReconectado checks to detect
                ' that relaxation is active and whether the current connection already has it.
                _strictRelajadoImportacion = True
                _strictRelajadoConnId = IdConexionServidorSeguro(cmd.Connection)
            End Using
            Return modoPrevio
        Catch ex As Exception
            RegistrarTrazaImportacion("[Importacion][SqlMode] No se pudo relajar STRICT: " & ex.Message)
            Return Nothing
        End Try
    End Function

    Private Sub RestaurarSqlModeImportacion(modoPrevio As String)
        ' The flags are cleared even when there is nothing to restore, so no reapplication happens
        ' after detection ends.
        _strictRelajadoImportacion = False
        _strictRelajadoConnId = -1
        If modoPrevio Is Nothing Then Return
        Try
            ' The saved mode string is passed back as a parameter, so the exact previous value is
            ' restored.
            Using cmd = CrearComando("SET SESSION sql_mode=@m;", Nothing)
                cmd.Parameters.AddWithValue("@m", modoPrevio)
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            RegistrarTrazaImportacion("[Importacion][SqlMode] No se pudo restaurar sql_mode ('" & modoPrevio & "'): " & ex.Message)
            RegistrarLogImportacion("SQL_MODE", Nothing, "No se pudo restaurar sql_mode: " & ex.Message, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Session settings do not survive a reconnect. If relaxation is active and the open connection
    ''' has a different server thread id, the relaxed mode is applied again. For example, relaxed on
    ''' thread 120 and reconnected as 131: the SET runs and 131 is stored, so a later call with 131
    ''' returns early.
    ''' </summary>
    Private Sub ReaplicarSqlModeRelajadoSiReconectado(conn As MySqlConnection)
        If Not _strictRelajadoImportacion OrElse conn Is Nothing OrElse conn.State <> ConnectionState.Open Then Return
        Dim idHilo As Integer = IdConexionServidorSeguro(conn)
        ' A negative id means the thread could not be read, so nothing is reapplied.
        If idHilo < 0 OrElse idHilo = _strictRelajadoConnId Then Return
        Try
            Using cmd = New MySqlCommand(SqlRelajarStrictSesion, conn)
                cmd.CommandTimeout = 30
                cmd.ExecuteNonQuery()
            End Using
            _strictRelajadoConnId = idHilo
        Catch ex As Exception
            RegistrarTrazaImportacion("[Importacion][SqlMode] No se pudo reaplicar relajación STRICT tras reconexión: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns -1 as a sentinel for a null connection, a closed connection or any error while
    ''' reading ServerThread.
    ''' </summary>
    Private Shared Function IdConexionServidorSeguro(conn As MySqlConnection) As Integer
        Try
            If conn Is Nothing OrElse conn.State <> ConnectionState.Open Then Return -1
            Return conn.ServerThread
        Catch
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Tracing failures are swallowed so diagnostic output can never interrupt an import.
    ''' </summary>
    Private Shared Sub RegistrarTrazaImportacion(mensaje As String)
        Try
            Trace.WriteLine(mensaje)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Inserta un error en la tabla persistente DodoM_import_log.
    ''' Si la tabla no existe la crea de forma auto (idempotente).
    ''' Garantizado de no lanzar excepciones: si falla el log, se pierde silenciosamente
    ''' para no abortar el flujo que captura el error original.
    ''' </summary>
    Private Sub RegistrarLogImportacion(fase As String, campo As String, mensaje As String, sqlTexto As String, Optional idFichero As Long = 0)
        ' Double-checked locking: the outer test avoids taking the lock once the table is known to
        ' exist, and the inner test stops two threads from both creating it. The flag is only set
        ' after CREATE succeeds, so a failed creation is retried on the next call.
        Try
            If Not _logImportacionTablaOk Then
                SyncLock _logImportacionLock
                    If Not _logImportacionTablaOk Then
                        Using cmdCreate = CrearComando(
                            "CREATE TABLE IF NOT EXISTS `DodoM_import_log` (" &
                            "`id` BIGINT UNSIGNED NOT NULL AUTO_INCREMENT," &
                            "`f_crear` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                            "`id_asunto` INT NULL," &
                            "`id_fichero` BIGINT UNSIGNED NULL," &
                            "`fase` VARCHAR(64) NOT NULL," &
                            "`campo` VARCHAR(128) NULL," &
                            "`usuario` VARCHAR(32) NULL," &
                            "`mensaje` TEXT NULL," &
                            "`sql_texto` MEDIUMTEXT NULL," &
                            "PRIMARY KEY (`id`)," &
                            "KEY `ix_import_log_fichero` (`id_fichero`)," &
                            "KEY `ix_import_log_fcrear` (`f_crear`)" &
                            ") ENGINE=InnoDB DEFAULT CHARSET=latin1 COLLATE=latin1_spanish_ci;", Nothing)
                            cmdCreate.ExecuteNonQuery()
                        End Using
                        _logImportacionTablaOk = True
                    End If
                End SyncLock
            End If

            Using cmd = CrearComando(
                "INSERT INTO `DodoM_import_log` (`id_asunto`,`id_fichero`,`fase`,`campo`,`usuario`,`mensaje`,`sql_texto`) " &
                "VALUES (@a,@f,@fase,@campo,@usr,@msg,@sql);", Nothing)
                ' Non-positive _asunto and idFichero values are stored as NULL; an empty phase
                ' becomes "(sin fase)" because the fase column is NOT NULL.
                cmd.Parameters.AddWithValue("@a", If(_asunto > 0, CType(_asunto, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@f", If(idFichero > 0, CType(idFichero, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@fase", If(String.IsNullOrWhiteSpace(fase), "(sin fase)", fase))
                cmd.Parameters.AddWithValue("@campo", If(String.IsNullOrWhiteSpace(campo), CType(DBNull.Value, Object), campo))
                cmd.Parameters.AddWithValue("@usr", If(String.IsNullOrWhiteSpace(_auth_id), CType(DBNull.Value, Object), _auth_id))
                cmd.Parameters.AddWithValue("@msg", If(mensaje, ""))
                cmd.Parameters.AddWithValue("@sql", If(String.IsNullOrWhiteSpace(sqlTexto), CType(DBNull.Value, Object), sqlTexto))
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' Any failure, at creation or at insert, is only traced, so logging never throws back
            ' into the caller's error handling.
            RegistrarTrazaImportacion("[Importacion][Log] No se pudo registrar en DodoM_import_log: " & ex.Message)
        End Try
    End Sub

    Public Function ListarConflictosImportacion(idFichero As Long, Optional soloPendientes As Boolean = True) As DataTable
        ' Delegates to ListarConflictosCompanero with the same arguments.
        Return ListarConflictosCompanero(idFichero, soloPendientes)
    End Function

    ''' <summary>
    ''' Devuelve el número de conflictos PENDIENTES para un fichero importado.
    ''' Útil para saber si el usuario puede abrir el FRM de gestión
    ''' o si ya no quedan conflictos pendientes.
    ''' </summary>
    Public Function ContarConflictosPendientesImportacion(idFichero As Long) As Integer
        ' Returns 0 for an invalid id, a missing table name or any query error, the same value as
        ' "no pending conflicts".
        If idFichero <= 0 Then Return 0
        Dim tabla As String = ObtenerNombreTablaConflictosImportacion(Nothing)
        If String.IsNullOrWhiteSpace(tabla) Then Return 0
        Try
            _cnx.AbrirConexion(True)
            Dim sql As String = "SELECT COUNT(*) FROM `" & tabla & "` " &
                                "WHERE `id_fichero`=@id AND `estado`='PENDIENTE';"
            Using cmd = CrearComando(sql, Nothing)
                cmd.Parameters.AddWithValue("@id", idFichero)
                Return Convert.ToInt32(cmd.ExecuteScalar(), Globalization.CultureInfo.InvariantCulture)
            End Using
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Devuelve el número de conflictos BLOQUEANTES pendientes para un
    ''' fichero importado (p.ej. SOLO_EN_EXCEL o CLAVE_DUPLICADA).
    ''' El flujo importado se puede continuar si este valor es 0.
    ''' </summary>
    Public Function ContarConflictosBloqueantesImportacion(idFichero As Long) As Integer
        ' Returns 0 for an invalid id or a missing table name, the same value as
        ' "nothing blocking". A query error returns 1 and sets UltimoError, so the flow does not continue.
        If idFichero <= 0 Then Return 0
        Dim tabla As String = ObtenerNombreTablaConflictosImportacion(Nothing)
        If String.IsNullOrWhiteSpace(tabla) Then Return 0
        Try
            _cnx.AbrirConexion(True)
            ' Three conflict types count as blocking here, including TRAMO_DUPLICADO_BD, and only
            ' rows still in PENDIENTE state are counted.
            Dim sql As String = "SELECT COUNT(*) FROM `" & tabla & "` " &
                                "WHERE `id_fichero`=@id AND `estado`='PENDIENTE' " &
                                "AND `tipo_conflicto` IN ('SOLO_EN_EXCEL','CLAVE_DUPLICADA','TRAMO_DUPLICADO_BD');"
            Using cmd = CrearComando(sql, Nothing)
                cmd.Parameters.AddWithValue("@id", idFichero)
                Return Convert.ToInt32(cmd.ExecuteScalar(), Globalization.CultureInfo.InvariantCulture)
            End Using
        Catch ex As Exception
            UltimoError = "Contar conflictos bloqueantes: " & ex.Message
            Return 1
        End Try
    End Function


    Public Shared Function EsTablaMaestroControlIdsImportacion(tablaDestino As String) As Boolean
        ' The input is trimmed and lower-cased and then compared with the canonical wm table names
        ' and two literal revision table names.
        Dim t = (If(tablaDestino, "")).Trim().ToLowerInvariant()
        Return (t = TablaWmIsometricos.ToLowerInvariant() OrElse
                t = TablaWmTramos.ToLowerInvariant() OrElse
                t = TablaWmUniones OrElse
                t = "gstpr_wm_revision_isometrico" OrElse
                t = "gstpr_wm_revision_tramo")
    End Function

    ''' <summary>
    ''' Treats Nothing, empty and whitespace-only values alike as an empty cell.
    ''' </summary>
    Private Shared Function EsValorHuecoImportacion(valor As String) As Boolean
        Return String.IsNullOrWhiteSpace(valor)
    End Function

    ''' <summary>
    ''' Column layout for phase-2 DML review rows; the union id is typed Object so it can hold a
    ''' null or a database value of any numeric type.
    ''' </summary>
    Private Shared Function CrearTablaRevisionDmlFase2() As DataTable
        Dim dt As New DataTable("revision_dml_fase2")
        dt.Columns.Add("id_revision", GetType(String))
        dt.Columns.Add("id_conflicto", GetType(Long))
        dt.Columns.Add(ColDesgloseIdFichero, GetType(Long))
        dt.Columns.Add(ColValoresIdDesgloseCsv, GetType(Long))
        dt.Columns.Add(ColCompaneroIdUnion, GetType(Object))
        dt.Columns.Add("iso_number", GetType(String))
        dt.Columns.Add("spool_no", GetType(String))
        dt.Columns.Add("weld_no", GetType(String))
        dt.Columns.Add(ColDesgloseNumLinea, GetType(Integer))
        dt.Columns.Add("campo_diccionario", GetType(String))
        dt.Columns.Add("tabla_destino", GetType(String))
        dt.Columns.Add("columna_destino", GetType(String))
        dt.Columns.Add("tipo_conflicto", GetType(String))
        dt.Columns.Add("valor_fichero", GetType(String))
        dt.Columns.Add("valor_bbdd", GetType(String))
        dt.Columns.Add("sugerencia", GetType(String))
        dt.Columns.Add("motivo_sugerencia", GetType(String))
        dt.Columns.Add("sql_solucion", GetType(String))
        dt.Columns.Add("decision_usuario", GetType(String))
        dt.Columns.Add("estado", GetType(String))
        Return dt
    End Function

    ''' <summary>
    ''' Builds a normalised key, for example 17, " Gstpr_WM_Tramos ", "Spool_No", Nothing gives
    ''' "17|gstpr_wm_tramos|spool_no|UPDATE". Table and column are trimmed and lower-cased, the
    ''' class is upper-cased, and an empty class defaults to UPDATE.
    ''' </summary>
    Private Shared Function ClaveRevisionDmlFase2(idDesglose As Long, tabla As String, columna As String, clase As String) As String
        Dim c = If(String.IsNullOrWhiteSpace(clase), "UPDATE", clase.Trim())
        Return idDesglose.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & (If(tabla, "")).Trim().ToLowerInvariant() & "|" & (If(columna, "")).Trim().ToLowerInvariant() & "|" & c.ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Maps each id_desglose_csv of the file to its union id and ISO, spool and weld values. The
    ''' map is empty for an invalid id or missing control tables, and a query error leaves it partly
    ''' filled with UltimoError set.
    ''' </summary>
    Private Function CargarContextoFilasRevisionDml(idFichero As Long) As Dictionary(Of Long, Dictionary(Of String, Object))
        Dim res As New Dictionary(Of Long, Dictionary(Of String, Object))
        If idFichero <= 0 Then
            Return res
        End If
        Dim tc As String = ""
        Dim td As String = ""
        If Not ObtenerNombresTablasControlImportacion(tc, td, Nothing) Then
            Return res
        End If

        ' Key columns are resolved at run time (index 0 for ISO, 1 for weld); when no spool column
        ' exists, a NULL literal keeps the spool alias so the reader below still finds it and
        ' stores "".
        Dim cIso As String = ResolverColumnaCsvClaveImportacion(0)
        Dim cWeld As String = ResolverColumnaCsvClaveImportacion(1)
        Dim cSpool As String = ResolverColumnaSpoolImportacion()
        Dim selSpool As String = If(String.IsNullOrWhiteSpace(cSpool), "NULL", "c.`" & cSpool & "`")
        Dim sql As String =
            "SELECT c.`id_desglose_csv`, d.`id_union`, " &
            "c.`" & cIso & "` AS iso, " & selSpool & " AS spool, c.`" & cWeld & "` AS weld " &
            "FROM `" & tc & "` c " &
            "LEFT JOIN `" & td & "` d ON d.`id_desglose_csv`=c.`id_desglose_csv` " &
            "WHERE c.`id_fichero`=@id;"
        Try
            _cnx.AbrirConexion(True)
            Using cmd = CrearComando(sql, Nothing)
                cmd.Parameters.AddWithValue("@id", idFichero)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        Dim ld As Long = Convert.ToInt64(rd(ColValoresIdDesgloseCsv), Globalization.CultureInfo.InvariantCulture)
                        ' Keys ignore case, so lookups by column name match whatever casing the
                        ' constants use.
                        Dim fila As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
                            {ColCompaneroIdUnion, If(rd.IsDBNull(rd.GetOrdinal(ColCompaneroIdUnion)), Nothing, rd(ColCompaneroIdUnion))},
                            {"iso_number", If(rd.IsDBNull(rd.GetOrdinal("iso")), "", Convert.ToString(rd("iso"), Globalization.CultureInfo.InvariantCulture))},
                            {"spool_no", If(rd.IsDBNull(rd.GetOrdinal("spool")), "", Convert.ToString(rd("spool"), Globalization.CultureInfo.InvariantCulture))},
                            {"weld_no", If(rd.IsDBNull(rd.GetOrdinal("weld")), "", Convert.ToString(rd("weld"), Globalization.CultureInfo.InvariantCulture))}
                        }
                        ' Indexer assignment instead of Add, so a repeated id keeps the last row
                        ' read rather than throwing.
                        res(ld) = fila
                    End While
                End Using
            End Using
        Catch ex As Exception
            UltimoError = ex.Message
        End Try
        Return res
    End Function

End Class
