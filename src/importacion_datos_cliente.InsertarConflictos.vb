' Records import conflicts for one loaded file into a conflicts table named by the caller, all
' inside the caller's MySQL transaction. Registration conflicts compare each staged CSV row with
' its mapping in the ids table and with the live isometric, union and tramo rows of the current
' _asunto; a file-type test switches to a tramo-keyed variant. Field conflicts and stage-date
' conflicts are produced one dictionary entry at a time from generated INSERT…SELECT statements.
' Each routine first deletes the conflict types it owns for the file, then runs its inserts in a
' fixed order and returns the sum of the affected-row counts.
Imports System.Data.SqlTypes
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports MySqlConnector

Partial Public Class importacion_datos_cliente


    ''' <summary>
    ''' Inserta en la tabla de conflictos los problemas de registro detectados durante la lectura del fichero.
    ''' </summary>
    Private Function InsertarConflictosRegistroImportacion(idFichero As Long,
                                                           tablaCsv As String,
                                                           tablaIds As String,
                                                           tablaConflictos As String,
                                                           trans As MySqlTransaction) As Integer
        ' Files keyed by tramo go to the ISO+Spool variant, which owns one extra conflict type;
        ' the union-keyed logic below never runs for them.
        If EsTipoFicheroSdumpImportacion() Then
            Return InsertarConflictosRegistroImportacionSdump(idFichero, tablaCsv, tablaIds, tablaConflictos, trans)
        End If
        ' Running sum of ExecuteNonQuery results from the two inserts, returned as the number of
        ' new registration conflicts.
        Dim iNuevos As Integer = 0

        ' Removes every earlier registration conflict of this file whatever its estado, so
        ' re-running detection rebuilds them from the current staging data. SOLO_EN_BD is cleared
        ' here even though this method never inserts it.
        Using cmdClean As MySqlCommand = CrearComando(
            $"DELETE FROM `{tablaConflictos}` WHERE `id_fichero`=@id AND `tipo_conflicto` IN ('SOLO_EN_BD','SOLO_EN_EXCEL','CLAVE_DUPLICADA');",
            trans)
            cmdClean.Parameters.AddWithValue("@id", idFichero)
            cmdClean.ExecuteNonQuery()
        End Using

        ' Key columns are resolved by position: 0 gives the ISO column and 1 gives the union
        ' (weld) column. Spool is only copied into the conflict row and is not used for matching.
        Dim colIso As String = ResolverColumnaCsvClaveImportacion(0)
        Dim colUni As String = ResolverColumnaCsvClaveImportacion(1)
        Dim colSpool As String = ResolverColumnaSpoolImportacion()
        ' SQL expressions for the CSV key values on alias c. They are reused for iso_number,
        ' spool_no and weld_no and inside the ISO|weld text stored in valor_fichero and
        ' valor_excel.
        Dim exprIsoCsv As String = SqlExprColumnaCsv("c", colIso)
        Dim exprSpCsv As String = SqlExprColumnaCsv("c", colSpool)
        Dim exprUniCsv As String = SqlExprColumnaCsv("c", colUni)
        ' Excluir filas descartadas por REVISION_CANCELADA y desgloses excluidos.
        Dim filtroRevCsv As String = ConstruirFiltroSqlExcluirRevisionCanceladaWdump("c", tablaCsv, trans) & ConstruirFiltroSqlExcluirDesglosesExclusionWdump(idFichero, "c", trans)
        ' Same exclusion filters rebuilt for alias c2, because the duplicate-detection subquery
        ' scans the CSV table under its own alias and must drop the same cancelled or excluded
        ' rows.
        Dim filtroRevCsv2 As String = ConstruirFiltroSqlExcluirRevisionCanceladaWdump("c2", tablaCsv, trans) & ConstruirFiltroSqlExcluirDesglosesExclusionWdump(idFichero, "c2", trans)
        ' Picks the first reason that applies. For example, a row that has a tabla_ids entry with
        ' id_isometrico set but id_union NULL gets 'Clave union no casada (revisar ISO/BT)'.
        Dim motivoSoloExcel As String = $"CASE WHEN d.`id_desglose_csv` IS NULL THEN 'Sin fila en tabla_ids' " &
            $"WHEN d.`id_isometrico` IS NULL THEN 'ISO no casado en BD' " &
            $"WHEN d.`id_union` IS NULL THEN 'Clave union no casada (revisar ISO/BT)' " &
            $"ELSE 'Sin union' END"
        ' Fixed text literal, already quoted for SQL, stored as motivo_sugerencia on every
        ' CLAVE_DUPLICADA row.
        Dim motivoDupCsv As String =
            "'Varias uniones para la clave del fichero; elija una o descarte candidatos'"
        ' Correlated subquery that lists every live union matching the row's normalized ISO and
        ' union code, ordered by id. A row matching unions 10 and 11 gets "id=10|weld=…|spool=…;
        ' id=11|weld=…|spool=…". This list lets the user pick one candidate, and it is stored in
        ' valor_bbdd.
        Dim sugerenciaDupCsv As String =
            $"(SELECT GROUP_CONCAT(DISTINCT CONCAT('id=', u3.`id_union`, '|weld=', IFNULL(u3.`cod_union`,''), '|spool=', IFNULL(t3.`cod_tramo`,'')) ORDER BY u3.`id_union` SEPARATOR '; ') " &
            $"FROM `{tablaCsv}` c3 " &
            $"INNER JOIN `gstpr_wm_isometricos` i3 ON i3.`id_asunto`=@asunto AND i3.`f_eliminar` IS NULL AND {ExprComparacionTextoNormalizado("i3.`cod_isometrico`")}={ExprComparacionTextoNormalizado($"c3.`{colIso}`")} " &
            $"INNER JOIN `gstpr_wm_uniones` u3 ON u3.`id_isometrico`=i3.`id_isometrico` AND u3.`f_eliminar` IS NULL AND {ExprComparacionCodUnionNormalizado("u3.`cod_union`")}={ExprComparacionCodUnionNormalizado($"c3.`{colUni}`")} " &
            $"LEFT JOIN `gstpr_wm_tramos` t3 ON t3.`id_tramo`=u3.`id_tramo` AND t3.`f_eliminar` IS NULL " &
            $"WHERE c3.`id_desglose_csv`=c.`id_desglose_csv` AND c3.`id_fichero`=@id)"

        ' --- CLAVE_DUPLICADA: varias uniones con el mismo cod_isometrico+cod_union ---
        Dim sqlDup As String =
            $"INSERT INTO `{tablaConflictos}` (" &
            "`id_fichero`,`id_companero_carga`,`id_asunto`,`id_desglose_csv`," &
            "`iso_number`,`spool_no`,`weld_no`,`campo_diccionario`," &
            "`tipo_conflicto`,`valor_fichero`,`valor_bbdd`,`valor_excel`," &
            "`sugerencia`,`motivo_sugerencia`,`estado`" &
            $") SELECT @id,0,@asunto,c.`id_desglose_csv`," &
            $"{exprIsoCsv},{exprSpCsv},{exprUniCsv}, '(registro)','CLAVE_DUPLICADA'," &
            $"CONCAT(IFNULL({exprIsoCsv},''),'|',IFNULL({exprUniCsv},'')),{sugerenciaDupCsv},CONCAT(IFNULL({exprIsoCsv},''),'|',IFNULL({exprUniCsv},'')),'REVISAR'," &
            $"{motivoDupCsv},'PENDIENTE' " &
            $"FROM `{tablaCsv}` c " &
            $"INNER JOIN `{tablaIds}` d ON d.`id_desglose_csv`=c.`id_desglose_csv` " &
            $"INNER JOIN (" &
            $"  SELECT c2.`id_desglose_csv` FROM `{tablaCsv}` c2 " &
            $"  INNER JOIN `gstpr_wm_isometricos` i ON i.`id_asunto`=@asunto AND i.`f_eliminar` IS NULL " &
            $"    AND {ExprComparacionTextoNormalizado("i.`cod_isometrico`")}={ExprComparacionTextoNormalizado($"c2.`{colIso}`")} " &
            $"  INNER JOIN `gstpr_wm_uniones` u ON u.`id_isometrico`=i.`id_isometrico` AND u.`f_eliminar` IS NULL " &
            $"    AND {ExprComparacionCodUnionNormalizado("u.`cod_union`")}={ExprComparacionCodUnionNormalizado($"c2.`{colUni}`")}" &
            $" WHERE c2.`id_fichero`=@id AND c2.`{colIso}` IS NOT NULL AND c2.`{colIso}`<>'' AND c2.`{colUni}` IS NOT NULL AND c2.`{colUni}`<>'' {filtroRevCsv2}" &
            $"  GROUP BY c2.`id_desglose_csv` HAVING COUNT(DISTINCT u.`id_union`)>1) dup ON dup.`id_desglose_csv`=c.`id_desglose_csv` " &
            $"WHERE c.`id_fichero`=@id AND d.`id_union` IS NULL{filtroRevCsv};"

        ' Must run before the SOLO_EN_EXCEL insert, because that insert skips rows that already
        ' have a pending CLAVE_DUPLICADA.
        Using cmdDup As MySqlCommand = CrearComando(sqlDup, trans)
            cmdDup.Parameters.AddWithValue("@id", idFichero)
            cmdDup.Parameters.AddWithValue("@asunto", _asunto)
            ' Uses the larger of the two configured timeouts, since these inserts join the whole
            ' staging table against the master tables.
            cmdDup.CommandTimeout = Math.Max(ParametrosInCacheFkPorConsulta, TimeoutSegundosSincronizarControlCsv)
            ' Only rows that have a tabla_ids entry but no id_union, and whose normalized
            ' ISO+union key hits more than one distinct live union, are inserted here. Rows with
            ' an empty ISO or union value never qualify.
            iNuevos += cmdDup.ExecuteNonQuery()
        End Using

        ' --- SOLO_EN_EXCEL: fila en CSV sin id_desglose_csv en tabla_ids o BT no casado ---
        ' Si ya hay CLAVE_DUPLICADA pendiente en el mismo id_desglose_csv, no duplicar con SOLO_EN_EXCEL.
        Dim sqlSolo As String =
            $"INSERT INTO `{tablaConflictos}` (" &
            "`id_fichero`,`id_companero_carga`,`id_asunto`,`id_desglose_csv`," &
            "`iso_number`,`spool_no`,`weld_no`,`campo_diccionario`," &
            "`tipo_conflicto`,`valor_fichero`,`valor_excel`,`sugerencia`,`motivo_sugerencia`,`estado`" &
            $") SELECT @id,0,@asunto,c.`id_desglose_csv`," &
            $"{exprIsoCsv},{exprSpCsv},{exprUniCsv}, '(registro)','SOLO_EN_EXCEL'," &
            $"CONCAT(IFNULL({exprIsoCsv},''),'|',IFNULL({exprUniCsv},'')),CONCAT(IFNULL({exprIsoCsv},''),'|',IFNULL({exprUniCsv},'')),'GANA_EXCEL'," &
            $"{motivoSoloExcel},'PENDIENTE' " &
            $"FROM `{tablaCsv}` c " &
            $"LEFT JOIN `{tablaIds}` d ON d.`id_desglose_csv`=c.`id_desglose_csv` " &
            $"WHERE c.`id_fichero`=@id AND (d.`id_desglose_csv` IS NULL OR d.`id_union` IS NULL) {filtroRevCsv}" &
            $"AND NOT EXISTS (SELECT 1 FROM `{tablaConflictos}` cf WHERE cf.`id_fichero`=@id AND cf.`id_desglose_csv`=c.`id_desglose_csv` AND cf.`tipo_conflicto`='CLAVE_DUPLICADA' AND cf.`estado`='PENDIENTE');"

        ' Covers CSV rows with no tabla_ids entry or with an unresolved union. Ambiguous rows
        ' already recorded as CLAVE_DUPLICADA are left out, so each row gets at most one of the
        ' two types.
        Using cmdSolo As MySqlCommand = CrearComando(sqlSolo, trans)
            cmdSolo.Parameters.AddWithValue("@id", idFichero)
            cmdSolo.Parameters.AddWithValue("@asunto", _asunto)
            cmdSolo.CommandTimeout = Math.Max(ParametrosInCacheFkPorConsulta, TimeoutSegundosSincronizarControlCsv)
            iNuevos += cmdSolo.ExecuteNonQuery()
        End Using

        ' Sum of both inserts; deleted rows are not counted.
        Return iNuevos
    End Function

    ''' <summary>
    ''' Variante por tramo: clave CSV ISO+Spool resuelta a un único tramo por <c>tabla_ids</c>.
    ''' Incluye conflicto cuando hay fila CSV sin tramo en BD, varios tramos candidatos o tramos duplicados en BD.
    ''' </summary>
    Private Function InsertarConflictosRegistroImportacionSdump(idFichero As Long,
                                                                tablaCsv As String,
                                                                tablaIds As String,
                                                                tablaConflictos As String,
                                                                trans As MySqlTransaction) As Integer
        ' Accumulates the three insert counts of the tramo-keyed detection.
        Dim iNuevos As Integer = 0

        ' Besides the three union-variant types, this variant also clears TRAMO_DUPLICADO_BD,
        ' which it recreates at the end, again regardless of estado.
        Using cmdClean As MySqlCommand = CrearComando(
            $"DELETE FROM `{tablaConflictos}` WHERE `id_fichero`=@id AND `tipo_conflicto` IN ('SOLO_EN_BD','SOLO_EN_EXCEL','CLAVE_DUPLICADA','TRAMO_DUPLICADO_BD');",
            trans)
            cmdClean.Parameters.AddWithValue("@id", idFichero)
            cmdClean.ExecuteNonQuery()
        End Using

        ' The tramo variant reads fixed header names, sanitized to the staging column names,
        ' instead of resolving key columns by position. weld_no is written as NULL throughout.
        Dim colIso As String = SanearNombreColumnaMysql("ISO Number")
        Dim colSpool As String = SanearNombreColumnaMysql("Spool No.")
        ' Same precedence as the union variant, but testing id_tramo. A mapped row with an ISO
        ' match and no tramo gets 'Spool no casado (revisar ISO/Spool)'.
        Dim motivoSoloExcel As String =
            "CASE WHEN d.`id_desglose_csv` IS NULL THEN 'Sin fila en tabla_ids' " &
            "WHEN d.`id_isometrico` IS NULL THEN 'ISO no casado en BD' " &
            "WHEN d.`id_tramo` IS NULL THEN 'Spool no casado (revisar ISO/Spool)' " &
            "ELSE 'Sin tramo' END"
        Dim motivoDupCsv As String = "'Varios tramos para ISO+Spool; elija uno o descarte candidatos'"
        ' Lists every live tramo whose normalized cod_tramo matches the row's normalized spool
        ' under the matched isometric, as "id=…|spool=…" entries joined by "; ".
        Dim sugerenciaDupCsv As String =
            "(SELECT GROUP_CONCAT(DISTINCT CONCAT('id=', t3.`id_tramo`, '|spool=', IFNULL(t3.`cod_tramo`,'')) ORDER BY t3.`id_tramo` SEPARATOR '; ') " &
            $"FROM `{tablaCsv}` c3 " &
            $"INNER JOIN `gstpr_wm_isometricos` i3 ON i3.`id_asunto`=@asunto AND i3.`f_eliminar` IS NULL AND {ExprComparacionTextoNormalizado("i3.`cod_isometrico`")}={ExprComparacionTextoNormalizado($"c3.`{colIso}`")} " &
            $"INNER JOIN `gstpr_wm_tramos` t3 ON t3.`id_isometrico`=i3.`id_isometrico` AND t3.`f_eliminar` IS NULL AND {ExprComparacionTextoNormalizado("t3.`cod_tramo`")}={ExprComparacionTextoNormalizado($"c3.`{colSpool}`")} " &
            $"WHERE c3.`id_desglose_csv`=c.`id_desglose_csv` AND c3.`id_fichero`=@id)"

        ' A row is ambiguous when it has a tabla_ids entry without id_tramo and its ISO+Spool
        ' matches more than one distinct live tramo. Unlike the union variant, no revision or
        ' exclusion filter is applied.
        Dim sqlDup As String =
            $"INSERT INTO `{tablaConflictos}` (" &
            "`id_fichero`,`id_companero_carga`,`id_asunto`,`id_desglose_csv`," &
            "`iso_number`,`spool_no`,`weld_no`,`campo_diccionario`," &
            "`tipo_conflicto`,`valor_fichero`,`valor_bbdd`,`valor_excel`," &
            "`sugerencia`,`motivo_sugerencia`,`estado`" &
            $") SELECT @id,0,@asunto,c.`id_desglose_csv`,c.`{colIso}`,c.`{colSpool}`,NULL, '(registro)','CLAVE_DUPLICADA'," &
            $"CONCAT(IFNULL(c.`{colIso}`,''),'|',IFNULL(c.`{colSpool}`,'')),{sugerenciaDupCsv},CONCAT(IFNULL(c.`{colIso}`,''),'|',IFNULL(c.`{colSpool}`,'')),'REVISAR'," &
            $"{motivoDupCsv},'PENDIENTE' " &
            $"FROM `{tablaCsv}` c " &
            $"INNER JOIN `{tablaIds}` d ON d.`id_desglose_csv`=c.`id_desglose_csv` " &
            $"INNER JOIN (" &
            $"  SELECT c2.`id_desglose_csv` FROM `{tablaCsv}` c2 " &
            $"  INNER JOIN `gstpr_wm_isometricos` i ON i.`id_asunto`=@asunto AND i.`f_eliminar` IS NULL " &
            $"    AND {ExprComparacionTextoNormalizado("i.`cod_isometrico`")}={ExprComparacionTextoNormalizado($"c2.`{colIso}`")} " &
            $"  INNER JOIN `gstpr_wm_tramos` t ON t.`id_isometrico`=i.`id_isometrico` AND t.`f_eliminar` IS NULL " &
            $"    AND {ExprComparacionTextoNormalizado("t.`cod_tramo`")}={ExprComparacionTextoNormalizado($"c2.`{colSpool}`")} " &
            $"  WHERE c2.`id_fichero`=@id AND c2.`{colIso}` IS NOT NULL AND c2.`{colIso}`<>'' AND c2.`{colSpool}` IS NOT NULL AND c2.`{colSpool}`<>'' " &
            $"  GROUP BY c2.`id_desglose_csv` HAVING COUNT(DISTINCT t.`id_tramo`)>1) dup ON dup.`id_desglose_csv`=c.`id_desglose_csv` " &
            $"WHERE c.`id_fichero`=@id AND d.`id_tramo` IS NULL;"

        ' Runs before the SOLO_EN_EXCEL insert so that its pending rows can suppress duplicates
        ' there.
        Using cmdDup As MySqlCommand = CrearComando(sqlDup, trans)
            cmdDup.Parameters.AddWithValue("@id", idFichero)
            cmdDup.Parameters.AddWithValue("@asunto", _asunto)
            cmdDup.CommandTimeout = Math.Max(ParametrosInCacheFkPorConsulta, TimeoutSegundosSincronizarControlCsv)
            iNuevos += cmdDup.ExecuteNonQuery()
        End Using

        ' Rows without a mapping or without id_tramo become SOLO_EN_EXCEL with GANA_EXCEL, unless
        ' the previous insert already flagged them as CLAVE_DUPLICADA.
        Dim sqlSolo As String =
            $"INSERT INTO `{tablaConflictos}` (" &
            "`id_fichero`,`id_companero_carga`,`id_asunto`,`id_desglose_csv`," &
            "`iso_number`,`spool_no`,`weld_no`,`campo_diccionario`," &
            "`tipo_conflicto`,`valor_fichero`,`valor_excel`,`sugerencia`,`motivo_sugerencia`,`estado`" &
            $") SELECT @id,0,@asunto,c.`id_desglose_csv`,c.`{colIso}`,c.`{colSpool}`,NULL, '(registro)','SOLO_EN_EXCEL'," &
            $"CONCAT(IFNULL(c.`{colIso}`,''),'|',IFNULL(c.`{colSpool}`,'')),CONCAT(IFNULL(c.`{colIso}`,''),'|',IFNULL(c.`{colSpool}`,'')),'GANA_EXCEL'," &
            $"{motivoSoloExcel},'PENDIENTE' " &
            $"FROM `{tablaCsv}` c " &
            $"LEFT JOIN `{tablaIds}` d ON d.`id_desglose_csv`=c.`id_desglose_csv` " &
            $"WHERE c.`id_fichero`=@id AND (d.`id_desglose_csv` IS NULL OR d.`id_tramo` IS NULL) " &
            $"AND NOT EXISTS (SELECT 1 FROM `{tablaConflictos}` cf WHERE cf.`id_fichero`=@id AND cf.`id_desglose_csv`=c.`id_desglose_csv` " &
            $"AND cf.`tipo_conflicto`='CLAVE_DUPLICADA' AND cf.`estado`='PENDIENTE');"

        ' Same parameters and timeout as the other inserts; the count is added to the running
        ' total.
        Using cmdSolo As MySqlCommand = CrearComando(sqlSolo, trans)
            cmdSolo.Parameters.AddWithValue("@id", idFichero)
            cmdSolo.Parameters.AddWithValue("@asunto", _asunto)
            cmdSolo.CommandTimeout = Math.Max(ParametrosInCacheFkPorConsulta, TimeoutSegundosSincronizarControlCsv)
            iNuevos += cmdSolo.ExecuteNonQuery()
        End Using

        ' Normalized tramo code on alias t. Both the GROUP BY and the select list use it, and the
        ' subquery's cod_norm column must match the normalized CSV spool.
        Dim exprTramoNorm As String = ExprComparacionTextoNormalizado("t.`cod_tramo`")
        ' Correlated subquery over the dup derived table that lists all live tramos sharing the
        ' duplicated normalized code within the isometric. The list goes into valor_bbdd.
        Dim subSpoolsBd As String =
            "(SELECT GROUP_CONCAT(DISTINCT CONCAT('id=', t4.`id_tramo`, '|spool=', IFNULL(t4.`cod_tramo`,'')) ORDER BY t4.`id_tramo` SEPARATOR '; ') " &
            "FROM `gstpr_wm_tramos` t4 " &
            "WHERE t4.`id_isometrico`=dup.`id_isometrico` AND t4.`f_eliminar` IS NULL " &
            $"AND {ExprComparacionTextoNormalizado("t4.`cod_tramo`")}=dup.`cod_norm`)"
        ' Flags duplicates in the database itself: an isometric of this _asunto with two or more
        ' live tramos whose codes normalize to the same value, when the file references that
        ' ISO+Spool. This check does not depend on tabla_ids. Grouping produces one conflict per
        ' isometric, code and raw CSV pair. For example, three CSV rows naming one duplicated
        ' spool yield a single row carrying the smallest id_desglose_csv.
        Dim sqlTramoDupBd As String =
            $"INSERT INTO `{tablaConflictos}` (" &
            "`id_fichero`,`id_companero_carga`,`id_asunto`,`id_desglose_csv`," &
            "`iso_number`,`spool_no`,`weld_no`,`campo_diccionario`,`tabla_destino`,`columna_destino`," &
            "`tipo_conflicto`,`valor_fichero`,`valor_bbdd`,`valor_excel`,`sugerencia`,`motivo_sugerencia`,`estado`" &
            $") SELECT @id,0,@asunto,MIN(c.`id_desglose_csv`),c.`{colIso}`,c.`{colSpool}`,NULL, '(tramo_duplicado)','gstpr_wm_tramos','cod_tramo','TRAMO_DUPLICADO_BD'," &
            $"CONCAT(IFNULL(c.`{colIso}`,''),'|',IFNULL(c.`{colSpool}`,'')),{subSpoolsBd},CONCAT(IFNULL(c.`{colIso}`,''),'|',IFNULL(c.`{colSpool}`,'')),'REVISAR','Varios tramos en BD para mismo ISO+Spool; unificar al elegir válido','PENDIENTE' " &
            "FROM `" & tablaCsv & "` c " &
            "INNER JOIN `gstpr_wm_isometricos` i ON i.`id_asunto`=@asunto AND i.`f_eliminar` IS NULL " &
            $"AND {ExprComparacionTextoNormalizado("i.`cod_isometrico`")}={ExprComparacionTextoNormalizado($"c.`{colIso}`")} " &
            "INNER JOIN (" &
            "  SELECT i2.`id_isometrico`, " & exprTramoNorm & " AS `cod_norm` " &
            "  FROM `gstpr_wm_tramos` t " &
            "  INNER JOIN `gstpr_wm_isometricos` i2 ON i2.`id_isometrico`=t.`id_isometrico` AND i2.`f_eliminar` IS NULL AND i2.`id_asunto`=@asunto " &
            "  WHERE t.`f_eliminar` IS NULL " &
            $"  GROUP BY i2.`id_isometrico`, {exprTramoNorm} HAVING COUNT(DISTINCT t.`id_tramo`)>1" &
            ") dup ON dup.`id_isometrico`=i.`id_isometrico` AND dup.`cod_norm`=" & ExprComparacionTextoNormalizado($"c.`{colSpool}`") &
            " WHERE c.`id_fichero`=@id AND c.`" & colIso & "` IS NOT NULL AND c.`" & colIso & "`<>'' " &
            "AND c.`" & colSpool & "` IS NOT NULL AND c.`" & colSpool & "`<>'' " &
            "GROUP BY dup.`id_isometrico`, dup.`cod_norm`, c.`" & colIso & "`, c.`" & colSpool & "`;"
        ' Runs last; it is independent of the earlier inserts, so its order only affects the
        ' total.
        Using cmdTd As MySqlCommand = CrearComando(sqlTramoDupBd, trans)
            cmdTd.Parameters.AddWithValue("@id", idFichero)
            cmdTd.Parameters.AddWithValue("@asunto", _asunto)
            cmdTd.CommandTimeout = Math.Max(ParametrosInCacheFkPorConsulta, TimeoutSegundosSincronizarControlCsv)
            iNuevos += cmdTd.ExecuteNonQuery()
        End Using

        ' Total of CLAVE_DUPLICADA, SOLO_EN_EXCEL and TRAMO_DUPLICADO_BD rows inserted.
        Return iNuevos
    End Function

    ' ════════════════════════════════════════════════════════════════════════════
    ' FASE 3B — Detección genérica de conflictos de campos (basada en el diccionario)
    '
    ' Genera conflictos solo para los campos aplicables al fichero actual.
    ' ════════════════════════════════════════════════════════════════════════════
    Private Function InsertarConflictosCamposImportacion(idFichero As Long,
                                                          tablaCsv As String,
                                                          tablaIds As String,
                                                          tablaConflictos As String,
                                                          trans As MySqlTransaction,
                                                          progreso As IProgress(Of String)) As Integer
        ' Sum of rows inserted across all fields whose INSERT succeeded.
        Dim total As Integer = 0

        ' Only pending field conflicts are removed. Rows the user has already resolved or changed
        ' keep their state, unlike the registration cleanup above.
        Using cmdClean As MySqlCommand = CrearComando(
            $"DELETE FROM `{tablaConflictos}` " &
            $"WHERE `id_fichero`=@id AND `tipo_conflicto` IN ('BD_NULL_EXCEL_VALOR','VALORES_DISTINTOS','BD_VALOR_EXCEL_NULL') AND `estado`='PENDIENTE';",
            trans)
            cmdClean.Parameters.AddWithValue("@id", idFichero)
            cmdClean.ExecuteNonQuery()
        End Using

        ' Every dictionary field is considered, and applicability to this file is decided per
        ' field in the loop.
        Dim campos As List(Of CampoDmlCompanero) = CargarCamposDmlCompanero(trans)
        Dim fallosCampo As New List(Of String)()

        For Each campo As CampoDmlCompanero In campos
            ' Fields that do not apply to this file's staging or ids table are skipped without a
            ' report or an error.
            If Not EsCampoAplicableDeteccionConflictosImportacion(campo, tablaCsv, tablaIds, trans) Then
                Continue For
            End If

            ' Reports the field name before building its SQL, so a caller-supplied progress sink
            ' sees each applicable field.
            progreso?.Report("Campo: " & campo.Campo)
            Dim sqlInsert As String = ConstruirSqlInsertConflictoCampoImportacion(
                idFichero, tablaCsv, tablaIds, tablaConflictos, campo, trans)
            ' A blank statement means the builder found nothing insertable for this field; it is
            ' skipped silently.
            If String.IsNullOrWhiteSpace(sqlInsert) Then
                Continue For
            End If

            ' A failure on one field does not stop the others. The exception is traced, logged
            ' with the SQL text and the file id, and collected, and the loop continues inside the
            ' same transaction.
            Try
                Using cmd As MySqlCommand = CrearComando(sqlInsert, trans)
                    cmd.Parameters.AddWithValue("@id", idFichero)
                    cmd.Parameters.AddWithValue("@asunto", _asunto)
                    cmd.CommandTimeout = Math.Max(ParametrosInCacheFkPorConsulta, TimeoutSegundosSincronizarControlCsv)
                    total += cmd.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                RegistrarTrazaImportacion($"[Importacion][Conflictos] Campo=""{campo.Campo}"" error={ex.Message} SQL={sqlInsert}")
                RegistrarLogImportacion("DETECCION_CAMPOS", campo.Campo, ex.Message, sqlInsert, idFichero)
                fallosCampo.Add($"{campo.Campo}: {ex.Message}")
            End Try
        Next

        ' When any field failed, UltimoError gets a message counting the failures and listing one
        ' "field: message" line per failure. The method still returns the partial total.
        If fallosCampo.Count > 0 Then
            UltimoError = $"No se pudieron registrar diferencias de {fallosCampo.Count.ToString(CultureInfo.InvariantCulture)} campo(s). " &
                $"La importación puede continuar; revise los conflictos en la rejilla o el log técnico:{vbCrLf} - " &
                String.Join(vbCrLf & " - ", fallosCampo)
        End If

        Return total
    End Function

    ' ════════════════════════════════════════════════════════════════════════════
    ' Conflictos en fechas de etapas (tabla de fechas de tramos).
    ' Solo ficheros por tramo (tabla_ids por tramo).
    ' BD sin fecha + Excel con fecha → BD_NULL_EXCEL_VALOR (GANA_EXCEL); resto → VALORES_DISTINTOS (GANA_BD).
    ' ════════════════════════════════════════════════════════════════════════════
    Private Function InsertarConflictosFechaEtapaImportacion(idFichero As Long,
                                                              tablaCsv As String,
                                                              tablaIds As String,
                                                              tablaConflictos As String,
                                                              trans As MySqlTransaction,
                                                              Optional progreso As IProgress(Of String) = Nothing) As Integer
        ' Stage-date conflicts only apply to tramo-keyed files with a positive file id; anything
        ' else returns 0 without touching the conflicts table.
        If Not EsTipoFicheroSdumpImportacion() OrElse idFichero <= 0 Then
            Return 0
        End If

        ' With no dictionary rows there is nothing to detect, and the early return also avoids
        ' building an empty IN list below.
        Dim filas As List(Of FilaDiccionarioFechaEtapa) = CargarFilasDiccionarioFechaEtapa(trans)
        If filas Is Nothing OrElse filas.Count = 0 Then
            Return 0
        End If

        ' Builds a quoted, comma-separated list of the dictionary field names for the IN clause.
        ' An embedded quote is doubled, so O'X becomes 'O''X'.
        Dim campos As New System.Text.StringBuilder()
        For i As Integer = 0 To filas.Count - 1
            If i > 0 Then campos.Append(",")
            campos.Append("'").Append(filas(i).Campo.Replace("'", "''")).Append("'")
        Next
        ' Deletes only pending value conflicts that belong to the tramo-date table and to these
        ' date fields, so field conflicts from other tables for the same file are untouched.
        Using cmdClean As MySqlCommand = CrearComando(
            $"DELETE FROM `{tablaConflictos}` WHERE `id_fichero`=@id AND `tipo_conflicto` IN ('BD_NULL_EXCEL_VALOR','VALORES_DISTINTOS','BD_VALOR_EXCEL_NULL') " &
            $"AND `tabla_destino`=@tbl AND `campo_diccionario` IN ({campos}) AND `estado`='PENDIENTE';",
            trans)
            cmdClean.Parameters.AddWithValue("@id", idFichero)
            cmdClean.Parameters.AddWithValue("@tbl", TablaDestinoTramosFechas)
            cmdClean.ExecuteNonQuery()
        End Using

        Dim total As Integer = 0
        ' One INSERT per dictionary row; each builds its own join to the date table for its stage.
        For Each fila As FilaDiccionarioFechaEtapa In filas
            progreso?.Report("Fecha etapa: " & fila.Campo)
            Dim sql As String = ConstruirSqlInsertConflictoFechaEtapaImportacion(
                tablaCsv, tablaIds, tablaConflictos, fila, trans)
            ' An empty statement means an identifier was rejected, a column is missing or no
            ' primary key was resolved; that stage is skipped.
            If String.IsNullOrWhiteSpace(sql) Then Continue For
            Try
                Using cmd As MySqlCommand = CrearComando(sql, trans)
                    cmd.Parameters.AddWithValue("@id", idFichero)
                    cmd.Parameters.AddWithValue("@asunto", _asunto)
                    cmd.CommandTimeout = Math.Max(ParametrosInCacheFkPorConsulta, TimeoutSegundosSincronizarControlCsv)
                    total += cmd.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                ' Each failure overwrites UltimoError, so after the loop only the last failing
                ' stage is reported; the loop itself continues.
                UltimoError = $"Fecha etapa {fila.Campo}: {ex.Message}"
            End Try
        Next
        ' Rows inserted or updated across all stages that succeeded.
        Return total
    End Function

    Private Function ConstruirSqlInsertConflictoFechaEtapaImportacion(tablaCsv As String,
                                                                       tablaIds As String,
                                                                       tablaConflictos As String,
                                                                       fila As FilaDiccionarioFechaEtapa,
                                                                       trans As MySqlTransaction) As String
        ' The table and column names are spliced directly into SQL text, so a row with any name
        ' that fails the identifier check produces no statement.
        If fila Is Nothing OrElse
           Not EsIdentificadorSqlSeguro(fila.TablaDestino) OrElse
           Not EsIdentificadorSqlSeguro(fila.ColValorFecha) OrElse
           Not EsIdentificadorSqlSeguro(fila.ColClaveEntidad) OrElse
           Not EsIdentificadorSqlSeguro(fila.ColClaveEtapa) Then
            Return ""
        End If

        ' Both checks run against the current schema. The CSV column and the entity key column in
        ' the ids table must exist, otherwise the generated SQL would fail at run time.
        Dim db As String = EsquemaActual()
        Dim nombreColCsv As String = SanearNombreColumnaMysql(fila.Campo)
        If Not ExisteColumnaEnTabla(db, tablaCsv, nombreColCsv, trans) Then Return ""
        If Not ExisteColumnaEnTabla(db, tablaIds, fila.ColClaveEntidad, trans) Then Return ""

        ' Trimmed CSV text, with an empty string turned into NULL, so blank cells never count as a
        ' date.
        Dim exprFechaTexto As String = $"NULLIF(TRIM(o.`{nombreColCsv}`),'')"
        Dim exprFechaCsv As String = ExpresionSqlFechaDesdeTexto(exprFechaTexto)
        Dim exprFechaCsvNorm As String = ExprComparacionFechaNormalizado(exprFechaTexto)
        ' The date table's key decides whether a live row exists for the entity and stage. Without
        ' it the row type cannot be chosen.
        Dim pkFechaDestino As String = ResolverPkTablaFechaDestino(fila.TablaDestino)
        If pkFechaDestino.Length = 0 Then Return ""
        ' Builds text of the form "etapa=<id> | val=<yyyy-mm-dd>" from the normalized CSV date,
        ' with '—' when NULL.
        Dim valBdConc As String = "CONCAT('etapa=', " & fila.IdEtapaDestino.ToString(CultureInfo.InvariantCulture) &
                                  ", ' | val=', IFNULL(DATE_FORMAT(" & exprFechaCsvNorm & ", '%Y-%m-%d'),'—'))"
        ' Same format built from the stored date column of the joined row, with '—' when there is
        ' no stored row or no stored value.
        Dim valExcelConc As String = "CONCAT('etapa=', " & fila.IdEtapaDestino.ToString(CultureInfo.InvariantCulture) &
                                     ", ' | val=', IFNULL(DATE_FORMAT(f.`" & fila.ColValorFecha & "`, '%Y-%m-%d'),'—'))"
        ' No live date row for the entity and stage gives BD_NULL_EXCEL_VALOR with GANA_EXCEL. An
        ' existing row with a different day gives VALORES_DISTINTOS with GANA_BD.
        Dim tipoFecha As String = $"CASE WHEN f.`{pkFechaDestino}` IS NULL THEN 'BD_NULL_EXCEL_VALOR' ELSE 'VALORES_DISTINTOS' END"
        Dim sugFecha As String = $"CASE WHEN f.`{pkFechaDestino}` IS NULL THEN 'GANA_EXCEL' ELSE 'GANA_BD' END"
        Dim motivoFecha As String = "'Fecha etapa " & fila.Campo.Replace("'", "''") & " (id_etapa=" &
                                    fila.IdEtapaDestino.ToString(CultureInfo.InvariantCulture) & "): por defecto gana BD si difiere'"
        ' SQL literal for the CSV date: a quoted yyyy-mm-dd string, or the bare word NULL when the
        ' text does not parse.
        Dim litFechaUpd As String = $"IF({exprFechaCsv} IS NULL, 'NULL', QUOTE(DATE_FORMAT({exprFechaCsv}, '%Y-%m-%d')))"
        ' Per-row UPDATE text stored in sql_solucion. It embeds the entity key from the ids table
        ' and the fixed stage id, and sets the stored date to the file's value.
        Dim sqlSolucionFecha As String = $"CONCAT('UPDATE `{fila.TablaDestino}` SET `{fila.ColValorFecha}`='," &
                                        $"{litFechaUpd}," &
                                        $"' WHERE `{fila.ColClaveEntidad}`=', d.`{fila.ColClaveEntidad}`, " &
                                        $"' AND `{fila.ColClaveEtapa}`=" & fila.IdEtapaDestino.ToString(CultureInfo.InvariantCulture) & " AND f_eliminar IS NULL LIMIT 1;')"

        ' The CSV table is aliased o here, so the shared ISO/Spool/Weld select is rewritten from
        ' c. to o. Rows qualify only when they are mapped to an entity and have a date that parses
        ' and is either missing in the database or differs by day; <=> keeps NULL comparisons from
        ' hiding a difference. If an insert collides with a unique key, the existing row's values,
        ' solution SQL and f_mod are refreshed instead.
        Dim sql As String =
            $"INSERT INTO `{tablaConflictos}` (" &
            "`id_fichero`,`id_companero_carga`,`id_asunto`,`id_desglose_csv`," &
            "`iso_number`,`spool_no`,`weld_no`,`campo_diccionario`,`tabla_destino`,`columna_destino`," &
            "`tipo_conflicto`,`valor_fichero`,`valor_bbdd`,`valor_excel`,`sugerencia`,`motivo_sugerencia`,`sql_solucion`,`estado`" &
            ") SELECT " &
            "@id,0,@asunto,o.`id_desglose_csv`," &
            ConstruirSelectIsoSpoolWeldCsvImportacion().Replace("c.", "o.") & "," &
            $"'{fila.Campo.Replace("'", "''")}','{fila.TablaDestino}','{fila.ColValorFecha}'," &
            $"{tipoFecha}," &
            $"{valBdConc}," &
            $"{valExcelConc}," &
            $"{valBdConc}," &
            $"{sugFecha}," &
            $"{motivoFecha}," &
            $"{sqlSolucionFecha},'PENDIENTE' " &
            $"FROM `{tablaCsv}` o " &
            $"INNER JOIN `{tablaIds}` d ON d.`id_desglose_csv`=o.`id_desglose_csv` " &
            $"LEFT JOIN `{fila.TablaDestino}` f ON f.`{fila.ColClaveEntidad}`=d.`{fila.ColClaveEntidad}` AND f.`{fila.ColClaveEtapa}`=" &
            $"{fila.IdEtapaDestino.ToString(CultureInfo.InvariantCulture)} AND f.`f_eliminar` IS NULL " &
            $"WHERE o.`id_fichero`=@id AND d.`{fila.ColClaveEntidad}` IS NOT NULL AND {exprFechaTexto} IS NOT NULL AND {exprFechaCsv} IS NOT NULL AND " &
            $"(f.`{pkFechaDestino}` IS NULL OR NOT (DATE(f.`{fila.ColValorFecha}`) <=> {exprFechaCsvNorm})) " &
            $"ON DUPLICATE KEY UPDATE " &
            $"`valor_bbdd`=VALUES(`valor_bbdd`),`valor_fichero`=VALUES(`valor_fichero`),`valor_excel`=VALUES(`valor_excel`)," &
            $"`sql_solucion`=VALUES(`sql_solucion`),`f_mod`=NOW();"

        ' The returned text still needs @id and @asunto bound by the caller.
        Return sql
    End Function

End Class
