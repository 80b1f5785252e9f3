' Runs the second phase of a file import: the per-row DML plans become a list of operations that
' run inside one transaction, and a chain of post-DML extras follows. EjecutarPlanesImportacionDml
' is the entry point. It opens the shared _cnx, suspends its auto-close, runs each operation, and
' commits only a transaction it created itself. It then calls the per-asunto sync helpers and
' EjecutarExtrasFase2PostDml. The extras read shared state: CodTipoFicheroImportacion, _asunto and
' UltimoIdFichero. They join the CSV and IDs staging tables by id_desglose_csv and id_fichero.
' Several extras catch their own errors, log a warning and return True, so only a False result
' stops the chain.
Imports MySqlConnector

Partial Public Class importacion_datos_cliente

    ' Último error producido en la importación

    ' Id del último fichero de importación procesado

    ' Tipo de fichero de la última importación (WDUMP, etc.)

    Private Function EjecutarExtrasFase2Fjdump(idFichero As Long, trans As MySqlTransaction, log As Action(Of String)) As Boolean
        ' Applies only to FJDUMP imports. A zero or negative id falls back to UltimoIdFichero. The
        ' method returns True without touching data when there is still no file, the type is not
        ' FJDUMP, or the staging table names cannot be resolved, so the post-DML chain continues.
        If idFichero <= 0 Then
            idFichero = UltimoIdFichero
        End If
        If idFichero <= 0 OrElse Not EsTipoFicheroFjdumpImportacion() Then Return True
        Dim tablaCsv As String = ""
        Dim tablaIds As String = ""
        If Not ObtenerNombresTablasControlImportacion(tablaCsv, tablaIds, trans) Then Return True

        ' CSV header names go through SanearNombreColumnaMysql, so the existence checks and the
        ' SQL below use the same form. Each optional CSV column switches its SET expression from
        ' the current value to a lookup.
        Dim colRating As String = SanearNombreColumnaMysql("Rating")
        Dim colEspec As String = SanearNombreColumnaMysql("Service Class")
        Dim colLoc As String = SanearNombreColumnaMysql("Cat.")
        Dim esquema As String = EsquemaActual()
        Dim tieneRating As Boolean = ExisteColumnaEnTabla(esquema, tablaCsv, colRating, trans)
        Dim tieneServiceClass As Boolean = ExisteColumnaEnTabla(esquema, tablaCsv, colEspec, trans)
        Dim tieneCatSencilla As Boolean = ExisteColumnaEnTabla(esquema, tablaCsv, colLoc, trans)

        ' When the IDs staging table already holds resolved diameter or location ids, those take
        ' priority over any lookup from CSV text.
        Dim tieneDiametroStaging As Boolean = ExisteColumnaEnTabla(esquema, tablaIds, "id_diametro", trans)
        Dim tieneUbicacionStaging As Boolean = ExisteColumnaEnTabla(esquema, tablaIds, "id_ubicacion", trans)
        ' Audit user written to e_crear. It is the trimmed _auth_id, or "import" when that is
        ' empty or whitespace.
        Dim apl As String = If(String.IsNullOrWhiteSpace(_auth_id), "import", _auth_id.Trim())
        ' Tipo Unión = 31, Serie = 1, Tipo de Junta = 1
        Const tipoUnion As Integer = 31
        Const serie As Integer = 1
        Const tipoJunta As Integer = 1

        ' Subexpresiones con columnas del CSV (cuando existan).
        Dim ratingExpr As String = "g.`rating`"
        ' Without a Rating column the expression is g.`rating`, which leaves the field as it is.
        ' Otherwise it picks the smallest id_rating whose text equals the CSV value, or the CSV
        ' value with '#' appended: CSV "150" matches "150#" or "150". A blank or unmatched CSV
        ' value makes MIN return NULL, so the rating is set to NULL.
        If tieneRating Then
            ratingExpr = $"(SELECT MIN(r.`id_rating`) FROM `gstpr_iso_rating` r WHERE NULLIF(TRIM(c.`{colRating}`), '') IS NOT NULL AND (TRIM(r.`rating`) = CONCAT(TRIM(c.`{colRating}`), '#')" & _
                $"   OR TRIM(r.`rating`) = TRIM(c.`{colRating}`)))"
        End If

        Dim especExpr As String = "g.`cod_especificacion`"
        ' Specification and material both come from the same specification row. That row is
        ' matched case-insensitively after both sides are converted to latin1 and trimmed. MIN
        ' keeps the result a single value when several rows share a code. A blank or unmatched
        ' Service Class gives NULL.
        If tieneServiceClass Then
            especExpr =
                $"(SELECT MIN(esp.`id_especificacion`) FROM `gstpr_wm_uniones_especificacion` esp WHERE NULLIF(TRIM(c.`{colEspec}`), '') IS NOT NULL AND UPPER(TRIM(CONVERT(esp.`cod_especificacion` USING latin1))) = " &
                    $"    UPPER(TRIM(CONVERT(c.`{colEspec}` USING latin1))))"
        End If
        Dim materialExpr As String = "g.`material`"
        If tieneServiceClass Then
            materialExpr =
                $"(SELECT MIN(esp_m.`id_material`) FROM `gstpr_wm_uniones_especificacion` esp_m WHERE NULLIF(TRIM(c.`{colEspec}`), '') IS NOT NULL AND UPPER(TRIM(CONVERT(esp_m.`cod_especificacion` USING latin1))) = " &
                    $"    UPPER(TRIM(CONVERT(c.`{colEspec}` USING latin1))))"
        End If
        ' Producción de unión (gstpr_wm_datos_caracteristicas_union_generales): usa id_diametro/id_ubicacion de la tabla de IDs cuando existan
        Dim diamExpr As String = "g.`diametro`"
        ' Diameter takes the staging id when that column exists; otherwise it keeps the current
        ' value.
        If tieneDiametroStaging Then
            diamExpr = "d.`id_diametro`"
        End If
        Dim zonaExpr As String = "g.`zona_trabajo`"
        ' Location prefers the staging id_ubicacion. Without it, the Cat. text is looked up among
        ' locations with id_grupo_tu = 2, using the same trimmed, latin1, upper-case comparison.
        ' With neither column the location stays unchanged.
        If tieneUbicacionStaging Then
            zonaExpr = "d.`id_ubicacion`"
        ElseIf tieneCatSencilla Then
            zonaExpr =
                "(SELECT MIN(ub.`id_ubicacion`) FROM `gstpr_wm_ubicacion` ub WHERE ub.`id_grupo_tu` = 2 AND NULLIF(TRIM(c.`" & colLoc & "`), '') IS NOT NULL AND UPPER(TRIM(CONVERT(ub.`cod_ubicacion` USING latin1))) = " &
                    $"    UPPER(TRIM(CONVERT(c.`{colLoc}` USING latin1))))"
        End If

        ' Updates the general row of every union that is linked through the IDs table to a CSV row
        ' of this file. Rows with f_eliminar set are skipped, and tipo_union is forced to the
        ' constant.
        Dim sqlGen As String = "UPDATE `gstpr_wm_datos_caracteristicas_union_generales` g " & _
                    "INNER JOIN `" & tablaIds & "` d ON d.`id_union` = g.`id_union` " & _
                    "INNER JOIN `" & tablaCsv & "` c ON c.`id_desglose_csv` = d.`id_desglose_csv` " & _
                    "  AND c.`id_fichero` = @idFichero " & _
                    "SET g.`tipo_union` = @tipoUnion, " & _
                    "    g.`rating` = " & ratingExpr & ", " & _
                    "    g.`cod_especificacion` = " & especExpr & ", " & _
                    "    g.`material` = " & materialExpr & ", " & _
                    "    g.`diametro` = " & diamExpr & ", " & _
                    "    g.`zona_trabajo` = " & zonaExpr & " " & _
                    "WHERE g.`f_eliminar` IS NULL AND d.`id_union` IS NOT NULL"
        Dim totalGen As Long = 0
        Using cmd As MySqlCommand = CrearComando(sqlGen, trans)
            cmd.Parameters.AddWithValue("@idFichero", idFichero)
            cmd.Parameters.AddWithValue("@tipoUnion", tipoUnion)
            totalGen = cmd.ExecuteNonQuery()
        End Using

        ' The LEFT JOIN with cu.id_union IS NULL inserts characteristic 18 only for linked unions
        ' that have no active row for it. The UPDATE below then corrects active rows that already
        ' exist, so a rerun adds no new rows for unions already covered.
        Dim sqlInsertCar18 As String = "INSERT INTO `gstpr_wm_datos_caracteristicas_union` " & _
                            "(`id_union`, `id_caracteristica`, `id_valor`, `f_crear`, `e_crear`) " & _
                            "SELECT d.`id_union`, 18, @tipoUnion, NOW(), @e " & _
                            "FROM `" & tablaIds & "` d " & _
                            "INNER JOIN `" & tablaCsv & "` c ON c.`id_desglose_csv` = d.`id_desglose_csv` " & _
                            "  AND c.`id_fichero` = @idFichero " & _
                            "LEFT JOIN `gstpr_wm_datos_caracteristicas_union` cu " & _
                            "  ON cu.`id_union` = d.`id_union` AND cu.`id_caracteristica` = 18 AND cu.`f_eliminar` IS NULL " & _
                            "WHERE d.`id_union` IS NOT NULL AND cu.`id_union` IS NULL"
        Dim totalCar18Ins As Long = 0
        Using cmd As MySqlCommand = CrearComando(sqlInsertCar18, trans)
            cmd.Parameters.AddWithValue("@idFichero", idFichero)
            cmd.Parameters.AddWithValue("@tipoUnion", tipoUnion)
            cmd.Parameters.AddWithValue("@e", apl)
            totalCar18Ins = cmd.ExecuteNonQuery()
        End Using

        ' Rewrites only active characteristic-18 rows whose value differs. IFNULL turns a NULL
        ' value into 0, so a NULL row still compares as different from 31 and gets updated.
        Dim sqlUpdateCar18 As String = "UPDATE `gstpr_wm_datos_caracteristicas_union` cu " & _
                    "INNER JOIN `" & tablaIds & "` d ON d.`id_union` = cu.`id_union` " & _
                    "INNER JOIN `" & tablaCsv & "` c ON c.`id_desglose_csv` = d.`id_desglose_csv` " & _
                    "  AND c.`id_fichero` = @idFichero " & _
                    "SET cu.`id_valor` = @tipoUnion " & _
                    "WHERE cu.`id_caracteristica` = 18 AND cu.`f_eliminar` IS NULL AND IFNULL(cu.`id_valor`, 0) <> @tipoUnion"
        Dim totalCar18Upd As Long = 0
        Using cmd As MySqlCommand = CrearComando(sqlUpdateCar18, trans)
            cmd.Parameters.AddWithValue("@idFichero", idFichero)
            cmd.Parameters.AddWithValue("@tipoUnion", tipoUnion)
            totalCar18Upd = cmd.ExecuteNonQuery()
        End Using

        ' Creates a flanged general row with the fixed series and gasket type for linked unions
        ' that have no active one. Existing rows are left as they are, not updated.
        Dim sqlInsertBridada As String = "INSERT INTO `gstpr_wm_datos_caracteristicas_union_bridada_generales` " & _
                               "(`id_union`, `id_serie`, `id_tipo_junta`, `f_crear`, `e_crear`) " & _
                               "SELECT d.`id_union`, @idSerie, @idTipoJunta, NOW(), @e " & _
                               "FROM `" & tablaIds & "` d " & _
                               "INNER JOIN `" & tablaCsv & "` c ON c.`id_desglose_csv` = d.`id_desglose_csv` " & _
                               "  AND c.`id_fichero` = @idFichero " & _
                               "LEFT JOIN `gstpr_wm_datos_caracteristicas_union_bridada_generales` b " & _
                               "  ON b.`id_union` = d.`id_union` AND b.`f_eliminar` IS NULL " & _
                               "WHERE d.`id_union` IS NOT NULL AND b.`id_datos_caracteristicas_union_bridada` IS NULL"
        Dim totalBrid As Long = 0
        Using cmd As MySqlCommand = CrearComando(sqlInsertBridada, trans)
            cmd.Parameters.AddWithValue("@idFichero", idFichero)
            cmd.Parameters.AddWithValue("@idSerie", serie)
            cmd.Parameters.AddWithValue("@idTipoJunta", tipoJunta)
            cmd.Parameters.AddWithValue("@e", apl)
            totalBrid = cmd.ExecuteNonQuery()
        End Using

        Dim totalUbicFallback As Long = 0
        ' The location fallback and the isometric/tramo step are wrapped separately, so a failure
        ' in either is only logged. The other still runs, and the method still returns True.
        Try
            ' Fallback de ubicación WDUMP
            totalUbicFallback = AplicarUbicacionFjdumpFallbackWdump(idFichero, tablaCsv, tablaIds, trans)
        Catch ex As Exception
            If log IsNot Nothing Then log.Invoke("WARNING FJDUMP ubicación WDUMP: " & ex.Message)
        End Try

        Try
            ' Estados y características de isométrico/tramo por fichero (fase 2).
            AsegurarEstadosYCaracteristicasIsometricoTramoPorFichero(idFichero, tablaCsv, tablaIds, trans, log)
        Catch ex As Exception
            If log IsNot Nothing Then log.Invoke("WARNING FJDUMP: estados/características isométrico: " & ex.Message)
        End Try

        ' The logged counts are the return values of each ExecuteNonQuery call, formatted with the
        ' invariant culture. The fallback count comes from AplicarUbicacionFjdumpFallbackWdump and
        ' stays 0 if it threw.
        If log IsNot Nothing Then log.Invoke("Fase 2 FJDUMP: generales=" & totalGen.ToString(Globalization.CultureInfo.InvariantCulture) & _
                          ", caract18 insert=" & totalCar18Ins.ToString(Globalization.CultureInfo.InvariantCulture) & _
                          ", caract18 update=" & totalCar18Upd.ToString(Globalization.CultureInfo.InvariantCulture) & _
                          ", bridada insert=" & totalBrid.ToString(Globalization.CultureInfo.InvariantCulture) & _
                          ", ubic fallback=" & totalUbicFallback.ToString(Globalization.CultureInfo.InvariantCulture) & ".")
        Return True
    End Function

    ''' <summary>
    ''' Runs the extras in fixed order and stops at the first one that returns False. The FJDUMP
    ''' step comes after dates and spool circuits. The steps that take no transaction run last: the
    ''' LorneRel queue and the non-homologated resolution.
    ''' </summary>
    Private Function EjecutarExtrasFase2PostDml(idFichero As Long, trans As MySqlTransaction, log As Action(Of String)) As Boolean
        If Not EjecutarExtrasFase2FechasEtapa(idFichero, trans, log) Then Return False
        If Not EjecutarExtrasFase2CircuitosSpool(idFichero, trans, log) Then Return False
        ' Fase 2 FJDUMP: juntas y caract. 18
        If Not EjecutarExtrasFase2Fjdump(idFichero, trans, log) Then Return False
        If Not EjecutarExtrasFase2PorcentajeEnd(trans, log) Then Return False
        If Not EjecutarExtrasFase2CacheBacklogEvoDia(trans, log) Then Return False
        If Not EjecutarExtrasFase2ColaLorneRel(log) Then Return False
        If Not EjecutarExtrasFase2NoHomologadasTrasWdump(idFichero, log) Then Return False
        Return True
    End Function

    ''' <summary>Tras DML WDUMP: resuelve las uniones no homologadas del fichero.</summary>
    Private Function EjecutarExtrasFase2NoHomologadasTrasWdump(idFichero As Long, log As Action(Of String)) As Boolean
        ' Runs only for WDUMP files with a positive id. Every skip or failure is logged and still
        ' returns True, so this step never stops the chain.
        If Not String.Equals(CodTipoFicheroImportacion, "WDUMP", StringComparison.OrdinalIgnoreCase) Then Return True
        If idFichero <= 0 Then Return True

        Dim tablaCsv As String = ""
        Dim tablaIds As String = ""
        ' Table names are resolved without a transaction, and an empty name counts as unresolved.
        If Not ObtenerNombresTablasControlImportacion(tablaCsv, tablaIds, Nothing) OrElse
           String.IsNullOrWhiteSpace(tablaCsv) OrElse String.IsNullOrWhiteSpace(tablaIds) Then
            If log IsNot Nothing Then log.Invoke("WARNING: no-homologadas tras WDUMP omitido (no se resolvieron tablas staging).")
            Return True
        End If

        ' Uses a new Conexion, not _cnx, and gives the command no transaction. Auto-close is
        ' suspended while the adapter reads, then resumed in Finally before the connection is
        ' closed.
        Dim cnx As Conexion = Nothing
        Try
            cnx = New Conexion(Nothing)
            cnx.SuspenderAutoCierreConexion()
            If Not cnx.IsOpen() Then cnx.AbrirConexion(False)
            If cnx.conexion Is Nothing OrElse Not cnx.IsOpen() Then
                If log IsNot Nothing Then log.Invoke("WARNING: no-homologadas tras WDUMP omitido (sin conexión).")
                Return True
            End If

            Using cmd As MySqlCommand = New MySqlCommand("sp_no_homologadas_resolver_tras_import_wdump", cnx.conexion)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandTimeout = TimeoutSegundosSincronizarControlCsvSql
                cmd.Parameters.AddWithValue("p_id_asunto", _asunto)
                cmd.Parameters.AddWithValue("p_id_fichero", idFichero)
                cmd.Parameters.AddWithValue("p_tabla_csv", tablaCsv)
                cmd.Parameters.AddWithValue("p_tabla_ids", tablaIds)
                ' p_e_mod is the ResolverECrearImportadorDml value as invariant-culture text.
                cmd.Parameters.AddWithValue("p_e_mod", ResolverECrearImportadorDml().ToString(Globalization.CultureInfo.InvariantCulture))
                cmd.Parameters.AddWithValue("p_dry_run", 0)

                Using da As MySqlDataAdapter = New MySqlDataAdapter(cmd)
                    Dim ds As DataSet = New DataSet()
                    da.Fill(ds)
                    ' Only the first row of the first result set is read as a summary. Each column
                    ' is optional and shows as "?" when absent: a result with only
                    ' uniones_resueltas_fichero = 12 logs "12 (control insert=?, update=?)".
                    If log IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                        Dim fila = ds.Tables(0).Rows(0)
                        Dim resueltas As String = If(ds.Tables(0).Columns.Contains("uniones_resueltas_fichero"), Convert.ToString(fila("uniones_resueltas_fichero"), Globalization.CultureInfo.InvariantCulture), "?")
                        Dim insertadas As String = If(ds.Tables(0).Columns.Contains("filas_control_insertadas"), Convert.ToString(fila("filas_control_insertadas"), Globalization.CultureInfo.InvariantCulture), "?")
                        Dim actualizadas As String = If(ds.Tables(0).Columns.Contains("filas_control_actualizadas"), Convert.ToString(fila("filas_control_actualizadas"), Globalization.CultureInfo.InvariantCulture), "?")
                        log.Invoke("Fase 2: no-homologadas resueltas tras WDUMP = " & resueltas & " (control insert=" & insertadas & ", update=" & actualizadas & ").")
                    ElseIf log IsNot Nothing Then
                        log.Invoke("Fase 2: no-homologadas tras WDUMP ejecutado (sin resumen).")
                    End If
                End Using
            End Using
        Catch ex As Exception
            If log IsNot Nothing Then
                Dim hint As String = ""
                ' A MySqlException with number 1305, or any message containing "does not exist",
                ' adds a hint naming the SQL scripts to apply. Other errors are logged without the
                ' hint.
                If TypeOf ex Is MySqlException Then
                    If DirectCast(ex, MySqlException).Number = 1305 OrElse ex.Message.IndexOf("does not exist", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        hint = " Aplique db/homologacion_revalidar_no_homologadas_pre.sql y db/homologacion_resolver_tras_import_wdump_pre.sql."
                    End If
                End If
                log.Invoke("WARNING: no se pudo resolver no-homologadas tras WDUMP: " & ex.Message & hint)
            End If
        Finally
            If cnx IsNot Nothing Then
                cnx.ReanudarAutoCierreConexion()
                cnx.CerrarConexion()
            End If
        End Try
        Return True
    End Function

    ''' <summary>Tras WDUMP recalcula la cola de subida LorneRel (no bloquea el DML).</summary>
    Private Function EjecutarExtrasFase2ColaLorneRel(log As Action(Of String)) As Boolean
        ' Only WDUMP imports resync the queue, and no transaction is passed to Sincronizar. Any
        ' exception is logged as a warning, so the result is always True.
        If Not String.Equals(CodTipoFicheroImportacion, "WDUMP", StringComparison.OrdinalIgnoreCase) Then Return True

        Try
            Dim resultado = LorneRelColaSincronizacion.Sincronizar(_asunto, ResolverECrearImportadorDml())
            If log IsNot Nothing Then log.Invoke("Fase 2: " & resultado.Texto())
        Catch ex As Exception
            If log IsNot Nothing Then log.Invoke("WARNING: no se pudo recalcular la cola de subida LorneRel: " & ex.Message)
        End Try

        Return True
    End Function

    Private Function EjecutarExtrasFase2CacheBacklogEvoDia(trans As MySqlTransaction, log As Action(Of String)) As Boolean
        If Not String.Equals(CodTipoFicheroImportacion, "WDUMP", StringComparison.OrdinalIgnoreCase) Then Return True
        ' Runs only for WDUMP imports whose asunto equals IdAsuntoPilotoSdump. Failures are logged
        ' and still return True.
        If _asunto <> IdAsuntoPilotoSdump Then Return True
        Try
            If Not _cnx.IsOpen() Then _cnx.AbrirConexion(True)
            Dim coltot() As String = {"", "C", "T"}
            For Each ct In coltot
                Using cmd As MySqlCommand = CrearComando("CALL sp_cache_backlog_evo_dia_refresh(@a, @ct)", trans)
                    cmd.Parameters.AddWithValue("@a", IdAsuntoPilotoSdump)
                    cmd.Parameters.AddWithValue("@ct", ct)
                    cmd.CommandTimeout = 600
                    cmd.ExecuteNonQuery()
                End Using
            Next
            If log IsNot Nothing Then log.Invoke("Fase 2: refresh caché backlog evo día (piloto) asunto " & IdAsuntoPilotoSdump.ToString(Globalization.CultureInfo.InvariantCulture) & " (Todo/C/T).")
            Return True
        Catch ex As Exception
            If log IsNot Nothing Then log.Invoke("WARNING: no se pudo refrescar caché backlog evo día: " & ex.Message)
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Entry point of phase 2. It returns True at once when planes is Nothing. It returns False
    ''' with UltimoError set when _cnx cannot open or an operation fails. A non-positive idFichero
    ''' falls back to UltimoIdFichero for the decisions and the extras.
    ''' </summary>
    Public Function EjecutarPlanesImportacionDml(planes As List(Of LorneRelPlanFilaImportacion),
                                                 Optional externalTrans As MySqlTransaction = Nothing,
                                                 Optional progreso As IProgress(Of LorneRelProgresoFilas) = Nothing,
                                                 Optional log As Action(Of String) = Nothing,
                                                 Optional idFichero As Long = 0) As Boolean
        UltimoError = ""
        If planes Is Nothing Then
            Return True
        End If

        Dim idFicheroDml As Long = If(idFichero > 0, idFichero, UltimoIdFichero)

        Try
            _cnx.AbrirConexion(True)
        Catch ex As Exception
            UltimoError = ex.Message
            Return False
        End Try
        ' autoClosePaused records whether suspension succeeded, so resuming is attempted only when
        ' it did. The Finally blocks and EjecutarReanudandoAutoCierreSiFalla use it on their exit
        ' paths.
        Dim autoClosePaused As Boolean = False
        Try
            _cnx.SuspenderAutoCierreConexion()
            autoClosePaused = True
        Catch
            autoClosePaused = False
        End Try

        ' Aplicar decisiones guardadas por el usuario ANTES de consolidar DML.
        If idFicheroDml > 0 Then
            ' Saved conflict decisions must change the plans before consolidation, otherwise the
            ' operation list would ignore them.
            AplicarDecisionesConflictosImportacionAPlanes(idFicheroDml, planes)
        End If

        Dim omitidas As Integer = 0
        Dim operacionesDml = EjecutarReanudandoAutoCierreSiFalla(Function() ConsolidarOperacionesEjecutablesParaDml(planes, omitidas), autoClosePaused)
        Dim totalFilas As Integer = operacionesDml.Count
        Dim filasEjecutadas As Integer = 0
        ' Start time for progress throttling, in UTC ticks.
        Dim ultimoReportProgreso As Long = DateTime.UtcNow.Ticks

        If progreso IsNot Nothing Then
            progreso.Report(New LorneRelProgresoFilas With {
                .Actual = 0,
                .Total = totalFilas,
                .Etapa = "Fase 2: ejecutando DML en tablas destino"
            })
        End If

        ' The INSERT/UPDATE tally is computed only when logging. Nothing entries and other
        ' operation types count toward totalFilas but toward neither figure: 10 operations with 6
        ' inserts and 3 updates log INSERT=6, UPDATE=3.
        If log IsNot Nothing Then
            Dim totalInsert As Integer = 0
            Dim totalUpdate As Integer = 0
            For Each op In operacionesDml
                If op Is Nothing Then Continue For
                If op.Tipo = LorneRelTipoOperacionDml.Insert Then totalInsert += 1
                If op.Tipo = LorneRelTipoOperacionDml.Update Then totalUpdate += 1
            Next
            log.Invoke("Fase 2: iniciando ejecución DML (" & totalFilas.ToString(Globalization.CultureInfo.InvariantCulture) &
                       " modificaciones: INSERT=" & totalInsert.ToString(Globalization.CultureInfo.InvariantCulture) &
                       ", UPDATE=" & totalUpdate.ToString(Globalization.CultureInfo.InvariantCulture) & ").")
        End If

        ' With no operations, no transaction is opened. The sync helpers and extras run on the
        ' external transaction when it has a connection, otherwise with Nothing. Auto-close is
        ' resumed in Finally.
        If totalFilas = 0 Then
            Try
                Dim hookInicialTransaccionExternaSinDml As MySqlTransaction = Nothing
                If externalTrans IsNot Nothing AndAlso externalTrans.Connection IsNot Nothing Then
                    hookInicialTransaccionExternaSinDml = externalTrans
                End If
                Try
                    AsegurarEstadosInicialesImportadorPorAsunto(hookInicialTransaccionExternaSinDml, log)
                Catch ex As Exception
                    If log IsNot Nothing Then log.Invoke("WARNING: no se pudo sincronizar estados iniciales al final de fase 2: " & ex.Message)
                End Try
                Try
                    AsegurarCaracteristicasGeneralesImportadorPorAsunto(hookInicialTransaccionExternaSinDml, log)
                Catch ex As Exception
                    If log IsNot Nothing Then log.Invoke("WARNING: no se pudo sincronizar características generales al final de fase 2: " & ex.Message)
                End Try
                Try
                    AsegurarProduccionUnionImportadorPorAsunto(hookInicialTransaccionExternaSinDml, log)
                Catch ex As Exception
                    If log IsNot Nothing Then log.Invoke("WARNING: no se pudo sincronizar producción de uniones al final de fase 2: " & ex.Message)
                End Try
                If Not EjecutarExtrasFase2PostDml(idFicheroDml, hookInicialTransaccionExternaSinDml, log) Then
                    Return False
                End If
                If log IsNot Nothing Then log.Invoke("Fase 2: ejecución DML finalizada correctamente.")
                Return True
            Finally
                If autoClosePaused Then
                    Try
                        _cnx.ReanudarAutoCierreConexion()
                    Catch
                    End Try
                End If
            End Try
        End If

        Dim tx As MySqlTransaction = externalTrans
        Dim crearTransaccionLocal As Boolean = (externalTrans Is Nothing)
        ' An external transaction without a connection is treated as absent. A local one is
        ' started and crearTransaccionLocal becomes True, which makes this method responsible for
        ' commit and rollback.
        Dim externaSinConexion As Boolean = (externalTrans IsNot Nothing AndAlso externalTrans.Connection Is Nothing)
        If externaSinConexion AndAlso log IsNot Nothing Then log.Invoke("WARNING: transacción externa no válida (sin conexión asociada). Se crea una transacción local.")
        If crearTransaccionLocal OrElse externaSinConexion Then
            tx = EjecutarReanudandoAutoCierreSiFalla(Function() IniciarTransaccionServicioLocal(), autoClosePaused)
            crearTransaccionLocal = True
        End If

        Try
            ' The id label is resolved once from tx and only used to build error messages.
            Dim etiquetaId As String = EtiquetaIdDesgloseLog(tx)
            For Each op In operacionesDml
                If op Is Nothing Then Continue For
                Dim filas As Integer = filasEjecutadas + 1
                ' filas is the 1-based position of this operation. It is logged only for the first
                ' five rows, the last row and every FilasPorLoteCompaneroExcel-th row.
                Dim debeLogOperacion As Boolean = _
                    filas <= 5 OrElse _
                    filas = totalFilas OrElse _
                    filas Mod FilasPorLoteCompaneroExcel = 0

                If log IsNot Nothing AndAlso debeLogOperacion Then
                    log.Invoke("Ejecutando " & op.Tipo.ToString() & " en " & op.TablaDestino &
                               " (línea " & op.NumLineaFichero.ToString(Globalization.CultureInfo.InvariantCulture) & ").")
                End If
                ' An INSERT into a master control-IDs table is refused. The throw reaches the
                ' outer Catch, which rolls back a local transaction and returns False.
                If op.Tipo = LorneRelTipoOperacionDml.Insert AndAlso EsTablaMaestroControlIdsImportacion(op.TablaDestino) Then
                    Throw New InvalidOperationException(
                        "INSERT en tabla maestra '" & op.TablaDestino & "' prohibido en fase 2 DML (línea " &
                        op.NumLineaFichero.ToString(Globalization.CultureInfo.InvariantCulture) &
                        "). Ejecute INSERT maestros (paso 2, control IDs 2/7-7/7)."
                    )
                End If
                Try
                    EjecutarUnaOperacionSql(op, tx)
                Catch ex As Exception
                    ' Wraps the failure with the type, table, file line and desglose id, and keeps
                    ' the original exception as the inner one.
                    Throw New InvalidOperationException(
                        "Error ejecutando " & op.Tipo.ToString() & " en tabla '" & op.TablaDestino & "' (línea " &
                        op.NumLineaFichero.ToString(Globalization.CultureInfo.InvariantCulture) & ", " & etiquetaId & " " &
                        op.IdDesglose.ToString(Globalization.CultureInfo.InvariantCulture) & "): " & ex.Message, ex)
                End Try
                filasEjecutadas += 1
                If progreso IsNot Nothing Then
                    Dim nowTicks As Long = DateTime.UtcNow.Ticks
                    ' After the first five rows, a report goes out every 50 rows only if 2,000,000
                    ' ticks (200 ms) have passed since the last one. The final row is always
                    ' reported.
                    If filasEjecutadas = totalFilas OrElse
                       filasEjecutadas <= 5 OrElse
                       ((filasEjecutadas Mod 50) = 0 AndAlso (nowTicks - ultimoReportProgreso) >= 2000000L) Then
                        ultimoReportProgreso = nowTicks
                        progreso.Report(New LorneRelProgresoFilas With {
                            .Actual = filasEjecutadas,
                            .Total = totalFilas,
                            .Etapa = "Fase 2: ejecución DML " & filasEjecutadas.ToString(Globalization.CultureInfo.InvariantCulture) & "/" & totalFilas.ToString(Globalization.CultureInfo.InvariantCulture)
                        })
                    End If
                End If
            Next

            ' Only a local transaction is committed. An error that EsErrorTransaccionDesechada
            ' recognizes is logged and ignored; any other error goes to the outer Catch.
            If crearTransaccionLocal Then
                Try
                    If tx IsNot Nothing AndAlso tx.Connection IsNot Nothing Then
                        tx.Commit()
                    End If
                Catch ex As Exception
                    If Not EsErrorTransaccionDesechada(ex) Then Throw
                    If log IsNot Nothing Then log.Invoke("WARNING: la transacción DML ya estaba desechada al cerrar fase 2; se continúa con sincronización final.")
                End Try
            End If

            Dim hookInicialTransaccionExterna As MySqlTransaction = Nothing
            ' The sync helpers run inside the external transaction when one was supplied. After a
            ' local commit they get Nothing instead.
            If Not crearTransaccionLocal AndAlso tx IsNot Nothing AndAlso tx.Connection IsNot Nothing Then
                ' Si la fase 2 usa una transacción externa, se sincroniza en la misma transacción.
                hookInicialTransaccionExterna = tx
            End If
            Try
                AsegurarEstadosInicialesImportadorPorAsunto(hookInicialTransaccionExterna, log)
            Catch ex As Exception
                If log IsNot Nothing Then log.Invoke("WARNING: no se pudo sincronizar estados iniciales al final de fase 2: " & ex.Message)
            End Try
            Try
                AsegurarCaracteristicasGeneralesImportadorPorAsunto(hookInicialTransaccionExterna, log)
            Catch ex As Exception
                If log IsNot Nothing Then log.Invoke("WARNING: no se pudo sincronizar características generales al final de fase 2: " & ex.Message)
            End Try
            Try
                AsegurarProduccionUnionImportadorPorAsunto(hookInicialTransaccionExterna, log)
            Catch ex As Exception
                If log IsNot Nothing Then log.Invoke("WARNING: no se pudo sincronizar producción de uniones al final de fase 2: " & ex.Message)
            End Try

            ' Unlike the no-DML path, the extras here receive Nothing for the transaction even
            ' when an external one is in use.
            If Not EjecutarExtrasFase2PostDml(idFicheroDml, Nothing, log) Then
                Return False
            End If
            If log IsNot Nothing Then log.Invoke("Fase 2: ejecución DML finalizada correctamente.")

            Return True
        Catch ex As Exception
            ' Only a local transaction is rolled back. A rollback error is passed to
            ' EsErrorTransaccionDesechada and otherwise swallowed, so UltimoError keeps the
            ' original message.
            If crearTransaccionLocal AndAlso tx IsNot Nothing Then
                Try
                    If tx.Connection IsNot Nothing Then tx.Rollback()
                Catch rbEx As Exception
                    EsErrorTransaccionDesechada(rbEx)
                End Try
            End If
            UltimoError = ex.Message
            If log IsNot Nothing Then log.Invoke("Fase 2: error en ejecución DML: " & ex.Message)
            Return False
        Finally
            ' Resuming auto-close is best effort; any error from it is ignored so it cannot hide
            ' the result.
            If autoClosePaused Then
                Try
                    _cnx.ReanudarAutoCierreConexion()
                Catch
                End Try
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the value of accion. If accion throws while auto-close is suspended, it resumes
    ''' auto-close first, ignoring any error from that. It then rethrows with Throw, which keeps the
    ''' original stack trace.
    ''' </summary>
    Private Function EjecutarReanudandoAutoCierreSiFalla(Of T)(accion As Func(Of T), autoClosePaused As Boolean) As T
        Try
            Return accion()
        Catch
            If autoClosePaused Then
                Try
                    _cnx.ReanudarAutoCierreConexion()
                Catch
                End Try
            End If
            Throw
        End Try
    End Function

End Class
