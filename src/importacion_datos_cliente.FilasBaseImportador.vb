' Makes sure the base rows that imported data depends on exist for the current project (_asunto),
' and runs single parameterised INSERTs for proposed DML operations. The base rows are initial
' state rows and general characteristic rows for isometrics, tramos and uniones, plus production
' rows for uniones. Each per-project method first calls a stored procedure. Only when the server
' reports that procedure missing does it fall back to INSERT ... SELECT statements, whose LEFT
' JOIN ... IS NULL anti-join adds only rows that are absent, so a rerun inserts nothing. The
' per-file variants apply the same anti-joins to breakdown rows linked to one file: one runs them
' now on the caller's transaction, the other appends them as text to a script. All executed SQL
' goes through CrearComando with the transaction it was given.
Partial Public Class importacion_datos_cliente

    Private Sub EjecutarInsertParametrizado(op As LorneRelOperacionDmlPropuesta, trans As MySqlConnector.MySqlTransaction)
        ' A null operation or a null value dictionary is rejected before any command is created.
        If op Is Nothing Then
            Throw New InvalidOperationException("INSERT recibido con operación nula.")
        End If
        If op.ColumnasValores Is Nothing Then
            Throw New InvalidOperationException("INSERT sin diccionario de columnas para tabla " & If(op.TablaDestino, "(null)") & ".")
        End If
        '17/03/2026: INSERT universal -> completar siempre columnas de auditoría de obligatorio cumplimiento.
        CompletarColumnasAuditoriaObligatoriasInsertDml(op, trans)
        ' The order of this list fixes the @pN numbering, both in the SQL text and in the
        ' parameters added below.
        Dim columnas = ListaColumnasInsertEjecutables(op, trans)
        ' An empty list would produce "() VALUES ()". Instead of sending that to the server, it
        ' throws with the file line number so the source row can be found.
        If columnas.Count = 0 Then
            Throw New InvalidOperationException("INSERT sin columnas válidas para tabla " & op.TablaDestino & " (línea fichero " & op.NumLineaFichero.ToString(Globalization.CultureInfo.InvariantCulture) & ").")
        End If
        Dim sbCols As New System.Text.StringBuilder()
        Dim sbVals As New System.Text.StringBuilder()
        ' A separator goes before every item except the first, so the column list and the
        ' placeholder list stay the same length and aligned.
        For i As Integer = 0 To columnas.Count - 1
            If i > 0 Then
                sbCols.Append(", ")
                sbVals.Append(", ")
            End If
            sbCols.Append("`").Append(columnas(i)).Append("`")
            sbVals.Append("@p").Append(i.ToString(Globalization.CultureInfo.InvariantCulture))
        Next
        ' TablaDestino is inserted as text, so it must already be a valid identifier by the time
        ' this runs.
        Dim sql As String = "INSERT INTO `" & op.TablaDestino & "` (" & sbCols.ToString() & ") VALUES (" & sbVals.ToString() & ")"
        Using cmd As MySqlConnector.MySqlCommand = CrearComando(sql, trans)
            For i As Integer = 0 To columnas.Count - 1
                Dim valorRaw As Object = Nothing
                ' A listed column with no entry in the dictionary is treated as Nothing. Nothing
                ' then goes through the same normalisation chain as any other value.
                If Not op.ColumnasValores.TryGetValue(columnas(i), valorRaw) Then
                    valorRaw = Nothing
                End If
                '17/03/2026: normalizar valor en bloque único antes de añadir parámetro.
                Dim valor As Object = NormalizarValorParametroAdo(ObjetoSqlParam(NormalizarValorParametroInsert(columnas(i), valorRaw)))
                ' The name built from i matches the placeholder written for the same i above.
                ' Column i therefore binds to @p{i}.
                cmd.Parameters.AddWithValue("@p" & i.ToString(Globalization.CultureInfo.InvariantCulture), valor)
            Next
            ' On failure, the original exception is replaced by one that also lists every column
            ' and the value bound to it.
            Try
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                '09/04/2026: diagnóstico de fallo SQL con trazabilidad de columnas/valor exacto pasado a ADO.NET.
                Dim detalleParametros As New List(Of String)
                ' Each value is recomputed through the same normalisation chain used for binding,
                ' so the report shows exactly what was sent.
                For i As Integer = 0 To columnas.Count - 1
                    Dim valorRaw As Object = Nothing
                    If Not op.ColumnasValores.TryGetValue(columnas(i), valorRaw) Then
                        valorRaw = Nothing
                    End If
                    Dim valor As Object = NormalizarValorParametroAdo(ObjetoSqlParam(NormalizarValorParametroInsert(columnas(i), valorRaw)))
                    ' Nothing and DBNull are both reported as DBNull(NULL). Any other value
                    ' reports its full type name and its invariant-culture text.
                    Dim tipo As String = If(valor Is Nothing OrElse TypeOf valor Is DBNull, "DBNull", valor.GetType().FullName)
                    Dim textoValor As String = If(valor Is Nothing OrElse TypeOf valor Is DBNull, "NULL", Convert.ToString(valor, Globalization.CultureInfo.InvariantCulture))
                    If textoValor Is Nothing Then textoValor = ""
                    ' Long texts are cut to 120 characters plus "...". A 200-character string
                    ' shows its first 120 characters followed by "...".
                    If textoValor.Length > 120 Then
                        textoValor = textoValor.Substring(0, 120) & "..."
                    End If
                    detalleParametros.Add(columnas(i) & "=" & tipo & "(" & textoValor & ")")
                Next
                ' The original exception stays as InnerException. ObtenerMySqlExceptionRaiz can
                ' therefore still reach a MySqlException underneath this wrapper.
                Throw New InvalidOperationException("Error ejecutando INSERT en '" & If(op.TablaDestino, "(null)") & "' con parámetros: " & String.Join("; ", detalleParametros) & ". Causa original: [" & ex.GetType().Name & "] " & ex.Message, ex)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Tries the stored procedure named by SpEstadosInicialesImport, passing the project id and the
    ''' creator (_auth_id, or an empty string when it is Nothing). A successful call returns at
    ''' once. Only MySqlException number 1305 on the caught exception itself leads to the SQL
    ''' fallback. Any other failure is wrapped and rethrown.
    ''' </summary>
    Private Sub AsegurarEstadosInicialesImportadorPorAsunto(trans As MySqlConnector.MySqlTransaction, Optional log As Action(Of String) = Nothing)
        Try
            Using cmd = CrearComando(SpEstadosInicialesImport, trans)
                ' Without StoredProcedure the command text would be sent as a plain SQL statement
                ' rather than as a procedure name.
                cmd.CommandType = System.Data.CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@p_id_asunto", _asunto)
                cmd.Parameters.AddWithValue("@p_e_crear", If(_auth_id, ""))
                cmd.ExecuteNonQuery()
            End Using
            If log IsNot Nothing Then log("Estados iniciales importador: sincronización completada por asunto.")
            Return
        Catch ex As Exception
            Dim mySqlEx As MySqlConnector.MySqlException = TryCast(ex, MySqlConnector.MySqlException)
            ' Only the caught exception is inspected, not its inner exceptions. This is narrower
            ' than EsErrorProcedimientoInexistente, which the production method uses.
            If mySqlEx Is Nothing OrElse mySqlEx.Number <> 1305 Then
                Throw New InvalidOperationException("Error sincronizando estados iniciales por asunto: " & ex.Message, ex)
            End If
            ' Fallback SQL si el procedimiento no existe (error 1305).
        End Try

        ' Fallback: three INSERT ... SELECT statements, for isometrics, tramos and uniones, all
        ' stamped with the same creator.
        Dim eCrear As String = If(_auth_id, "")
        ' For each non-deleted isometric of the project that has no non-deleted state row, inserts
        ' one row with all three state ids set to 1 and every date set to NOW(). A state row with
        ' f_eliminar set does not count, so an isometric whose only state row is deleted gets a
        ' new one.
        Dim sqlIso As String = "INSERT INTO `gstpr_wm_datos_estados_isometrico` (`id_isometrico`, `id_estado_activo`, `id_estado_fabricacion`, `id_estado_ensayo`, `f_estado_activo`, `f_estado_fabricacion`, `f_estado_ensayo`, `f_crear`, `e_crear`) " &
                              "SELECT i.`id_isometrico`, 1, 1, 1, NOW(), NOW(), NOW(), NOW(), @e " &
                              "FROM `gstpr_wm_isometricos` i " &
                              "LEFT JOIN `gstpr_wm_datos_estados_isometrico` si ON si.`id_isometrico` = i.`id_isometrico` AND si.`f_eliminar` IS NULL " &
                              "WHERE i.`f_eliminar` IS NULL AND i.`id_asunto` = @a AND si.`id_estado_isometrico` IS NULL"
        Using cmd As MySqlConnector.MySqlCommand = CrearComando(sqlIso, trans)
            cmd.Parameters.AddWithValue("@a", _asunto)
            cmd.Parameters.AddWithValue("@e", eCrear)
            cmd.ExecuteNonQuery()
        End Using

        ' Tramos have no project column in this query. They are limited to the project through an
        ' INNER JOIN to their non-deleted isometric, so a tramo under a deleted isometric is
        ' skipped.
        Dim sqlTramo As String = "INSERT INTO `gstpr_wm_datos_estados_tramo` (`id_tramo`, `id_estado_activo`, `id_estado_fabricacion`, `id_estado_ensayo`, `f_estado_activo`, `f_estado_fabricacion`, `f_estado_ensayo`, `f_crear`, `e_crear`) " &
                                 "SELECT t.`id_tramo`, 1, 1, 1, NOW(), NOW(), NOW(), NOW(), @e " &
                                 "FROM `gstpr_wm_tramos` t " &
                                 "INNER JOIN `gstpr_wm_isometricos` i ON i.`id_isometrico` = t.`id_isometrico` AND i.`f_eliminar` IS NULL AND i.`id_asunto` = @a " &
                                 "LEFT JOIN `gstpr_wm_datos_estados_tramo` st ON st.`id_tramo` = t.`id_tramo` AND st.`f_eliminar` IS NULL " &
                                 "WHERE t.`f_eliminar` IS NULL AND st.`id_estado_tramo` IS NULL"
        Using cmd As MySqlConnector.MySqlCommand = CrearComando(sqlTramo, trans)
            cmd.Parameters.AddWithValue("@a", _asunto)
            cmd.Parameters.AddWithValue("@e", eCrear)
            cmd.ExecuteNonQuery()
        End Using

        ' Uniones are limited to the project through their isometric, in the same way as tramos,
        ' with the same anti-join on non-deleted state rows.
        Dim sqlUnion As String = "INSERT INTO `gstpr_wm_datos_estados_union` (`id_union`, `id_estado_activo`, `id_estado_fabricacion`, `id_estado_ensayo`, `f_estado_activo`, `f_estado_fabricacion`, `f_estado_ensayo`, `f_crear`, `e_crear`) " &
                                 "SELECT u.`id_union`, 1, 1, 1, NOW(), NOW(), NOW(), NOW(), @e " &
                                 "FROM `gstpr_wm_uniones` u " &
                                 "INNER JOIN `gstpr_wm_isometricos` i ON i.`id_isometrico` = u.`id_isometrico` AND i.`f_eliminar` IS NULL AND i.`id_asunto` = @a " &
                                 "LEFT JOIN `gstpr_wm_datos_estados_union` su ON su.`id_union` = u.`id_union` AND su.`f_eliminar` IS NULL " &
                                 "WHERE u.`f_eliminar` IS NULL AND su.`id_estado_union` IS NULL"
        Using cmd As MySqlConnector.MySqlCommand = CrearComando(sqlUnion, trans)
            cmd.Parameters.AddWithValue("@a", _asunto)
            cmd.Parameters.AddWithValue("@e", eCrear)
            cmd.ExecuteNonQuery()
        End Using
        If log IsNot Nothing Then log("Estados iniciales importador: sincronización completada (fallback SQL).")
    End Sub

    ''' <summary>
    ''' Incluye tramos e isométricos del asunto referenciados por filas del fichero (desglose WDUMP),
    ''' creando solo los estados iniciales y características generales que falten.
    ''' </summary>
    Private Sub AsegurarEstadosYCaracteristicasIsometricoTramoPorFichero(idFichero As Long, tablaCsv As String, tablaIds As String, trans As MySqlConnector.MySqlTransaction, Optional log As Action(Of String) = Nothing)
        ' Returns silently for a non-positive file id or for blank table names. Both table names
        ' are concatenated into the SQL, so names that fail EsIdentificadorSqlSeguro are refused
        ' as well.
        If idFichero <= 0 OrElse String.IsNullOrWhiteSpace(tablaCsv) OrElse String.IsNullOrWhiteSpace(tablaIds) Then Return
        If Not EsIdentificadorSqlSeguro(tablaCsv) OrElse Not EsIdentificadorSqlSeguro(tablaIds) Then Return

        Dim eCrear As String = If(_auth_id, "")
        ' These hold the affected-row counts from ExecuteNonQuery. They are used only to decide
        ' whether to log, and what to log.
        Dim nInsEstadoIso As Long = 0
        Dim nInsEstadoTramo As Long = 0
        Dim nInsCarIso As Long = 0
        Dim nInsCarTramo As Long = 0

        ' Starts from the breakdown table d and keeps only rows whose id_desglose_csv matches a
        ' row c of this file in the CSV table. It then adds missing state rows for the isometrics
        ' those rows reference. DISTINCT is needed because many breakdown rows can point to one
        ' isometric, and without it one statement could insert duplicates. The isometric must
        ' still belong to _asunto.
        Dim sqlInsertEstadoIso As String = "INSERT INTO `gstpr_wm_datos_estados_isometrico` (`id_isometrico`, `id_estado_activo`, `id_estado_fabricacion`, `id_estado_ensayo`, `f_estado_activo`, `f_estado_fabricacion`, `f_estado_ensayo`, `f_crear`, `e_crear`) " &
                             "SELECT DISTINCT i.`id_isometrico`, 1, 1, 1, NOW(), NOW(), NOW(), NOW(), @e FROM `" & tablaIds & "` d " &
                             "INNER JOIN `" & tablaCsv & "` c ON c.`id_desglose_csv` = d.`id_desglose_csv` AND c.`id_fichero` = @id " &
                             "INNER JOIN `gstpr_wm_isometricos` i ON i.`id_isometrico` = d.`id_isometrico` AND i.`f_eliminar` IS NULL AND i.`id_asunto` = @a " &
                             "LEFT JOIN `gstpr_wm_datos_estados_isometrico` si ON si.`id_isometrico` = i.`id_isometrico` AND si.`f_eliminar` IS NULL " &
                             "WHERE d.`id_isometrico` IS NOT NULL AND si.`id_estado_isometrico` IS NULL"
        Using cmd As MySqlConnector.MySqlCommand = CrearComando(sqlInsertEstadoIso, trans)
            cmd.Parameters.AddWithValue("@id", idFichero)
            cmd.Parameters.AddWithValue("@a", _asunto)
            cmd.Parameters.AddWithValue("@e", eCrear)
            nInsEstadoIso = cmd.ExecuteNonQuery()
        End Using

        ' The tramo must be non-deleted, and its isometric must be non-deleted and belong to the
        ' project. Breakdown rows with a null id_tramo add nothing.
        Dim sqlInsertEstadoTramo As String = "INSERT INTO `gstpr_wm_datos_estados_tramo` (`id_tramo`, `id_estado_activo`, `id_estado_fabricacion`, `id_estado_ensayo`, `f_estado_activo`, `f_estado_fabricacion`, `f_estado_ensayo`, `f_crear`, `e_crear`) " &
                              "SELECT DISTINCT t.`id_tramo`, 1, 1, 1, NOW(), NOW(), NOW(), NOW(), @e FROM `" & tablaIds & "` d " &
                              "INNER JOIN `" & tablaCsv & "` c ON c.`id_desglose_csv` = d.`id_desglose_csv` AND c.`id_fichero` = @id " &
                              "INNER JOIN `gstpr_wm_tramos` t ON t.`id_tramo` = d.`id_tramo` AND t.`f_eliminar` IS NULL " &
                              "INNER JOIN `gstpr_wm_isometricos` i ON i.`id_isometrico` = t.`id_isometrico` AND i.`f_eliminar` IS NULL AND i.`id_asunto` = @a " &
                              "LEFT JOIN `gstpr_wm_datos_estados_tramo` st ON st.`id_tramo` = t.`id_tramo` AND st.`f_eliminar` IS NULL " &
                              "WHERE d.`id_tramo` IS NOT NULL AND st.`id_estado_tramo` IS NULL"
        Using cmd As MySqlConnector.MySqlCommand = CrearComando(sqlInsertEstadoTramo, trans)
            cmd.Parameters.AddWithValue("@id", idFichero)
            cmd.Parameters.AddWithValue("@a", _asunto)
            cmd.Parameters.AddWithValue("@e", eCrear)
            nInsEstadoTramo = cmd.ExecuteNonQuery()
        End Using

        ' Characteristic rows carry only the isometric id and the audit fields. The rest of their
        ' columns are left to table defaults.
        Dim sqlInsertCarIso As String = "INSERT INTO `gstpr_wm_datos_caracteristicas_isometrico_generales` (`id_isometrico`, `f_crear`, `e_crear`) " &
                            "SELECT DISTINCT i.`id_isometrico`, NOW(), @e FROM `" & tablaIds & "` d " &
                            "INNER JOIN `" & tablaCsv & "` c ON c.`id_desglose_csv` = d.`id_desglose_csv` AND c.`id_fichero` = @id " &
                            "INNER JOIN `gstpr_wm_isometricos` i ON i.`id_isometrico` = d.`id_isometrico` AND i.`f_eliminar` IS NULL AND i.`id_asunto` = @a " &
                            "LEFT JOIN `gstpr_wm_datos_caracteristicas_isometrico_generales` ci ON ci.`id_isometrico` = i.`id_isometrico` AND ci.`f_eliminar` IS NULL " &
                            "WHERE d.`id_isometrico` IS NOT NULL AND ci.`id_datos_caracteristicas_isometrico` IS NULL"
        Using cmd As MySqlConnector.MySqlCommand = CrearComando(sqlInsertCarIso, trans)
            cmd.Parameters.AddWithValue("@id", idFichero)
            cmd.Parameters.AddWithValue("@a", _asunto)
            cmd.Parameters.AddWithValue("@e", eCrear)
            nInsCarIso = cmd.ExecuteNonQuery()
        End Using

        ' Same file and project scoping as the tramo state insert, with an anti-join on
        ' non-deleted characteristic rows.
        Dim sqlInsertCarTramo As String = "INSERT INTO `gstpr_wm_datos_caracteristicas_tramo_generales` (`id_tramo`, `f_crear`, `e_crear`) " &
                             "SELECT DISTINCT t.`id_tramo`, NOW(), @e FROM `" & tablaIds & "` d " &
                             "INNER JOIN `" & tablaCsv & "` c ON c.`id_desglose_csv` = d.`id_desglose_csv` AND c.`id_fichero` = @id " &
                             "INNER JOIN `gstpr_wm_tramos` t ON t.`id_tramo` = d.`id_tramo` AND t.`f_eliminar` IS NULL " &
                             "INNER JOIN `gstpr_wm_isometricos` i ON i.`id_isometrico` = t.`id_isometrico` AND i.`f_eliminar` IS NULL AND i.`id_asunto` = @a " &
                             "LEFT JOIN `gstpr_wm_datos_caracteristicas_tramo_generales` ct ON ct.`id_tramo` = t.`id_tramo` AND ct.`f_eliminar` IS NULL " &
                             "WHERE d.`id_tramo` IS NOT NULL AND ct.`id_datos_caracteristicas_tramo` IS NULL"
        Using cmd As MySqlConnector.MySqlCommand = CrearComando(sqlInsertCarTramo, trans)
            cmd.Parameters.AddWithValue("@id", idFichero)
            cmd.Parameters.AddWithValue("@a", _asunto)
            cmd.Parameters.AddWithValue("@e", eCrear)
            nInsCarTramo = cmd.ExecuteNonQuery()
        End Using

        ' Logs only when at least one row was inserted. Counts of 2, 0, 2 and 0 give "est_iso=2,
        ' est_tramo=0, car_iso=2, car_tramo=0".
        If log IsNot Nothing AndAlso (nInsEstadoIso > 0 OrElse nInsEstadoTramo > 0 OrElse nInsCarIso > 0 OrElse nInsCarTramo > 0) Then
            log("Estados/características isométrico-tramo (fichero " & idFichero.ToString(Globalization.CultureInfo.InvariantCulture) & "): est_iso=" & nInsEstadoIso.ToString(Globalization.CultureInfo.InvariantCulture) & ", est_tramo=" & nInsEstadoTramo.ToString(Globalization.CultureInfo.InvariantCulture) & ", car_iso=" & nInsCarIso.ToString(Globalization.CultureInfo.InvariantCulture) & ", car_tramo=" & nInsCarTramo.ToString(Globalization.CultureInfo.InvariantCulture) & ".")
        End If
    End Sub

    ''' <summary>
    ''' Añade INSERTs idempotentes (solo faltantes) al script: estados iniciales y características generales
    ''' para isométricos y tramos asociados a las filas del WDUMP de este fichero.
    ''' </summary>
    Private Shared Sub AppendSqlSincronizarEstadosCaracteristicasMaestrosPorFichero(sb As System.Text.StringBuilder, idFichero As Long, tablaCsv As String, tablaIds As String)
        ' Shared, so it reads no instance fields. As a result, this script version has no project
        ' filter on the isometric or tramo joins, and it writes the literal 1000 as e_crear.
        If sb Is Nothing OrElse idFichero <= 0 OrElse String.IsNullOrWhiteSpace(tablaCsv) OrElse String.IsNullOrWhiteSpace(tablaIds) Then Return
        If Not EsIdentificadorSqlSeguro(tablaCsv) OrElse Not EsIdentificadorSqlSeguro(tablaIds) Then Return

        ' The file id is written straight into the script text as culture-independent digits,
        ' because script text has no parameters.
        Dim idF As String = idFichero.ToString(Globalization.CultureInfo.InvariantCulture)
        ' A SQL comment line that labels the block in the generated script.
        sb.AppendLine("-- Sincronizar estados/características isométrico-tramo creados o casados en este fichero (WDUMP/SDUMP)")

        ' Each statement ends with ';' and is followed by a blank line, so the appended statements
        ' stay separate in the script.
        sb.Append("INSERT INTO `gstpr_wm_datos_estados_isometrico` (`id_isometrico`, `id_estado_activo`, `id_estado_fabricacion`, `id_estado_ensayo`, `f_estado_activo`, `f_estado_fabricacion`, `f_estado_ensayo`, `f_crear`, `e_crear`) ")
        sb.Append("SELECT DISTINCT i.`id_isometrico`, 1, 1, 1, NOW(), NOW(), NOW(), NOW(), 1000 ")
        ' The join columns and the file-id column come from constants here, whereas the executed
        ' version uses the literal names id_desglose_csv and id_fichero.
        sb.Append("FROM `").Append(tablaIds).Append("` d INNER JOIN `").Append(tablaCsv).Append("` c ON c.`").Append(ColValoresIdDesgloseCsv).Append("` = d.`").Append(ColValoresIdDesgloseCsv).Append("` AND c.`").Append(ColDesgloseIdFichero).Append("` = ").Append(idF).Append(" ")
        sb.Append("INNER JOIN `").Append(TablaWmIsometricos).Append("` i ON i.`id_isometrico` = d.`id_isometrico` AND i.`f_eliminar` IS NULL ")
        sb.Append("LEFT JOIN `gstpr_wm_datos_estados_isometrico` si ON si.`id_isometrico` = i.`id_isometrico` AND si.`f_eliminar` IS NULL ")
        sb.Append("WHERE d.`id_isometrico` IS NOT NULL AND si.`id_estado_isometrico` IS NULL;")
        sb.AppendLine().AppendLine()

        ' Tramos are checked only for their own soft delete. The isometric join that the executed
        ' version uses is absent here.
        sb.Append("INSERT INTO `gstpr_wm_datos_estados_tramo` (`id_tramo`, `id_estado_activo`, `id_estado_fabricacion`, `id_estado_ensayo`, `f_estado_activo`, `f_estado_fabricacion`, `f_estado_ensayo`, `f_crear`, `e_crear`) ")
        sb.Append("SELECT DISTINCT t.`id_tramo`, 1, 1, 1, NOW(), NOW(), NOW(), NOW(), 1000 ")
        sb.Append("FROM `").Append(tablaIds).Append("` d INNER JOIN `").Append(tablaCsv).Append("` c ON c.`").Append(ColValoresIdDesgloseCsv).Append("` = d.`").Append(ColValoresIdDesgloseCsv).Append("` AND c.`").Append(ColDesgloseIdFichero).Append("` = ").Append(idF).Append(" ")
        sb.Append("INNER JOIN `").Append(TablaWmTramos).Append("` t ON t.`id_tramo` = d.`id_tramo` AND t.`f_eliminar` IS NULL ")
        sb.Append("LEFT JOIN `gstpr_wm_datos_estados_tramo` st ON st.`id_tramo` = t.`id_tramo` AND st.`f_eliminar` IS NULL ")
        sb.Append("WHERE d.`id_tramo` IS NOT NULL AND st.`id_estado_tramo` IS NULL;")
        sb.AppendLine().AppendLine()

        ' Mirrors the executed characteristic insert for isometrics, minus the project filter and
        ' with e_crear fixed at 1000.
        sb.Append("INSERT INTO `gstpr_wm_datos_caracteristicas_isometrico_generales` (`id_isometrico`, `f_crear`, `e_crear`) ")
        sb.Append("SELECT DISTINCT i.`id_isometrico`, NOW(), 1000 ")
        sb.Append("FROM `").Append(tablaIds).Append("` d INNER JOIN `").Append(tablaCsv).Append("` c ON c.`").Append(ColValoresIdDesgloseCsv).Append("` = d.`").Append(ColValoresIdDesgloseCsv).Append("` AND c.`").Append(ColDesgloseIdFichero).Append("` = ").Append(idF).Append(" ")
        sb.Append("INNER JOIN `").Append(TablaWmIsometricos).Append("` i ON i.`id_isometrico` = d.`id_isometrico` AND i.`f_eliminar` IS NULL ")
        sb.Append("LEFT JOIN `gstpr_wm_datos_caracteristicas_isometrico_generales` ci ON ci.`id_isometrico` = i.`id_isometrico` AND ci.`f_eliminar` IS NULL ")
        sb.Append("WHERE d.`id_isometrico` IS NOT NULL AND ci.`id_datos_caracteristicas_isometrico` IS NULL;")
        sb.AppendLine().AppendLine()

        ' The last of the four statements. The script ends with a blank line after it.
        sb.Append("INSERT INTO `gstpr_wm_datos_caracteristicas_tramo_generales` (`id_tramo`, `f_crear`, `e_crear`) ")
        sb.Append("SELECT DISTINCT t.`id_tramo`, NOW(), 1000 ")
        sb.Append("FROM `").Append(tablaIds).Append("` d INNER JOIN `").Append(tablaCsv).Append("` c ON c.`").Append(ColValoresIdDesgloseCsv).Append("` = d.`").Append(ColValoresIdDesgloseCsv).Append("` AND c.`").Append(ColDesgloseIdFichero).Append("` = ").Append(idF).Append(" ")
        sb.Append("INNER JOIN `").Append(TablaWmTramos).Append("` t ON t.`id_tramo` = d.`id_tramo` AND t.`f_eliminar` IS NULL ")
        sb.Append("LEFT JOIN `gstpr_wm_datos_caracteristicas_tramo_generales` ct ON ct.`id_tramo` = t.`id_tramo` AND ct.`f_eliminar` IS NULL ")
        sb.Append("WHERE d.`id_tramo` IS NOT NULL AND ct.`id_datos_caracteristicas_tramo` IS NULL;")
        sb.AppendLine().AppendLine()
    End Sub

    ''' <summary>
    ''' Follows the same procedure-then-fallback pattern as the state sync, using
    ''' SpCaracteristicasGeneralesImport. Only MySqlException 1305 on the caught exception enables
    ''' the fallback.
    ''' </summary>
    Private Sub AsegurarCaracteristicasGeneralesImportadorPorAsunto(trans As MySqlConnector.MySqlTransaction, Optional log As Action(Of String) = Nothing)
        Try
            Using cmd = CrearComando(SpCaracteristicasGeneralesImport, trans)
                cmd.CommandType = System.Data.CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@p_id_asunto", _asunto)
                cmd.Parameters.AddWithValue("@p_e_crear", If(_auth_id, ""))
                cmd.ExecuteNonQuery()
            End Using
            If log IsNot Nothing Then log("Características generales importador: sincronización completada por asunto.")
            Return
        Catch ex As Exception
            Dim mySqlEx As MySqlConnector.MySqlException = TryCast(ex, MySqlConnector.MySqlException)
            If mySqlEx Is Nothing OrElse mySqlEx.Number <> 1305 Then
                Throw New InvalidOperationException("Error sincronizando características generales por asunto: " & ex.Message, ex)
            End If
            ' Fallback SQL si el procedimiento no existe (error 1305).
        End Try

        ' Fallback: one anti-join insert each for isometric, tramo and union general
        ' characteristics, all sharing eCrear.
        Dim eCrear As String = If(_auth_id, "")
        ' Adds a characteristic row for every non-deleted isometric of the project that has no
        ' non-deleted one.
        Dim sqlCarIso As String = "INSERT INTO `gstpr_wm_datos_caracteristicas_isometrico_generales` (`id_isometrico`, `f_crear`, `e_crear`) " &
                                  "SELECT i.`id_isometrico`, NOW(), @e " &
                                  "FROM `gstpr_wm_isometricos` i " &
                                  "LEFT JOIN `gstpr_wm_datos_caracteristicas_isometrico_generales` ci ON ci.`id_isometrico` = i.`id_isometrico` AND ci.`f_eliminar` IS NULL " &
                                  "WHERE i.`f_eliminar` IS NULL AND i.`id_asunto` = @a AND ci.`id_datos_caracteristicas_isometrico` IS NULL"
        Using cmd As MySqlConnector.MySqlCommand = CrearComando(sqlCarIso, trans)
            cmd.Parameters.AddWithValue("@a", _asunto)
            cmd.Parameters.AddWithValue("@e", eCrear)
            cmd.ExecuteNonQuery()
        End Using

        ' Tramos reach the project through their isometric's id_asunto, so tramos under deleted
        ' isometrics are left out.
        Dim sqlCarTramo As String = "INSERT INTO `gstpr_wm_datos_caracteristicas_tramo_generales` (`id_tramo`, `f_crear`, `e_crear`) " &
                                    "SELECT t.`id_tramo`, NOW(), @e " &
                                    "FROM `gstpr_wm_tramos` t " &
                                    "INNER JOIN `gstpr_wm_isometricos` i ON i.`id_isometrico` = t.`id_isometrico` AND i.`f_eliminar` IS NULL AND i.`id_asunto` = @a " &
                                    "LEFT JOIN `gstpr_wm_datos_caracteristicas_tramo_generales` ct ON ct.`id_tramo` = t.`id_tramo` AND ct.`f_eliminar` IS NULL " &
                                    "WHERE t.`f_eliminar` IS NULL AND ct.`id_datos_caracteristicas_tramo` IS NULL"
        Using cmd As MySqlConnector.MySqlCommand = CrearComando(sqlCarTramo, trans)
            cmd.Parameters.AddWithValue("@a", _asunto)
            cmd.Parameters.AddWithValue("@e", eCrear)
            cmd.ExecuteNonQuery()
        End Using

        ' Same rule for uniones, keyed on id_datos_caracteristicas_union being absent.
        Dim sqlCarUnion As String = "INSERT INTO `gstpr_wm_datos_caracteristicas_union_generales` (`id_union`, `f_crear`, `e_crear`) " &
                                    "SELECT u.`id_union`, NOW(), @e " &
                                    "FROM `gstpr_wm_uniones` u " &
                                    "INNER JOIN `gstpr_wm_isometricos` i ON i.`id_isometrico` = u.`id_isometrico` AND i.`f_eliminar` IS NULL AND i.`id_asunto` = @a " &
                                    "LEFT JOIN `gstpr_wm_datos_caracteristicas_union_generales` cu ON cu.`id_union` = u.`id_union` AND cu.`f_eliminar` IS NULL " &
                                    "WHERE u.`f_eliminar` IS NULL AND cu.`id_datos_caracteristicas_union` IS NULL"
        Using cmd As MySqlConnector.MySqlCommand = CrearComando(sqlCarUnion, trans)
            cmd.Parameters.AddWithValue("@a", _asunto)
            cmd.Parameters.AddWithValue("@e", eCrear)
            cmd.ExecuteNonQuery()
        End Using
        If log IsNot Nothing Then log("Características generales importador: sincronización completada (fallback SQL).")
    End Sub

    ''' <summary>
    ''' Returns the first candidate that exists in the schema, checked in order, so the _union table
    ''' wins when both exist. Returns an empty string when neither exists, and the caller treats
    ''' that as "skip with a warning".
    ''' </summary>
    Private Function ResolverTablaProduccionUnionImportador(esquema As String, trans As MySqlConnector.MySqlTransaction) As String
        Dim candidatas As String() = {
            "gstpr_wm_datos_produccion_union",
            "gstpr_wm_datos_produccion"
        }
        For Each tabla In candidatas
            If ExisteTabla(esquema, tabla, trans) Then Return tabla
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Rellena filas base inexistentes (estados y características generales) por asunto.
    ''' </summary>
    Private Sub AsegurarFilasBaseImportadorPorAsunto(Optional trans As MySqlConnector.MySqlTransaction = Nothing, Optional log As Action(Of String) = Nothing)
        ' Runs the steps in a fixed order, all with the same transaction, which may be Nothing.
        ' The first three steps throw on failure, and a throw stops the steps after it.
        AsegurarEstadosInicialesImportadorPorAsunto(trans, log)
        AsegurarCaracteristicasGeneralesImportadorPorAsunto(trans, log)
        AsegurarProduccionUnionImportadorPorAsunto(trans, log)
        AsegurarCortadasUnionImportadorPorAsunto(trans, log)
    End Sub

    ''' <summary>
    ''' Walks the InnerException chain and returns the first MySqlException it finds. For an
    ''' InvalidOperationException wrapping a MySqlException, the inner one is returned. A null
    ''' input, or a chain with no MySqlException, gives Nothing.
    ''' </summary>
    Private Shared Function ObtenerMySqlExceptionRaiz(ex As Exception) As MySqlConnector.MySqlException
        Dim actual As Exception = ex
        While actual IsNot Nothing
            Dim mySqlEx As MySqlConnector.MySqlException = TryCast(actual, MySqlConnector.MySqlException)
            If mySqlEx IsNot Nothing Then
                Return mySqlEx
            End If
            actual = actual.InnerException
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' True when error 1305 appears anywhere in the chain. Otherwise true when the outer message
    ''' contains "no existe" or "does not exist", ignoring case. Only the outer message is searched,
    ''' and any object named in it counts.
    ''' </summary>
    Private Shared Function EsErrorProcedimientoInexistente(ex As Exception) As Boolean
        Dim mySqlEx As MySqlConnector.MySqlException = ObtenerMySqlExceptionRaiz(ex)
        If mySqlEx IsNot Nothing AndAlso mySqlEx.Number = 1305 Then
            Return True
        End If

        Dim mensaje As String = If(ex Is Nothing, Nothing, ex.Message)
        ' A null exception or a null message becomes an empty string, which matches neither phrase
        ' and so gives False.
        If mensaje Is Nothing Then mensaje = ""
        Return mensaje.IndexOf("no existe", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               mensaje.IndexOf("does not exist", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Crea filas de producción faltantes para las uniones del asunto: por procedimiento SQL o, si no existe, con SQL directo.
    ''' </summary>
    Private Sub AsegurarProduccionUnionImportadorPorAsunto(trans As MySqlConnector.MySqlTransaction, Optional log As Action(Of String) = Nothing)
        ' Tries SpProduccionUnionesImport with the project and creator, and returns as soon as it
        ' succeeds.
        Try
            Using cmd As MySqlConnector.MySqlCommand = CrearComando(SpProduccionUnionesImport, trans)
                cmd.CommandType = System.Data.CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@p_id_asunto", _asunto)
                cmd.Parameters.AddWithValue("@p_e_crear", If(_auth_id, ""))
                cmd.ExecuteNonQuery()
            End Using
            If log IsNot Nothing Then log("Producción uniones importador: sincronización completada por asunto.")
            Return
        Catch ex As Exception
            ' Uses the wider missing-procedure test, so a 1305 wrapped inside another exception,
            ' or a matching message, also leads to the fallback.
            If Not EsErrorProcedimientoInexistente(ex) Then
                Throw New InvalidOperationException("Error sincronizando producción de uniones por asunto: " & ex.Message, ex)
            End If
            ' Fallback SQL si el procedimiento no existe.
        End Try

        ' The fallback adapts to the current schema. It first finds which production table exists,
        ' then which audit columns that table has.
        Dim esquema = EsquemaActual()
        Dim tablaProduccion = ResolverTablaProduccionUnionImportador(esquema, trans)
        ' A missing production table only logs a warning and returns. A table without the required
        ' union column, by contrast, throws.
        If String.IsNullOrWhiteSpace(tablaProduccion) Then
            If log IsNot Nothing Then log("WARNING: no se encontró tabla de producción de uniones para sincronizar (gstpr_wm_datos_produccion_union/gstpr_wm_datos_produccion).")
            Return
        End If
        If Not ExisteColumnaEnTabla(esquema, tablaProduccion, ColCompaneroIdUnion, trans) Then
            Throw New InvalidOperationException("La tabla " & tablaProduccion & " no tiene columna id_union para sincronización de producción.")
        End If

        ' The column and value lists grow in step, so positions always match. With f_crear but no
        ' e_crear, the result is "(`id_union`, `f_crear`) SELECT u.`id_union`, NOW()".
        Dim tieneFCrear As Boolean = ExisteColumnaEnTabla(esquema, tablaProduccion, "f_crear", trans)
        Dim tieneECrear As Boolean = ExisteColumnaEnTabla(esquema, tablaProduccion, "e_crear", trans)
        Dim tieneFEliminar As Boolean = ExisteColumnaEnTabla(esquema, tablaProduccion, "f_eliminar", trans)
        Dim colsInsert As New List(Of String) From {"`id_union`"}
        Dim valsSelect As New List(Of String) From {"u.`id_union`"}
        If tieneFCrear Then
            colsInsert.Add("`f_crear`")
            valsSelect.Add("NOW()")
        End If
        If tieneECrear Then
            colsInsert.Add("`e_crear`")
            valsSelect.Add("@e")
        End If

        Dim sqlInsert As New System.Text.StringBuilder()
        sqlInsert.Append("INSERT INTO `").Append(tablaProduccion).Append("` (").Append(String.Join(", ", colsInsert)).Append(") ")
        sqlInsert.Append("SELECT ").Append(String.Join(", ", valsSelect)).Append(" ")
        sqlInsert.Append("FROM `gstpr_wm_uniones` u ")
        sqlInsert.Append("INNER JOIN `gstpr_wm_isometricos` i ON i.`id_isometrico` = u.`id_isometrico` AND i.`f_eliminar` IS NULL AND i.`id_asunto` = @a ")
        ' Anti-join on id_union. The f_eliminar condition is added only when that column exists.
        ' Without it, any existing row for the union, deleted or not, counts as present.
        sqlInsert.Append("LEFT JOIN `").Append(tablaProduccion).Append("` p ON p.`id_union` = u.`id_union`")
        If tieneFEliminar Then sqlInsert.Append(" AND p.`f_eliminar` IS NULL")
        sqlInsert.Append(" WHERE u.`f_eliminar` IS NULL AND p.`id_union` IS NULL")

        Using cmd As MySqlConnector.MySqlCommand = CrearComando(sqlInsert.ToString(), trans)
            cmd.Parameters.AddWithValue("@a", _asunto)
            ' @e is bound only when e_crear is part of the statement, which is the only case where
            ' the text references it.
            If tieneECrear Then cmd.Parameters.AddWithValue("@e", If(_auth_id, ""))
            cmd.ExecuteNonQuery()
        End Using
        ' The log names the table that was actually used, since it may be either candidate.
        If log IsNot Nothing Then log("Producción uniones importador: sincronización completada (fallback SQL) en " & tablaProduccion & ".")
    End Sub

End Class
