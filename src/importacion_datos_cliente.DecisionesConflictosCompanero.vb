' Handles the conflict-review side of a spreadsheet import. Conflicts live in a table whose name
' is resolved at run time. Pending suggestions can be turned into decisions, and keep-database
' decisions are pushed into already built DML plans by stripping columns from UPDATE operations.
' Reviewers can list conflicts, run one stored solution statement after explicit confirmation, or
' export all stored statements to a script file. A worksheet exported as CSV is rewritten into a
' semicolon file with canonical headers before it enters the import, while schema helpers create
' or widen the conflict table and a repair query re-points rows whose union reference is gone.
Imports System.Globalization
Imports System.Text
Imports MySqlConnector

Partial Public Class importacion_datos_cliente

    ''' <summary>
    ''' Returns the number of columns removed from UPDATE operations. It returns 0 when the file id
    ''' is not positive, the plan list is null, the conflict table cannot be resolved or no
    ''' qualifying decision exists. On an exception it keeps the count reached so far and stores the
    ''' message in UltimoError. Plans are changed in place.
    ''' </summary>
    Public Function AplicarDecisionesConflictosImportacionAPlanes(
        idFichero As Long, planes As List(Of LorneRelPlanFilaImportacion)) As Integer

        If idFichero <= 0 OrElse planes Is Nothing Then Return 0
        UltimoError = ""
        Dim camposAjustados = 0
        Dim tablaConf = ObtenerNombreTablaConflictosImportacion(Nothing)
        If String.IsNullOrWhiteSpace(tablaConf) Then Return 0

        Try
            _cnx.AbrirConexion(True)
            ' The table is created or migrated before it is read, so the SELECT below does not
            ' fail on a first run or on an older schema.
            EnsureTablaConflictosImportacion(tablaConf, Nothing)

            ' Keys have the form id_desglose|tabla_destino|column and are compared without case;
            ' conflict row 42 on table t for column c becomes "42|t|c", which the plan loop
            ' rebuilds from each operation.
            Dim decisiones As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ' Only the three value-difference types are read; DECIDIDO and PENDIENTE rows are both
            ' included so an undecided row can still count through its suggestion.
            Dim sqlConf = "SELECT `id_desglose_csv`,`campo_diccionario`,`tabla_destino`,`columna_destino`,`decision_usuario`,`sugerencia`,`tipo_conflicto` " &
                          "FROM `" & tablaConf & "` WHERE `id_fichero`=@id AND `estado` IN ('DECIDIDO','PENDIENTE') " &
                          "AND `tipo_conflicto` IN ('BD_NULL_EXCEL_VALOR','VALORES_DISTINTOS','BD_VALOR_EXCEL_NULL');"
            Using cmdConf = CrearComando(sqlConf, Nothing)
                cmdConf.Parameters.AddWithValue("@id", idFichero)
                Using rd = cmdConf.ExecuteReader()
                    While rd.Read()
                        ' No rehacer nunca decisiones BD: en 2ª import siempre se conserva valor de BD.
                        Dim decFila = If(rd.IsDBNull(4), "", Convert.ToString(rd(4), CultureInfo.InvariantCulture).Trim().ToUpperInvariant())
                        ' A null suggestion is read as GANA_BD, so a row with neither decision nor
                        ' suggestion keeps the database value.
                        Dim sugerenciaFila = If(rd.IsDBNull(5), "GANA_BD", Convert.ToString(rd(5), CultureInfo.InvariantCulture).Trim().ToUpperInvariant())
                        ' A stored BD or CSV decision both mark the field as keep-database; EXCEL,
                        ' or a blank decision whose suggestion is anything other than GANA_BD, is
                        ' skipped.
                        Dim esDecisionBd = String.Equals(decFila, "BD", StringComparison.OrdinalIgnoreCase) OrElse
                                           String.Equals(decFila, "CSV", StringComparison.OrdinalIgnoreCase)
                        If Not esDecisionBd AndAlso
                           String.IsNullOrWhiteSpace(decFila) AndAlso
                           String.Equals(sugerenciaFila, "GANA_BD", StringComparison.OrdinalIgnoreCase) Then
                            esDecisionBd = True
                        End If
                        If Not esDecisionBd Then
                            Continue While
                        End If
                        ' The id is read by the column name held in ColValoresIdDesgloseCsv rather
                        ' than by position.
                        Dim idDesgloseConf = Convert.ToInt64(rd(ColValoresIdDesgloseCsv), CultureInfo.InvariantCulture)
                        ' columna_destino is preferred and campo_diccionario is the fallback, so
                        ' the key uses the same column name the plan stores in ColumnasValores.
                        Dim campo = If(rd.IsDBNull(3), "", Convert.ToString(rd(3), CultureInfo.InvariantCulture).Trim())
                        If campo.Length = 0 Then campo = If(rd.IsDBNull(1), "", Convert.ToString(rd(1), CultureInfo.InvariantCulture).Trim())
                        Dim tablaDestino = If(rd.IsDBNull(2), "", Convert.ToString(rd(2), CultureInfo.InvariantCulture).Trim())
                        ' Rows lacking any part of the key are dropped because they could never
                        ' match an operation.
                        If idDesgloseConf <= 0 OrElse campo.Length = 0 OrElse tablaDestino.Length = 0 Then Continue While
                        decisiones.Add(idDesgloseConf.ToString(CultureInfo.InvariantCulture) & "|" & tablaDestino & "|" & campo)
                    End While
                End Using
            End Using

            If decisiones.Count = 0 Then Return 0

            ' Only Update operations are touched; inserts and other operation types keep every
            ' column.
            For Each plan In planes
                If plan?.Operaciones Is Nothing Then Continue For
                For Each op In plan.Operaciones
                    If op Is Nothing OrElse op.ColumnasValores Is Nothing OrElse op.Tipo <> LorneRelTipoOperacionDml.Update Then Continue For

                    ' Keys are gathered first and removed after the loop because a dictionary
                    ' cannot be changed while it is being enumerated.
                    Dim aQuitar As New List(Of String)()
                    For Each kv In op.ColumnasValores
                        Dim campo = If(kv.Key, "").Trim()
                        If campo.Length = 0 Then Continue For
                        Dim decId As String = op.IdDesglose.ToString(CultureInfo.InvariantCulture) & "|" & op.TablaDestino & "|" & campo
                        ' The key column and the reference filter column are never removed, since
                        ' the UPDATE still needs them to locate its row even when their field has
                        ' a keep-database decision.
                        If decisiones.Contains(decId) AndAlso
                           Not String.Equals(campo, op.ColumnaClaveTabla, StringComparison.OrdinalIgnoreCase) AndAlso
                           Not String.Equals(campo, op.ColumnaFiltroReferenciaEnDestino, StringComparison.OrdinalIgnoreCase) Then
                            aQuitar.Add(kv.Key)
                        End If
                    Next
                    For Each q In aQuitar
                        op.ColumnasValores.Remove(q)
                        camposAjustados += 1
                    Next

                    ' An UPDATE left setting only its key or filter column would write nothing
                    ' new, so it becomes Ninguna; for example columns id and estado with estado
                    ' decided BD keep only id and the operation is disabled.
                    Dim hayCambioReal = False
                    For Each kv In op.ColumnasValores
                        Dim campo = If(kv.Key, "").Trim()
                        If campo.Length = 0 Then Continue For
                        If String.Equals(campo, op.ColumnaClaveTabla, StringComparison.OrdinalIgnoreCase) OrElse
                           String.Equals(campo, op.ColumnaFiltroReferenciaEnDestino, StringComparison.OrdinalIgnoreCase) Then Continue For
                        hayCambioReal = True
                        Exit For
                    Next
                    If Not hayCambioReal Then
                        op.Tipo = LorneRelTipoOperacionDml.Ninguna
                        op.Comentario = "Sin cambios tras decisiones pre-DML (se conserva valor BD)."
                    End If
                Next
            Next
        Catch ex As Exception
            UltimoError = $"Aplicar decisiones conflictos: {ex.Message}"
        End Try
        Return camposAjustados
    End Function

    ''' <summary>
    ''' Returns the sum of two different counts: conflict rows switched to DECIDIDO plus plan
    ''' columns removed by AplicarDecisionesConflictosImportacionAPlanes.
    ''' </summary>
    Public Function ConfirmarDecisionesConflictosImportacion(
        idFichero As Long,
        planes As List(Of LorneRelPlanFilaImportacion),
        Optional aplicarSugerenciasPendientes As Boolean = True
    ) As Integer

        UltimoError = ""
        If idFichero <= 0 Then Return 0
        Dim tabla = ObtenerNombreTablaConflictosImportacion(Nothing)
        If String.IsNullOrWhiteSpace(tabla) Then Return 0

        Dim aplicados = 0
        Try
            _cnx.AbrirConexion(True)
            ' Pending rows are decided first so the plan pass below reads their new
            ' decision_usuario: GANA_EXCEL becomes EXCEL, GANA_CSV becomes CSV, and GANA_BD, any
            ' other value or a null suggestion becomes BD, stamped with the current user and time.
            If aplicarSugerenciasPendientes Then
                Using cmdP = CrearComando(
                    $"UPDATE `{tabla}` SET `decision_usuario`=CASE `sugerencia` WHEN 'GANA_EXCEL' THEN 'EXCEL' WHEN 'GANA_CSV' THEN 'CSV' WHEN 'GANA_BD' THEN 'BD' ELSE 'BD' END, " &
                    "`estado`='DECIDIDO',`auth_decisor`=@auth,`f_decision`=NOW() WHERE `id_fichero`=@id AND `estado`='PENDIENTE';", Nothing)
                    cmdP.Parameters.AddWithValue("@id", idFichero)
                    cmdP.Parameters.AddWithValue("@auth", _auth_id)
                    aplicados += cmdP.ExecuteNonQuery()
                End Using
            End If

            ' The called method clears UltimoError on entry and catches its own errors, so a
            ' failure there leaves its message in UltimoError but never reaches this Catch or the
            ' import log.
            If planes IsNot Nothing Then
                aplicados += AplicarDecisionesConflictosImportacionAPlanes(idFichero, planes)
            End If
        Catch ex As Exception
            UltimoError = ex.Message
            RegistrarLogImportacion("CONFIRMAR_DECISIONES", Nothing, ex.Message, Nothing, idFichero)
        End Try
        Return aplicados
    End Function


    ''' <summary>
    ''' Delegates the whole workbook load to ProcesarExcelComoFicheroImportacion; the sheet name
    ''' defaults to WDUMP.
    ''' </summary>
    Public Function CargarExcelCompaneroWdump(
        rutaXlsx As String,
        Optional hojaExcel As String = "WDUMP",
        Optional progreso As IProgress(Of String) = Nothing
    ) As LorneRelCompaneroCargaResultado

        Return ProcesarExcelComoFicheroImportacion(
            rutaXlsx,
            hojaExcel,
            False,
            progreso, Nothing)
    End Function

    ''' <summary>
    ''' The id is passed on as the import file id to the shared conflict detection routine.
    ''' </summary>
    Public Function DetectarConflictosCompanero(idCompaneroCarga As Long,
                                                Optional progreso As IProgress(Of String) = Nothing) As Integer
        Return DetectarConflictosImportacion(idCompaneroCarga, progreso)
    End Function

    ''' <summary>
    ''' Returns an empty table named import_conflictos when the conflict table names cannot be
    ''' resolved or the query fails; in the failing case UltimoError holds the message.
    ''' </summary>
    Public Function ListarConflictosCompanero(idCompaneroCarga As Long,
                                              Optional soloPendientes As Boolean = True) As DataTable
        Dim dt As New DataTable("import_conflictos")
        Dim tablaConf = ""
        Dim tablaPend = ""
        If Not ObtenerNombresTablasCompaneroConflictos(tablaPend, tablaConf, Nothing) Then Return dt
        Try
            _cnx.AbrirConexion(True)
            Dim sql = "SELECT `id_conflicto`,`id_fichero`,`id_desglose_csv`,`id_asunto`,`id_union`,`iso_number`,`spool_no`,`weld_no`,`campo_diccionario`,`tabla_destino`,`columna_destino`,`tipo_conflicto`,`valor_fichero`,`valor_bbdd`,`sugerencia`,`motivo_sugerencia`,`estado`,`sql_solucion` FROM `" &
                      tablaConf & "` WHERE `id_fichero`=@id"
            If soloPendientes Then sql += " AND `estado`='PENDIENTE'"
            ' MySQL FIELD gives 0 to values missing from its list, so types such as
            ' UNIFICAR_REGISTRO or UNION_ELIMINADA_BD sort ahead of VALORES_DISTINTOS; within a
            ' type rows follow isometric, weld and field.
            sql += " ORDER BY FIELD(`tipo_conflicto`,'VALORES_DISTINTOS','BD_NULL_EXCEL_VALOR','BD_VALOR_EXCEL_NULL','SOLO_EN_EXCEL','CLAVE_DUPLICADA','TRAMO_DUPLICADO_BD','SOLO_EN_BD'),`iso_number`,`weld_no`,`campo_diccionario`;"
            Using cmd = CrearComando(sql, Nothing)
                cmd.Parameters.AddWithValue("@id", idCompaneroCarga)
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        Catch ex As Exception
            UltimoError = ex.Message
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Runs the stored solution statement of one conflict and then marks the conflict APLICADO;
    ''' returns True only when both steps succeed.
    ''' </summary>
    Public Function AplicarSqlConflictoCompanero(idConflicto As Long, confirmarEscrituraBd As Boolean) As Boolean
        If idConflicto <= 0 Then Return False

        ' The caller must pass True explicitly; without it nothing is read or written.
        If Not confirmarEscrituraBd Then
            UltimoError = "Escritura en BD destino bloqueada: revise el SQL propuesto y confirme explícitamente."
            Return False
        End If

        Dim tablaConf = ""
        Dim tablaPend = ""
        If Not ObtenerNombresTablasCompaneroConflictos(tablaPend, tablaConf, Nothing) Then Return False

        Try
            _cnx.AbrirConexion(True)

            Dim sqlSol = ""
            Using cmd = CrearComando("SELECT `sql_solucion` FROM `" & tablaConf & "` WHERE `id_conflicto`=@id LIMIT 1;", Nothing)
                cmd.Parameters.AddWithValue("@id", idConflicto)
                Dim rSql = cmd.ExecuteScalar()
                sqlSol = If(rSql Is Nothing OrElse rSql Is DBNull.Value, "", Convert.ToString(rSql, CultureInfo.InvariantCulture).Trim())
            End Using

            If String.IsNullOrWhiteSpace(sqlSol) Then
                UltimoError = "No hay SQL de solución para este conflicto."
                Return False
            End If

            ' Seguridad mínima: solo ejecutar sentencias UPDATE/INSERT puntuales propuestas.
            Dim upper = sqlSol.TrimStart()
            ' The check looks only at the first keyword after leading whitespace, ignoring case;
            ' any other statement is refused and left for the exported script.
            If Not upper.StartsWith("UPDATE", StringComparison.OrdinalIgnoreCase) AndAlso
               Not upper.StartsWith("INSERT", StringComparison.OrdinalIgnoreCase) Then
                UltimoError = "Solo se permite aplicar sentencias UPDATE/INSERT revisadas manualmente. Use exportar script para el resto."
                Return False
            End If

            ' The solution statement and the status update run as separate commands with no
            ' transaction, so if the status update throws, the statement has already run while the
            ' method returns False.
            Using cmdApply = CrearComando(sqlSol, Nothing)
                cmdApply.ExecuteNonQuery()
            End Using

            Using cmdOk = CrearComando("UPDATE `" & tablaConf & "` SET `estado`='APLICADO',`auth_decisor`=@auth,`f_decision`=NOW() WHERE `id_conflicto`=@id;", Nothing)
                cmdOk.Parameters.AddWithValue("@auth", _auth_id)
                cmdOk.Parameters.AddWithValue("@id", idConflicto)
                cmdOk.ExecuteNonQuery()
            End Using
            Return True
        Catch ex As Exception
            UltimoError = $"Aplicar conflicto: {ex.Message}"
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Exports the solution statements of every conflict of the file, decided or not, and returns
    ''' how many were written; with no conflict rows no file is written, while rows without
    ''' statements still yield a header-only file.
    ''' </summary>
    Public Function ExportarScriptConflictosCompanero(idCompaneroCarga As Long, rutaSalida As String) As Integer
        Dim exportados = 0
        Dim dt = ListarConflictosCompanero(idCompaneroCarga, soloPendientes:=False)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return 0

        Dim sb As New StringBuilder()
        sb.AppendLine("-- Script conflictos importación id_fichero=" & idCompaneroCarga.ToString(CultureInfo.InvariantCulture))
        sb.AppendLine("-- Asunto: " & _asunto.ToString(CultureInfo.InvariantCulture))
        sb.AppendLine("-- Generado: " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
        sb.AppendLine()
        For Each r As DataRow In dt.Rows
            If r.IsNull("sql_solucion") Then Continue For
            Dim sqlSol = Convert.ToString(r("sql_solucion"), CultureInfo.InvariantCulture).Trim()
            If sqlSol.Length = 0 Then Continue For
            sb.AppendLine("-- id_conflicto=" & Convert.ToString(r("id_conflicto"), CultureInfo.InvariantCulture) &
                          " tipo=" & Convert.ToString(r("tipo_conflicto"), CultureInfo.InvariantCulture) &
                          " campo=" & Convert.ToString(r("campo_diccionario"), CultureInfo.InvariantCulture))
            sb.AppendLine(sqlSol)
            ' A terminator is added on its own line when missing, so consecutive statements stay
            ' separable when the script is run.
            If Not sqlSol.EndsWith(";", StringComparison.Ordinal) Then sb.AppendLine(";")
            sb.AppendLine()
            exportados += 1
        Next
        ' The file is overwritten and written as UTF-8 without a byte order mark.
        IO.File.WriteAllText(rutaSalida, sb.ToString(), New UTF8Encoding(False))
        Return exportados
    End Function

    ''' <summary>
    ''' Returns the path of a new temporary semicolon file with canonical headers, or Nothing with
    ''' UltimoError set; header findings are added to the lists in res, and nothing here deletes the
    ''' temporary file.
    ''' </summary>
    Private Function ConvertirCsvExcelAFicheroImportacion(
        rutaCsvOrigen As String,
        res As LorneRelCompaneroCargaResultado) As String

        If String.IsNullOrWhiteSpace(rutaCsvOrigen) OrElse Not IO.File.Exists(rutaCsvOrigen) Then
            UltimoError = "CSV exportado no encontrado."
            Return Nothing
        End If

        Dim lineasExcel As List(Of String) = Nothing
        Try
            lineasExcel = LeerLineasFichero(rutaCsvOrigen, Nothing, -1)
        Catch ex As Exception
            UltimoError = $"Leer CSV exportado: {ex.Message}"
            Return Nothing
        End Try

        If lineasExcel Is Nothing OrElse lineasExcel.Count = 0 Then
            UltimoError = "El CSV exportado está vacío."
            Return Nothing
        End If

        ' The first line is the header row; every later row is cut or padded to its width.
        Dim cabOrig = ParsearLineaCsvCompaneroExportado(lineasExcel(0))
        If cabOrig Is Nothing OrElse cabOrig.Length = 0 Then
            UltimoError = "No se pudieron leer cabeceras del CSV exportado."
            Return Nothing
        End If

        Dim camposImport = CargarCamposImportablesDiccionario(Nothing)
        Dim cabCanon = New String(cabOrig.Length - 1) {}

        ' Each header is resolved in order: a blank name becomes col_N by 1-based position (a
        ' blank third column gives col_3), a known alias maps to its canonical field, an exact
        ' dictionary field is kept, and anything else is kept verbatim and recorded as unmapped.
        For i = 0 To cabOrig.Length - 1
            Dim raw = If(cabOrig(i), "").Trim()
            If raw.Length = 0 Then
                cabCanon(i) = "col_" & (i + 1).ToString(CultureInfo.InvariantCulture)
                Continue For
            End If
            Dim canon As String = Nothing
            If AliasesCabeceraExcelCompanero.ContainsKey(raw) Then
                canon = AliasesCabeceraExcelCompanero(raw)
            ElseIf camposImport.Contains(raw) Then
                canon = raw
            Else
                res.CabecerasNoMapeadas.Add(raw)
                cabCanon(i) = raw
                Continue For
            End If
            cabCanon(i) = canon
        Next

        ' Every key field needed to match rows must appear among the canonical headers, compared
        ' without case; any gap aborts the conversion with all missing names listed.
        For Each obligatorio In ObtenerCamposClaveEmparejamientoImportacion()
            Dim falta = obligatorio
            If Not cabCanon.Any(Function(c) StringComparer.OrdinalIgnoreCase.Equals(c, falta)) Then
                res.CabecerasImportablesFaltantes.Add(falta)
            End If
        Next
        If res.CabecerasImportablesFaltantes.Count > 0 Then
            UltimoError = "Faltan cabeceras obligatorias en Excel: " & String.Join(", ", res.CabecerasImportablesFaltantes)
            Return Nothing
        End If
        ' Unmapped columns only produce a warning showing at most the first 20 names; their cells
        ' are still written to the output under the raw header.
        If res.CabecerasNoMapeadas.Count > 0 Then
            res.AvisosCabecera.Add("Columnas Excel sin entrada en diccionario (ignoradas): " &
                                   String.Join(", ", res.CabecerasNoMapeadas.Take(20)))
        End If

        ' A GUID in the name keeps concurrent conversions from sharing a file.
        Dim rutaTmp = IO.Path.Combine(IO.Path.GetTempPath(),
            "import_excel_" & Guid.NewGuid().ToString("N") & ".txt")
        Using sw As New IO.StreamWriter(rutaTmp, False, New UTF8Encoding(False))
            sw.WriteLine(EscribirLineaCsvSemicolon(cabCanon))
            ' Because the loop variable is advanced inside the While below, lines merged into an
            ' earlier row are not visited again.
            For i = 1 To lineasExcel.Count - 1
                If String.IsNullOrWhiteSpace(lineasExcel(i)) Then Continue For
                Dim linea = lineasExcel(i)
                ' A quoted cell holding a line break spans several physical lines; join them with a space into one row.
                While linea.Count(Function(ch) ch = """"c) Mod 2 = 1 AndAlso i < lineasExcel.Count - 1
                    i += 1
                    linea &= " " & lineasExcel(i)
                End While
                ' For example a;"b followed by the line c";d has an odd quote count, so it becomes
                ' a;"b c";d and is parsed as one row.
                Dim celdas = ParsearLineaCsvCompaneroExportado(linea)
                ' Missing trailing cells become empty strings and cells beyond the header width
                ' are dropped.
                Dim fila = New String(cabCanon.Length - 1) {}
                For j = 0 To cabCanon.Length - 1
                    fila(j) = If(j < celdas.Length, If(celdas(j), ""), "")
                Next
                sw.WriteLine(EscribirLineaCsvSemicolon(fila))
            Next
        End Using

        Return rutaTmp
    End Function

    ''' <summary>
    ''' Joins cells with semicolons, quoting a cell only when it holds a semicolon, quote, CR or LF,
    ''' and doubling inner quotes; a null cell is written empty and a null or empty array yields an
    ''' empty string. For example a"b becomes "a""b" and x;y becomes "x;y".
    ''' </summary>
    Private Shared Function EscribirLineaCsvSemicolon(celdas As String()) As String
        If celdas Is Nothing OrElse celdas.Length = 0 Then Return ""
        Dim sb As New StringBuilder()
        For i = 0 To celdas.Length - 1
            If i > 0 Then sb.Append(";"c)
            Dim val = If(celdas(i), "")
            If val.IndexOf(";"c) >= 0 OrElse val.IndexOf(""""c) >= 0 OrElse val.IndexOf(vbCr) >= 0 OrElse val.IndexOf(vbLf) >= 0 Then
                sb.Append(""""c).Append(val.Replace("""", """""")).Append(""""c)
            Else
                sb.Append(val)
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Order matters: the base table is created first, then the type enum is widened, missing
    ''' columns are added and legacy columns relaxed, and only then is the unique index built over
    ''' columns that now exist.
    ''' </summary>
    Private Sub EnsureTablaConflictosImportacion(tabla As String, trans As MySqlTransaction)
        EnsureTablaConflictosCompanero(tabla, trans)
        AsegurarTiposConflictoImportacionWdump(tabla, trans)
        AsegurarColumnaTablaSiNoExiste(tabla, ColDesgloseIdFichero, "BIGINT UNSIGNED NULL", trans)
        AsegurarColumnaTablaSiNoExiste(tabla, ColValoresIdDesgloseCsv, "BIGINT UNSIGNED NULL", trans)
        AsegurarColumnaTablaSiNoExiste(tabla, "valor_fichero", "LONGTEXT NULL", trans)
        MigrarColumnasLegadoConflictosImportacion(tabla, trans)
        ' The unique index allows one conflict per file, row, field and type; if existing rows
        ' already break that rule, MySQL refuses the index, the error is swallowed and the table
        ' stays without it until a later call succeeds.
        If EsIdentificadorSqlSeguro(tabla) AndAlso Not ExisteIndice(EsquemaActual(), tabla, "ux_imp_conf_campo", trans) Then
            Try
                Using cmdIdx = CrearComando("CREATE UNIQUE INDEX `ux_imp_conf_campo` ON `" & tabla & "` (`id_fichero`,`id_desglose_csv`,`campo_diccionario`,`tipo_conflicto`);", trans)
                    cmdIdx.ExecuteNonQuery()
                End Using
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Rewrites the tipo_conflicto enum on every call with ten types; a name rejected by
    ''' EsIdentificadorSqlSeguro or any ALTER error leaves the column unchanged.
    ''' </summary>
    Private Sub AsegurarTiposConflictoImportacionWdump(tabla As String, trans As MySqlTransaction)
        If Not EsIdentificadorSqlSeguro(tabla) Then Return
        Try
            Using cmdM = CrearComando("ALTER TABLE `" & tabla & "` MODIFY COLUMN `tipo_conflicto` " &
                "ENUM('BD_NULL_EXCEL_VALOR','VALORES_DISTINTOS','BD_VALOR_EXCEL_NULL','SOLO_EN_BD','SOLO_EN_EXCEL','UNIFICAR_REGISTRO','CLAVE_DUPLICADA','TRAMO_DUPLICADO_BD','REVISION_CANCELADA','UNION_ELIMINADA_BD') NOT NULL;", trans)
                cmdM.ExecuteNonQuery()
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Delegates to the full enum rewrite, whose list already includes TRAMO_DUPLICADO_BD.
    ''' </summary>
    Private Sub AsegurarTipoConflictoTramoDuplicadoBd(tabla As String, trans As MySqlTransaction)
        AsegurarTiposConflictoImportacionWdump(tabla, trans)
    End Sub

    ''' <summary>
    ''' When the columns exist, id_companero_carga gets a default of 0 and id_companero_fila becomes
    ''' nullable, so inserts that omit them succeed; errors are ignored.
    ''' </summary>
    Private Sub MigrarColumnasLegadoConflictosImportacion(tabla As String, trans As MySqlTransaction)
        If Not EsIdentificadorSqlSeguro(tabla) Then Return
        If ExisteColumnaEnTabla(EsquemaActual(), tabla, ColCompaneroCargaId, trans) Then
            Try
                Using cmd = CrearComando("ALTER TABLE `" & tabla & "` MODIFY COLUMN `id_companero_carga` BIGINT UNSIGNED NOT NULL DEFAULT 0;", trans)
                    cmd.ExecuteNonQuery()
                End Using
            Catch
            End Try
        End If
        If ExisteColumnaEnTabla(EsquemaActual(), tabla, ColCompaneroFilaId, trans) Then
            Try
                Using cmd = CrearComando("ALTER TABLE `" & tabla & "` MODIFY COLUMN `id_companero_fila` BIGINT UNSIGNED NULL;", trans)
                    cmd.ExecuteNonQuery()
                End Using
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Re-points rows of tablaIds for this file whose id_union refers to a union that no longer
    ''' exists or is soft-deleted, and returns the affected row count.
    ''' </summary>
    Private Function ReemparejarUnionesEliminadasEnTablaIds(
        idFichero As Long,
        tablaCsv As String,
        tablaIds As String,
        trans As MySqlTransaction) As Integer

        If idFichero <= 0 OrElse String.IsNullOrWhiteSpace(tablaCsv) OrElse String.IsNullOrWhiteSpace(tablaIds) Then
            Return 0
        End If

        ' Column names for the isometric and union keys are resolved at run time and spliced into
        ' the SQL.
        Dim colIso = ResolverColumnaCsvClaveImportacion(ModoImportacionWdump.ClaveIsoNumber)
        Dim colUnion = ResolverColumnaCsvClaveImportacion(ModoImportacionWdump.ClaveUnion)
        Dim corregidos = 0

        ' A reference counts as broken when the join finds no union or finds one with f_eliminar
        ' set; rows with a null id_union are left alone.
        Dim whereRefRota = "d.`id_union` IS NOT NULL AND (u_ref.`id_union` IS NULL OR u_ref.`f_eliminar` IS NOT NULL)"

        ' The derived table matches each CSV row to live isometrics of the current asunto and live
        ' unions by normalized code, and HAVING keeps only rows with exactly one candidate. If
        ' union 10 was deleted and only union 57 matches, id_union becomes 57; with two matches
        ' the row stays at 10. id_isometrico and id_tramo are filled only when null.
        Dim sql = "UPDATE `" & tablaIds & "` d " &
                  "INNER JOIN `" & tablaCsv & "` c ON c.`id_desglose_csv`=d.`id_desglose_csv` AND c.`id_fichero`=@id " &
                  "LEFT JOIN `gstpr_wm_uniones` u_ref ON u_ref.`id_union`=d.`id_union` " &
                  "INNER JOIN ( " &
                  " SELECT c2.`id_desglose_csv`, MIN(u.`id_union`) AS id_union, MIN(i.`id_isometrico`) AS id_isometrico, MIN(u.`id_tramo`) AS id_tramo " &
                  "  FROM `" & tablaCsv & "` c2 " &
                  "  INNER JOIN `gstpr_wm_isometricos` i ON i.`id_asunto`=@asunto AND i.`f_eliminar` IS NULL " &
                  "    AND " & ExprComparacionTextoNormalizado("i.`cod_isometrico`") & "=" & ExprComparacionTextoNormalizado("c2.`" & colIso & "`") &
                  "   INNER JOIN `gstpr_wm_uniones` u ON u.`id_isometrico`=i.`id_isometrico` AND u.`f_eliminar` IS NULL " &
                  "    AND " & ExprComparacionCodUnionNormalizado("u.`cod_union`") & "=" & ExprComparacionCodUnionNormalizado("c2.`" & colUnion & "`") &
                  "   WHERE c2.`id_fichero`=@id AND c2.`" & colIso & "` IS NOT NULL AND c2.`" & colIso & "`<>'' " &
                  "AND c2.`" & colUnion & "` IS NOT NULL AND c2.`" & colUnion & "`<>'' " &
                  "  GROUP BY c2.`id_desglose_csv` HAVING COUNT(DISTINCT u.`id_union`)=1) x ON x.`id_desglose_csv`=d.`id_desglose_csv` " &
                  "SET d.`id_union`=x.`id_union`, d.`id_isometrico`=COALESCE(d.`id_isometrico`, x.`id_isometrico`), d.`id_tramo`=COALESCE(d.`id_tramo`, x.`id_tramo`) " &
                  "WHERE " & whereRefRota & " AND d.`id_union`<>x.`id_union`;"

        Using cmdRe = CrearComando(sql, trans)
            cmdRe.Parameters.AddWithValue("@id", idFichero)
            cmdRe.Parameters.AddWithValue("@asunto", _asunto)
            ' The timeout is at least 300 seconds, or TimeoutSegundosSincronizarControlCsv when
            ' that is larger.
            cmdRe.CommandTimeout = Math.Max(300, TimeoutSegundosSincronizarControlCsv)
            corregidos += cmdRe.ExecuteNonQuery()
        End Using

        Return corregidos
    End Function

End Class
