' Copies a file's breakdown rows into a per-file control table in primary-key batches, and builds
' a SQL script that fills an ids table from those control rows and matches its empty id_* columns
' against source tables using dictionary rules. It also splits multi-statement SQL, and builds SQL
' filter fragments and in-memory lookups that leave out WDUMP rows whose revision is cancelled or
' whose union was deleted in the database. Failures are reported by returning False or "" with a
' message in UltimoError, and the optional transaction is passed to every command. The generated
' script reads the file's rows from the control table, so it only covers rows that
' SincronizarTablaControlCsvPorAsunto has already copied there.
Imports System.Text
Imports MySqlConnector

Partial Public Class importacion_datos_cliente

    ''' <summary>
    ''' Rellena la tabla de control csv del fichero a partir de las filas del desglose.
    ''' Devuelve True si la sincronización fue correcta; False si hay error o la tabla de destino no existe.
    ''' </summary>
    Public Function SincronizarTablaControlCsvPorAsunto(idFichero As Long, Optional trans As MySqlTransaction = Nothing) As Boolean
        ' Cleared first so that a later False result carries only this run's message; the failure
        ' paths below write their own text.
        UltimoError = ""
        ' Runs before the table names are resolved and before idFichero is checked, so it is
        ' called even for a non-positive id.
        SincronizarTipoFicheroImportacionDesdeIdFichero(idFichero, trans)
        Dim tablaControl As String = ""
        Dim tablaIds As String = ""
        ' The names come back through the two variables; if resolution fails, the method returns
        ' False without setting a message of its own.
        If Not ObtenerNombresTablasControlImportacion(tablaControl, tablaIds, trans) Then Return False
        If idFichero <= 0 Then
            UltimoError = "id_fichero no válido para sincronizar la tabla de control csv."
            Return False
        End If
        Try
            _cnx.AbrirConexion(True)
        Catch ex As Exception
            UltimoError = "Conexión: " & ex.Message
            Return False
        End Try

        ' In fast mode nothing is copied: the call succeeds only if the control table already
        ' holds at least one row for this file, and a count of 0 turns into a diagnostic failure.
        If UsarNuevoProcesoControlIdsRapido Then
            Try
                Dim sqlCountIds As String = "SELECT COUNT(*) FROM `" & tablaControl & "` WHERE `id_fichero` = @id"
                Using cmd As MySqlCommand = CrearComando(sqlCountIds, trans)
                    cmd.Parameters.AddWithValue("@id", idFichero)
                    Dim nIds As Long = Convert.ToInt64(cmd.ExecuteScalar(), System.Globalization.CultureInfo.InvariantCulture)
                    If nIds > 0 Then Return True
                End Using
            Catch ex As Exception
                UltimoError = "Sincronizar tabla de control csv (" & tablaControl & "): " & ex.Message
                Return False
            End Try

            ' A blank type code for the file falls back to CodTipoFicheroImportacion before
            ' checking whether staging rows sit under another type.
            Dim codTipoFichero As String = ObtenerCodTipoFicheroPorIdFichero(idFichero, trans)
            Dim avisoTipoStaging As String = MensajeFilasStagingEnOtroTipo(
                idFichero,
                If(String.IsNullOrWhiteSpace(codTipoFichero), CodTipoFicheroImportacion, codTipoFichero),
                trans)
            ' The re-import hint is appended only when avisoTipoStaging is non-empty, so the plain
            ' "no rows" message stays short when there is no type mismatch.
            UltimoError = "Sincronizar tabla de control csv (" & tablaControl & "): no hay filas para el id_fichero " &
                          idFichero.ToString(System.Globalization.CultureInfo.InvariantCulture) & " en modo rápido." &
                          avisoTipoStaging &
                          If(avisoTipoStaging.Length > 0, " Reimporte fase 1 con el tipo correcto (WDUMP/SDUMP).", "")
            Return False
        End If

        Try
            Dim esq = EsquemaActual()
            If Not ExisteTabla(esq, tablaControl, trans) Then
                UltimoError = "No existe la tabla de control csv: " & tablaControl
                Return False
            End If
            ' Column names are later concatenated into the INSERT ... SELECT, so each dictionary
            ' column is kept only if it exists in both the control table and TablaDesglose. For
            ' example, dictionary A,B,C with control A,B and breakdown B,C copies only B.
            Dim colPkDesglose As String = ObtenerColumnaPkDesgloseFichero(esq, trans)
            Dim columnasCsv = CargarColumnasTablaCsvDesdeDiccionario(trans, Nothing)
            Dim columnasMapeadas As New List(Of String)()
            For Each c In columnasCsv
                If ExisteColumnaEnTabla(esq, tablaControl, c, trans) AndAlso ExisteColumnaEnTabla(esq, TablaDesglose, c, trans) Then
                    columnasMapeadas.Add(c)
                End If
            Next
            Const filasPorLoteSync As Integer = FilasPorLoteSincronizarControlCsv
            ' IFNULL turns "no rows for the file" into 0.
            Dim sqlPkMax As String = "SELECT IFNULL(MAX(d.`" & colPkDesglose & "`),0) FROM `" & TablaDesglose & "` d WHERE d.`id_fichero` = @id"
            Dim pkMaxFichero As Long = 0
            Using cmdPk As MySqlCommand = CrearComando(sqlPkMax, trans)
                cmdPk.Parameters.AddWithValue("@id", idFichero)
                Dim oPk = cmdPk.ExecuteScalar()
                If oPk IsNot Nothing AndAlso oPk IsNot DBNull.Value Then
                    pkMaxFichero = Convert.ToInt64(oPk, System.Globalization.CultureInfo.InvariantCulture)
                End If
            End Using
            ' With no breakdown rows, the method returns before the delete, so control rows
            ' already stored for the file are left untouched.
            If pkMaxFichero <= 0 Then Return True

            ' The inner query takes the next filasPorLoteSync keys after @last in ascending order,
            ' and the outer MAX gives the batch's upper bound. With keys 1..2500 and a batch size
            ' of 1000, the bounds are 1000, 2000 and 2500. Gaps in the keys still give at most
            ' 1000 rows, because the range (@last, @fin] contains exactly those keys.
            Dim sqlMaxPkLote As String = "SELECT IFNULL(MAX(x.`" & colPkDesglose & "`),0) FROM (" &
                "SELECT d.`" & colPkDesglose & "` FROM `" & TablaDesglose & "` d " &
                "WHERE d.`id_fichero` = @id AND d.`" & colPkDesglose & "` > @last " &
                "ORDER BY d.`" & colPkDesglose & "` ASC LIMIT " & filasPorLoteSync.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") x"
            ' The file's rows are deleted before reinserting, so a rerun replaces the rows instead
            ' of duplicating them.
            Dim sqlDeleteFichero As String = "DELETE FROM `" & tablaControl & "` WHERE `id_fichero` = @id"
            Dim intentosBloqueo As Integer = 0
            While True
                Try
                    Using cmdDel As MySqlCommand = CrearComando(sqlDeleteFichero, trans)
                        cmdDel.Parameters.AddWithValue("@id", idFichero)
                        ' A negative configured timeout leaves the command's default timeout in
                        ' place.
                        If TimeoutSegundosSincronizarControlCsv >= 0 Then cmdDel.CommandTimeout = TimeoutSegundosSincronizarControlCsv
                        cmdDel.ExecuteNonQuery()
                    End Using
                    Exit While
                Catch exBlk As Exception
                    ' Only lock errors are retried. The attempt counter allows four retries, five
                    ' attempts in all, each waiting the configured delay times the attempt number
                    ' (1x, 2x, 3x, 4x). The fifth failure is rethrown to the outer catch.
                    If Not EsErrorBloqueoMySql(exBlk) Then Throw
                    intentosBloqueo += 1
                    If intentosBloqueo > 4 Then Throw
                    System.Threading.Thread.Sleep(EsperaMsReintentoBloqueoSincronizarControlCsv * intentosBloqueo)
                    ' The reconnect is best-effort: its errors are swallowed, so the next attempt
                    ' surfaces any real connection problem.
                    Try
                        _cnx.AbrirConexion(True)
                    Catch
                    End Try
                End Try
            End While

            ' Built once and reused for every batch. The three fixed columns (the breakdown key
            ' into ColValoresIdDesgloseCsv, the file id and the line number) come first, then the
            ' mapped columns in the same order on both the INSERT and SELECT sides, so positions
            ' line up.
            Dim sqlInsLote As New StringBuilder()
            sqlInsLote.Append("INSERT INTO `").Append(tablaControl).Append("` (`").Append(ColValoresIdDesgloseCsv).Append("`, `").Append(ColDesgloseIdFichero).Append("`, `").Append(ColDesgloseNumLinea).Append("`")
            For Each c In columnasMapeadas
                sqlInsLote.Append(", `").Append(c).Append("`")
            Next
            sqlInsLote.Append(") SELECT d.`").Append(colPkDesglose).Append("`, d.`").Append(ColDesgloseIdFichero).Append("`, d.`").Append(ColDesgloseNumLinea).Append("`")
            For Each c In columnasMapeadas
                sqlInsLote.Append(", d.`").Append(c).Append("`")
            Next
            sqlInsLote.Append(" FROM `").Append(TablaDesglose).Append("` d ")
            sqlInsLote.Append("WHERE d.`").Append(ColDesgloseIdFichero).Append("` = @id AND d.`").Append(colPkDesglose).Append("` > @last AND d.`").Append(colPkDesglose).Append("` <= @fin")
            Dim lastPkInsertado As Long = 0
            ' Rows added to the breakdown after pkMaxFichero was read lie beyond this bound and
            ' are not copied.
            While lastPkInsertado < pkMaxFichero
                Dim maxPkLote As Long = 0
                Using cmdRange As MySqlCommand = CrearComando(sqlMaxPkLote, trans)
                    cmdRange.Parameters.AddWithValue("@id", idFichero)
                    cmdRange.Parameters.AddWithValue("@last", lastPkInsertado)
                    Dim oMax = cmdRange.ExecuteScalar()
                    If oMax IsNot Nothing AndAlso oMax IsNot DBNull.Value Then
                        maxPkLote = Convert.ToInt64(oMax, System.Globalization.CultureInfo.InvariantCulture)
                    End If
                End Using
                ' Stops if no key exists above the last copied one, for example when rows
                ' disappear between queries, which avoids an endless loop.
                If maxPkLote <= lastPkInsertado Then Exit While

                ' Each batch gets the same lock-retry policy as the delete, with its own counter,
                ' so one batch's retries don't use up the next batch's budget.
                Dim intentosInsert As Integer = 0
                While True
                    Try
                        Using cmd As MySqlCommand = CrearComando(sqlInsLote.ToString(), trans)
                            cmd.Parameters.AddWithValue("@id", idFichero)
                            cmd.Parameters.AddWithValue("@last", lastPkInsertado)
                            cmd.Parameters.AddWithValue("@fin", maxPkLote)
                            If TimeoutSegundosSincronizarControlCsv >= 0 Then cmd.CommandTimeout = TimeoutSegundosSincronizarControlCsv
                            cmd.ExecuteNonQuery()
                        End Using
                        Exit While
                    Catch exIns As Exception
                        If Not EsErrorBloqueoMySql(exIns) Then Throw
                        intentosInsert += 1
                        If intentosInsert > 4 Then Throw
                        System.Threading.Thread.Sleep(EsperaMsReintentoBloqueoSincronizarControlCsv * intentosInsert)
                        Try
                            _cnx.AbrirConexion(True)
                        Catch
                        End Try
                    End Try
                End While
                ' Advancing to the batch's real maximum key means the next range starts just after
                ' it.
                lastPkInsertado = maxPkLote
            End While
            Return True
        Catch ex As Exception
            UltimoError = "Sincronizar tabla de control csv (" & tablaControl & "): " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Answers whether any ids-table row joins a control row of this file. A bad id, unresolved
    ''' names, a failed connection, missing tables or columns, or a query error all give False
    ''' instead of an exception.
    ''' </summary>
    Private Function TieneFilasTablaIdsParaFichero(idFichero As Long, Optional trans As MySqlTransaction = Nothing) As Boolean
        If idFichero <= 0 Then Return False
        Dim tablaControl As String = ""
        Dim tablaIds As String = ""
        If Not ObtenerNombresTablasControlImportacion(tablaControl, tablaIds, trans) Then Return False
        Try
            _cnx.AbrirConexion(True)
        Catch
            Return False
        End Try

        Try
            Dim esq = EsquemaActual()
            If Not ExisteTabla(esq, tablaControl, trans) OrElse Not ExisteTabla(esq, tablaIds, trans) Then
                Return False
            End If
            If Not ExisteColumnaEnTabla(esq, tablaControl, ColDesgloseIdFichero, trans) OrElse
               Not ExisteColumnaEnTabla(esq, tablaControl, ColValoresIdDesgloseCsv, trans) OrElse
               Not ExisteColumnaEnTabla(esq, tablaIds, ColValoresIdDesgloseCsv, trans) Then
                Return False
            End If
            ' LIMIT 1 stops at the first match, since only existence matters.
            Dim sqlExists As String =
                "SELECT 1 FROM `" & tablaIds & "` d " &
                "INNER JOIN `" & tablaControl & "` c ON c.`id_desglose_csv` = d.`id_desglose_csv` " &
                "WHERE c.`id_fichero` = @id LIMIT 1"
            Using cmd As MySqlCommand = CrearComando(sqlExists, trans)
                cmd.Parameters.AddWithValue("@id", idFichero)
                Dim o = cmd.ExecuteScalar()
                Return (o IsNot Nothing AndAlso o IsNot DBNull.Value)
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Genera SQL auditable para rellenar tabla ids:
    ''' 1) inserta filas de ids desde csv (sin borrar),
    ''' 2) casa id_* vacíos desde dump usando sólo reglas explícitas del diccionario.
    ''' </summary>
    Public Function GenerarSqlCasamientoIdsPorDiccionarioAsunto(idFichero As Long, Optional trans As MySqlTransaction = Nothing) As String
        ' Returns script text without running it. On failure it returns "" and usually sets
        ' UltimoError. The file id is written into the script as an invariant-culture literal, so
        ' the script stands alone without parameters.
        UltimoError = ""
        Dim tablaControl As String = ""
        Dim tablaIds As String = ""
        If Not ObtenerNombresTablasControlImportacion(tablaControl, tablaIds, trans) Then Return ""
        If idFichero <= 0 Then
            UltimoError = "id_fichero no válido para generar SQL de casamiento."
            Return ""
        End If

        Dim ctx As LorneRelMapeoCargaContexto = CargarContextoMapeo(True, True, trans, False)
        ' A missing context or an empty mapping keeps any message set during loading and only
        ' supplies a default when none was set.
        If ctx Is Nothing OrElse ctx.DestinosPorCampo Is Nothing OrElse ctx.DestinosPorCampo.Count = 0 Then
            If String.IsNullOrWhiteSpace(UltimoError) Then UltimoError = "No hay mapeo de diccionario para generar SQL de casamiento."
            Return ""
        End If

        ' Referencias id_* en la misma diccionario para resolver FiltroCampo1 auxiliar.
        Dim refIdDic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' For each CSV field, the first destination that names an ids column wins and later ones
        ' are ignored. If field X maps to id_a and then id_b, refIdDic(X) is id_a. This lets a
        ' filter refer to another field's ids column.
        For Each kv In ctx.DestinosPorCampo
            If kv.Value Is Nothing Then Continue For
            For Each dst In kv.Value
                If dst Is Nothing OrElse String.IsNullOrWhiteSpace(dst.CampoTablaIds) Then Continue For
                If Not refIdDic.ContainsKey(kv.Key) Then refIdDic(kv.Key) = dst.CampoTablaIds
            Next
        Next

        Dim s As New StringBuilder()
        s.AppendLine("-- SQL generado desde diccionario dodoM_import_diccionario")
        s.AppendLine("-- 1) Asegurar fila en tabla ids por cada fila csv del fichero")
        ' INSERT IGNORE skips rows that collide with an existing key instead of aborting, so the
        ' script can be rerun after new control rows appear.
        s.Append("INSERT IGNORE INTO `").Append(tablaIds).Append("` (`").Append(ColValoresIdDesgloseCsv).Append("`)").AppendLine()
        s.Append("SELECT o.`").Append(ColValoresIdDesgloseCsv).Append("` FROM `").Append(tablaControl).Append("` o WHERE o.`").Append(ColDesgloseIdFichero).Append("` = ").Append(idFichero.ToString(System.Globalization.CultureInfo.InvariantCulture)).AppendLine(";")
        s.AppendLine()

        ' The dedupe key includes the filter text, so the same mapping with different filters
        ' still produces separate UPDATEs, while exact repeats are written once.
        Dim visto As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each kv In ctx.DestinosPorCampo
            Dim campoCsv = If(kv.Key, "").Trim()
            If campoCsv.Length = 0 Then Continue For
            ' Names are concatenated into the script, so a field or destination identifier that
            ' fails EsIdentificadorSqlSeguro silently drops that mapping rather than aborting the
            ' whole script.
            Dim campoCsvSan = SanearNombreColumnaMysql(campoCsv)
            If Not EsIdentificadorSqlSeguro(campoCsvSan) Then Continue For
            If kv.Value Is Nothing Then Continue For

            For Each dst In kv.Value
                If dst Is Nothing Then Continue For
                If String.IsNullOrWhiteSpace(dst.TablaOrigen) OrElse String.IsNullOrWhiteSpace(dst.CampoLectura) OrElse String.IsNullOrWhiteSpace(dst.CampoId) OrElse String.IsNullOrWhiteSpace(dst.CampoTablaIds) Then Continue For
                If Not EsIdentificadorSqlSeguro(dst.TablaOrigen) OrElse Not EsIdentificadorSqlSeguro(dst.CampoLectura) OrElse Not EsIdentificadorSqlSeguro(dst.CampoId) OrElse Not EsIdentificadorSqlSeguro(dst.CampoTablaIds) Then Continue For

                Dim filtroExtra As String = ""
                ' The extra join condition is added only when all five checks pass; otherwise the
                ' match uses the read column alone. For example, FiltroCampo1 id_obra with
                ' refIdDic(Obra) = id_obra_ids gives " AND src.`id_obra` = ids.`id_obra_ids`".
                If Not String.IsNullOrWhiteSpace(dst.FiltroCampo1) AndAlso _
                   Not String.IsNullOrWhiteSpace(dst.FiltroRefCampo) AndAlso _
                   EsIdentificadorSqlSeguro(dst.FiltroCampo1) AndAlso _
                   refIdDic.ContainsKey(dst.FiltroRefCampo) AndAlso _
                   EsIdentificadorSqlSeguro(refIdDic(dst.FiltroRefCampo)) Then
                    filtroExtra = " AND src.`" & dst.FiltroCampo1 & "` = ids.`" & refIdDic(dst.FiltroRefCampo) & "`"
                End If

                Dim key = dst.TablaOrigen & "|" & dst.CampoLectura & "|" & dst.CampoId & "|" & dst.CampoTablaIds & "|" & campoCsvSan & "|" & filtroExtra
                If visto.Contains(key) Then Continue For
                visto.Add(key)

                s.Append("-- Casar ").Append(dst.CampoTablaIds).Append(" desde ").Append(dst.TablaOrigen).Append(".").Append(dst.CampoId).AppendLine()
                s.Append("UPDATE `").Append(tablaIds).Append("` ids").AppendLine()
                ' The IS NULL condition in the join means only empty ids columns are filled;
                ' values already matched are never overwritten by a later run.
                s.Append("INNER JOIN `").Append(tablaControl).Append("` o ON o.`").Append(ColValoresIdDesgloseCsv).Append("` = ids.`").Append(ColValoresIdDesgloseCsv).Append("` AND o.`").Append(ColDesgloseIdFichero).Append("` = ").Append(idFichero.ToString(System.Globalization.CultureInfo.InvariantCulture)).Append(" AND ids.`").Append(dst.CampoTablaIds).Append("` IS NULL").AppendLine()
                s.Append("INNER JOIN `").Append(dst.TablaOrigen).Append("` src ON src.`").Append(dst.CampoLectura).Append("` = o.`").Append(campoCsvSan).Append("`").Append(filtroExtra).AppendLine()
                s.Append("SET ids.`").Append(dst.CampoTablaIds).Append("` = src.`").Append(dst.CampoId).Append("`").AppendLine()
                ' Null or empty CSV values are skipped, so blanks are never matched against a
                ' source row.
                s.Append("WHERE o.`").Append(campoCsvSan).Append("` IS NOT NULL AND o.`").Append(campoCsvSan).Append("` <> '';").AppendLine().AppendLine()
            Next
        Next

        Return s.ToString()
    End Function

    ''' <summary>
    ''' Divide SQL multi-statement en sentencias individuales (separador ;).
    ''' No divide ';' dentro de cadenas entre comillas simples/dobles.
    ''' </summary>
    Private Shared Function PartirSentenciasSqlBasicas(sql As String) As List(Of String)
        ' Quote state is toggled character by character, and a semicolon splits only outside both
        ' kinds of quote. For example, "a';'b; c" gives "a';'b" and "c". A doubled quote toggles
        ' twice and leaves the state unchanged. Empty statements are dropped, and a final
        ' statement without ";" is still returned.
        Dim res As New List(Of String)()
        If String.IsNullOrWhiteSpace(sql) Then Return res
        Dim sb As New StringBuilder()
        Dim inSingle As Boolean = False
        Dim inDouble As Boolean = False
        For i = 0 To sql.Length - 1
            Dim ch = sql(i)
            If ch = "'"c AndAlso Not inDouble Then
                inSingle = Not inSingle
                sb.Append(ch)
                Continue For
            End If
            If ch = """"c AndAlso Not inSingle Then
                inDouble = Not inDouble
                sb.Append(ch)
                Continue For
            End If
            If ch = ";"c AndAlso Not inSingle AndAlso Not inDouble Then
                Dim st = sb.ToString().Trim()
                If st.Length > 0 Then res.Add(st)
                sb.Clear()
                Continue For
            End If
            sb.Append(ch)
        Next
        Dim tail = sb.ToString().Trim()
        If tail.Length > 0 Then res.Add(tail)
        Return res
    End Function

    ''' <summary>
    ''' Segmentos de control_ids tras fase 1 según flags de auditoría.
    ''' Completo: inserta maestros y casa ids (comportamiento por defecto).
    ''' SoloCasamiento: solo casamiento vía diccionario; sin insert masivo en maestros (auditoría de conflictos).
    ''' </summary>
    Private Function ResolverSegmentoControlIdsTrasFase1() As ControlIdsSegmentoEjecucion
        ' In both branches PosponerInsertMaestrosControlIdsHastaConflictos alone decides the
        ' result: True gives SoloCasamiento, False gives Completo.
        If SoloGenerarSqlControlIdsTrasFase1 Then
            If PosponerInsertMaestrosControlIdsHastaConflictos Then
                Return ControlIdsSegmentoEjecucion.SoloCasamiento
            End If
            Return ControlIdsSegmentoEjecucion.Completo
        End If

        If PosponerInsertMaestrosControlIdsHastaConflictos Then
            Return ControlIdsSegmentoEjecucion.SoloCasamiento
        End If

        Return ControlIdsSegmentoEjecucion.Completo
    End Function

    ''' <summary>
    ''' Excluye desgloses con conflicto de revisión cancelada (Revision_Status=cancelled en WDUMP)
    ''' o de unión eliminada en BD, sea cual sea su estado.
    ''' </summary>
    Private Function ConstruirFiltroSqlExcluirDesglosesExclusionWdump(idFichero As Long, aliasCsv As String, Optional trans As MySqlTransaction = Nothing) As String
        ' Returns a fragment that starts with " AND" so it can be appended to an existing WHERE.
        ' It is empty for a non-positive id, an SDUMP import or an unresolved conflicts table.
        ' These two conflict types exclude a row whatever its estado.
        If idFichero <= 0 OrElse EsTipoFicheroSdumpImportacion() Then Return ""
        Dim [alias] As String = If(String.IsNullOrWhiteSpace(aliasCsv), "o", aliasCsv.Trim())
        Dim tablaConf As String = ObtenerNombreTablaConflictosImportacion(trans)
        If String.IsNullOrWhiteSpace(tablaConf) Then Return ""
        Return " AND NOT EXISTS (SELECT 1 FROM `" & tablaConf & "` cf WHERE cf.`id_fichero`=" &
               idFichero.ToString(System.Globalization.CultureInfo.InvariantCulture) &
               " AND cf.`id_desglose_csv`=" & [alias] & ".`id_desglose_csv` AND cf.`tipo_conflicto` IN " &
               "('REVISION_CANCELADA','UNION_ELIMINADA_BD'))"
    End Function
    ''' <summary>
    ''' Excluye desgloses según el estado de sus conflictos:
    ''' SOLO_EN_EXCEL/CLAVE_DUPLICADA con estado PENDIENTE → no importar.
    ''' REVISION_CANCELADA/UNION_ELIMINADA_BD con estado PENDIENTE/IGNORADO → no reimportar.
    ''' </summary>
    Private Function ConstruirFiltroSqlControlIdsRespetandoConflictos(idFichero As Long, aliasCsv As String) As String
        ' Unlike the previous filter, this one is not limited to WDUMP and looks up the table
        ' without the caller's transaction. Estado matters here: a SOLO_EN_EXCEL conflict in any
        ' state other than PENDIENTE is let through, while a REVISION_CANCELADA one marked
        ' IGNORADO still excludes the row.
        If idFichero <= 0 Then Return ""
        Dim [alias] As String = If(String.IsNullOrWhiteSpace(aliasCsv), "o", aliasCsv.Trim())
        Dim tablaConf As String = ObtenerNombreTablaConflictosImportacion(Nothing)
        If String.IsNullOrWhiteSpace(tablaConf) Then Return ""
        Return " AND NOT EXISTS (SELECT 1 FROM `" & tablaConf & "` cf WHERE cf.`id_fichero`=" &
               idFichero.ToString(System.Globalization.CultureInfo.InvariantCulture) &
               " AND cf.`id_desglose_csv`=" & [alias] & ".`id_desglose_csv` AND (" &
               "(cf.`tipo_conflicto` IN ('SOLO_EN_EXCEL','CLAVE_DUPLICADA') AND cf.`estado`='PENDIENTE') OR " &
               "(cf.`tipo_conflicto` IN ('REVISION_CANCELADA','UNION_ELIMINADA_BD') AND cf.`estado` IN ('PENDIENTE','IGNORADO'))))"
    End Function
    Private Function TablaCsvTieneRevisionStatusWdump(tablaCsv As String, trans As MySqlTransaction) As Boolean
        ' Invalid names return False before any schema lookup.
        If String.IsNullOrWhiteSpace(tablaCsv) OrElse Not EsIdentificadorSqlSeguro(tablaCsv) Then Return False
        Return ExisteColumnaEnTabla(EsquemaActual(), tablaCsv, ColRevisionStatusWdump, trans)
    End Function

    ''' <summary>
    ''' Null becomes '' and fails the test. Trimming and upper-casing accept both spellings, so "
    ''' Cancelled " matches.
    ''' </summary>
    Private Shared Function SqlExprRevisionStatusCanceladaWdump(aliasCsv As String) As String
        Dim aliasN As String = If(String.IsNullOrWhiteSpace(aliasCsv), "o", aliasCsv.Trim())
        Return "UPPER(TRIM(IFNULL(" & aliasN & ".`" & ColRevisionStatusWdump & "`, ''))) IN ('CANCELLED','CANCELED')"
    End Function

    ''' <summary>
    ''' Rows with a NULL status are kept, because the expression is false for them and NOT makes it
    ''' true. The filter is empty for SDUMP or when the table has no status column.
    ''' </summary>
    Private Function ConstruirFiltroSqlExcluirRevisionCanceladaWdump(aliasCsv As String, tablaCsv As String, trans As MySqlTransaction) As String
        If EsTipoFicheroSdumpImportacion() Then Return ""
        If Not TablaCsvTieneRevisionStatusWdump(tablaCsv, trans) Then Return ""
        Return " AND NOT (" & SqlExprRevisionStatusCanceladaWdump(aliasCsv) & ")"
    End Function

    Private Function ConstruirFiltroSqlExcluirUnionEliminadaBdWdump(aliasCsv As String,
                                                                    colIsoCsv As String,
                                                                    colWeldCsv As String) As String
        ' SDUMP imports get no union-block filter; otherwise the fragment comes from
        ' LorneRelWdumpUnionBloqueo with the given alias and key columns.
        If EsTipoFicheroSdumpImportacion() Then Return ""
        Return LorneRelWdumpUnionBloqueo.SqlFiltroExcluirBloqueoWdumpActivo(_asunto, aliasCsv, colIsoCsv, colWeldCsv)
    End Function

    ''' <summary>
    ''' Combines the cancelled-revision filter with the conflict-state filter, and the latter is
    ''' added only for a positive id. For an SDUMP file only the conflict filter remains, since the
    ''' first part returns "".
    ''' </summary>
    Private Function ConstruirFiltroSqlFilasImportablesWdump(idFichero As Long, aliasCsv As String, tablaCsv As String, Optional trans As MySqlTransaction = Nothing) As String
        Dim sb As New StringBuilder()
        sb.Append(ConstruirFiltroSqlExcluirRevisionCanceladaWdump(aliasCsv, tablaCsv, trans))
        If idFichero > 0 Then
            sb.Append(ConstruirFiltroSqlControlIdsRespetandoConflictos(idFichero, aliasCsv))
        End If
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Maps each breakdown id to its trimmed status, with "" for NULL. The map is empty when the id
    ''' or table is invalid or the column is missing, and a repeated id keeps the last status read.
    ''' </summary>
    Private Function CargarRevisionStatusPorDesgloseFichero(idFichero As Long, tablaCsv As String, trans As MySqlTransaction) As Dictionary(Of Long, String)
        Dim res As New Dictionary(Of Long, String)()
        If idFichero <= 0 OrElse String.IsNullOrWhiteSpace(tablaCsv) Then Return res
        If Not TablaCsvTieneRevisionStatusWdump(tablaCsv, trans) Then Return res
        Dim sql As String =
            "SELECT `" & ColValoresIdDesgloseCsv & "`, `" & ColRevisionStatusWdump & "` AS rev " &
            "FROM `" & tablaCsv & "` WHERE `" & ColDesgloseIdFichero & "`=@id;"
        Using cmd As MySqlCommand = CrearComando(sql, trans)
            cmd.Parameters.AddWithValue("@id", idFichero)
            Using rdr = cmd.ExecuteReader()
                While rdr.Read()
                    Dim idDes As Long = Convert.ToInt64(rdr(ColValoresIdDesgloseCsv), System.Globalization.CultureInfo.InvariantCulture)
                    Dim estado As String = If(rdr.IsDBNull(rdr.GetOrdinal("rev")), "", Convert.ToString(rdr("rev"), System.Globalization.CultureInfo.InvariantCulture).Trim())
                    res(idDes) = estado
                End While
            End Using
        End Using
        Return res
    End Function
    ''' <summary>
    ''' Prefers recorded UNION_ELIMINADA_BD conflicts in any estado when the conflicts table exists,
    ''' and then returns without the block join, even if that table yields no rows. Only when the
    ''' table is absent does it join the CSV table to active WDUMP blocks on the two import key
    ''' columns.
    ''' </summary>
    Private Function CargarDesglosesUnionEliminadaBd(idFichero As Long, _
                                                     tablaCsv As String, _
                                                     trans As MySqlTransaction) As HashSet(Of Long)
        Dim res As New HashSet(Of Long)()
        If idFichero <= 0 OrElse EsTipoFicheroSdumpImportacion() OrElse String.IsNullOrWhiteSpace(tablaCsv) Then Return res
        Dim tablaConf As String = ObtenerNombreTablaConflictosImportacion(trans)
        If Not String.IsNullOrWhiteSpace(tablaConf) AndAlso ExisteTabla(EsquemaActual(), tablaConf, trans) Then
            Dim sqlConf As String =
                "SELECT DISTINCT `" & ColValoresIdDesgloseCsv & "` FROM `" & tablaConf & "` " &
                "WHERE `" & ColDesgloseIdFichero & "`=@id AND `tipo_conflicto`='UNION_ELIMINADA_BD' " &
                "AND `" & ColValoresIdDesgloseCsv & "` IS NOT NULL;"
            Using cmd As MySqlCommand = CrearComando(sqlConf, trans)
                cmd.Parameters.AddWithValue("@id", idFichero)
                Using rdr = cmd.ExecuteReader()
                    While rdr.Read()
                        res.Add(Convert.ToInt64(rdr(ColValoresIdDesgloseCsv), System.Globalization.CultureInfo.InvariantCulture))
                    End While
                End Using
            End Using
            Return res
        End If
        Dim colIsoCsv As String = ResolverColumnaCsvClaveImportacion(0)
        Dim colWeldCsv As String = ResolverColumnaCsvClaveImportacion(1)
        Dim sql As String =
            "SELECT DISTINCT c.`" & ColValoresIdDesgloseCsv & "` FROM `" & tablaCsv & "` c " &
            LorneRelWdumpUnionBloqueo.SqlInnerJoinBloqueoWdumpActivo(_asunto, "c", colIsoCsv, colWeldCsv, "b_wdump_blk") &
            "WHERE c.`" & ColDesgloseIdFichero & "`=@id;"
        Using cmd As MySqlCommand = CrearComando(sql, trans)
            cmd.Parameters.AddWithValue("@id", idFichero)
            Using rdr = cmd.ExecuteReader()
                While rdr.Read()
                    res.Add(Convert.ToInt64(rdr(ColValoresIdDesgloseCsv), System.Globalization.CultureInfo.InvariantCulture))
                End While
            End Using
        End Using
        Return res
    End Function
    Private Function EsDesgloseWdumpExcluidoImportacion(idDesglose As Long, _
                                                        cacheRevisionStatus As Dictionary(Of Long, String), _
                                                        desglosesUnionEliminada As HashSet(Of Long)) As Boolean
        ' Non-positive ids are never excluded. The cancelled-status check runs before the
        ' deleted-union check.
        If idDesglose <= 0 Then Return False
        If cacheRevisionStatus IsNot Nothing Then
            Dim estado As String = Nothing
            If cacheRevisionStatus.TryGetValue(idDesglose, estado) AndAlso EsRevisionStatusCanceladaLorneRel(estado) Then
                Return True
            End If
        End If
        If desglosesUnionEliminada IsNot Nothing AndAlso desglosesUnionEliminada.Contains(idDesglose) Then Return True
        Return False
    End Function
    Private Function MotivoExclusionDesgloseWdump(idDesglose As Long, _
                                                  cacheRevisionStatus As Dictionary(Of Long, String), _
                                                  desglosesUnionEliminada As HashSet(Of Long)) As String
        ' Checks run in the same order as EsDesgloseWdumpExcluidoImportacion, so the message names
        ' the reason that caused the exclusion. There is no guard on the id here, so an id
        ' matching neither rule gets the generic text.
        If cacheRevisionStatus IsNot Nothing Then
            Dim estado As String = Nothing
            If cacheRevisionStatus.TryGetValue(idDesglose, estado) AndAlso EsRevisionStatusCanceladaLorneRel(estado) Then
                Return "WDUMP Revision_Status=cancelled: no se importa ni se recrea la unión."
            End If
        End If
        If desglosesUnionEliminada IsNot Nothing AndAlso desglosesUnionEliminada.Contains(idDesglose) Then
            Return "Unión eliminada en BD (f_eliminar): no se recrea desde WDUMP."
        End If
        Return "Fila excluida de importación WDUMP."
    End Function

End Class
