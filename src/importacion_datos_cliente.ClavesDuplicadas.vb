' Lets a user settle duplicate-key import conflicts from the spreadsheet by choosing which
' database union or tramo a CSV row belongs to. Two listing functions join a control-table row to
' live isometrics and to unions or tramos by normalized code, so the user can see the candidates.
' Two resolving functions then run inside one MySQL transaction: they check the conflict row, load
' the chosen record, link it into the desglose table, mark the conflict as decided and delete
' pending SOLO_EN_EXCEL conflicts for that row. The tramo path also merges every live tramo in the
' same isometric that has the same normalized code into the chosen one, through
' FusionarTramosDuplicadosSpoolEnBd and FusionarTramoDuplicadoEnBd. Errors go into UltimoError,
' and callers get an empty or partial table, False, or -1.
Imports System.Globalization
Imports MySqlConnector

Partial Public Class importacion_datos_cliente

#Region "Homologación vistosas"

    ''' <summary>
    ''' Lista uniones de la BD ligadas al isométrico (con o sin tramo) para resolver en Excel.
    ''' </summary>
    Public Function ListarCandidatosUnionConflictoDuplicado(idFichero As Long, idDesgloseCsv As Long) As DataTable
        Dim dt As New DataTable("candidatos_union")
        ' A non-positive id returns the empty, column-less table without touching the database, so
        ' callers can check Rows.Count the same way in every case.
        If idFichero <= 0 OrElse idDesgloseCsv <= 0 Then Return dt

        Dim tablaControl As String = ""
        Dim tablaDesglose As String = ""
        ' The control and desglose table names are built at run time; if they cannot be resolved,
        ' the empty table is returned and the query is never built.
        If Not ObtenerNombresTablasControlImportacion(tablaControl, tablaDesglose, Nothing) Then
            Return dt
        End If

        ' Indexes 0 and 1 pick the CSV columns that make up the import key: the first is matched
        ' against the isometric code and the second against the union code.
        Dim colLinea As String = ResolverColumnaCsvClaveImportacion(0)
        Dim colSpool As String = ResolverColumnaCsvClaveImportacion(1)
        ' Both sides of each join go through the same normalizing expression, so codes that differ
        ' only in what that expression removes still match. The LEFT JOIN on tramos keeps unions
        ' that have no tramo, and they come back with spool ''. Rows whose key columns are NULL or
        ' empty are left out, and each returned row is one candidate union.
        Dim sql As String =
            "SELECT u.`id_union`, u.`cod_union`, IFNULL(t.`cod_tramo`,'') AS spool, " & _
            "i.`cod_isometrico` AS iso, u.`id_tramo`, u.`id_isometrico` " & _
            $"FROM `{tablaControl}` c " &
            $"INNER JOIN `gstpr_wm_isometricos` i ON i.`id_asunto`=@asunto AND i.`f_eliminar` IS NULL AND {ExprComparacionTextoNormalizado("i.`cod_isometrico`")}={ExprComparacionTextoNormalizado($"c.`{colLinea}`")} " &
            $"INNER JOIN `gstpr_wm_uniones` u ON u.`id_isometrico`=i.`id_isometrico` AND u.`f_eliminar` IS NULL AND {ExprComparacionCodUnionNormalizado("u.`cod_union`")}={ExprComparacionCodUnionNormalizado($"c.`{colSpool}`")} " &
            "LEFT JOIN `gstpr_wm_tramos` t ON t.`id_tramo`=u.`id_tramo` AND t.`f_eliminar` IS NULL " &
            $"WHERE c.`id_fichero`=@idf AND c.`id_desglose_csv`=@idd AND c.`{colLinea}` IS NOT NULL AND c.`{colLinea}`<>'' " &
            $"AND c.`{colSpool}` IS NOT NULL AND c.`{colSpool}`<>'' " &
            " ORDER BY u.`id_union`;"
        ' A failure during fill is not rethrown: the message goes to UltimoError and whatever dt
        ' holds at that point is returned, so an empty result can mean either no candidates or an
        ' error.
        Try
            _cnx.AbrirConexion(True)
            Using cmd As MySqlCommand = CrearComando(sql, Nothing)
                cmd.Parameters.AddWithValue("@idf", idFichero)
                cmd.Parameters.AddWithValue("@idd", idDesgloseCsv)
                cmd.Parameters.AddWithValue("@asunto", Me._asunto)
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
    ''' Resuelve CLAVE_DUPLICADA eligiendo id_union en Excel.
    ''' </summary>
    Public Function ResolverClaveDuplicadaImportacion(idConflicto As Long, idUnionElegido As Long) As Boolean
        ' Both ids must be positive; a zero or negative id fails at once with a message and never
        ' opens a transaction.
        If idConflicto <= 0 OrElse idUnionElegido <= 0 Then
            UltimoError = "Conflicto o id_union no válido."
            Return False
        End If

        Dim tablaConf As String = ObtenerNombreTablaConflictosImportacion(Nothing)
        Dim tablaControl As String = ""
        Dim tablaDesglose As String = ""
        ' The conflicts table name and the control/desglose names must all resolve before anything
        ' is read, because every statement below concatenates them into its SQL.
        If String.IsNullOrWhiteSpace(tablaConf) OrElse
           Not ObtenerNombresTablasControlImportacion(tablaControl, tablaDesglose, Nothing) Then
            Return False
        End If

        Try
            _cnx.AbrirConexion(True)
            ' Every read and write below shares this transaction, so the desglose update, the
            ' conflict decision and the cleanup delete commit together or not at all.
            Using trans As MySqlTransaction = _cnx.conexion.BeginTransaction()
                Dim idFichero As Long = 0
                Dim idDesgloseCsv As Long = 0

                ' The type filter means an id that belongs to a conflict of another type counts as
                ' not found, so this path cannot settle other kinds of conflict.
                Using cmdC As MySqlCommand = CrearComando(
                        "SELECT `id_fichero`,`id_desglose_csv` FROM `" & tablaConf &
                        "` WHERE `id_conflicto`=@id AND `tipo_conflicto`='CLAVE_DUPLICADA' LIMIT 1;", trans)
                    cmdC.Parameters.AddWithValue("@id", idConflicto)
                    Using dr As MySqlDataReader = cmdC.ExecuteReader()
                        If Not dr.Read() Then
                            UltimoError = "Conflicto CLAVE_DUPLICADA no encontrado."
                            Return False
                        End If
                        ' The column names come from shared constants; a NULL in either column
                        ' makes Convert.ToInt64 throw, and the outer Catch turns that into a False
                        ' result.
                        idFichero = Convert.ToInt64(dr(ColDesgloseIdFichero), CultureInfo.InvariantCulture)
                        idDesgloseCsv = Convert.ToInt64(dr(ColValoresIdDesgloseCsv), CultureInfo.InvariantCulture)
                    End Using
                End Using

                Dim idIsometrico As Object = DBNull.Value
                Dim idTramo As Object = DBNull.Value
                ' The chosen union must exist and not be soft-deleted (f_eliminar IS NULL); its
                ' isometric and tramo are read so the desglose row can be completed.
                Using cmdU As MySqlCommand = CrearComando(
                        "SELECT `id_isometrico`,`id_tramo` FROM `gstpr_wm_uniones` " &
                        "WHERE `id_union`=@u AND `f_eliminar` IS NULL LIMIT 1;", trans)
                    cmdU.Parameters.AddWithValue("@u", idUnionElegido)
                    Using dr As MySqlDataReader = cmdU.ExecuteReader()
                        If Not dr.Read() Then
                            UltimoError = "id_union " & idUnionElegido.ToString(CultureInfo.InvariantCulture) & " no existe en BD."
                            Return False
                        End If
                        idIsometrico = dr("id_isometrico")
                        idTramo = dr("id_tramo")
                    End Using
                End Using

                ' id_union is always overwritten, but COALESCE only fills id_isometrico and
                ' id_tramo when they are NULL. For example, a row that already has id_isometrico 7
                ' keeps 7 even if the chosen union belongs to isometric 9.
                Using cmdAct As MySqlCommand = CrearComando(
                        "UPDATE `" & tablaDesglose & "` SET `id_union`=@u, " &
                        "`id_isometrico`=COALESCE(`id_isometrico`, @iso), " &
                        "`id_tramo`=COALESCE(`id_tramo`, @tr) WHERE `id_desglose_csv`=@idd;", trans)
                    cmdAct.Parameters.AddWithValue("@u", idUnionElegido)
                    cmdAct.Parameters.AddWithValue("@iso", idIsometrico)
                    ' A union without a tramo passes DBNull explicitly, so COALESCE leaves a NULL
                    ' id_tramo as NULL instead of receiving a Nothing parameter.
                    cmdAct.Parameters.AddWithValue("@tr", If(idTramo Is Nothing OrElse idTramo Is DBNull.Value,
                                                             DirectCast(DBNull.Value, Object), idTramo))
                    cmdAct.Parameters.AddWithValue("@idd", idDesgloseCsv)
                    ' Zero affected rows means no desglose row has that id_desglose_csv, so the
                    ' transaction is rolled back before the conflict is marked decided.
                    If cmdAct.ExecuteNonQuery() <= 0 Then
                        UltimoError = "No se pudo actualizar tabla_ids para id_desglose_csv=" & idDesgloseCsv.ToString(CultureInfo.InvariantCulture)
                        trans.Rollback()
                        Return False
                    End If
                End Using

                ' The conflict records the chosen union, EXCEL as the decision, the deciding user
                ' and the time. The note is appended: a motivo of 'dup' with union 42 becomes 'dup
                ' | Casado manual id_union=42', and a NULL motivo starts from ''.
                Using cmdOk As MySqlCommand = CrearComando(
                        "UPDATE `" & tablaConf & "` SET `id_union`=@u,`decision_usuario`='EXCEL',`estado`='DECIDIDO',`auth_decisor`=@auth," &
                        "`f_decision`=NOW(), `motivo_sugerencia`=CONCAT(IFNULL(`motivo_sugerencia`,''),' | Casado manual id_union=',@u) " &
                        "WHERE `id_conflicto`=@id;", trans)
                    cmdOk.Parameters.AddWithValue("@u", idUnionElegido)
                    cmdOk.Parameters.AddWithValue("@auth", _auth_id)
                    cmdOk.Parameters.AddWithValue("@id", idConflicto)
                    cmdOk.ExecuteNonQuery()
                End Using

                ' Once the row is tied to a union it is no longer Excel-only, so any pending
                ' SOLO_EN_EXCEL conflict for the same file and row is deleted rather than left for
                ' the user.
                Using cmdDel As MySqlCommand = CrearComando(
                        "DELETE FROM `" & tablaConf & "` WHERE `id_fichero`=@idf AND `id_desglose_csv`=@idd AND " &
                        "`tipo_conflicto`='SOLO_EN_EXCEL' AND `estado`='PENDIENTE';", trans)
                    cmdDel.Parameters.AddWithValue("@idf", idFichero)
                    cmdDel.Parameters.AddWithValue("@idd", idDesgloseCsv)
                    cmdDel.ExecuteNonQuery()
                End Using

                ' Commit is the only way this path returns True; every earlier failure returns
                ' before it.
                trans.Commit()
                Return True
            End Using
        Catch ex As Exception
            UltimoError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lista tramos de la BD ligados al isométrico resuelto en el CSV (conflicto TRAMO_DUPLICADO_BD).
    ''' </summary>
    Public Function ListarCandidatosTramoConflictoDuplicado(idFichero As Long, idDesgloseCsv As Long) As DataTable
        ' Same contract as the union listing: invalid ids or unresolved table names give an empty
        ' table named candidatos_tramo.
        Dim dt As New DataTable("candidatos_tramo")
        If idFichero <= 0 OrElse idDesgloseCsv <= 0 Then Return dt

        Dim tablaControl As String = ""
        Dim tablaDesglose As String = ""
        If Not ObtenerNombresTablasControlImportacion(tablaControl, tablaDesglose, Nothing) Then
            Return dt
        End If

        ' Unlike the union listing, the key columns here come from two fixed CSV header texts
        ' passed through SanearNombreColumnaMysql, rather than from
        ' ResolverColumnaCsvClaveImportacion.
        Dim colLinea As String = SanearNombreColumnaMysql("ISO Number")
        Dim colSpool As String = SanearNombreColumnaMysql("Spool No.")
        ' Only live tramos of live isometrics in the current asunto whose normalized code equals
        ' the row's spool are returned, ordered by id_tramo. Several rows mean the same spool
        ' exists more than once in the database.
        Dim sql As String =
            "SELECT t.`id_tramo`, t.`cod_tramo` AS spool, i.`cod_isometrico` AS iso, t.`id_isometrico` " &
            $"FROM `{tablaControl}` c " &
            $"INNER JOIN `gstpr_wm_isometricos` i ON i.`id_asunto`=@asunto AND i.`f_eliminar` IS NULL AND {ExprComparacionTextoNormalizado("i.`cod_isometrico`")}={ExprComparacionTextoNormalizado($"c.`{colLinea}`")} " &
            $"INNER JOIN `gstpr_wm_tramos` t ON t.`id_isometrico`=i.`id_isometrico` AND t.`f_eliminar` IS NULL AND {ExprComparacionTextoNormalizado("t.`cod_tramo`")}={ExprComparacionTextoNormalizado($"c.`{colSpool}`")} " &
            $"WHERE c.`id_fichero`=@idf AND c.`id_desglose_csv`=@idd AND c.`{colLinea}` IS NOT NULL AND c.`{colLinea}`<>'' " &
            $"AND c.`{colSpool}` IS NOT NULL AND c.`{colSpool}`<>''  ORDER BY t.`id_tramo`;"
        Try
            _cnx.AbrirConexion(True)
            Using cmd As MySqlCommand = CrearComando(sql, Nothing)
                cmd.Parameters.AddWithValue("@idf", idFichero)
                cmd.Parameters.AddWithValue("@idd", idDesgloseCsv)
                cmd.Parameters.AddWithValue("@asunto", Me._asunto)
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
    ''' Resuelve CLAVE_DUPLICADA (y tramo duplicado en BD) eligiendo id_tramo en Excel.
    ''' Fusiona TODOS los tramos del isométrico con el mismo cod_tramo que el elegido.
    ''' </summary>
    Public Function ResolverClaveDuplicadaTramoImportacion(idConflicto As Long, idTramoElegido As Long) As Boolean
        ' Both the conflict id and the chosen tramo must be positive before any table lookup or
        ' transaction.
        If idConflicto <= 0 OrElse idTramoElegido <= 0 Then
            UltimoError = "Conflicto o id_tramo no válido."
            Return False
        End If

        Dim tablaConf As String = ObtenerNombreTablaConflictosImportacion(Nothing)
        Dim tablaControl As String = ""
        Dim tablaDesglose As String = ""
        If String.IsNullOrWhiteSpace(tablaConf) OrElse
           Not ObtenerNombresTablasControlImportacion(tablaControl, tablaDesglose, Nothing) Then
            Return False
        End If

        Try
            _cnx.AbrirConexion(True)
            Using trans As MySqlTransaction = _cnx.conexion.BeginTransaction()
                Dim idFichero As Long = 0
                Dim idDesgloseCsv As Long = 0
                ' Two conflict types reach this method; the flag decides below whether failing to
                ' update the desglose row is fatal.
                Dim esClaveDuplicada As Boolean = False
                Dim claveExcel As String = ""

                ' Besides the ids, valor_excel is read so that, after the merge, other pending
                ' conflicts about the same spreadsheet key can be closed in the same transaction.
                Using cmdC As MySqlCommand = CrearComando(
                        "SELECT `id_fichero`,`id_desglose_csv`,`tipo_conflicto`,`valor_excel` FROM `" & tablaConf &
                        "` WHERE `id_conflicto`=@id AND `tipo_conflicto` IN ('CLAVE_DUPLICADA','TRAMO_DUPLICADO_BD') LIMIT 1;", trans)
                    cmdC.Parameters.AddWithValue("@id", idConflicto)
                    Using dr As MySqlDataReader = cmdC.ExecuteReader()
                        If Not dr.Read() Then
                            UltimoError = "Conflicto de tramo duplicado no encontrado."
                            Return False
                        End If
                        idFichero = Convert.ToInt64(dr(ColDesgloseIdFichero), CultureInfo.InvariantCulture)
                        ' id_desglose_csv may be NULL for these conflicts; it then stays 0, which
                        ' turns off the desglose update and the SOLO_EN_EXCEL cleanup further
                        ' down.
                        If Not dr.IsDBNull(dr.GetOrdinal(ColValoresIdDesgloseCsv)) Then
                            idDesgloseCsv = Convert.ToInt64(dr(ColValoresIdDesgloseCsv), CultureInfo.InvariantCulture)
                        End If
                        esClaveDuplicada = String.Equals(
                            Convert.ToString(dr("tipo_conflicto"), CultureInfo.InvariantCulture),
                            "CLAVE_DUPLICADA",
                            StringComparison.OrdinalIgnoreCase)
                        ' A NULL valor_excel becomes ''. The value is trimmed, so a key made only
                        ' of spaces also counts as empty and the sibling-conflict update is
                        ' skipped.
                        claveExcel = If(dr.IsDBNull(dr.GetOrdinal("valor_excel")), "",
                            Convert.ToString(dr("valor_excel"), CultureInfo.InvariantCulture).Trim())
                    End Using
                End Using

                Dim idIsometrico As Object = DBNull.Value
                ' The chosen tramo must be live; its isometric is the scope in which duplicates
                ' are looked for and merged.
                Using cmdT As MySqlCommand = CrearComando(
                        "SELECT `id_isometrico` FROM `gstpr_wm_tramos` WHERE `id_tramo`=@t AND `f_eliminar` IS NULL LIMIT 1;", trans)
                    cmdT.Parameters.AddWithValue("@t", idTramoElegido)
                    Using dr As MySqlDataReader = cmdT.ExecuteReader()
                        If Not dr.Read() Then
                            UltimoError = "id_tramo " & idTramoElegido.ToString(CultureInfo.InvariantCulture) & " no existe en BD."
                            Return False
                        End If
                        idIsometrico = dr("id_isometrico")
                    End Using
                End Using

                If idDesgloseCsv > 0 Then
                    Using cmdAct As MySqlCommand = CrearComando(
                            "UPDATE `" & tablaDesglose & "` SET `id_tramo`=@t, `id_isometrico`=COALESCE(`id_isometrico`, @iso) WHERE `id_desglose_csv`=@idd;", trans)
                        cmdAct.Parameters.AddWithValue("@t", idTramoElegido)
                        cmdAct.Parameters.AddWithValue("@iso", idIsometrico)
                        cmdAct.Parameters.AddWithValue("@idd", idDesgloseCsv)
                        ' For CLAVE_DUPLICADA, zero updated rows is an error and rolls back. For
                        ' TRAMO_DUPLICADO_BD it is tolerated and the merge still runs.
                        If cmdAct.ExecuteNonQuery() <= 0 AndAlso esClaveDuplicada Then
                            UltimoError = "No se pudo actualizar tabla_ids para id_desglose_csv=" & idDesgloseCsv.ToString(CultureInfo.InvariantCulture)
                            trans.Rollback()
                            Return False
                        End If
                    End Using
                End If

                ' A NULL isometric on the chosen tramo makes Convert.ToInt64 throw, which the
                ' outer Catch reports as False.
                Dim nFusionados As Integer = FusionarTramosDuplicadosSpoolEnBd(
                    idTramoElegido, Convert.ToInt64(idIsometrico, CultureInfo.InvariantCulture), tablaDesglose, trans)
                ' A negative count means a merge step failed and already set UltimoError. Rolling
                ' back here also undoes the desglose update made above.
                If nFusionados < 0 Then
                    trans.Rollback()
                    Return False
                End If

                ' The note records the chosen tramo and nFusionados, which is a total of affected
                ' rows across all merge statements, not a count of tramos. For example, two
                ' duplicates that each moved 3 rows give fusionados=6.
                Using cmdOk As MySqlCommand = CrearComando(
                        "UPDATE `" & tablaConf & "` SET `decision_usuario`='EXCEL',`estado`='DECIDIDO',`auth_decisor`=@auth," &
                        "`f_decision`=NOW(), `motivo_sugerencia`=CONCAT(IFNULL(`motivo_sugerencia`,''),' | Casado manual id_tramo=',@t,'; fusionados=',@nf) " &
                        "WHERE `id_conflicto`=@id;", trans)
                    cmdOk.Parameters.AddWithValue("@t", idTramoElegido)
                    cmdOk.Parameters.AddWithValue("@nf", nFusionados)
                    cmdOk.Parameters.AddWithValue("@auth", _auth_id)
                    cmdOk.Parameters.AddWithValue("@id", idConflicto)
                    cmdOk.ExecuteNonQuery()
                End Using

                ' Other pending duplicate conflicts in the same file with exactly the same
                ' valor_excel are closed as well, because the merge has already unified their
                ' tramos. The current conflict is left out by id_conflicto<>@id.
                If claveExcel.Length > 0 Then
                    Using cmdOthers As MySqlCommand = CrearComando(
                            "UPDATE `" & tablaConf & "` SET `estado`='DECIDIDO',`decision_usuario`='EXCEL',`auth_decisor`=@auth," &
                            "`f_decision`=NOW(), `motivo_sugerencia`=CONCAT(IFNULL(`motivo_sugerencia`,''),' | Cerrado tras unificar id_tramo=',@t) " &
                            "WHERE `id_fichero`=@idf AND `tipo_conflicto` IN ('CLAVE_DUPLICADA','TRAMO_DUPLICADO_BD') AND `estado`='PENDIENTE' " &
                            "AND `valor_excel`=@clave AND `id_conflicto`<>@id;", trans)
                        cmdOthers.Parameters.AddWithValue("@t", idTramoElegido)
                        cmdOthers.Parameters.AddWithValue("@auth", _auth_id)
                        cmdOthers.Parameters.AddWithValue("@idf", idFichero)
                        cmdOthers.Parameters.AddWithValue("@clave", claveExcel)
                        cmdOthers.Parameters.AddWithValue("@id", idConflicto)
                        cmdOthers.ExecuteNonQuery()
                    End Using
                End If

                ' The Excel-only cleanup needs a concrete desglose row, so it is skipped when the
                ' conflict had no id_desglose_csv.
                If idDesgloseCsv > 0 Then
                    Using cmdDel As MySqlCommand = CrearComando(
                            "DELETE FROM `" & tablaConf & "` WHERE `id_fichero`=@idf AND `id_desglose_csv`=@idd AND " &
                            "`tipo_conflicto`='SOLO_EN_EXCEL' AND `estado`='PENDIENTE';", trans)
                        cmdDel.Parameters.AddWithValue("@idf", idFichero)
                        cmdDel.Parameters.AddWithValue("@idd", idDesgloseCsv)
                        cmdDel.ExecuteNonQuery()
                    End Using
                End If

                ' Commit happens only after the merge and every status update succeed, so the
                ' whole unification applies at once.
                trans.Commit()
                Return True
            End Using
        Catch ex As Exception
            UltimoError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Al unificar un CodTramo en Excel, fusiona todos los tramos duplicados en BD del mismo isométrico;
    ''' migra revisiones, estados, etc.
    ''' </summary>
    Private Function FusionarTramosDuplicadosSpoolEnBd(idTramoValido As Long, idIsometrico As Long, tablaIds As String,
                                                       trans As MySqlTransaction) As Integer
        ' Invalid ids report zero merged rows instead of an error, so the caller carries on and
        ' still records the decision.
        If idTramoValido <= 0 OrElse idIsometrico <= 0 Then Return 0

        Dim idsDuplicados As New List(Of Long)
        ' The self-join on tv reads the chosen tramo's own code and also requires it to be live.
        ' Every other live tramo in the same isometric with an equal normalized code is a
        ' duplicate to merge.
        Using cmd As MySqlCommand = CrearComando(
                "SELECT t.`id_tramo` FROM `gstpr_wm_tramos` t " &
                "INNER JOIN `gstpr_wm_tramos` tv ON tv.`id_tramo`=@v AND tv.`f_eliminar` IS NULL " &
                "WHERE t.`id_isometrico`=@iso AND t.`f_eliminar` IS NULL AND t.`id_tramo`<>@v " &
                "AND " & ExprComparacionTextoNormalizado("t.`cod_tramo`") & "=" & ExprComparacionTextoNormalizado("tv.`cod_tramo`") & ";", trans)
            cmd.Parameters.AddWithValue("@v", idTramoValido)
            cmd.Parameters.AddWithValue("@iso", idIsometrico)
            Using dr As MySqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    idsDuplicados.Add(Convert.ToInt64(dr("id_tramo"), CultureInfo.InvariantCulture))
                End While
            End Using
        End Using

        ' No duplicates found returns 0, which the caller treats as success.
        If idsDuplicados.Count = 0 Then Return 0

        Dim totalFusionados As Integer = 0
        ' Duplicates are merged one at a time; the first failure returns -1 at once, and the
        ' caller's rollback undoes the merges already done in this transaction.
        For Each idTramoDup As Long In idsDuplicados
            Dim n As Integer = FusionarTramoDuplicadoEnBd(idTramoValido, idTramoDup, tablaIds, trans)
            If n < 0 Then Return -1
            totalFusionados += n
        Next
        Return totalFusionados
    End Function

    ''' <summary>
    ''' Moves every dependent record of one duplicate tramo onto the valid tramo, or retires it
    ''' where the valid tramo already has an equivalent, then soft-deletes the duplicate. It returns
    ''' the total of affected rows, or -1 with UltimoError set.
    ''' </summary>
    Private Function FusionarTramoDuplicadoEnBd(idTramoValido As Long, idTramoDup As Long, tablaIds As String,
                                                trans As MySqlTransaction) As Integer
        ' Equal ids return 0 straight away; otherwise the final step would soft-delete the tramo
        ' that is meant to survive.
        If idTramoValido <= 0 OrElse idTramoDup <= 0 OrElse idTramoValido = idTramoDup Then
            Return 0
        End If

        Dim nMov As Integer = 0
        Try
            ' Unions have no per-tramo uniqueness, so every live union of the duplicate is moved
            ' to the valid tramo.
            Using cmdUnion As MySqlCommand = CrearComando(
                    "UPDATE `gstpr_wm_uniones` SET `id_tramo`=@v WHERE `id_tramo`=@d AND `f_eliminar` IS NULL;", trans)
                cmdUnion.Parameters.AddWithValue("@v", idTramoValido)
                cmdUnion.Parameters.AddWithValue("@d", idTramoDup)
                nMov += cmdUnion.ExecuteNonQuery()
            End Using

            ' The anti-join moves a revision only when the valid tramo has no live revision with
            ' the same number. For example, if the duplicate has revisions 0 and 1 and the valid
            ' tramo has 0, only revision 1 moves.
            Using cmdRev As MySqlCommand = CrearComando(
                    "UPDATE `gstpr_wm_revision_tramo` rd LEFT JOIN `gstpr_wm_revision_tramo` rv " &
                    "ON rv.`id_tramo`=@v AND rv.`revision`=rd.`revision` AND rv.`f_eliminar` IS NULL " &
                    "SET rd.`id_tramo`=@v WHERE rd.`id_tramo`=@d AND rd.`f_eliminar` IS NULL AND rv.`id_revision` IS NULL;", trans)
                cmdRev.Parameters.AddWithValue("@v", idTramoValido)
                cmdRev.Parameters.AddWithValue("@d", idTramoDup)
                nMov += cmdRev.ExecuteNonQuery()
            End Using
            ' Whatever is still live on the duplicate is now only the clashing revisions, and they
            ' are soft-deleted. The move must run first, or every revision of the duplicate would
            ' be retired.
            Using cmdRev As MySqlCommand = CrearComando(
                    "UPDATE `gstpr_wm_revision_tramo` SET `f_eliminar`=NOW(), `e_eliminar`=@auth " &
                    "WHERE `id_tramo`=@d AND `f_eliminar` IS NULL;", trans)
                cmdRev.Parameters.AddWithValue("@d", idTramoDup)
                cmdRev.Parameters.AddWithValue("@auth", _auth_id)
                nMov += cmdRev.ExecuteNonQuery()
            End Using

            ' Status data is taken as one live row per tramo: the duplicate's row is moved only
            ' when the valid tramo has no live status row at all.
            Using cmdEst As MySqlCommand = CrearComando(
                    "UPDATE `gstpr_wm_datos_estados_tramo` ed LEFT JOIN `gstpr_wm_datos_estados_tramo` ev " &
                    "ON ev.`id_tramo`=@v AND ev.`f_eliminar` IS NULL " &
                    "SET ed.`id_tramo`=@v WHERE ed.`id_tramo`=@d AND ed.`f_eliminar` IS NULL AND ev.`id_tramo` IS NULL;", trans)
                cmdEst.Parameters.AddWithValue("@v", idTramoValido)
                cmdEst.Parameters.AddWithValue("@d", idTramoDup)
                nMov += cmdEst.ExecuteNonQuery()
            End Using
            ' When both tramos had a status row, each empty status on the valid row is filled from
            ' the duplicate's row. If the row was moved above, the duplicate has no live row left
            ' and this join updates nothing.
            Using cmdEst As MySqlCommand = CrearComando(
                    "UPDATE `gstpr_wm_datos_estados_tramo` ek " &
                    "INNER JOIN `gstpr_wm_datos_estados_tramo` ed ON ed.`id_tramo`=@d AND ed.`f_eliminar` IS NULL " &
                    "SET ek.`id_estado_activo`=COALESCE(ek.`id_estado_activo`,ed.`id_estado_activo`), " &
                    "ek.`id_estado_fabricacion`=COALESCE(ek.`id_estado_fabricacion`,ed.`id_estado_fabricacion`), " &
                    "ek.`id_estado_ensayo`=COALESCE(ek.`id_estado_ensayo`,ed.`id_estado_ensayo`) " &
                    "WHERE ek.`id_tramo`=@v AND ek.`f_eliminar` IS NULL;", trans)
                cmdEst.Parameters.AddWithValue("@v", idTramoValido)
                cmdEst.Parameters.AddWithValue("@d", idTramoDup)
                nMov += cmdEst.ExecuteNonQuery()
            End Using
            ' Any status row still live on the duplicate has either been moved or used as a
            ' fill-in source, so it is soft-deleted.
            Using cmdEst As MySqlCommand = CrearComando(
                    "UPDATE `gstpr_wm_datos_estados_tramo` SET `f_eliminar`=NOW(), `e_eliminar`=@auth " &
                    "WHERE `id_tramo`=@d AND `f_eliminar` IS NULL;", trans)
                cmdEst.Parameters.AddWithValue("@d", idTramoDup)
                cmdEst.Parameters.AddWithValue("@auth", _auth_id)
                nMov += cmdEst.ExecuteNonQuery()
            End Using

            ' General characteristics are moved only when the valid tramo has none; unlike status
            ' rows, no fields are copied when both exist.
            Using cmdCar As MySqlCommand = CrearComando(
                    "UPDATE `gstpr_wm_datos_caracteristicas_tramo_generales` gd " &
                    "LEFT JOIN `gstpr_wm_datos_caracteristicas_tramo_generales` gv " &
                    "ON gv.`id_tramo`=@v AND gv.`f_eliminar` IS NULL " &
                    "SET gd.`id_tramo`=@v WHERE gd.`id_tramo`=@d AND gd.`f_eliminar` IS NULL AND gv.`id_tramo` IS NULL;", trans)
                cmdCar.Parameters.AddWithValue("@v", idTramoValido)
                cmdCar.Parameters.AddWithValue("@d", idTramoDup)
                nMov += cmdCar.ExecuteNonQuery()
            End Using
            ' Leftover characteristics rows of the duplicate are soft-deleted after the
            ' conditional move.
            Using cmdCar As MySqlCommand = CrearComando(
                    "UPDATE `gstpr_wm_datos_caracteristicas_tramo_generales` SET `f_eliminar`=NOW(), `e_eliminar`=@auth " &
                    "WHERE `id_tramo`=@d AND `f_eliminar` IS NULL;", trans)
                cmdCar.Parameters.AddWithValue("@d", idTramoDup)
                cmdCar.Parameters.AddWithValue("@auth", _auth_id)
                nMov += cmdCar.ExecuteNonQuery()
            End Using

            ' Stage dates are matched per production stage: a duplicate's date row moves only for
            ' stages where the valid tramo has no live row.
            Using cmdFecha As MySqlCommand = CrearComando(
                    "UPDATE `DodoM_tramos_fechas_datos` fd LEFT JOIN `DodoM_tramos_fechas_datos` fv " &
                    "ON fv.`id_tramo`=@v AND fv.`id_etapa_produccion`=fd.`id_etapa_produccion` AND fv.`f_eliminar` IS NULL " &
                    "SET fd.`id_tramo`=@v WHERE fd.`id_tramo`=@d AND fd.`f_eliminar` IS NULL AND fv.`id_fecha_datos` IS NULL;", trans)
                cmdFecha.Parameters.AddWithValue("@v", idTramoValido)
                cmdFecha.Parameters.AddWithValue("@d", idTramoDup)
                nMov += cmdFecha.ExecuteNonQuery()
            End Using
            ' For stages that both tramos have, an empty date on the valid row is filled from the
            ' duplicate's row for the same stage.
            Using cmdFecha As MySqlCommand = CrearComando(
                    "UPDATE `DodoM_tramos_fechas_datos` fk " &
                    "INNER JOIN `DodoM_tramos_fechas_datos` fd ON fd.`id_tramo`=@d AND fd.`f_eliminar` IS NULL " &
                    "AND fd.`id_etapa_produccion`=fk.`id_etapa_produccion` " &
                    "SET fk.`f_etapa`=COALESCE(fk.`f_etapa`,fd.`f_etapa`) " &
                    "WHERE fk.`id_tramo`=@v AND fk.`f_eliminar` IS NULL;", trans)
                cmdFecha.Parameters.AddWithValue("@v", idTramoValido)
                cmdFecha.Parameters.AddWithValue("@d", idTramoDup)
                nMov += cmdFecha.ExecuteNonQuery()
            End Using
            ' Date rows still live on the duplicate after the move and fill-in are soft-deleted.
            Using cmdFecha As MySqlCommand = CrearComando(
                    "UPDATE `DodoM_tramos_fechas_datos` SET `f_eliminar`=NOW(), `e_eliminar`=@auth " &
                    "WHERE `id_tramo`=@d AND `f_eliminar` IS NULL;", trans)
                cmdFecha.Parameters.AddWithValue("@d", idTramoDup)
                cmdFecha.Parameters.AddWithValue("@auth", _auth_id)
                nMov += cmdFecha.ExecuteNonQuery()
            End Using

            ' The import ids table is repointed only when its name passes
            ' EsIdentificadorSqlSeguro, because the name is concatenated into the SQL. This table
            ' has no f_eliminar filter, so every row with the duplicate tramo is changed.
            If Not String.IsNullOrWhiteSpace(tablaIds) AndAlso EsIdentificadorSqlSeguro(tablaIds) Then
                Using cmdIds As MySqlCommand = CrearComando(
                        "UPDATE `" & tablaIds & "` SET `id_tramo`=@v WHERE `id_tramo`=@d;", trans)
                    cmdIds.Parameters.AddWithValue("@v", idTramoValido)
                    cmdIds.Parameters.AddWithValue("@d", idTramoDup)
                    nMov += cmdIds.ExecuteNonQuery()
                End Using
            End If

            ' The supports update sits in its own Try. An exception from it is discarded and the
            ' merge continues without adding to nMov.
            Try
                Using cmdSop As MySqlCommand = CrearComando(
                        "UPDATE `DodoM_soportes` SET `id_tramo`=@v WHERE `id_tramo`=@d AND `f_eliminar` IS NULL;", trans)
                    cmdSop.Parameters.AddWithValue("@v", idTramoValido)
                    cmdSop.Parameters.AddWithValue("@d", idTramoDup)
                    nMov += cmdSop.ExecuteNonQuery()
                End Using
            Catch
            End Try

            ' The duplicate tramo itself is soft-deleted last, after all its dependents have been
            ' moved or retired.
            Using cmdDel As MySqlCommand = CrearComando(
                    "UPDATE `gstpr_wm_tramos` SET `f_eliminar`=NOW(), `e_eliminar`=@auth " &
                    "WHERE `id_tramo`=@d AND `f_eliminar` IS NULL;", trans)
                cmdDel.Parameters.AddWithValue("@d", idTramoDup)
                cmdDel.Parameters.AddWithValue("@auth", _auth_id)
                nMov += cmdDel.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            UltimoError = "Fusionar tramo " & idTramoDup.ToString(CultureInfo.InvariantCulture) & ": " & ex.Message
            Return -1
        End Try

        ' The sum of affected rows from every statement is returned, and it feeds the fusionados
        ' figure written to the conflict note.
        Return nMov
    End Function

#End Region

End Class
