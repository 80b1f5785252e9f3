' Builds and maintains a per-load "companion" table that mirrors the imported CSV columns, matches
' its rows against live unions in the database, and records the differences in a conflicts table.
' EnsureTablaCompaneroDesdeCsv and the column helpers shape the table;
' EmparejarFilasCompaneroConBd then sets `id_union` and `match_estado` for one load.
' InsertarConflictosRegistroCompanero reads those two columns to write record-level conflicts, so
' it has to run after matching. InsertarConflictosCamposCompanero writes field-level conflicts
' from the field list built by CargarCamposDmlCompanero. Every statement runs inside the caller's
' transaction and is scoped by the load id and `_asunto`.
Imports MySqlConnector
Imports System.Text.RegularExpressions
Imports System.Globalization

Partial Public Class importacion_datos_cliente

#Region "Tabla Compañero desde CSV y sincronización con BD (por batches)"
#End Region

#Region "Tabla Compañero"
    ''' <summary>
    ''' Creates the conflicts table only when it is missing. A blank name or one rejected by
    ''' EsIdentificadorSqlSeguro returns silently, and nothing is created.
    ''' </summary>
    Private Sub EnsureTablaConflictosCompanero(tabla As String, trans As MySqlTransaction)
        If String.IsNullOrWhiteSpace(tabla) OrElse Not EsIdentificadorSqlSeguro(tabla) Then Return
        ' The table can take keys from two sources. `ux_comp_conf_campo` keys rows by companion
        ' load and row, and `ux_imp_conf_campo` keys them by file and CSV breakdown row.
        ' `id_companero_carga` defaults to 0 so rows from the file path still fill that NOT NULL
        ' column.
        Dim sql As String = "CREATE TABLE IF NOT EXISTS `" & tabla & "` (" &
            "`id_conflicto` BIGINT UNSIGNED NOT NULL AUTO_INCREMENT," &
            "`id_companero_carga` BIGINT UNSIGNED NOT NULL DEFAULT 0," &
            "`id_fichero` BIGINT UNSIGNED NULL," &
            "`id_desglose_csv` BIGINT UNSIGNED NULL," &
            "`id_asunto` INT NOT NULL," &
            "`id_companero_fila` BIGINT UNSIGNED NULL," &
            "`id_union` INT UNSIGNED NULL," &
            "`iso_number` VARCHAR(120) NULL," &
            "`spool_no` VARCHAR(60) NULL," &
            "`weld_no` VARCHAR(60) NULL," &
            "`campo_diccionario` VARCHAR(128) NOT NULL," &
            "`tabla_destino` VARCHAR(128) NULL," &
            "`columna_destino` VARCHAR(128) NULL," &
            "`tipo_conflicto` ENUM('BD_NULL_EXCEL_VALOR','VALORES_DISTINTOS','BD_VALOR_EXCEL_NULL','SOLO_EN_BD','SOLO_EN_EXCEL','UNIFICAR_REGISTRO','CLAVE_DUPLICADA','TRAMO_DUPLICADO_BD','REVISION_CANCELADA','UNION_ELIMINADA_BD') NOT NULL," &
            "`valor_csv` LONGTEXT NULL," &
            "`valor_bbdd` LONGTEXT NULL," &
            "`valor_fichero` LONGTEXT NULL," &
            "`valor_excel` LONGTEXT NULL," &
            "`sugerencia` ENUM('GANA_EXCEL','GANA_BD','GANA_CSV','REVISAR') NOT NULL DEFAULT 'GANA_BD'," &
            "`motivo_sugerencia` VARCHAR(512) NULL," &
            "`sql_solucion` LONGTEXT NULL," &
            "`decision_usuario` ENUM('EXCEL','BD','CSV','IGNORAR') NULL," &
            "`estado` ENUM('PENDIENTE','DECIDIDO','APLICADO','IGNORADO') NOT NULL DEFAULT 'PENDIENTE'," &
            "`auth_decisor` VARCHAR(64) NULL," &
            "`f_decision` DATETIME NULL," &
            "`f_mod` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP," &
            "PRIMARY KEY (`id_conflicto`)," &
            "UNIQUE KEY `ux_comp_conf_campo` (`id_companero_carga`,`id_companero_fila`,`campo_diccionario`,`tipo_conflicto`)," &
            "UNIQUE KEY `ux_imp_conf_campo` (`id_fichero`,`id_desglose_csv`,`campo_diccionario`,`tipo_conflicto`)," &
            "KEY `ix_comp_conf_union` (`id_union`,`estado`)," &
            "KEY `ix_imp_conf_fichero` (`id_fichero`,`estado`)" &
            ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;"
        Using cmd = CrearComando(sql, trans)
            cmd.ExecuteNonQuery()
        End Using
    End Sub


    ''' <summary>
    ''' Makes the companion table ready for a load and then adds every CSV column it lacks. A new
    ''' table is created with the four bookkeeping columns. An existing table only gets whichever of
    ''' them is missing.
    ''' </summary>
    Private Sub EnsureTablaCompaneroDesdeCsv(tablaCompanero As String, trans As MySqlTransaction)
        Dim tablaCsvActual As String = ""
        Dim tablaConflictosCsvActual As String = ""
        ' When the control table names cannot be resolved, the method returns and nothing is
        ' created or altered.
        If Not ObtenerNombresTablasControlImportacion(tablaCsvActual, tablaConflictosCsvActual, trans) Then Return
        Dim esquema As String = EsquemaActual()
        Dim existeCompanero As Boolean = ExisteTablaEnEsquema(esquema, tablaCompanero, trans)
        If Not existeCompanero Then
            Dim sqlCrear As String = "CREATE TABLE `" & tablaCompanero & "` (" &
                "`id_companero_fila` BIGINT UNSIGNED NOT NULL AUTO_INCREMENT," &
                "`" & ColCompaneroCargaId & "` BIGINT UNSIGNED NOT NULL," &
                "`" & ColCompaneroNumLinea & "` INT NOT NULL DEFAULT 0," &
                "`" & ColCompaneroIdUnion & "` INT UNSIGNED NULL," &
                "`" & ColCompaneroMatchEstado & "` VARCHAR(24) NULL," &
                "PRIMARY KEY (`id_companero_fila`)," &
                "KEY `ix_comp_carga` (`" & ColCompaneroCargaId & "`)," &
                "KEY `ix_comp_union` (`" & ColCompaneroIdUnion & "`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;"
            Using cmd = CrearComando(sqlCrear, trans)
                cmd.ExecuteNonQuery()
            End Using
            ' A new table has no CSV columns yet, so it is synchronized here. The early return
            ' then keeps it from being synchronized a second time below.
            SincronizarColumnasCompaneroDesdeTablaCsv(tablaCompanero, tablaCsvActual, trans)
            Return
        End If
        ' An older table may predate these columns. The defaults give existing rows a value: 0 for
        ' the NOT NULL ones and NULL for the others.
        AsegurarColumnaTablaSiNoExiste(tablaCompanero, ColCompaneroCargaId, "BIGINT UNSIGNED NOT NULL DEFAULT 0", trans)
        AsegurarColumnaTablaSiNoExiste(tablaCompanero, ColCompaneroNumLinea, "INT NOT NULL DEFAULT 0", trans)
        AsegurarColumnaTablaSiNoExiste(tablaCompanero, ColCompaneroIdUnion, "INT UNSIGNED NULL", trans)
        AsegurarColumnaTablaSiNoExiste(tablaCompanero, ColCompaneroMatchEstado, "VARCHAR(24) NULL", trans)
        SincronizarColumnasCompaneroDesdeTablaCsv(tablaCompanero, tablaCsvActual, trans)
    End Sub


    ''' <summary>
    ''' Copies the CSV table's column list into the companion table, adding each missing column as
    ''' TEXT NULL. If the schema is blank or the CSV table does not exist, nothing changes.
    ''' </summary>
    Private Sub SincronizarColumnasCompaneroDesdeTablaCsv(tablaCompanero As String, tablaCsv As String, trans As MySqlTransaction)
        Dim esquema As String = EsquemaActual()
        If String.IsNullOrWhiteSpace(esquema) OrElse Not ExisteTablaEnEsquema(esquema, tablaCsv, trans) Then Return
        Dim colsCsv As New List(Of String)
        ' The three file bookkeeping columns are excluded. Ordering by ORDINAL_POSITION makes new
        ' columns appear in the same order as in the CSV table.
        Dim sql As String = "SELECT COLUMN_NAME FROM information_schema.COLUMNS WHERE TABLE_SCHEMA=@s AND TABLE_NAME=@t AND COLUMN_NAME NOT IN ('id_desglose_csv','id_fichero','num_linea_fichero') ORDER BY ORDINAL_POSITION;"
        Using cmd = CrearComando(sql, trans)
            cmd.Parameters.AddWithValue("@s", esquema)
            cmd.Parameters.AddWithValue("@t", tablaCsv)
            Using r = cmd.ExecuteReader()
                While r.Read()
                    Dim cn As String = Convert.ToString(r(0), CultureInfo.InvariantCulture).Trim()
                    ' Blank names and names rejected by EsIdentificadorSqlSeguro are skipped
                    ' rather than interpolated into DDL.
                    If cn.Length = 0 OrElse Not EsIdentificadorSqlSeguro(cn) Then Continue While
                    colsCsv.Add(cn)
                End While
            End Using
        End Using
        ' Column names are collected first and altered only after the reader is closed. A
        ' connection cannot run another command while a data reader is still open on it.
        For Each cn In colsCsv
            AsegurarColumnaTablaSiNoExiste(tablaCompanero, cn, "TEXT NULL", trans)
        Next
    End Sub


    ''' <summary>
    ''' Adds a TEXT NULL column for each mapped field name, after cleaning the name with
    ''' SanearNombreColumnaMysql. A null or empty map does nothing, and names that are blank or end
    ''' up unusable are skipped.
    ''' </summary>
    Private Sub EnsureColumnasCompaneroDesdeMapa(tablaCompanero As String, mapaColCampo As Dictionary(Of Integer, String), trans As MySqlTransaction)
        If mapaColCampo Is Nothing OrElse mapaColCampo.Count = 0 Then Return
        For Each campo In mapaColCampo.Values
            If String.IsNullOrWhiteSpace(campo) Then Continue For
            Dim col As String = SanearNombreColumnaMysql(campo)
            If col.Length = 0 OrElse Not EsIdentificadorSqlSeguro(col) Then Continue For
            AsegurarColumnaTablaSiNoExiste(tablaCompanero, col, "TEXT NULL", trans)
        Next
    End Sub


    ''' <summary>
    ''' Makes sure each matching key field, such as the ISO and weld codes later read by the
    ''' matching query, has a TEXT NULL column of its own.
    ''' </summary>
    Private Sub EnsureColumnasClaveEmparejamientoCompanero(tablaCompanero As String, trans As MySqlTransaction)
        Dim clavesBase As String() = ObtenerCamposClaveEmparejamientoImportacion()
        For Each campoLeg In clavesBase
            Dim col As String = SanearNombreColumnaMysql(campoLeg)
            If col.Length = 0 OrElse Not EsIdentificadorSqlSeguro(col) Then Continue For
            AsegurarColumnaTablaSiNoExiste(tablaCompanero, col, "TEXT NULL", trans)
        Next
    End Sub


    ''' <summary>
    ''' Idempotent ALTER: the method does nothing when either name is rejected or the column already
    ''' exists. `ddl` is appended verbatim, so callers pass fixed type clauses.
    ''' </summary>
    Private Sub AsegurarColumnaTablaSiNoExiste(tabla As String, columna As String, ddl As String, trans As MySqlTransaction)
        If Not EsIdentificadorSqlSeguro(tabla) OrElse Not EsIdentificadorSqlSeguro(columna) Then Return
        If ExisteColumnaEnTabla(EsquemaActual(), tabla, columna, trans) Then Return
        Using cmd = CrearComando("ALTER TABLE `" & tabla & "` ADD COLUMN `" & columna & "` " & ddl & ";", trans)
            cmd.ExecuteNonQuery()
        End Using
    End Sub


    ''' <summary>
    ''' Checks information_schema with bound parameters, so the table name is never concatenated
    ''' into this query.
    ''' </summary>
    Private Function ExisteTablaEnEsquema(esquema As String, tabla As String, trans As MySqlTransaction) As Boolean
        Dim sql As String = "SELECT 1 FROM information_schema.TABLES WHERE TABLE_SCHEMA=@s AND TABLE_NAME=@t LIMIT 1;"
        Using cmd = CrearComando(sql, trans)
            cmd.Parameters.AddWithValue("@s", esquema)
            cmd.Parameters.AddWithValue("@t", tabla)
            Dim o = cmd.ExecuteScalar()
            ' ExecuteScalar returns Nothing when no row matches, so either Nothing or DBNull means
            ' the table does not exist.
            Return (Not o Is Nothing AndAlso Not o Is DBNull.Value)
        End Using
    End Function


    ''' <summary>
    ''' Recomputes the match for every row of one load. The first statement clears earlier results,
    ''' so rerunning the method cannot leave stale `id_union` or state values behind.
    ''' </summary>
    Private Sub EmparejarFilasCompaneroConBd(idCarga As Long, tablaCompanero As String, trans As MySqlTransaction)
        Dim colIso As String = SanearNombreColumnaMysql("ISO Number")
        Dim colWeld As String = SanearNombreColumnaMysql("Weld No.")
        ' `match_estado` and `id_union` are cleared together. That makes rows matched in an
        ' earlier run look unmatched until the join below sets them again.
        Using cmd = CrearComando("UPDATE `" & tablaCompanero & "` SET `id_union`=NULL,`match_estado`=NULL WHERE `id_companero_carga`=@id;", trans)
            cmd.Parameters.AddWithValue("@id", idCarga)
            cmd.ExecuteNonQuery()
        End Using
        ' Only rows whose normalized ISO and weld codes reach exactly one live union get an
        ' id_union and 'OK'. A row that reaches several gets 'DUPLICADO' with no id_union, and a
        ' row that reaches none keeps the NULL set by the reset above.
        Dim sqlJoin As String = "UPDATE `" & tablaCompanero & "` c INNER JOIN (" &
            "  SELECT c2.`id_companero_fila` AS id_fila, MIN(u.`id_union`) AS id_union, COUNT(DISTINCT u.`id_union`) AS n_union " &
            "  FROM `" & tablaCompanero & "` c2 " &
            "  INNER JOIN `gstpr_wm_isometricos` i ON i.`id_asunto`=@asunto AND i.`f_eliminar` IS NULL " &
            "    AND " & ExprComparacionTextoNormalizado("i.`cod_isometrico`") & "=" & ExprComparacionTextoNormalizado("c2.`" & colIso & "`") &
            "   INNER JOIN `gstpr_wm_uniones` u ON u.`id_isometrico`=i.`id_isometrico` AND u.`f_eliminar` IS NULL " &
            "    AND " & ExprComparacionCodUnionNormalizado("u.`cod_union`") & "=" & ExprComparacionCodUnionNormalizado("c2.`" & colWeld & "`") &
            "   WHERE c2.`id_companero_carga`=@id " &
            "  GROUP BY c2.`id_companero_fila` " &
            "  HAVING COUNT(DISTINCT u.`id_union`)>=1" &
            ") x ON x.id_fila=c.`id_companero_fila` SET c.`id_union`=IF(x.n_union=1,x.id_union,NULL), c.`match_estado`=IF(x.n_union=1,'OK','DUPLICADO') WHERE c.`id_companero_carga`=@id;"
        ' Example: a row whose normalized codes reach unions 17 and 23 gets n_union=2, so it is
        ' marked DUPLICADO with a NULL id_union. A row that reaches only 17 gets id_union=17 and
        ' the state OK.
        Using cmd = CrearComando(sqlJoin, trans)
            cmd.Parameters.AddWithValue("@asunto", _asunto)
            cmd.Parameters.AddWithValue("@id", idCarga)
            ' The timeout is the larger of the two configured values, because the join scans every
            ' row of the load.
            cmd.CommandTimeout = Math.Max(importacion_datos_cliente.ParametrosInCacheFkPorConsulta, TimeoutSegundosSincronizarControlCsv)
            cmd.ExecuteNonQuery()
        End Using
        ' This must run after the join. Every row of this load still without id_union and without
        ' a state becomes SIN_MATCH; rows that matched more than one union stay 'DUPLICADO'.
        Using cmd = CrearComando("UPDATE `" & tablaCompanero & "` SET `match_estado`='SIN_MATCH' WHERE `id_companero_carga`=@id AND `id_union` IS NULL AND `match_estado` IS NULL;", trans)
            cmd.Parameters.AddWithValue("@id", idCarga)
            cmd.ExecuteNonQuery()
        End Using
    End Sub


    ''' <summary>
    ''' Writes record-level conflicts for one load and returns how many were inserted across the
    ''' three INSERTs. Rows removed by the first DELETE are not counted. It relies on the states
    ''' written by EmparejarFilasCompaneroConBd.
    ''' </summary>
    Private Function InsertarConflictosRegistroCompanero(idCarga As Long, tablaCompanero As String, tablaConflictos As String, trans As MySqlTransaction) As Integer
        Dim n As Integer = 0
        ' Only the three record-level types for this load are cleared, and field-level conflicts
        ' are kept. SOLO_EN_BD rows have a NULL id_companero_fila, and MySQL unique keys allow
        ' repeated NULLs. Without this delete those rows would pile up on every run.
        Using cmd = CrearComando("DELETE FROM `" & tablaConflictos & "` WHERE `id_companero_carga`=@id AND `tipo_conflicto` IN ('SOLO_EN_BD','SOLO_EN_EXCEL','CLAVE_DUPLICADA');", trans)
            cmd.Parameters.AddWithValue("@id", idCarga)
            cmd.ExecuteNonQuery()
        End Using
        ' SIN_MATCH rows become SOLO_EN_EXCEL conflicts under the marker field '(registro)'.
        ' valor_excel is "ISO|Weld" with NULL parts turned into empty strings. For example, ISO
        ' 'A-1' with no weld gives 'A-1|'.
        Dim sqlNoDic As String = "INSERT INTO `" & tablaConflictos & "` (`id_companero_carga`,`id_asunto`,`id_companero_fila`,`iso_number`,`spool_no`,`weld_no`,`campo_diccionario`,`tipo_conflicto`,`valor_excel`,`sugerencia`,`motivo_sugerencia`,`estado`)" &
            " SELECT @id,@asunto,c.`id_companero_fila`,c.`" & SanearNombreColumnaMysql("ISO Number") & "`,c.`" & SanearNombreColumnaMysql("Spool No.") & "`,c.`" & SanearNombreColumnaMysql("Weld No.") & "`, '(registro)','SOLO_EN_EXCEL'," &
            "CONCAT(IFNULL(c.`" & SanearNombreColumnaMysql("ISO Number") & "`,''),'|',IFNULL(c.`" & SanearNombreColumnaMysql("Weld No.") & "`,'')),'GANA_EXCEL','Fila Excel sin union en BD','PENDIENTE'" &
            " FROM `" & tablaCompanero & "` c WHERE c.`id_companero_carga`=@id AND c.`match_estado`='SIN_MATCH';"
        Using cmd = CrearComando(sqlNoDic, trans)
            cmd.Parameters.AddWithValue("@id", idCarga)
            cmd.Parameters.AddWithValue("@asunto", _asunto)
            n += cmd.ExecuteNonQuery()
        End Using
        ' This only picks up rows whose match_estado is 'DUPLICADO'. EmparejarFilasCompaneroConBd
        ' writes it for rows that match more than one union.
        Dim sqlDup As String = "INSERT INTO `" & tablaConflictos & "` (`id_companero_carga`,`id_asunto`,`id_companero_fila`,`iso_number`,`spool_no`,`weld_no`,`campo_diccionario`,`tipo_conflicto`,`valor_excel`,`sugerencia`,`motivo_sugerencia`,`estado`)" &
            " SELECT @id,@asunto,c.`id_companero_fila`,c.`" & SanearNombreColumnaMysql("ISO Number") & "`,c.`" & SanearNombreColumnaMysql("Spool No.") & "`,c.`" & SanearNombreColumnaMysql("Weld No.") & "`, '(registro)','CLAVE_DUPLICADA'," &
            "CONCAT(IFNULL(c.`" & SanearNombreColumnaMysql("ISO Number") & "`,''),'|',IFNULL(c.`" & SanearNombreColumnaMysql("Weld No.") & "`,'')),'REVISAR','Varias uniones para ISO+Weld; elija una','PENDIENTE'" &
            " FROM `" & tablaCompanero & "` c WHERE c.`id_companero_carga`=@id AND c.`match_estado`='DUPLICADO';"
        Using cmd = CrearComando(sqlDup, trans)
            cmd.Parameters.AddWithValue("@id", idCarga)
            cmd.Parameters.AddWithValue("@asunto", _asunto)
            n += cmd.ExecuteNonQuery()
        End Using
        Dim colIso As String = SanearNombreColumnaMysql("ISO Number")
        Dim colWeld As String = SanearNombreColumnaMysql("Weld No.")
        ' Lists the union's live isometric, its live segment if there is one (otherwise an empty
        ' spool), and the union's codes. Only rows marked OK carry an id_union, so a union reached
        ' only by DUPLICADO rows is also reported here as SOLO_EN_BD.
        Dim sqlSoloBd As String = "INSERT INTO `" & tablaConflictos & "` (`id_companero_carga`,`id_asunto`,`id_union`,`iso_number`,`spool_no`,`weld_no`,`campo_diccionario`,`tipo_conflicto`,`valor_bbdd`,`sugerencia`,`motivo_sugerencia`,`estado`)" &
            " SELECT @id,@asunto,u.`id_union`,i.`cod_isometrico`,IFNULL(t.`cod_tramo`,''),u.`cod_union`,'(registro)','SOLO_EN_BD'," &
            "CONCAT(i.`cod_isometrico`,'|',u.`cod_union`),'GANA_BD','Union en BD sin fila Excel emparejada','PENDIENTE'" &
            " FROM `gstpr_wm_uniones` u" &
            " INNER JOIN `gstpr_wm_isometricos` i ON i.`id_isometrico`=u.`id_isometrico` AND i.`f_eliminar` IS NULL AND i.`id_asunto`=@asunto" &
            " LEFT JOIN `gstpr_wm_tramos` t ON t.`id_tramo`=u.`id_tramo` AND t.`f_eliminar` IS NULL" &
            " LEFT JOIN `" & tablaCompanero & "` c ON c.`id_companero_carga`=@id AND c.`id_union`=u.`id_union`" &
            " WHERE u.`f_eliminar` IS NULL AND c.`id_companero_fila` IS NULL" &
            " AND EXISTS (SELECT 1 FROM `dodoM_import_diccionario` d WHERE d.`id_asunto`=@asunto AND d.`is_importable`=1 LIMIT 1);"
        ' The EXISTS clause makes this INSERT add nothing when the dictionary has no importable
        ' field for the current `_asunto`.
        Using cmd = CrearComando(sqlSoloBd, trans)
            cmd.Parameters.AddWithValue("@id", idCarga)
            cmd.Parameters.AddWithValue("@asunto", _asunto)
            cmd.CommandTimeout = Math.Max(importacion_datos_cliente.ParametrosInCacheFkPorConsulta, TimeoutSegundosSincronizarControlCsv)
            n += cmd.ExecuteNonQuery()
        End Using
        Return n
    End Function


    ''' <summary>
    ''' Rebuilds field-level conflicts for one load, one SQL statement per field from
    ''' CargarCamposDmlCompanero. It reports progress for each field and returns the total number of
    ''' rows inserted.
    ''' </summary>
    Private Function InsertarConflictosCamposCompanero(idCarga As Long, tablaCompanero As String, tablaCsv As String, tablaConflictos As String, trans As MySqlTransaction, progreso As IProgress(Of String)) As Integer
        Dim total As Integer = 0
        Using cmd = CrearComando("DELETE FROM `" & tablaConflictos & "` WHERE `id_companero_carga`=@id AND `tipo_conflicto` IN ('BD_NULL_EXCEL_VALOR','VALORES_DISTINTOS','BD_VALOR_EXCEL_NULL');", trans)
            cmd.Parameters.AddWithValue("@id", idCarga)
            cmd.ExecuteNonQuery()
        End Using
        ' Field descriptors arrive already sorted by name, so progress messages and inserts follow
        ' alphabetical field order.
        Dim campos As List(Of CampoDmlCompanero) = CargarCamposDmlCompanero(trans)
        For Each cd In campos
            If progreso IsNot Nothing Then progreso.Report("Campo: " & cd.Campo)
            Dim sql As String = ConstruirSqlInsertConflictoCampoCompanero(idCarga, tablaCompanero, tablaCsv, tablaConflictos, cd)
            ' An empty statement from ConstruirSqlInsertConflictoCampoCompanero means this field
            ' produces no conflicts, so it is skipped.
            If String.IsNullOrWhiteSpace(sql) Then Continue For
            Try
                Using cmd = CrearComando(sql, trans)
                    cmd.Parameters.AddWithValue("@id", idCarga)
                    cmd.Parameters.AddWithValue("@asunto", _asunto)
                    cmd.CommandTimeout = Math.Max(importacion_datos_cliente.ParametrosInCacheFkPorConsulta, TimeoutSegundosSincronizarControlCsv)
                    total += cmd.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                ' A failing field does not stop the loop. UltimoError keeps only the most recent
                ' failure, and that field adds nothing to the total.
                UltimoError = "Campo " & cd.Campo & ": " & ex.Message
            End Try
        Next
        Return total
    End Function


    ''' <summary>
    ''' Builds one descriptor for each distinct (CSV field, destination table, destination column).
    ''' Matching keys, dictionary ID fields and date/stage destinations are left out, and each
    ''' descriptor gets its master table and IDs column attached.
    ''' </summary>
    Private Function CargarCamposDmlCompanero(trans As MySqlTransaction) As List(Of CampoDmlCompanero)
        Dim lista As New List(Of importacion_datos_cliente.CampoDmlCompanero)
        ' Comparison is case-insensitive, so "iso number" excludes the same field as "ISO Number".
        Dim clavesExcluir As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each ce In ObtenerCamposClaveEmparejamientoImportacion()
            clavesExcluir.Add(ce)
        Next
        Try
            ' Dictionary fields flagged is_id are excluded as well. If this query fails, the empty
            ' Catch leaves only the matching keys in the exclusion set.
            Using cmd = CrearComando("SELECT TRIM(`campo`) FROM `dodoM_import_diccionario` WHERE `id_asunto`=@a AND IFNULL(`is_id`,0)=1;", trans)
                cmd.Parameters.AddWithValue("@a", _asunto)
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        Dim c As String = If(r.IsDBNull(0), "", Convert.ToString(r(0), CultureInfo.InvariantCulture).Trim())
                        If c.Length > 0 Then clavesExcluir.Add(c)
                    End While
                End Using
            End Using
        Catch
        End Try
        ' The two contexts differ only in the last argument. ctx supplies the destinations that
        ' are iterated, and ctxOr is used only to look up master-table data by field name.
        Dim ctx As LorneRelMapeoCargaContexto = CargarContextoMapeo(True, True, trans, True)
        Dim ctxOr As LorneRelMapeoCargaContexto = CargarContextoMapeo(True, True, trans, False)
        ' With no destinations there is nothing to compare, so an empty list is returned.
        If ctx?.DestinosPorCampo Is Nothing OrElse ctx.DestinosPorCampo.Count = 0 Then Return lista
        Dim vistoPares As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each kv In ctx.DestinosPorCampo
            Dim campoCsv As String = If(kv.Key, "").Trim()
            If campoCsv.Length = 0 OrElse clavesExcluir.Contains(campoCsv) OrElse kv.Value Is Nothing Then Continue For
            For Each dest In kv.Value
                If dest Is Nothing OrElse EsModoDmlFechaEtapaCampo(dest) Then Continue For
                Dim tablaD As String = If(dest.TablaOrigen, "").Trim()
                Dim colD As String = If(dest.CampoLectura, "").Trim()
                ' Both names end up inside generated SQL, so blank names and names rejected by
                ' EsIdentificadorSqlSeguro are dropped.
                If tablaD.Length = 0 OrElse colD.Length = 0 OrElse Not EsIdentificadorSqlSeguro(tablaD) OrElse Not EsIdentificadorSqlSeguro(colD) Then Continue For

                ' Example: field "Paint" mapped twice to table T, column C yields one descriptor.
                ' The second mapping fails HashSet.Add and is skipped.
                Dim clavePar As String = campoCsv & "|" & tablaD & "|" & colD
                If Not vistoPares.Add(clavePar) Then Continue For
                Dim destOr As LorneRelMapeoCampoDestino = Nothing
                Dim lstOr As List(Of LorneRelMapeoCampoDestino) = Nothing
                ' Only the first ctxOr destination for the field is used. When ctxOr has no entry
                ' for it, the master properties stay empty strings.
                If ctxOr?.DestinosPorCampo IsNot Nothing AndAlso ctxOr.DestinosPorCampo.TryGetValue(campoCsv, lstOr) AndAlso lstOr IsNot Nothing Then
                    destOr = lstOr.FirstOrDefault()
                End If
                Dim colIdAux As String = ""
                ' Only the first auxiliary destination key is carried over, as ColAux1.
                If dest.ClavesDestinoAuxiliares IsNot Nothing AndAlso dest.ClavesDestinoAuxiliares.Count > 0 Then
                    colIdAux = dest.ClavesDestinoAuxiliares(0)
                End If

                Dim bs As importacion_datos_cliente.CampoDmlCompanero = New importacion_datos_cliente.CampoDmlCompanero() With {
                        .Campo = campoCsv,
                        .TablaDestino = tablaD,
                        .ColumnaDestino = colD,
                        .TablaMaestro = (If(destOr?.TablaOrigen, "")).Trim(),
                        .ColMaestroLectura = (If(destOr?.CampoLectura, "")).Trim(),
                        .ColMaestroId = (If(destOr?.CampoId, "")).Trim(),
                        .ColTablaIds = (If(dest.CampoTablaIds, "")).Trim(),
                        .ColAux1 = colIdAux,
                        .TipoDato = dest.TipoDato,
                        .ColMysqlCompanero = SanearNombreColumnaMysql(campoCsv)
                    }
                ' The data type can be adjusted after the descriptor is built, so the stored
                ' TipoDato may differ from dest.TipoDato.
                AjustarTipoDatoCompaneroInferido(bs)
                lista.Add(bs)
            Next
        Next
        ' A second pass swaps ColTablaIds for its alias when one exists. The lookup table is the
        ' master table, or the destination table if there is no master. The lookup column is
        ' ColTablaIds, or ColMaestroId if that is empty.
        Dim mapaAliasIdsCompanero = ConstruirMapaAliasColumnaIdsCompanero(ctxOr)
        For Each m In lista
            Dim tIdsM As String = (If(String.IsNullOrWhiteSpace(m.TablaMaestro), m.TablaDestino, m.TablaMaestro)).Trim()
            Dim colIdsM As String = (If(String.IsNullOrWhiteSpace(m.ColTablaIds), m.ColMaestroId, m.ColTablaIds)).Trim()
            If colIdsM.Length <> 0 AndAlso tIdsM.Length <> 0 Then
                Dim kAlias = ClaveAliasColumna(tIdsM, colIdsM)
                ' Descriptors whose key has no alias keep the ColTablaIds they already had.
                If mapaAliasIdsCompanero.ContainsKey(kAlias) Then m.ColTablaIds = mapaAliasIdsCompanero(kAlias)
            End If
        Next
        ' Sorting by field name, ignoring case, gives a stable processing order for the caller.
        lista.Sort(Function(a, b) String.Compare(a.Campo, b.Campo, StringComparison.OrdinalIgnoreCase))
        Return lista
    End Function


    ''' <summary>
    ''' Builds the IDs-column alias map from every ctxOr destination. It returns an empty map when
    ''' ctxOr or its dictionary is null.
    ''' </summary>
    Private Shared Function ConstruirMapaAliasColumnaIdsCompanero(ctxOr As LorneRelMapeoCargaContexto) As Dictionary(Of String, String)
        Dim mapa As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If ctxOr?.DestinosPorCampo Is Nothing Then Return mapa
        ' Null destination lists are treated as empty. For each destination the IDs column is
        ' CampoTablaIds, or CampoId when that is blank. Entries that still have no IDs column are
        ' dropped before the aliases are built.
        Dim sinDup = ctxOr.DestinosPorCampo.Values.
            SelectMany(Function(lst) If(lst, Enumerable.Empty(Of LorneRelMapeoCampoDestino)())).
            Select(Function(m) (TablaMaestro:=If(m.TablaOrigen, "").Trim(), ColIds:=If(String.IsNullOrWhiteSpace(m.CampoTablaIds), If(m.CampoId, "").Trim(), m.CampoTablaIds.Trim()))).
            Where(Function(x) x.ColIds.Length > 0)
        Return ConstruirAliasColumnasTablaIds(sinDup)
    End Function
#End Region

End Class
