' Builds one MySQL script, returned as text, that links each CSV row of an import file to
' master-table ids and records them in a per-row ids table. Dictionary rows drive it. Up to two
' principal rows are matched first, then missing masters are inserted for them and matched again.
' Each remaining row then gets a date conversion, a match/insert/re-match sequence through an
' auxiliary column, or catalog-mode SQL. The StringBuilder, the per-file row filter and the
' auxiliary cache are shared by every step, and the segment decides which groups of statements are
' emitted.
Imports System.Text

Partial Public Class importacion_datos_cliente

    ''' <summary>
    ''' Statement order in the returned script matters: the ids table is seeded before any UPDATE
    ''' joins to it, and each insert of missing masters comes before the re-match that reads the new
    ''' master rows.
    ''' </summary>
    Private Function GenerarSqlCasamientoIds(idFichero As Long, tablaCsv As String, tablaIds As String, filas As List(Of FilaDiccionarioImport), Optional segmento As ControlIdsSegmentoEjecucion = ControlIdsSegmentoEjecucion.Completo) As String
        Dim sb As New StringBuilder()
        Dim esquema = EsquemaActual()
        ' Both flags are true for Completo; SoloInsertMaestros turns off only
        ' incluirInsertMaestros and SoloCasamiento turns off only incluirCasamiento, exactly as
        ' these comparisons read.
        Dim incluirInsertMaestros = segmento <> ControlIdsSegmentoEjecucion.SoloInsertMaestros
        Dim incluirCasamiento = segmento <> ControlIdsSegmentoEjecucion.SoloCasamiento
        ' The filter text is appended right after other WHERE or ON conditions throughout the
        ' script, so every piece concatenated into it must carry its own leading connector or be
        ' empty.
        Dim filtroRevisionCancelada = ConstruirFiltroSqlExcluirRevisionCanceladaWdump("o", tablaCsv, Nothing)
        ' Breakdown exclusions are added only for a positive file id and when the import type is
        ' not the sdump one.
        If idFichero > 0 AndAlso Not EsTipoFicheroSdumpImportacion() Then
            filtroRevisionCancelada &= ConstruirFiltroSqlExcluirDesglosesExclusionWdump(idFichero, "o", Nothing)
        End If
        If incluirCasamiento Then
            ' The conflict filter is part of the shared filter, so when casamiento is on it also
            ' restricts the initial seeding INSERT and the date updates.
            filtroRevisionCancelada &= ConstruirFiltroSqlControlIdsRespetandoConflictos(idFichero, "o")
        End If
        ' Maps each trimmed ColOrId, case-insensitively, to the distinct auxiliary column names
        ' seen for it, and is handed to ResolverAuxiliarOperativoFila. Example: rows with ColOrId
        ' " id_x " and ColTablaIds blank or "ID_X" both yield key "id_x" with the single entry
        ' "id_x".
        Dim cacheAuxiliaresOrdenOperativos = New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)

        If filas IsNot Nothing Then
            For Each filaAux In filas
                If filaAux Is Nothing Then Continue For
                Dim ordenIdAux = (If(filaAux.ColOrId, "")).Trim()
                Dim auxiliarPreferido = (If(If(String.IsNullOrWhiteSpace(filaAux.ColTablaIds), filaAux.ColOrId, filaAux.ColTablaIds), "")).Trim()
                ' Rows with an empty id or an empty preferred auxiliary add nothing to the cache.
                If ordenIdAux.Length = 0 OrElse auxiliarPreferido.Length = 0 Then Continue For
                If Not cacheAuxiliaresOrdenOperativos.ContainsKey(ordenIdAux) Then
                    cacheAuxiliaresOrdenOperativos(ordenIdAux) = New List(Of String)()
                End If
                If Not cacheAuxiliaresOrdenOperativos(ordenIdAux).Any(Function(x) StringComparer.OrdinalIgnoreCase.Equals(x, auxiliarPreferido)) Then
                    cacheAuxiliaresOrdenOperativos(ordenIdAux).Add(auxiliarPreferido)
                End If
            Next
        End If

        sb.AppendLine($"-- SQL V2 generado desde dodoM_import_diccionario (segmento={segmento})")
        If incluirInsertMaestros Then
            ' Seeds one ids row per CSV row of this file; INSERT IGNORE leaves rows that already
            ' exist untouched, so the statement can be re-run.
            sb.Append("INSERT IGNORE INTO `").Append(tablaIds).Append("` (`").Append(ColValoresIdDesgloseCsv).Append("`) ")
            sb.Append("SELECT o.`").Append(ColValoresIdDesgloseCsv).Append("` FROM `").Append(tablaCsv).Append("` o ")
            sb.Append("WHERE o.`").Append(ColDesgloseIdFichero).Append("`=").Append(idFichero.ToString(Globalization.CultureInfo.InvariantCulture))
            sb.Append(filtroRevisionCancelada).AppendLine(";")
            sb.AppendLine()
        End If

        ' At most two principal rows are chosen, lowest Orden first, using the type-specific test
        ' rather than the IsPrincipal flag.
        Dim principalesOperativosPreferido = filas _
            .Where(Function(x) EsPrincipalCasamientoParaTipoActual(x)) _
            .OrderBy(Function(x) x.Orden) _
            .Take(2) _
            .ToList()

        If principalesOperativosPreferido.Count > 0 Then
            Dim principal = principalesOperativosPreferido(0)
            Dim principal2 = If(principalesOperativosPreferido.Count > 1, principalesOperativosPreferido(1), Nothing)
            Dim principal3 = If(principalesOperativosPreferido.Count > 2, principalesOperativosPreferido(2), Nothing)
            ' The target column in the ids table comes from ColTablaIds when set, else ColOrId,
            ' resolved against the live schema; values are always read from the master by ColOrId.
            Dim colOrIdPrincipal = ResolverColumnaTablaIdsOperativa(esquema, tablaIds, If(String.IsNullOrWhiteSpace(principal.ColTablaIds), principal.ColOrId, principal.ColTablaIds), Nothing)
            Dim colOrIdPrincipal2 = If(principal2 Is Nothing, "", ResolverColumnaTablaIdsOperativa(esquema, tablaIds, If(String.IsNullOrWhiteSpace(principal2.ColTablaIds), principal2.ColOrId, principal2.ColTablaIds), Nothing))
            Dim colOrIdPrincipal3 = If(principal3 Is Nothing, "", ResolverColumnaTablaIdsOperativa(esquema, tablaIds, If(String.IsNullOrWhiteSpace(principal3.ColTablaIds), principal3.ColOrId, principal3.ColTablaIds), Nothing))

            sb.Append("-- 1/7 Casar principal(es) existentes").AppendLine()
            If incluirInsertMaestros Then
                sb.Append("INSERT INTO `").Append(tablaIds).Append("` (`").Append(ColValoresIdDesgloseCsv).Append("`, `").Append(colOrIdPrincipal).Append("`")
                If principal2 IsNot Nothing Then
                    sb.Append(", `").Append(colOrIdPrincipal2).Append("`")
                End If
                If principal3 IsNot Nothing Then
                    sb.Append(", `").Append(colOrIdPrincipal3).Append("`")
                End If
                sb.Append(") ")
                sb.Append("SELECT o.`").Append(ColValoresIdDesgloseCsv).Append("`, i.`").Append(principal.ColOrId).Append("`")
                If principal2 IsNot Nothing Then
                    sb.Append(", t.`").Append(principal2.ColOrId).Append("`")
                End If
                If principal3 IsNot Nothing Then
                    sb.Append(", u.`").Append(principal3.ColOrId).Append("`")
                End If
                ' The CSV column holding the value to match is the sanitised Campo name, not
                ' ColOrLectura.
                Dim colOrLecturaPrincipal = SanearNombreColumnaMysql(principal.Campo)
                Dim colOrLecturaPrincipal2 = If(principal2 Is Nothing, "", SanearNombreColumnaMysql(principal2.Campo))
                Dim colOrLecturaPrincipal3 = If(principal3 Is Nothing, "", SanearNombreColumnaMysql(principal3.Campo))
                sb.Append(" FROM `").Append(tablaCsv).Append("` o ")
                ' The first principal is joined with INNER JOIN, so CSV rows with no master match
                ' for it produce no insert or update in this statement.
                Dim colAuxPrincipal = ColAuxOrDefault(principal.ColOrIdAux, ColIdAsunto)
                Dim wherePrincipal = FiltroSqlEliminarMaestroAnd(esquema, principal.TablaOrigen, "i", principal.UsarFiltroEliminar, Nothing)
                Dim joinPrincipal = ConstruirComparacionLecturaDiccionario(principal, "i", $"o.`{colOrLecturaPrincipal}`", esquema, Nothing)
                sb.Append("INNER JOIN `").Append(principal.TablaOrigen).Append("` i ON i.`").Append(colAuxPrincipal).Append("` = ").Append(_asunto.ToString(Globalization.CultureInfo.InvariantCulture)).Append(wherePrincipal).Append(" AND o.`").Append(colOrLecturaPrincipal).Append("` IS NOT NULL AND o.`").Append(colOrLecturaPrincipal).Append("` <> '' AND ").Append(joinPrincipal).Append(" ")
                If principal2 IsNot Nothing Then
                    ' Default auxiliary for the second principal: if it shares the first
                    ' principal's ColOrId it is scoped by ColIdAsunto, otherwise by the first
                    ' principal's id column. Example: first id_a, second id_b gives aux id_a,
                    ' compared against i.`id_a`; both id_a gives ColIdAsunto, compared against the
                    ' literal _asunto value.
                    Dim colAuxPrincipal2Defecto = If(String.Equals(principal2.ColOrId, principal.ColOrId, StringComparison.OrdinalIgnoreCase), ColIdAsunto, principal.ColOrId)
                    Dim colAuxPrincipal2 = ColAuxOrDefault(principal2.ColOrIdAux, colAuxPrincipal2Defecto)
                    Dim masterAuxExprPrincipal2 = If(String.Equals(colAuxPrincipal2, ColIdAsunto, StringComparison.OrdinalIgnoreCase),
                                                     _asunto.ToString(Globalization.CultureInfo.InvariantCulture),
                                                     $"i.`{colAuxPrincipal2}`")
                    Dim joinPrincipal2 = ConstruirComparacionLecturaDiccionario(principal2, "t", $"o.`{colOrLecturaPrincipal2}`", esquema, Nothing)
                    ' The derived table keeps one id per auxiliary and reading value by taking
                    ' MIN, so duplicate master rows cannot multiply the CSV rows; the LEFT JOIN
                    ' leaves the second id NULL when there is no match.
                    sb.Append("LEFT JOIN (SELECT `").Append(colAuxPrincipal2).Append("`, `").Append(principal2.ColOrLectura).Append("`, MIN(`").Append(principal2.ColOrId).Append("`) AS `").Append(principal2.ColOrId).Append("` ")
                    sb.Append("FROM `").Append(principal2.TablaOrigen).Append("`")
                    sb.Append(FiltroSqlEliminarMaestroWhere(esquema, principal2.TablaOrigen, principal2.UsarFiltroEliminar, Nothing))
                    sb.Append(" GROUP BY `").Append(colAuxPrincipal2).Append("`, `").Append(principal2.ColOrLectura).Append("`) t ")
                    sb.Append("ON t.`").Append(colAuxPrincipal2).Append("` = ").Append(masterAuxExprPrincipal2).Append(" AND o.`").Append(colOrLecturaPrincipal2).Append("` IS NOT NULL AND o.`").Append(colOrLecturaPrincipal2).Append("` <> '' AND ").Append(joinPrincipal2).Append(" ")
                End If
                If principal3 IsNot Nothing Then
                    Dim colAuxPrincipal3Defecto = If(String.Equals(principal3.ColOrId, principal.ColOrId, StringComparison.OrdinalIgnoreCase), ColIdAsunto, principal.ColOrId)
                    Dim colAuxPrincipal3 = ColAuxOrDefault(principal3.ColOrIdAux, colAuxPrincipal3Defecto)
                    Dim masterAuxExprPrincipal3 = If(String.Equals(colAuxPrincipal3, ColIdAsunto, StringComparison.OrdinalIgnoreCase),
                                                     _asunto.ToString(Globalization.CultureInfo.InvariantCulture),
                                                     $"i.`{colAuxPrincipal3}`")
                    Dim joinPrincipal3 = ConstruirComparacionLecturaDiccionario(principal3, "u", $"o.`{colOrLecturaPrincipal3}`", esquema, Nothing)
                    sb.Append("LEFT JOIN (SELECT `").Append(colAuxPrincipal3).Append("`, `").Append(principal3.ColOrLectura).Append("`, MIN(`").Append(principal3.ColOrId).Append("`) AS `").Append(principal3.ColOrId).Append("` ")
                    sb.Append("FROM `").Append(principal3.TablaOrigen).Append("`")
                    sb.Append(FiltroSqlEliminarMaestroWhere(esquema, principal3.TablaOrigen, principal3.UsarFiltroEliminar, Nothing))
                    sb.Append(" GROUP BY `").Append(colAuxPrincipal3).Append("`, `").Append(principal3.ColOrLectura).Append("`) u ")
                    sb.Append("ON u.`").Append(colAuxPrincipal3).Append("` = ").Append(masterAuxExprPrincipal3).Append(" AND o.`").Append(colOrLecturaPrincipal3).Append("` IS NOT NULL AND o.`").Append(colOrLecturaPrincipal3).Append("` <> '' AND ").Append(joinPrincipal3).Append(" ")
                End If
                ' Joining the current ids row lets the WHERE compare stored ids with the freshly
                ' matched ones.
                sb.Append("LEFT JOIN `").Append(tablaIds).Append("` d ON d.`").Append(ColValoresIdDesgloseCsv).Append("` = o.`").Append(ColValoresIdDesgloseCsv).Append("` ")
                sb.Append("WHERE o.`").Append(ColDesgloseIdFichero).Append("` = ").Append(idFichero.ToString(Globalization.CultureInfo.InvariantCulture))
                sb.Append(filtroRevisionCancelada)
                ' <=> is MySQL's null-safe equality, so rows whose stored ids already equal the
                ' matched ids, NULLs included, are skipped; only missing or changed rows reach the
                ' insert.
                sb.Append(" AND (d.`").Append(ColValoresIdDesgloseCsv).Append("` IS NULL OR NOT (d.`").Append(colOrIdPrincipal).Append("` <=> i.`").Append(principal.ColOrId).Append("`")
                If principal2 IsNot Nothing Then
                    sb.Append(" AND d.`").Append(colOrIdPrincipal2).Append("` <=> t.`").Append(principal2.ColOrId).Append("`")
                End If
                If principal3 IsNot Nothing Then
                    sb.Append(" AND d.`").Append(colOrIdPrincipal3).Append("` <=> u.`").Append(principal3.ColOrId).Append("`")
                End If
                sb.Append("))")
                ' When the insert hits an existing key, the principal id columns are overwritten
                ' with the matched values instead of failing.
                sb.Append(" ON DUPLICATE KEY UPDATE `").Append(colOrIdPrincipal).Append("`=VALUES(`").Append(colOrIdPrincipal).Append("`)")
                If principal2 IsNot Nothing Then
                    sb.Append(", `").Append(colOrIdPrincipal2).Append("`=VALUES(`").Append(colOrIdPrincipal2).Append("`)")
                End If
                If principal3 IsNot Nothing Then
                    sb.Append(", `").Append(colOrIdPrincipal3).Append("`=VALUES(`").Append(colOrIdPrincipal3).Append("`)")
                End If
                sb.AppendLine(";").AppendLine()
            End If
            Dim principalesBloque2 = New List(Of FilaDiccionarioImport) From {principal}
            If principal2 IsNot Nothing Then principalesBloque2.Add(principal2)
            If principal3 IsNot Nothing Then principalesBloque2.Add(principal3)
            ' Each principal uses two step numbers, insert then re-match. Example: first principal
            ' 2/7 and 3/7, second 4/7 and 5/7; a skipped principal still advances by two to keep
            ' later numbers aligned.
            Dim pasoAuxiliar As Integer = 2
            For Each principalActual In principalesBloque2
                ' Without casamiento this loop emits nothing, so a SoloCasamiento segment keeps
                ' only the step 1 match above.
                If Not incluirCasamiento Then
                    Continue For
                End If
                Dim colOrIdPrincipalBloque = If(String.IsNullOrWhiteSpace(principalActual.ColTablaIds), principalActual.ColOrId, principalActual.ColTablaIds)
                ' A read-only table skips the insert of missing masters but still gets the
                ' re-match step below.
                Dim soloLecturaBloque = EsTablaSoloLecturaControlIds(principalActual.TablaOrigen)
                sb.Append("-- ").Append(pasoAuxiliar.ToString(Globalization.CultureInfo.InvariantCulture)).Append("/7 Insertar faltantes en maestro ").Append(principalActual.TablaOrigen).AppendLine()
                Dim colAuxPrincipalActual As String = ""
                Dim colOrIdTablaIdsActual As String = ""
                Dim exprAuxTablaIdsActual As String = ""
                Dim exprAuxCsvActual As String = ""
                Dim exprRecasarAuxActual As String = ""
                ' The helper returns the auxiliary column and its ids-table and CSV expressions
                ' through the trailing arguments; on failure a warning comment is written instead
                ' of SQL.
                If Not ResolverAuxiliarOperativoFila(principalActual, esquema, tablaIds, cacheAuxiliaresOrdenOperativos, Nothing, colAuxPrincipalActual, colOrIdTablaIdsActual, exprAuxTablaIdsActual, exprAuxCsvActual, exprRecasarAuxActual) Then
                    sb.Append("-- AVISO: se omite ").Append(colOrIdPrincipalBloque).Append(" porque no se pudo resolver auxiliar en tabla_ids para ").Append(colAuxPrincipalActual).AppendLine()
                    sb.AppendLine()
                    pasoAuxiliar += 2
                    Continue For
                End If
                Dim filtroMaestroBloque = FiltroSqlEliminarMaestroAnd(esquema, principalActual.TablaOrigen, "m", principalActual.UsarFiltroEliminar, Nothing)
                ' The condition compares the master's reading column with the CSV value, built by
                ' ConstruirComparacionLecturaDiccionario for alias m.
                Dim condMaestroBloque = ConstruirComparacionLecturaDiccionario(principalActual, "m", $"o.`{SanearNombreColumnaMysql(principalActual.Campo)}`", esquema, Nothing)
                If soloLecturaBloque Then
                    sb.Append("-- OMITIDO: ").Append(principalActual.TablaOrigen).Append(" marcada como solo lectura para control IDs.").AppendLine()
                Else
                    Dim colCampoPrincipalActual = SanearNombreColumnaMysql(principalActual.Campo)
                    Dim exprValorCsvInsertPrincipalActual = $"o.`{colCampoPrincipalActual}`"
                    ' For the tramos table the CSV value is trimmed and cast to text, and blank
                    ' results are excluded further down; cod-union or weld-no fields go through
                    ' their own value expression.
                    If String.Equals(principalActual.TablaOrigen, TablaWmTramos, StringComparison.OrdinalIgnoreCase) Then
                        exprValorCsvInsertPrincipalActual = $"TRIM(CAST(o.`{colCampoPrincipalActual}` AS CHAR))"
                    ElseIf LorneRelConversionValores.EsCampoCodUnionOWeldNo(principalActual.Campo, principalActual.ColOrLectura, principalActual.ColOrId) Then
                        exprValorCsvInsertPrincipalActual = ExpresionSqlValorCsvCodUnion($"o.`{colCampoPrincipalActual}`")
                    End If
                    sb.Append("INSERT IGNORE INTO `").Append(principalActual.TablaOrigen).Append("` (`").Append(principalActual.ColOrLectura).Append("`, `").Append(colAuxPrincipalActual).Append("`, `e_crear`, `f_crear`) ")
                    ' SELECT DISTINCT removes repeated values within this file, and INSERT IGNORE
                    ' skips rows that collide with existing keys; e_crear and f_crear get the
                    ' fixed literal and the current time.
                    sb.Append("SELECT DISTINCT ").Append(exprValorCsvInsertPrincipalActual).Append(", ").Append(colOrIdTablaIdsActual).Append(", 1000, NOW() ")
                    sb.Append("FROM `").Append(tablaCsv).Append("` o ")
                    sb.Append("LEFT JOIN `").Append(tablaIds).Append("` d ON d.`").Append(ColValoresIdDesgloseCsv).Append("` = o.`").Append(ColValoresIdDesgloseCsv).Append("` ")
                    sb.Append("LEFT JOIN `").Append(principalActual.TablaOrigen).Append("` m ON m.`").Append(colAuxPrincipalActual).Append("` = ").Append(colOrIdTablaIdsActual).Append(filtroMaestroBloque).Append(" AND ").Append(condMaestroBloque).Append(" ")
                    ' Only CSV rows with no ids row, or with the principal id still NULL, are
                    ' candidates.
                    sb.Append("WHERE o.`").Append(ColDesgloseIdFichero).Append("` = ").Append(idFichero.ToString(Globalization.CultureInfo.InvariantCulture)).Append(" AND (d.`").Append(ColValoresIdDesgloseCsv).Append("` IS NULL OR d.`").Append(colOrIdPrincipalBloque).Append("` IS NULL)")
                    ' The LEFT JOIN to m with this IS NULL test keeps only values that have no
                    ' matching master row yet.
                    sb.Append(" AND m.`").Append(principalActual.ColOrLectura).Append("` IS NULL")
                    If String.Equals(principalActual.TablaOrigen, TablaWmTramos, StringComparison.OrdinalIgnoreCase) Then
                        sb.Append(" AND ").Append(exprValorCsvInsertPrincipalActual).Append(" <> ''")
                    End If
                    ' When the auxiliary is not the asunto column, the extra condition from the
                    ' helper is added to the WHERE.
                    If Not String.Equals(colAuxPrincipalActual, ColIdAsunto, StringComparison.OrdinalIgnoreCase) Then
                        sb.Append(" AND ").Append(exprAuxTablaIdsActual)
                    End If
                    sb.Append(filtroRevisionCancelada)
                    sb.Append(";")
                End If
                sb.AppendLine().AppendLine()
                pasoAuxiliar += 1

                sb.Append("-- ").Append(pasoAuxiliar.ToString(Globalization.CultureInfo.InvariantCulture)).Append("/7 Recasar ").Append(colOrIdPrincipalBloque).AppendLine()
                ' Only ids cells still NULL are filled, so ids set by step 1 are kept and masters
                ' created in the insert just above are picked up.
                sb.Append("UPDATE `").Append(tablaIds).Append("` d INNER JOIN `").Append(tablaCsv).Append("` o ON o.`").Append(ColValoresIdDesgloseCsv).Append("` = d.`").Append(ColValoresIdDesgloseCsv).Append("` AND o.`").Append(ColDesgloseIdFichero).Append("` = ").Append(idFichero.ToString(Globalization.CultureInfo.InvariantCulture)).Append(" AND d.`").Append(colOrIdPrincipalBloque).Append("` IS NULL ")
                sb.Append("INNER JOIN `").Append(principalActual.TablaOrigen).Append("` m ON m.`").Append(colAuxPrincipalActual).Append("` = ").Append(colOrIdTablaIdsActual).Append(filtroMaestroBloque).Append(" AND ").Append(condMaestroBloque).Append(" ")
                sb.Append("SET d.`").Append(colOrIdPrincipalBloque).Append("` = m.`").Append(principalActual.ColOrId).Append("` ")
                ' Empty or NULL CSV values never receive an id.
                sb.Append("WHERE o.`").Append(SanearNombreColumnaMysql(principalActual.Campo)).Append("` IS NOT NULL AND o.`").Append(SanearNombreColumnaMysql(principalActual.Campo)).Append("` <> ''")
                sb.Append(filtroRevisionCancelada)
                sb.Append(";")
                sb.AppendLine().AppendLine()
                pasoAuxiliar += 1
            Next
        End If
        ' Selection here uses IsPrincipal, not the type-specific test used above, and rows run in
        ' Orden sequence.
        For Each fila In filas.Where(Function(x) Not x.IsPrincipal).OrderBy(Function(x) x.Orden)
            Dim colOrIdTablaIdsActual = ResolverColumnaTablaIdsOperativa(esquema, tablaIds, If(String.IsNullOrWhiteSpace(fila.ColTablaIds), fila.ColOrId, fila.ColTablaIds), Nothing)
            ' Each of the three schema checks writes an SQL comment and skips the row when a
            ' needed column is missing in the ids table or in the master table.
            If colOrIdTablaIdsActual.Length = 0 OrElse Not ExisteColumnaEnTabla(esquema, tablaIds, colOrIdTablaIdsActual, Nothing) Then
                sb.Append("-- AVISO: se omite ").Append(If(String.IsNullOrWhiteSpace(fila.ColTablaIds), fila.ColOrId, fila.ColTablaIds)).Append(" porque no existe columna en ").Append(tablaIds).Append(".").Append(colOrIdTablaIdsActual).AppendLine()
                sb.AppendLine()
                Continue For
            End If
            If Not ExisteColumnaEnTabla(esquema, fila.TablaOrigen, fila.ColOrLectura, Nothing) Then
                sb.Append("-- AVISO: se omite ").Append(colOrIdTablaIdsActual).Append(" porque no existe columna lectura ").Append(fila.TablaOrigen).Append(".").Append(fila.ColOrLectura).AppendLine()
                sb.AppendLine()
                Continue For
            End If
            If Not ExisteColumnaEnTabla(esquema, fila.TablaOrigen, fila.ColOrId, Nothing) Then
                sb.Append("-- AVISO: se omite ").Append(colOrIdTablaIdsActual).Append(" porque no existe columna id ").Append(fila.TablaOrigen).Append(".").Append(fila.ColOrId).AppendLine()
                sb.AppendLine()
                Continue For
            End If
            ' Date rows need no master lookup: under incluirInsertMaestros the CSV text is
            ' converted by ExpresionSqlFechaDesdeTexto into still-empty ids cells, and the row is
            ' then finished in every segment.
            If fila.IsFecha Then
                If incluirInsertMaestros Then
                    Dim exprFechaSql = ExpresionSqlFechaDesdeTexto($"o.`{SanearNombreColumnaMysql(fila.Campo)}`")
                    sb.Append("-- Fecha (is_fecha=1) convertir texto plano a DATE en ids").AppendLine()
                    sb.Append("UPDATE `").Append(tablaIds).Append("` d INNER JOIN `").Append(tablaCsv).Append("` o ON o.`").Append(ColValoresIdDesgloseCsv).Append("` = d.`").Append(ColValoresIdDesgloseCsv).Append("` AND o.`").Append(ColDesgloseIdFichero).Append("` = ").Append(idFichero.ToString(Globalization.CultureInfo.InvariantCulture)).Append(" AND d.`").Append(colOrIdTablaIdsActual).Append("` IS NULL ")
                    sb.Append("SET d.`").Append(colOrIdTablaIdsActual).Append("` = ").Append(exprFechaSql).Append(" ")
                    sb.Append("WHERE o.`").Append(SanearNombreColumnaMysql(fila.Campo)).Append("` IS NOT NULL AND o.`").Append(SanearNombreColumnaMysql(fila.Campo)).Append("` <> ''").Append(filtroRevisionCancelada).Append(";")
                    sb.AppendLine().AppendLine()
                End If
                Continue For
            End If
            Dim colAuxSecundarioActual As String = ""
            Dim colOrIdAuxTablaIds As String = ""
            Dim exprAuxTablaIds As String = ""
            Dim exprAuxCsv As String = ""
            Dim exprAuxValMaestro As String = ""
            ' If no auxiliary can be resolved, the row is handed to catalog mode with the same
            ' segment and filter.
            If Not ResolverAuxiliarOperativoFila(fila, esquema, tablaIds, cacheAuxiliaresOrdenOperativos, Nothing, colAuxSecundarioActual, colOrIdAuxTablaIds, exprAuxTablaIds, exprAuxCsv, exprAuxValMaestro) Then
                sb.Append(GenerarSqlSecundarioModoCatalogoSinAuxiliar(fila, colOrIdTablaIdsActual, idFichero, tablaCsv, tablaIds, esquema, segmento, filtroRevisionCancelada))
                Continue For
            End If
            Dim filtroMaestro = FiltroSqlEliminarMaestroAnd(esquema, fila.TablaOrigen, "m", fila.UsarFiltroEliminar, Nothing)
            ' The alias m0 is separate so that the delete filter can be applied inside the EXISTS
            ' subquery without clashing with the outer m.
            Dim filtroAuxExistencia = FiltroSqlEliminarMaestroAnd(esquema, fila.TablaOrigen, "m0", fila.UsarFiltroEliminar, Nothing)
            Dim condMaestro = ConstruirComparacionLecturaDiccionario(fila, "m", $"o.`{SanearNombreColumnaMysql(fila.Campo)}`", esquema, Nothing)
            Dim soloLectura = EsTablaSoloLecturaControlIds(fila.TablaOrigen)
            Dim filtroExistenciaAux = ""
            ' For an asunto auxiliary the match runs only if the master table has at least one row
            ' for the current asunto. Otherwise it runs only if some CSV row of this file joins a
            ' master row through the auxiliary expression and satisfies the helper's master-value
            ' condition.
            If String.Equals(colAuxSecundarioActual, ColIdAsunto, StringComparison.OrdinalIgnoreCase) Then
                filtroExistenciaAux = $" AND EXISTS (SELECT 1 FROM `{fila.TablaOrigen}` m0 WHERE m0.`{colAuxSecundarioActual}` = {_asunto.ToString(Globalization.CultureInfo.InvariantCulture)}{filtroAuxExistencia} LIMIT 1)"
            Else
                filtroExistenciaAux = $" AND EXISTS (SELECT 1 FROM `{tablaCsv}` o0 INNER JOIN `{tablaIds}` d0 ON d0.`id_desglose_csv` = o0.`id_desglose_csv` INNER JOIN `{fila.TablaOrigen}` m0 ON m0.`{colAuxSecundarioActual}` = {exprAuxCsv}{filtroAuxExistencia} WHERE o0.`{ColDesgloseIdFichero}` = {idFichero.ToString(Globalization.CultureInfo.InvariantCulture)} AND {exprAuxValMaestro} LIMIT 1)"
            End If

            If incluirInsertMaestros Then
                ' The match of existing masters is tied to incluirInsertMaestros, while the insert
                ' and re-match below are tied to incluirCasamiento.
                sb.Append("-- 1/3 CASAR existentes ").Append(colOrIdTablaIdsActual).AppendLine()
                sb.Append("UPDATE `").Append(tablaIds).Append("` d INNER JOIN `").Append(tablaCsv).Append("` o ON o.`").Append(ColValoresIdDesgloseCsv).Append("` = d.`").Append(ColValoresIdDesgloseCsv).Append("` AND o.`").Append(ColDesgloseIdFichero).Append("` = ").Append(idFichero.ToString(Globalization.CultureInfo.InvariantCulture)).Append(" AND d.`").Append(colOrIdTablaIdsActual).Append("` IS NULL ")
                sb.Append("INNER JOIN `").Append(fila.TablaOrigen).Append("` m ON m.`").Append(colAuxSecundarioActual).Append("` = ").Append(colOrIdAuxTablaIds).Append(filtroMaestro).Append(" AND ").Append(condMaestro).Append(" ")
                sb.Append("SET d.`").Append(colOrIdTablaIdsActual).Append("` = m.`").Append(fila.ColOrId).Append("` WHERE o.`").Append(SanearNombreColumnaMysql(fila.Campo)).Append("` IS NOT NULL AND o.`").Append(SanearNombreColumnaMysql(fila.Campo)).Append("` <> ''").Append(filtroExistenciaAux).Append(filtroRevisionCancelada).Append(";").AppendLine().AppendLine()
            End If

            If incluirCasamiento Then
                If soloLectura Then
                    sb.Append("-- 2/3 OMITIDO INSERT faltantes ").Append(fila.TablaOrigen).Append(" (tabla marcada solo lectura en control IDs)").AppendLine().AppendLine()
                Else
                    ' The insert of missing masters for secondary rows is delegated, reusing the
                    ' same master filter and comparison so the re-match below finds what it
                    ' inserts.
                    AppendSqlInsertSecundarioControlIds(sb, fila, colAuxSecundarioActual, colOrIdAuxTablaIds, exprAuxTablaIds, colOrIdTablaIdsActual, idFichero, tablaCsv, tablaIds, filtroRevisionCancelada, filtroMaestro, condMaestro)
                End If
                sb.Append("-- 3/3 RECASAR ").Append(colOrIdTablaIdsActual).AppendLine()
                ' Same join as step 1 but without the existence filter, so it fills any ids cells
                ' left NULL after the insert.
                sb.Append("UPDATE `").Append(tablaIds).Append("` d INNER JOIN `").Append(tablaCsv).Append("` o ON o.`").Append(ColValoresIdDesgloseCsv).Append("` = d.`").Append(ColValoresIdDesgloseCsv).Append("` AND o.`").Append(ColDesgloseIdFichero).Append("` = ").Append(idFichero.ToString(Globalization.CultureInfo.InvariantCulture)).Append(" AND d.`").Append(colOrIdTablaIdsActual).Append("` IS NULL ")
                sb.Append("INNER JOIN `").Append(fila.TablaOrigen).Append("` m ON m.`").Append(colAuxSecundarioActual).Append("` = ").Append(colOrIdAuxTablaIds).Append(filtroMaestro).Append(" AND ").Append(condMaestro).Append(" ")
                sb.Append("SET d.`").Append(colOrIdTablaIdsActual).Append("` = m.`").Append(fila.ColOrId).Append("` WHERE o.`").Append(SanearNombreColumnaMysql(fila.Campo)).Append("` IS NOT NULL AND o.`").Append(SanearNombreColumnaMysql(fila.Campo)).Append("` <> ''").Append(filtroRevisionCancelada).Append(";").AppendLine().AppendLine()
            End If
        Next
        If incluirCasamiento Then
            ' Status and feature synchronisation for this file's masters runs last, and only when
            ' casamiento is included.
            AppendSqlSincronizarEstadosCaracteristicasMaestrosPorFichero(sb, idFichero, tablaCsv, tablaIds)
        End If
        Return sb.ToString()
    End Function

End Class
