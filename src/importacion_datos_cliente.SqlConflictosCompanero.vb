' Builds the SQL that compares each imported companion-file row with the value already stored in
' the database, and records the rows where the two differ. For each dictionary field it checks
' whether the field applies and picks the key and join columns. It then builds LEFT JOINs that
' expose a readable database value and normalizes both sides by type. Finally it emits an INSERT
' ... SELECT that stores only differing rows, with a suggested winner and a ready-made UPDATE
' text. The expression builders and the join builder share fixed aliases (c for the companion row,
' td for the destination, m for the master, plus extra aliases for WPS and Welder), so they must
' be used together. Load counters are recounted from match states, and small nested classes hold
' foreign-key lookup caches.
Imports System.Text
Imports System.Text.RegularExpressions
Imports MySqlConnector
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging

Partial Public Class importacion_datos_cliente

    Private Sub ActualizarContadoresCargaCompanero(idCarga As Long, tablaCompanero As String, trans As MySqlTransaction)
        Using cmd = CrearComando("UPDATE `DodoM_import_companero_cargas` SET `filas_sin_match`=(SELECT COUNT(*) FROM `" & tablaCompanero & "` WHERE `id_companero_carga`=@id AND `match_estado`='SIN_MATCH'), `filas_duplicadas`=(SELECT COUNT(*) FROM `" & tablaCompanero & "` WHERE `id_companero_carga`=@id AND `match_estado`='DUPLICADO') WHERE `id_companero_carga`=@id;", trans)
            cmd.Parameters.AddWithValue("@id", idCarga)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Picks the column of the ids table for a field. It tries ColTablaIds (or ColMaestroId) as
    ''' named, then a variant with a suffix taken from the master or destination table alias, then
    ''' the operative resolver. An empty string means no usable column was found.
    ''' </summary>
    Private Function ResolverColumnaTablaIdsCompanero(f As CampoDmlCompanero, tablaIds As String, trans As MySqlTransaction) As String
        If f Is Nothing Then Return ""
        Dim esquema = EsquemaActual()
        Dim colIds = (If(f.ColTablaIds, "")).Trim()
        If colIds.Length = 0 Then
            colIds = (If(f.ColMaestroId, "")).Trim()
        End If
        ' An empty or unsafe identifier ends the search before any schema lookup is made.
        If colIds.Length = 0 OrElse Not EsIdentificadorSqlSeguro(colIds) Then Return ""
        If Not String.IsNullOrWhiteSpace(tablaIds) AndAlso ExisteColumnaEnTabla(esquema, tablaIds, colIds, trans) Then Return colIds
        Dim tablaRef = (If(f.TablaMaestro, "")).Trim()
        If tablaRef.Length = 0 Then
            tablaRef = (If(f.TablaDestino, "")).Trim()
        End If
        If tablaRef.Length > 0 AndAlso Not String.IsNullOrWhiteSpace(tablaIds) Then
            Dim sufijo = ObtenerSufijoAliasTabla(tablaRef)
            ' id_revision gets the suffix in a fixed shape, id_revision_<suffix>; any other name
            ' becomes <name>_<suffix>.
            If String.Equals(colIds, "id_revision", StringComparison.OrdinalIgnoreCase) Then
                Dim colRevision = "id_revision_" & sufijo
                If EsIdentificadorSqlSeguro(colRevision) AndAlso ExisteColumnaEnTabla(esquema, tablaIds, colRevision, trans) Then Return colRevision
            Else
                Dim colConSufijo = colIds & "_" & sufijo
                If EsIdentificadorSqlSeguro(colConSufijo) AndAlso ExisteColumnaEnTabla(esquema, tablaIds, colConSufijo, trans) Then Return colConSufijo
            End If
        End If
        If Not String.IsNullOrWhiteSpace(tablaIds) Then
            ' The operative resolver's answer is checked again against the schema, so a name it
            ' returns that the table lacks still ends in "".
            Dim colOperativa = ResolverColumnaTablaIdsOperativa(esquema, tablaIds, colIds, trans)
            If ExisteColumnaEnTabla(esquema, tablaIds, colOperativa, trans) Then Return colOperativa
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Determina si un campo del diccionario se evalúa como conflicto en Fase 5: debe existir como columna
    ''' en la tabla CSV.
    ''' </summary>
    Private Function EsCampoAplicableDeteccionConflictosImportacion(f As CampoDmlCompanero, tablaCsv As String, tablaIds As String, trans As MySqlTransaction) As Boolean
        If f Is Nothing Then Return False
        ' No detectar conflictos en tablas operativas de tramos/circuitos por fechas:
        ' sus correcciones pendientes se consumen en el proceso DodoM (trg de tabajo).
        If String.Equals(If(f.TablaDestino, ""), TablaDestinoTramosFechas, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(If(f.TablaDestino, ""), TablaDestinoCircuitosFechas, StringComparison.OrdinalIgnoreCase) Then Return False
        Dim esquema = EsquemaActual()
        Dim colCsv = (If(f.ColMysqlCompanero, "")).Trim()
        ' The field needs a named, safe CSV column that actually exists in tablaCsv; otherwise
        ' there is nothing on the file side to compare.
        If colCsv.Length = 0 OrElse Not EsIdentificadorSqlSeguro(colCsv) Then Return False
        If Not ExisteColumnaEnTabla(esquema, tablaCsv, colCsv, trans) Then Return False
        ' For sdump files, fields linked through id_union in ColAux1 are excluded, and so are
        ' fields of the three union tables named below.
        If EsTipoFicheroSdumpImportacion() Then
            If String.Equals((If(f.ColAux1, "")).Trim(), ColCompaneroIdUnion, StringComparison.OrdinalIgnoreCase) Then Return False
            Dim tdSd = (If(f.TablaDestino, "")).Trim()
            If String.Equals(tdSd, "gstpr_wm_datos_caracteristicas_union_generales", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(tdSd, "gstpr_wm_caracteristicas_uniones_generales", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(tdSd, "gstpr_wm_datos_produccion_union", StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Maps a destination table name, trimmed and lower-cased, to its key column. An empty result
    ''' tells callers to fall back to ColAux1 or id_union.
    ''' </summary>
    Private Shared Function ResolverClavePrimariaTablaDestinoCompanero(tablaDestino As String) As String
        Select Case (If(tablaDestino, "")).Trim().ToLowerInvariant()
            Case TablaWmTramos, "gstpr_wm_revision_tramo"
                Return "id_tramo"
            Case TablaWmIsometricos, "gstpr_wm_revision_isometrico"
                Return "id_isometrico"
            Case TablaWmUniones, "gstpr_wm_datos_produccion_union", "gstpr_wm_datos_produccion", "gstpr_wm_datos_caracteristicas_union_generales", "gstpr_wm_caracteristicas_uniones_generales"
                Return ColCompaneroIdUnion
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' For sdump files the link column is ColAux1 when it is a safe name; otherwise revision
    ''' isometric tables use id_isometrico and everything else uses id_tramo. Other files use the
    ''' table's known key, or id_union.
    ''' </summary>
    Private Function ResolverColumnaEnlaceIdsCompanero(f As CampoDmlCompanero) As String
        If EsTipoFicheroSdumpImportacion() Then
            Dim aux = (If(f.ColAux1, "")).Trim()
            If aux.Length > 0 AndAlso EsIdentificadorSqlSeguro(aux) Then Return aux
            Dim tdSd = (If(f.TablaDestino, "")).Trim()
            If String.Equals(tdSd, "gstpr_wm_revision_isometrico", StringComparison.OrdinalIgnoreCase) Then Return "id_isometrico"
            If String.Equals(tdSd, "gstpr_wm_revision_tramo", StringComparison.OrdinalIgnoreCase) Then Return "id_tramo"
            Return "id_tramo"
        End If
        Dim pkResuelta = ResolverClavePrimariaTablaDestinoCompanero(If(f?.TablaDestino, ""))
        If pkResuelta.Length > 0 Then Return pkResuelta
        Return ColCompaneroIdUnion
    End Function

    Private Shared Function EsTablaRevisionWm(tabla As String) As Boolean
        Dim t = (If(tabla, "")).Trim()
        Return String.Equals(t, "gstpr_wm_revision_isometrico", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(t, "gstpr_wm_revision_tramo", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' A revision field has a valid master that is one of the two revision tables, plus a safe
    ''' resolved id column. Such fields join the master directly from the ids alias instead of going
    ''' through td.
    ''' </summary>
    Private Shared Function EsCampoRevisionWmCompanero(f As CampoDmlCompanero, colIdResuelta As String) As Boolean
        Return TieneMaestroCompanero(f) AndAlso EsTablaRevisionWm(f.TablaMaestro) AndAlso
               Not String.IsNullOrWhiteSpace(colIdResuelta) AndAlso EsIdentificadorSqlSeguro(colIdResuelta)
    End Function

    ''' <summary>
    ''' Gives the database-side id: the master id column when the revision master is in use, the
    ''' destination key for mirror fields, and otherwise td's destination column, which holds the
    ''' stored reference.
    ''' </summary>
    Private Shared Function ConstruirExprIdBdCompanero(f As CampoDmlCompanero, usaRevMaestro As Boolean) As String
        If f Is Nothing Then Return "NULL"
        If usaRevMaestro AndAlso Not String.IsNullOrWhiteSpace(f.ColMaestroId) AndAlso EsIdentificadorSqlSeguro(f.ColMaestroId) Then
            Return "m.`" & f.ColMaestroId & "`"
        End If
        If EsCampoMaestroReflejoCompanero(f) Then
            Dim pkRef = ResolverClavePrimariaTablaDestinoCompanero(f.TablaDestino)
            ' If the table has no known key, ColAux1 is used, or id_union when ColAux1 is blank.
            ' The chosen name is only used if it is a safe identifier.
            Dim colRef = If(pkRef.Length > 0, pkRef, If(String.IsNullOrWhiteSpace(f.ColAux1), ColCompaneroIdUnion, f.ColAux1.Trim()))
            If EsIdentificadorSqlSeguro(colRef) Then Return "td.`" & colRef & "`"
        End If
        Return "td.`" & f.ColumnaDestino & "`"
    End Function

    Private Function ConstruirSqlInsertConflictoCampoCompanero(idCarga As Long, tablaCompanero As String, tablaCsv As String, tablaConflictos As String, f As CampoDmlCompanero) As String
        ' This can change f.TipoDato to Fecha, so it must run before any expression below is
        ' built.
        AjustarTipoDatoCompaneroInferido(f)
        Dim exprBdLegible = ConstruirExprValorBdLegibleCompanero(f, "c")
        ' A field with no readable database expression produces an empty string instead of a
        ' statement.
        If String.IsNullOrWhiteSpace(exprBdLegible) Then Return ""
        Dim colCsv = f.ColMysqlCompanero
        Dim exprExcel = "NULLIF(TRIM(c.`" & colCsv & "`),'')"
        ' valor_csv takes the CSV row with the highest id_fichero that the active ids control
        ' table links to the same id_union.
        Dim exprCsv = "(SELECT NULLIF(TRIM(csv.`" & colCsv & "`),'') FROM `" & tablaCsv & "` csv INNER JOIN `" & ObtenerTablaControlIdsActiva(Nothing) & "` ids ON ids.`id_desglose_csv`=csv.`id_desglose_csv` AND ids.`id_union`=c.`id_union` ORDER BY csv.`id_fichero` DESC LIMIT 1)"
        Dim exprExcelCmp = NormalizarExprTextoCompanero(exprExcel, f.TipoDato, f.Campo)
        Dim exprBdCmp = NormalizarExprTextoCompanero(exprBdLegible, f.TipoDato, f.Campo)
        Dim exprBdCmpP = "(" & exprBdCmp & ")"
        Dim exprExcelCmpP = "(" & exprExcelCmp & ")"
        ' Example: BD NULL and Excel "X" gives BD_NULL_EXCEL_VALOR with GANA_EXCEL. BD "X" and
        ' Excel empty gives BD_VALOR_EXCEL_NULL with GANA_BD. Two different non-empty values give
        ' VALORES_DISTINTOS with GANA_BD.
        Dim bdVacio = ExprEsVacioParaComparacion(exprBdLegible)
        Dim excelVacio = ExprEsVacioParaComparacion(exprExcel)
        Dim bdTiene = ExprTieneValorParaComparacion(exprBdLegible)
        Dim excelTiene = ExprTieneValorParaComparacion(exprExcel)
        Dim tipoConflicto = "CASE WHEN " & bdVacio & " AND " & excelTiene & " THEN 'BD_NULL_EXCEL_VALOR' " &
            "WHEN " & bdTiene & " AND " & excelVacio & " THEN 'BD_VALOR_EXCEL_NULL' " &
            "ELSE 'VALORES_DISTINTOS' END"
        Dim sugerencia = "CASE WHEN " & excelVacio & " AND " & bdTiene & " THEN 'GANA_BD' " &
            "WHEN " & bdVacio & " AND " & excelTiene & " THEN 'GANA_EXCEL' " &
            "ELSE 'GANA_BD' END"
        Dim motivoSugerencia = ConstruirMotivoSugerenciaCompanero(f)
        Dim sqlSolucion = ConstruirSqlSolucionCompanero(f, exprExcel, exprBdLegible)
        ' <=> is null-safe, so rows where both sides are NULL count as equal and are not stored.
        ' On a duplicate key only the values, sql_solucion and f_mod are refreshed; estado,
        ' tipo_conflicto and sugerencia keep their stored values. The caller must bind @id and
        ' @asunto.
        Return "INSERT INTO `" & tablaConflictos & "` " &
               "(`id_companero_carga`,`id_asunto`,`id_companero_fila`,`id_union`,`iso_number`,`spool_no`,`weld_no`,`campo_diccionario`,`tabla_destino`,`columna_destino`,`tipo_conflicto`,`valor_csv`,`valor_bbdd`,`valor_excel`,`sugerencia`,`motivo_sugerencia`,`sql_solucion`,`estado`) " &
               "SELECT @id,@asunto,c.`id_companero_fila`,c.`id_union`," &
               "c.`" & SanearNombreColumnaMysql("ISO Number") & "`,c.`" & SanearNombreColumnaMysql("Spool No.") & "`,c.`" & SanearNombreColumnaMysql("Weld No.") & "`," &
               "'" & f.Campo.Replace("'", "''") & "','" & f.TablaDestino & "','" & f.ColumnaDestino & "'," &
               tipoConflicto & "," & exprCsv & "," & exprBdLegible & "," & exprExcel & "," & sugerencia & "," & motivoSugerencia & "," & sqlSolucion & ",'PENDIENTE' " &
               "FROM `" & tablaCompanero & "` c " & ConstruirJoinsBdLegibleCompanero(f, "c") & " " &
               "WHERE c.`id_companero_carga`=@id AND c.`id_union` IS NOT NULL " &
               "AND NOT (" & exprBdCmpP & " <=> " & exprExcelCmpP & ") " &
               "ON DUPLICATE KEY UPDATE " &
               "`valor_bbdd`=VALUES(`valor_bbdd`),`valor_excel`=VALUES(`valor_excel`),`valor_csv`=VALUES(`valor_csv`)," &
               "`sql_solucion`=VALUES(`sql_solucion`),`f_mod`=NOW();"
    End Function
    ''' <summary>
    ''' Texto plano sin conversión Excel.
    ''' </summary>
    Private Shared Function EsCampoTextoPlanoCompanero(campo As String) As Boolean
        ' Only "Weld Type", trimmed and compared case-insensitively, counts as plain text.
        Return String.Equals((If(campo, "")).Trim(), "Weld Type", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Only ever promotes a field to Fecha, never demotes it. "Weld Type" and fields already typed
    ''' Fecha are left alone. Otherwise a catalog name with Date, or a destination column starting
    ''' with "f_" or containing "fecha", makes the field a date; for example ColumnaDestino
    ''' "f_soldadura" becomes Fecha.
    ''' </summary>
    Private Shared Sub AjustarTipoDatoCompaneroInferido(f As CampoDmlCompanero)
        If f Is Nothing Then Return
        If String.Equals((If(f.Campo, "")).Trim(), "Weld Type", StringComparison.OrdinalIgnoreCase) Then Return
        If f.TipoDato = LorneRelTipoDatoCampo.Fecha Then Return
        If EsCampoFechaPorNombreCatalogo(f.Campo) Then
            f.TipoDato = LorneRelTipoDatoCampo.Fecha
            Return
        End If
        Dim colDestino = (If(f.ColumnaDestino, "")).Trim().ToLowerInvariant()
        If colDestino.StartsWith("f_", StringComparison.Ordinal) OrElse colDestino.Contains("fecha") Then
            f.TipoDato = LorneRelTipoDatoCampo.Fecha
        End If
    End Sub

    ''' <summary>Campos cuyo alias de catálogo incluye Date.</summary>
    Private Shared Function EsCampoFechaPorNombreCatalogo(campo As String) As Boolean
        ' Matches " Date" anywhere or "Date" at the end, case-insensitively; for example "NDE
        ' Date" and "Weld Date" both match.
        Dim c = (If(campo, "")).Trim()
        If c.Length = 0 Then Return False
        Return c.IndexOf(" Date", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
            c.EndsWith("Date", StringComparison.OrdinalIgnoreCase) OrElse
            c.Equals("Weld Date", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Using a master requires all three names, table, id column and reading column, to be
    ''' non-empty safe identifiers.
    ''' </summary>
    Private Shared Function TieneMaestroCompanero(f As CampoDmlCompanero) As Boolean
        If f Is Nothing Then Return False
        Dim tablaMaestro = (If(f.TablaMaestro, "")).Trim()
        Dim colMaestroId = (If(f.ColMaestroId, "")).Trim()
        Dim colMaestroLectura = (If(f.ColMaestroLectura, "")).Trim()
        Return tablaMaestro.Length > 0 AndAlso
               colMaestroId.Length > 0 AndAlso
               colMaestroLectura.Length > 0 AndAlso
               EsIdentificadorSqlSeguro(tablaMaestro) AndAlso
               EsIdentificadorSqlSeguro(colMaestroId) AndAlso
               EsIdentificadorSqlSeguro(colMaestroLectura)
    End Function
    ''' <summary>
    ''' A mirror field has a master that is the destination table and column itself, so its value is
    ''' read from td and no separate m join is added. Revision masters never count as mirrors.
    ''' </summary>
    Private Shared Function EsCampoMaestroReflejoCompanero(f As CampoDmlCompanero) As Boolean
        If Not TieneMaestroCompanero(f) Then Return False
        If EsTablaRevisionWm(f.TablaMaestro) Then Return False
        Return String.Equals((If(f.TablaMaestro, "")).Trim(), (If(f.TablaDestino, "")).Trim(), StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals((If(f.ColMaestroLectura, "")).Trim(), (If(f.ColumnaDestino, "")).Trim(), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Muestra "id=... | val=...".</summary>
    Private Shared Function FormatoDisplayConflictoImportacion(exprId As String, exprTexto As String) As String
        Dim idDisp = If(String.IsNullOrWhiteSpace(exprId) OrElse String.Equals(exprId, "NULL", StringComparison.OrdinalIgnoreCase),
                        "NULL", ExprTextoParaConcat(exprId))
        Dim valDisp = If(String.IsNullOrWhiteSpace(exprTexto), "NULL", ExprTextoParaConcat(exprTexto))
        ' Produces a SQL CONCAT in which a NULL part shows as "—", for example id=15 | val=ABC, or
        ' id=— | val=— when both are NULL.
        Return "CONCAT('id=', IFNULL(" & idDisp & ",'—'), ' | val=', IFNULL(" & valDisp & ",'—'))"
    End Function

    ''' <summary>
    ''' Returns the ids-alias column, or the NULL literal when ColTablaIds is blank or unsafe.
    ''' </summary>
    Private Shared Function ConstruirExprIdFicheroCompanero(f As CampoDmlCompanero, aliasIds As String) As String
        If f Is Nothing Then Return "NULL"
        Dim colIds = (If(f.ColTablaIds, "")).Trim()
        If colIds.Length = 0 OrElse Not EsIdentificadorSqlSeguro(colIds) Then Return "NULL"
        Return aliasIds & ".`" & colIds & "`"
    End Function
    ''' <summary>
    ''' Non-mirror masters compare the master's reading column. Dates compare the raw td column, so
    ''' date normalization can work on the column itself. Everything else compares the readable
    ''' text.
    ''' </summary>
    Private Function ConstruirExprComparacionBdCompanero(f As CampoDmlCompanero) As String
        If TieneMaestroCompanero(f) AndAlso Not EsCampoMaestroReflejoCompanero(f) Then
            Return "NULLIF(TRIM(m.`" & f.ColMaestroLectura & "`),'')"
        End If
        If f.TipoDato = LorneRelTipoDatoCampo.Fecha Then
            Return "td.`" & f.ColumnaDestino & "`"
        End If
        Return ConstruirExprTextoLegibleBdCompanero(f)
    End Function

    Private Function ConstruirExprTextoLegibleBdCompanero(f As CampoDmlCompanero) As String
        Dim exprLegible = ConstruirExprValorBdLegibleCompanero(f, "d")
        ' Falls back to td's destination column cast to text when no readable expression can be
        ' built.
        If String.IsNullOrWhiteSpace(exprLegible) Then
            Return "NULLIF(TRIM(CAST(td.`" & f.ColumnaDestino & "` AS CHAR)),'')"
        End If
        Return exprLegible
    End Function

    ''' <summary>
    ''' Returns a quoted SQL literal for motivo_sugerencia. Date fields are caught by type or by a
    ''' name containing Date, WPS fields by field name or column WPS_No, and all others get ''.
    ''' </summary>
    Private Shared Function ConstruirMotivoSugerenciaCompanero(f As CampoDmlCompanero) As String
        If f Is Nothing Then Return "''"
        If f.TipoDato = LorneRelTipoDatoCampo.Fecha OrElse
           f.Campo.IndexOf("Date", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return "'Fecha: por defecto gana BD si difiere'"
        End If
        If String.Equals(f.Campo, "WPS No.", StringComparison.OrdinalIgnoreCase) OrElse
           f.ColMysqlCompanero.Equals("WPS_No", StringComparison.OrdinalIgnoreCase) Then
            Return "'WPS: criterio envio cliente (hash/combinaciones)'"
        End If
        Return "''"
    End Function

    ''' <summary>
    ''' Always returns three comma-separated expressions, for ISO, spool and weld in that order, so
    ''' column positions line up in the calling SELECT. sdump has no weld and fjdump has no spool;
    ''' both use NULL in that slot.
    ''' </summary>
    Private Function ConstruirSelectIsoSpoolWeldCsvImportacion() As String
        If EsTipoFicheroSdumpImportacion() Then
            Dim iso = SqlExprColumnaCsv("c", SanearNombreColumnaMysql("ISO Number"))
            Dim spool = SqlExprColumnaCsv("c", SanearNombreColumnaMysql("Spool No."))
            Return iso & "," & spool & ",NULL"
        End If
        If EsTipoFicheroFjdumpImportacion() Then
            Dim isoF = SqlExprColumnaCsv("c", ResolverColumnaCsvClaveImportacion(0))
            Dim weldF = SqlExprColumnaCsv("c", ResolverColumnaCsvClaveImportacion(1))
            Return isoF & ",NULL," & weldF
        End If
        Dim iso0 = SqlExprColumnaCsv("c", SanearNombreColumnaMysql("ISO Number"))
        Dim spool0 = SqlExprColumnaCsv("c", SanearNombreColumnaMysql("Spool No."))
        Dim weld0 = SqlExprColumnaCsv("c", SanearNombreColumnaMysql("Weld No."))
        Return iso0 & "," & spool0 & "," & weld0
    End Function
    ''' <summary>
    ''' Order of precedence: Weld Type is plain text, then weld or union codes, then dates, and
    ''' finally generic text normalization.
    ''' </summary>
    Private Function NormalizarExprTextoCompanero(expr As String, tipo As LorneRelTipoDatoCampo, Optional campo As String = Nothing) As String
        If EsCampoTextoPlanoCompanero(campo) Then Return ExprComparacionTextoNormalizado(expr)
        If LorneRelConversionValores.EsCampoCodUnionOWeldNo(campo, "", "") Then Return ExprComparacionCodUnionNormalizado(expr)
        If tipo = LorneRelTipoDatoCampo.Fecha Then Return NormalizarExprFechaCompanero(expr)
        Return ExprComparacionTextoNormalizado(expr)
    End Function
    Private Shared Function NormalizarExprFechaCompanero(expr As String) As String
        Return ExprComparacionFechaNormalizado(expr)
    End Function
    ''' <summary>
    ''' When the expression holds DATE_FORMAT(td.`col`...), it becomes DATE(td.`col`), so the raw
    ''' date is compared instead of formatted text. Other td expressions are wrapped in DATE, and
    ''' file-side text is parsed as a date first. An empty input yields NULL.
    ''' </summary>
    Private Shared Function ExprComparacionFechaNormalizado(expr As String) As String
        Dim e = (If(expr, "")).Trim()
        If e.Length = 0 Then Return "NULL"
        If e.IndexOf("DATE_FORMAT(", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Dim mFmt = Regex.Match(e, "DATE_FORMAT\(td\.`([^`]+)`", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
            If mFmt.Success Then
                Return "DATE(td.`" & mFmt.Groups(1).Value & "`)"
            End If
        End If
        If e.IndexOf("td.`", StringComparison.Ordinal) >= 0 AndAlso e.IndexOf("DATE_FORMAT(", StringComparison.OrdinalIgnoreCase) < 0 Then
            Return "DATE(" & e & ")"
        End If
        Return "DATE(" & ExpresionSqlFechaDesdeTexto(e) & ")"
    End Function

    ''' <summary>
    ''' Emits the LEFT JOINs that the value expressions depend on; the aliases m, td, gu, p, wh,
    ''' w_hash, w and emp must match. Putting f_eliminar IS NULL in the join condition keeps rows
    ''' whose match was deleted, with NULL values, instead of dropping them.
    ''' </summary>
    Private Function ConstruirJoinsBdLegibleCompanero(f As CampoDmlCompanero,
                                                      Optional aliasIds As String = "c",
                                                      Optional colEnlaceIds As String = Nothing,
                                                      Optional colIdResuelta As String = Nothing) As String
        Dim joins As New StringBuilder()
        Dim colUnionTd As String = If(String.IsNullOrWhiteSpace(colEnlaceIds), ColCompaneroIdUnion, colEnlaceIds.Trim())
        ' For revision fields the master is joined straight from the ids alias through the
        ' resolved column, and no td join is added.
        If EsCampoRevisionWmCompanero(f, colIdResuelta) Then
            joins.Append(" LEFT JOIN `").Append(f.TablaMaestro).Append("` m ON m.`").Append(f.ColMaestroId).Append("`=")
            joins.Append(aliasIds).Append(".`").Append(colIdResuelta).Append("` AND m.`f_eliminar` IS NULL ")
        Else
            Dim colPk = ResolverClavePrimariaTablaDestinoCompanero(f.TablaDestino)
            Dim colEnlaceTd = If(colPk.Length > 0, colPk, If(String.IsNullOrWhiteSpace(f.ColAux1), ColCompaneroIdUnion, f.ColAux1))
            ' A known key wins on both sides; for example the isometric table joins
            ' td.id_isometrico=c.id_isometrico. Otherwise td.ColAux1 or td.id_union is compared
            ' with colEnlaceIds, or with id_union.
            If colPk.Length > 0 Then colUnionTd = colPk
            joins.Append(" LEFT JOIN `").Append(f.TablaDestino).Append("` td ON td.`").Append(colEnlaceTd).Append("`=")
            joins.Append(aliasIds).Append(".`").Append(colUnionTd).Append("` AND td.`f_eliminar` IS NULL ")
            ' A non-mirror master is reached through the reference stored in td's destination
            ' column.
            If TieneMaestroCompanero(f) AndAlso Not EsCampoMaestroReflejoCompanero(f) Then
                joins.Append(" LEFT JOIN `").Append(f.TablaMaestro).Append("` m ON m.`").Append(f.ColMaestroId).Append("`=")
                joins.Append("td.`").Append(f.ColumnaDestino).Append("` AND m.`f_eliminar` IS NULL ")
            End If
        End If
        If String.Equals(f.Campo, "WPS No.", StringComparison.OrdinalIgnoreCase) OrElse
           f.ColMysqlCompanero.Equals("WPS_No", StringComparison.OrdinalIgnoreCase) Then
            joins.Append(" LEFT JOIN `gstpr_wm_datos_caracteristicas_union_generales` gu ON gu.`id_union`=").Append(aliasIds).Append(".`id_union` AND gu.`f_eliminar` IS NULL ")
            joins.Append(" LEFT JOIN `gstpr_wm_datos_produccion_union` p ON p.`id_union`=").Append(aliasIds).Append(".`id_union` AND p.`f_eliminar` IS NULL ")
            ' For each (especificacion, tipo_union) pair this keeps the lowest id_wps, the first
            ' item of an ordered GROUP_CONCAT. <=> lets NULL keys match NULL.
            joins.Append(" LEFT JOIN (SELECT h.id_especificacion,h.id_tipo_union,CAST(SUBSTRING_INDEX(GROUP_CONCAT(h.id_wps ORDER BY h.id_wps SEPARATOR ','),',',1) AS UNSIGNED) AS id_wps_pref FROM DodoM_combinaciones_wps_hash h WHERE h.f_eliminar IS NULL GROUP BY h.id_especificacion,h.id_tipo_union) wh ON wh.id_especificacion <=> gu.cod_especificacion AND wh.id_tipo_union <=> gu.tipo_union ")
            joins.Append(" LEFT JOIN `gstpr_calidad_wps` w_hash ON w_hash.id_wps=wh.id_wps_pref ")
            joins.Append(" LEFT JOIN `gstpr_calidad_wps` w ON w.id_wps=p.wps ")
        ElseIf String.Equals(f.Campo, "Welder", StringComparison.OrdinalIgnoreCase) Then
            joins.Append(" LEFT JOIN `gstpr_wm_datos_produccion_union` p ON p.`id_union`=").Append(aliasIds).Append(".`id_union` AND p.`f_eliminar` IS NULL ")
            ' The welder's employee row is found through soldador1 of the union's production
            ' record.
            joins.Append(" LEFT JOIN `empleados` emp ON emp.`cod_empleado`=p.`soldador1` ")
        ElseIf f.TipoDato = LorneRelTipoDatoCampo.Fecha Then
            If f.TablaDestino.Equals("gstpr_wm_datos_produccion_union", StringComparison.OrdinalIgnoreCase) Then
            End If
        End If
        Return joins.ToString()
    End Function
    ''' <summary>
    ''' The order of cases must match the joins: master, then WPS (w_hash procedimiento before w),
    ''' then Welder, then dates formatted as day-abbreviated month-year, then text cast from td.
    ''' </summary>
    Private Function ConstruirExprValorBdLegibleCompanero(f As CampoDmlCompanero, Optional aliasIds As String = "c") As String
        If TieneMaestroCompanero(f) AndAlso Not EsCampoMaestroReflejoCompanero(f) Then
            Return "NULLIF(TRIM(m.`" & f.ColMaestroLectura & "`),'')"
        End If
        If String.Equals(f.Campo, "WPS No.", StringComparison.OrdinalIgnoreCase) OrElse
           f.ColMysqlCompanero.Equals("WPS_No", StringComparison.OrdinalIgnoreCase) Then
            Return "NULLIF(TRIM(IFNULL(COALESCE(NULLIF(w_hash.`procedimiento`,''),NULLIF(w.`procedimiento`,'')),'')),'')"
        End If
        If String.Equals(f.Campo, "Welder", StringComparison.OrdinalIgnoreCase) Then
            ' The employee's welder code is preferred; the raw soldador1 value is used when there
            ' is no employee match.
            Return "NULLIF(TRIM(IFNULL(COALESCE(CAST(emp.`cod_soldador_Portugal` AS CHAR),CAST(p.`soldador1` AS CHAR)),'')),'')"
        End If
        If f.TipoDato = LorneRelTipoDatoCampo.Fecha Then
            Return "NULLIF(TRIM(IFNULL(DATE_FORMAT(td.`" & f.ColumnaDestino & "`,'%d-%b-%Y'),'')),'')"
        End If
        Return "NULLIF(TRIM(CAST(td.`" & f.ColumnaDestino & "` AS CHAR)),'')"
    End Function

    ''' <summary>
    ''' Builds the UPDATE text per row inside SQL. Example: UPDATE `t` SET `col`='ABC' WHERE
    ''' `id_union`=42 AND f_eliminar IS NULL LIMIT 1;. QUOTE escapes the Excel value, and an empty
    ''' Excel value writes a literal NULL. The WHERE column is the destination table's known key,
    ''' compared to the same column of c, as in the comparison join; otherwise ColAux1 when set,
    ''' else id_union, compared to c.id_union.
    ''' </summary>
    Private Function ConstruirSqlSolucionCompanero(f As CampoDmlCompanero, exprExcel As String, exprBd As String) As String
        Dim colPk = ResolverClavePrimariaTablaDestinoCompanero(f.TablaDestino)
        Dim colIdUnion = If(colPk.Length > 0, colPk, If(String.IsNullOrWhiteSpace(f.ColAux1), ColCompaneroIdUnion, f.ColAux1))
        Dim colEnlaceC = If(colPk.Length > 0, colPk, ColCompaneroIdUnion)
        Dim valorSet As String
        ' For dates, the Excel text is parsed and written as a quoted yyyy-mm-dd value; text that
        ' does not parse gives the unquoted literal NULL.
        If f.TipoDato = LorneRelTipoDatoCampo.Fecha Then
            Dim exprFechaExcel = ExpresionSqlFechaDesdeTexto(exprExcel)
            valorSet = "IF(" & exprFechaExcel & " IS NULL, 'NULL', QUOTE(DATE_FORMAT(" & exprFechaExcel & ", '%Y-%m-%d')))"
        Else
            ' Texto: usar el dato bruto del Excel; vacio -> NULL.
            Dim exprExcelSinFormato = exprExcel
            valorSet = "IF(" & exprExcelSinFormato & " IS NULL, 'NULL', QUOTE(" & exprExcelSinFormato & "))"
        End If
        Return "CONCAT('UPDATE `" & f.TablaDestino & "` SET `" & f.ColumnaDestino & "`='," & valorSet & ",' WHERE `" & colIdUnion & "`=', c.`" & colEnlaceC & "`, ' AND f_eliminar IS NULL LIMIT 1;')"
    End Function

    ''' <summary>
    ''' Holds an ordinal, case-sensitive map from lookup key to value, together with a completeness
    ''' flag.
    ''' </summary>
    Private NotInheritable Class EntradaCacheResolucionFk
        Public EsCargaCompleta As Boolean
        Public ReadOnly Mapa As New Dictionary(Of String, Object)(StringComparer.Ordinal)
    End Class

    ''' <summary>
    ''' Lists, per source table, the id, reading and filter column names, each compared
    ''' case-insensitively.
    ''' </summary>
    Private NotInheritable Class RequisitosColumnasTablaOrigen
        Public ReadOnly ColumnasId As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly ColumnasLectura As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly ColumnasFiltro As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    End Class

    ''' <summary>
    ''' Holds a table's rows as column-to-value dictionaries plus two status flags.
    ''' </summary>
    Private NotInheritable Class VolcadoCompletoTablaOrigen
        Public EsCargaCompleta As Boolean
        Public FalloCarga As Boolean
        Public ReadOnly Filas As New List(Of Dictionary(Of String, Object))()
    End Class

    ''' <summary>
    ''' Keys entries, dumps and requirements by name case-insensitively.
    ''' </summary>
    Private NotInheritable Class ContextoCacheFkResolucion
        Public ReadOnly Entradas As New Dictionary(Of String, EntradaCacheResolucionFk)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly VolcadosPorTabla As New Dictionary(Of String, VolcadoCompletoTablaOrigen)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly RequisitosPorTabla As Dictionary(Of String, RequisitosColumnasTablaOrigen)
        Public SoloDistinctDelFichero As Boolean

        Public Sub New(requisitos As Dictionary(Of String, RequisitosColumnasTablaOrigen))
            ' When requisitos is Nothing an empty case-insensitive dictionary is used instead, so
            ' RequisitosPorTabla is never Nothing.
            RequisitosPorTabla = If(requisitos, New Dictionary(Of String, RequisitosColumnasTablaOrigen)(StringComparer.OrdinalIgnoreCase))
        End Sub
    End Class

    ''' <summary>
    ''' Groups a reading value, a filter value and the map key built from them.
    ''' </summary>
    Private NotInheritable Class ParBusquedaFkFiltrado
        Public ValorLectura As Object
        Public ValorFiltro As Object
        Public ClaveMapa As String
    End Class

End Class
