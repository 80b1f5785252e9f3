' Reads the import dictionary rules for the active asunto and builds the SQL fragments used to
' compare imported CSV values with database values. CargarFilasDiccionarioImport first checks
' which optional catalog columns exist and shapes its SELECT to fit them. It then reads and
' validates each row into a FilaDiccionarioImport and resolves the tablaIds column and auxiliary
' filter column through alias maps. The shared functions return SQL text and insert their
' arguments verbatim, so callers pass SQL expressions, not values. They cover latin1
' normalization, parsing dates from text, zero-padding union codes, numeric comparison that
' accepts a comma as decimal separator, and choosing a colada by validity period.
Imports MySqlConnector
Imports System.Globalization

Partial Public Class importacion_datos_cliente

    ''' <summary>
    ''' Carga todas las filas del diccionario Excel->Dodo para el tipo de asunto activo.
    ''' No amplía a otros tipos.
    ''' </summary>
    Private Function CargarFilasDiccionarioImport(Optional ByVal trans As MySqlTransaction = Nothing) As List(Of FilaDiccionarioImport)
        Dim reglas As New List(Of FilaDiccionarioImport)()
        Dim dbName As String = Me.EsquemaActual()

        ' The three core columns are required. If any is missing, an empty list is returned
        ' instead of running a query that would fail, so callers get no rules.
        If Not ExisteColumnaEnTabla(dbName, TablaCampos, "col_or_id", trans) OrElse
           Not ExisteColumnaEnTabla(dbName, TablaCampos, "is_principal", trans) OrElse
           Not ExisteColumnaEnTabla(dbName, TablaCampos, "col_or_lectura", trans) Then
            Return reglas
        End If

        ' When is_fecha is absent, the SELECT emits a literal 0 in its place, so every later
        ' column keeps its ordinal.
        Dim tieneIsFecha As Boolean = ExisteColumnaEnTabla(dbName, TablaCampos, "is_fecha", trans)
        ' Columnas de filtro auxiliares presentes en el diccionario.
        Dim camposFiltroExistentes As New List(Of String)()
        ' The order of this array is the priority order. The COALESCE below takes the first
        ' non-blank column in this order, and the CONCAT_WS lists values in the same order.
        For Each colFiltro In New String() {ColCatalogoFiltroCampo1, "col_or_id_aux2", "col_or_id_aux3", "col_or_id_aux4", ColCatalogoFiltroRefCampo, "col_dt_id_aux2", "col_dt_id_aux3", "col_dt_id_aux4", "col_or_id_aux"}
            If ExisteColumnaEnTabla(dbName, TablaCampos, colFiltro, trans) Then
                camposFiltroExistentes.Add(colFiltro)
            End If
        Next

        ' Campos filtro presentes: cogemos el primero no vacío.
        Dim expGrupoAux As String = "''"
        If camposFiltroExistentes.Count > 0 Then
            Dim partesAux As New List(Of String)()
            For Each colAux In camposFiltroExistentes
                ' NULLIF(TRIM(IFNULL(x,''))) turns both NULL and whitespace into NULL, so COALESCE
                ' skips them. For example, aux values ' ' and 'Zona' give 'Zona'. When every value
                ' is blank, the outer IFNULL yields ''.
                partesAux.Add("NULLIF(TRIM(IFNULL(`" & colAux & "`, '')), '')")
            Next
            expGrupoAux = "IFNULL(COALESCE(" & String.Join(", ", partesAux) & "), '')"
        End If

        ' Todos los campos filtro no vacíos de la fila, separados por "||".
        Dim expGrupoId As String = "''"
        If camposFiltroExistentes.Count > 0 Then
            Dim partesId As New List(Of String)()
            For Each campoId In camposFiltroExistentes
                partesId.Add("NULLIF(TRIM(IFNULL(`" & campoId & "`, '')), '')")
            Next
            ' CONCAT_WS ignores NULL arguments, so only non-blank values are joined. For example,
            ' 'A', NULL, 'B' becomes 'A||B'. With no filter columns, the literal '' still fills
            ' ordinal 5.
            expGrupoId = "IFNULL(CONCAT_WS('||'," & String.Join(", ", partesId) & "), '')"
        End If

        ' Prefers the ColCatalogoOrdenResolucion column, then 'orden', then none. A missing column
        ' or a NULL value becomes 9999, so such rows sort after every numbered row.
        Dim colOrden As String = If(
            ExisteColumnaEnTabla(dbName, TablaCampos, ColCatalogoOrdenResolucion, trans),
            ColCatalogoOrdenResolucion,
            If(ExisteColumnaEnTabla(dbName, TablaCampos, "orden", trans), "orden", ""))
        Dim expOrden As String = If(colOrden.Length > 0, "IFNULL(`" & colOrden & "`, 9999)", "9999")
        Dim colEliminar As String = If(ExisteColumnaEnTabla(dbName, TablaCampos, "is_eliminar", trans), "is_eliminar", "")
        ' When the is_eliminar column is missing or NULL, the value is 1, which the reader turns
        ' into UsarFiltroEliminar = True.
        Dim expEliminar As String = If(colEliminar.Length > 0, "IFNULL(`" & colEliminar & "`,1)", "1")
        Dim nombreColumnaCatalogoDestino As String = ResolverNombreColumnaCatalogo(
            dbName, trans, ColCatalogoCampoTablaIds, ColCatalogoColumnaDestino)
        Dim colTablaIds As String = nombreColumnaCatalogoDestino
        ' A blank tablaIds value becomes NULL here, and is later read as "" and replaced by
        ' col_or_id.
        Dim expTablaIds As String = If(colTablaIds.Length > 0, "NULLIF(TRIM(`" & colTablaIds & "`), '')", "''")

        ' The reader below indexes this SELECT by position, 0 through 10. Any new expression must
        ' keep that order. Rows are limited to the current asunto, to importable rows and to rows
        ' with a non-blank col_or_id.
        Dim sqlFilas As String = "SELECT `campo`, `tabla_origen`, `col_or_id`, `col_or_lectura`, " &
                                 expGrupoAux & ", " &
                                 expGrupoId & ", " &
                                 If(tieneIsFecha, "IFNULL(`is_fecha`,0)", "0") & ", " &
                                 "IFNULL(`is_principal`,0), " &
                                 expOrden & ", " &
                                 expEliminar & ", " &
                                 expTablaIds & " " &
                                 "FROM `dodoM_import_diccionario` " &
                                 "WHERE `id_asunto` = @a AND IFNULL(`is_importable`,0)=1 " &
                                 "AND `col_or_id` IS NOT NULL AND TRIM(`col_or_id`)<>'' "
        ' The command exists before its text is set, so SqlFiltroDiccionarioTipoFichero receives
        ' it and the parameter @a while the WHERE clause is still being built.
        Using cmd = CrearComando("", trans)
            cmd.Parameters.AddWithValue("@a", _asunto)
            sqlFilas &= SqlFiltroDiccionarioTipoFichero(cmd, trans)

            ' Principal rules come first, then ascending order (9999 last), then campo
            ' alphabetically. Later steps keep this list order.
            sqlFilas &= " ORDER BY IFNULL(`is_principal`,0) DESC, " & expOrden & " ASC, `campo` ASC"
            cmd.CommandText = sqlFilas

            Using reader As MySqlDataReader = cmd.ExecuteReader()
                While reader.Read()
                    ' Every text column is trimmed and NULL becomes "", so the length checks below
                    ' treat null and blank alike. Ordinal 5 is read separately as the candidate
                    ' list.
                    Dim regla As New FilaDiccionarioImport() With {
                        .Campo = If(reader.IsDBNull(0), "", Convert.ToString(reader(0), CultureInfo.InvariantCulture).Trim()),
                        .TablaOrigen = If(reader.IsDBNull(1), "", Convert.ToString(reader(1), CultureInfo.InvariantCulture).Trim()),
                        .ColOrId = If(reader.IsDBNull(2), "", Convert.ToString(reader(2), CultureInfo.InvariantCulture).Trim()),
                        .ColOrLectura = If(reader.IsDBNull(3), "", Convert.ToString(reader(3), CultureInfo.InvariantCulture).Trim()),
                        .ColOrIdAux = If(reader.IsDBNull(4), "", Convert.ToString(reader(4), CultureInfo.InvariantCulture).Trim()),
                        .IsFecha = Not reader.IsDBNull(6) AndAlso Convert.ToInt32(reader(6), CultureInfo.InvariantCulture) <> 0,
                        .IsPrincipal = Not reader.IsDBNull(7) AndAlso Convert.ToInt32(reader(7), CultureInfo.InvariantCulture) <> 0,
                        .Orden = If(reader.IsDBNull(8), 9999, Convert.ToInt32(reader(8), CultureInfo.InvariantCulture)),
                        .UsarFiltroEliminar = If(reader.IsDBNull(9), True, Convert.ToInt32(reader(9), CultureInfo.InvariantCulture) <> 0),
                        .ColTablaIds = If(reader.IsDBNull(10), "", Convert.ToString(reader(10), CultureInfo.InvariantCulture).Trim())
                    }
                    ' Resilencia para imports antiguos: a veces se rellenó en modo invertido en el catálogo
                    ' (col_or_id = nombre Excel, col_or_lectura = id_*). En v2 la comparación debe hacerse por id_*.
                    If regla.ColOrLectura.StartsWith("id_", StringComparison.OrdinalIgnoreCase) AndAlso
                       Not regla.ColOrId.StartsWith("id_", StringComparison.OrdinalIgnoreCase) Then
                        ' Swaps the inverted pair. For example, col_or_id='Diametro' and
                        ' col_or_lectura='id_diametro' become ColOrId='id_diametro' and
                        ' ColOrLectura='Diametro'. When both or neither start with id_, nothing is
                        ' swapped.
                        Dim tmpInvertidoId As String = regla.ColOrId
                        regla.ColOrId = regla.ColOrLectura
                        regla.ColOrLectura = tmpInvertidoId
                    End If
                    ' Candidatos de filtro auxiliar llegados desde la misma fila.
                    Dim grupoIdActual As String = If(reader.IsDBNull(5), "", Convert.ToString(reader(5), CultureInfo.InvariantCulture).Trim())
                    ' Splits the '||' list. Each candidate is added only if it is non-blank,
                    ' passes the identifier check and is not already present, ignoring case.
                    If grupoIdActual.Length > 0 Then
                        For Each candidato In grupoIdActual.Split(New String() {"||"}, StringSplitOptions.RemoveEmptyEntries)
                            Dim candidatoLimpio = If(candidato, "").Trim()
                            If candidatoLimpio.Length > 0 AndAlso EsIdentificadorSqlSeguro(candidatoLimpio) AndAlso
                               Not regla.ColOrIdAuxCandidatos.Any(Function(q) q.Equals(candidatoLimpio, StringComparison.OrdinalIgnoreCase)) Then
                                regla.ColOrIdAuxCandidatos.Add(candidatoLimpio)
                            End If
                        Next
                    End If
                    If regla.ColOrIdAux.Length > 0 AndAlso
                       Not regla.ColOrIdAuxCandidatos.Any(Function(q) q.Equals(regla.ColOrIdAux, StringComparison.OrdinalIgnoreCase)) Then
                        ' The coalesced aux column usually already heads the list, because
                        ' COALESCE and CONCAT_WS walk the same columns in the same order. It gets
                        ' inserted here mainly when the identifier check above rejected it, and
                        ' the check at the end of this loop then drops that rule.
                        regla.ColOrIdAuxCandidatos.Insert(0, regla.ColOrIdAux)
                    End If
                    ' Rows missing any of the four names, or failing the identifier check on
                    ' table, id column or reading column, are skipped without error.
                    If regla.Campo.Length <> 0 AndAlso
                       regla.TablaOrigen.Length <> 0 AndAlso
                       regla.ColOrId.Length <> 0 AndAlso
                       regla.ColOrLectura.Length <> 0 AndAlso
                       EsIdentificadorSqlSeguro(regla.TablaOrigen) AndAlso
                       EsIdentificadorSqlSeguro(regla.ColOrId) AndAlso
                       EsIdentificadorSqlSeguro(regla.ColOrLectura) Then
                        ' An unsafe tablaIds name is cleared, so the next step replaces it with
                        ' ColOrId.
                        If regla.ColTablaIds.Length > 0 AndAlso Not EsIdentificadorSqlSeguro(regla.ColTablaIds) Then
                            regla.ColTablaIds = ""
                        End If
                        ' Fallback legacy: si no hay columna de tablaIds, se usa la columna ID (col_or_id).
                        If String.IsNullOrWhiteSpace(regla.ColTablaIds) Then
                            regla.ColTablaIds = regla.ColOrId
                        End If
                        ' A rule whose non-empty aux column fails the identifier check is dropped
                        ' entirely, not kept without a filter.
                        If regla.ColOrIdAux.Length <= 0 OrElse EsIdentificadorSqlSeguro(regla.ColOrIdAux) Then
                            reglas.Add(regla)
                        End If
                    End If
                End While
            End Using
        End Using

        ' ColOrIdAuxTablaIds: traducir nombre Excel del filtro -> columna real en tablaIds.
        ' Estrategia: primero buscar por (TablaOrigen, campoExcel) en el mapa de alias; si no, usar mapa global por nombre
        ' cuando este resuelve a una única columna.
        Dim mapaAux = ConstruirAliasColumnasTablaIds(
            reglas.Select(Function(x) (x.TablaOrigen, If(String.IsNullOrWhiteSpace(x.ColTablaIds), x.ColOrId, x.ColTablaIds))))
        ' Each rule's ColTablaIds is replaced by its alias when the (TablaOrigen, reference
        ' column) key is in mapaAux. Otherwise it is set to the reference column itself.
        For Each f In reglas
            Dim refAux As String = If(String.IsNullOrWhiteSpace(f.ColTablaIds), f.ColOrId, f.ColTablaIds)
            Dim claveAux = ClaveAliasColumna(f.TablaOrigen, refAux)
            If mapaAux.ContainsKey(claveAux) Then
                f.ColTablaIds = mapaAux(claveAux)
            Else
                f.ColTablaIds = refAux
            End If
        Next

        ' Groups the rules by ColOrId, ignoring case, and lists the distinct non-blank ColTablaIds
        ' of each group. An aux Excel name is found here only if it equals some rule's ColOrId.
        Dim mapaAuxGlobalPorCampo = reglas.
            GroupBy(Function(x) If(x.ColOrId, ""), StringComparer.OrdinalIgnoreCase).
            ToDictionary(
                Function(g) g.Key,
                Function(g) g.Select(Function(x) x.ColTablaIds).Where(Function(v) Not String.IsNullOrWhiteSpace(v)).Distinct(StringComparer.OrdinalIgnoreCase).ToList(),
                StringComparer.OrdinalIgnoreCase)

        ' Resolves the aux filter column in this order: canonical tablaIds name as given, then the
        ' alias for the same table, then the global map if it has exactly one column, then the raw
        ' Excel name.
        For Each f In reglas
            Dim colAuxExcel = If(f.ColOrIdAux, "").Trim()
            If colAuxExcel.Length = 0 Then
                f.ColOrIdAuxTablaIds = ""
                Continue For
            End If
            ' A name that is already a canonical tablaIds column needs no translation.
            If EsColumnaTablaIdsCanonica(colAuxExcel) Then
                ' Compatibilidad con imports antiguos guardados con la columna real de la vista tablaIds.
                f.ColOrIdAuxTablaIds = colAuxExcel
                Continue For
            End If

            Dim claveAux = ClaveAliasColumna(f.TablaOrigen, colAuxExcel)
            If mapaAux.ContainsKey(claveAux) Then
                f.ColOrIdAuxTablaIds = mapaAux(claveAux)
            ElseIf mapaAuxGlobalPorCampo.ContainsKey(colAuxExcel) AndAlso mapaAuxGlobalPorCampo(colAuxExcel).Count = 1 Then
                f.ColOrIdAuxTablaIds = mapaAuxGlobalPorCampo(colAuxExcel)(0)
            Else
                f.ColOrIdAuxTablaIds = colAuxExcel
            End If
        Next

        Return reglas
    End Function

    ''' <summary>
    ''' Returns the trimmed aux value, or the default when that value is null or blank. For example,
    ''' ("  ", "x") returns "x" and (" y ", "x") returns "y".
    ''' </summary>
    Private Shared Function ColAuxOrDefault(valorAux As String, valorDefault As String) As String
        Dim vaux = If(valorAux, "").Trim()
        Return If(vaux.Length = 0, valorDefault, vaux)
    End Function

    ''' <summary>
    ''' Each CASE yields NULL unless its anchored pattern matches, and COALESCE returns the first
    ''' parsed date. Unmatched text and an empty expression give NULL. The column text appears many
    ''' times in the output, so it should be a plain column or an expression without side effects.
    ''' </summary>
    Private Shared Function ExpresionSqlFechaDesdeTexto(exprColumna As String) As String
        Dim col = If(exprColumna, "").Trim()
        If col.Length = 0 Then Return "NULL"

        Dim sb As New System.Text.StringBuilder()
        sb.Append("COALESCE(")
        ' The patterns are anchored and have different lengths or separators, so at most one of
        ' them matches a given value.
        sb.Append("CASE WHEN ").Append(col).Append(" REGEXP '^[0-9]{4}-[0-9]{2}-[0-9]{2} [0-9]{2}:[0-9]{2}:[0-9]{2}$' THEN STR_TO_DATE(").Append(col).Append(", '%Y-%m-%d %H:%i:%s') END, ")
        sb.Append("CASE WHEN ").Append(col).Append(" REGEXP '^[0-9]{4}-[0-9]{2}-[0-9]{2} [0-9]{2}:[0-9]{2}$' THEN STR_TO_DATE(").Append(col).Append(", '%Y-%m-%d %H:%i') END, ")
        sb.Append("CASE WHEN ").Append(col).Append(" REGEXP '^[0-9]{4}-[0-9]{2}-[0-9]{2}$' THEN STR_TO_DATE(").Append(col).Append(", '%Y-%m-%d') END, ")
        ' Slash and dash forms with the year last are read day first. For example, 03/04/YYYY
        ' gives day 3 of April.
        sb.Append("CASE WHEN ").Append(col).Append(" REGEXP '^[0-9]{2}/[0-9]{2}/[0-9]{4}$' THEN STR_TO_DATE(").Append(col).Append(", '%d/%m/%Y') END, ")
        sb.Append("CASE WHEN ").Append(col).Append(" REGEXP '^[0-9]{2}-[0-9]{2}-[0-9]{4}$' THEN STR_TO_DATE(").Append(col).Append(", '%d-%m-%Y') END, ")
        ' Excel a veces exporta fechas en formato corto: "16-Oct-2024" (formato celda dd-mmm-yyyy).
        ' Convertimos a YYYY-MM-DD antes de STR_TO_DATE.
        sb.Append("CASE WHEN ").Append(col).Append(" REGEXP '^[0-9]{2}-[A-Za-z]{3}-[0-9]{4}$' THEN ")
        ' For dd-Mon-yyyy text, characters 8–11 give the year, characters 4–6 give the month,
        ' mapped to 01..12, and characters 1–2 give the day. A month abbreviation that is not
        ' English gives NULL, so CONCAT and the whole CASE give NULL.
        sb.Append("STR_TO_DATE(CONCAT(SUBSTRING(").Append(col).Append(",8,4), '-', ")
        sb.Append("CASE UPPER(SUBSTRING(").Append(col).Append(",4,3)) ")
        sb.Append("WHEN 'JAN' THEN '01' WHEN 'FEB' THEN '02' WHEN 'MAR' THEN '03' WHEN 'APR' THEN '04' ")
        sb.Append("WHEN 'MAY' THEN '05' WHEN 'JUN' THEN '06' WHEN 'JUL' THEN '07' WHEN 'AUG' THEN '08' ")
        sb.Append("WHEN 'SEP' THEN '09' WHEN 'OCT' THEN '10' WHEN 'NOV' THEN '11' WHEN 'DEC' THEN '12' ")
        sb.Append("ELSE NULL END, '-', SUBSTRING(").Append(col).Append(",1,2)), '%Y-%m-%d') END")
        sb.Append(")")
        Return sb.ToString()
    End Function

    Private Shared Function ExprComparacionTextoNormalizado(expr As String) As String
        Dim valor = If(expr, "").Trim()
        ' An empty expression compares as the literal ''. The parentheses make the whole
        ' expression convert as a unit.
        If valor.Length = 0 Then Return "''"
        ' Ambos lados se comparan en latin1 tras TRIM y UPPER para ignorar diferencias triviales de mayusculas y espacios.
        Return "UPPER(TRIM(CONVERT((" & valor & ") USING latin1)))"
    End Function

    Private Shared Function ExprComparacionCodUnionNormalizado(expr As String) As String
        Dim valor = If(expr, "").Trim()
        If valor.Length = 0 Then Return "''"
        ' Los codigos puramente numericos se completan a tres digitos (3 -> 003).
        Dim textoLimpio As String = "TRIM(CONVERT((" & valor & ") USING latin1))"
        ' For example, ' 7 ' becomes '007' and '1234' stays '1234', because GREATEST keeps the
        ' longer length. 'a7' is not purely numeric, so it is only upper-cased to 'A7'.
        Return "UPPER(CASE WHEN " & textoLimpio & " REGEXP '^[0-9]+$' THEN LPAD(" & textoLimpio & ", GREATEST(3, CHAR_LENGTH(" & textoLimpio & ")), '0') ELSE " & textoLimpio & " END)"
    End Function

    Public Shared Function SqlExprComparacionIsoImportacion(exprSql As String) As String
        ' ISO tal cual llega por csv, con cast explicito a latin1, TRIM y UPPER.
        Return ExprComparacionTextoNormalizado(exprSql)
    End Function

    Public Shared Function SqlExprComparacionWeldImportacion(exprSql As String) As String
        ' cod_union del csv con cast explicito a latin1, TRIM, UPPER y relleno a tres digitos si es numerico.
        Return ExprComparacionCodUnionNormalizado(exprSql)
    End Function

    Public Shared Function SqlExprTextoLatin1(exprSql As String) As String
        Dim valor As String = If(exprSql, "").Trim()
        If valor.Length = 0 Then Return "''"
        ' Wraps an expression in a latin1 conversion. Null or blank input returns the literal ''.
        Return "CONVERT((" & valor & ") USING latin1)"
    End Function

    Public Shared Function SqlLiteralLatin1(texto As String) As String
        Dim valor As String = If(texto, "")
        ' Only the literal path escapes quotes: O'Neil becomes 'O''Neil'. Null text gives an empty
        ' latin1 literal.
        Return "CONVERT('" & valor.Replace("'", "''") & "' USING latin1)"
    End Function

    Public Shared Function SqlExprCampoCsvLatin1(exprCampo As String) As String
        Dim valor As String = If(exprCampo, "").Trim()
        If valor.Length = 0 Then Return SqlLiteralLatin1("")
        ' A blank CSV field becomes NULL after trimming. An empty expression argument instead
        ' returns an empty literal, not NULL.
        Return "NULLIF(CONVERT(TRIM(" & valor & ") USING latin1), " & SqlLiteralLatin1("") & ")"
    End Function

    Public Shared Function SqlExprConcatLatin1(ParamArray partes As String()) As String
        Return SqlExprConcatLatin1Partes(partes)
    End Function

    Public Shared Function SqlExprConcatLatin1Partes(partes As IEnumerable(Of String)) As String
        ' Blank parts are dropped. With none left the result is an empty literal, and a single
        ' part is returned without CONCAT. In MySQL, CONCAT returns NULL if any part is NULL.
        If partes Is Nothing Then Return SqlLiteralLatin1("")
        Dim partesNormalizadas As New List(Of String)()
        For Each parte As String In partes
            Dim expr As String = If(parte, "").Trim()
            If expr.Length <> 0 Then partesNormalizadas.Add(expr)
        Next
        If partesNormalizadas.Count = 0 Then Return SqlLiteralLatin1("")
        If partesNormalizadas.Count = 1 Then Return partesNormalizadas(0)
        Return "CONCAT(" & String.Join(", ", partesNormalizadas) & ")"
    End Function

    Public Shared Function SqlLeftJoinsUnionPresentesStagingWdump(tablaCsv As String, tablaIds As String, paramIdFichero As String) As String
        ' Returns "" when either table name is missing. A null parameter name defaults to
        ' @id_fichero.
        If String.IsNullOrWhiteSpace(tablaCsv) OrElse String.IsNullOrWhiteSpace(tablaIds) Then Return ""
        Dim idFicheroSql As String = If(paramIdFichero, "@id_fichero").Trim()
        Dim exprIso As String = SqlExprComparacionIsoImportacion("c.`ISO_Number`")
        Dim exprWeld As String = SqlExprComparacionWeldImportacion("c.`Weld_No`")
        ' Expects the outer query to define aliases u (id_union, cod_union) and i
        ' (cod_isometrico). wdump_por_id matches unions linked by id through the ids table for
        ' this file. wdump_por_clave matches them by normalized ISO number and weld number.
        ' DISTINCT keeps each outer row from being multiplied.
        Return "LEFT JOIN (" &
               "SELECT DISTINCT d.id_union " &
               "FROM `" & tablaIds & "` d " &
               "INNER JOIN `" & tablaCsv & "` c " &
               "ON c.id_desglose_csv = d.id_desglose_csv AND c.id_fichero = " & idFicheroSql & " " &
               "WHERE d.id_union IS NOT NULL" &
               ") wdump_por_id ON wdump_por_id.id_union = u.id_union " &
               "LEFT JOIN (" &
               "SELECT DISTINCT " & exprIso & " AS iso_key, " & exprWeld & " AS weld_key " &
               "FROM `" & tablaCsv & "` c " &
               "WHERE c.id_fichero = " & idFicheroSql & " " &
               "AND c.`ISO_Number` IS NOT NULL AND TRIM(c.`ISO_Number`) <> '' " &
               "AND c.`Weld_No` IS NOT NULL AND TRIM(c.`Weld_No`) <> ''" &
               ") wdump_por_clave ON wdump_por_clave.iso_key = " & SqlExprComparacionIsoImportacion("i.cod_isometrico") & " " &
               "AND wdump_por_clave.weld_key = " & SqlExprComparacionWeldImportacion("u.cod_union") & " "
    End Function

    ''' <summary>
    ''' Returns NULL when the material or date expression is empty.
    ''' </summary>
    Public Shared Function SqlExprColadaAporteResuelta(exprIdMaterialBase As String, exprFechaSoldado As String, paramIdAsunto As String) As String
        Dim exprMaterial As String = If(exprIdMaterialBase, "").Trim()
        Dim exprFecha As String = If(exprFechaSoldado, "").Trim()
        Dim exprAsunto As String = If(paramIdAsunto, "@id_asunto").Trim()
        If exprMaterial.Length = 0 OrElse exprFecha.Length = 0 Then Return "NULL"
        ' First choice is the non-deleted validity period covering the weld date, newest start
        ' first. A missing end is open-ended, and YEAR > 1 excludes zero dates.
        Dim exprPorFecha As String = "(SELECT v.colada FROM DodoM_material_aporte_colada_vigencia v " &
            "WHERE v.id_asunto = " & exprAsunto & " AND v.id_material_base = " & exprMaterial & " " &
            "AND v.f_eliminar IS NULL AND " & exprFecha & " IS NOT NULL AND YEAR(" & exprFecha & ") > 1 " &
            "AND DATE(" & exprFecha & ") BETWEEN v.f_inicio AND COALESCE(v.f_fin, DATE('9999-12-31')) " &
            "ORDER BY v.f_inicio DESC LIMIT 1)"
        ' If no period covers the date, or the date is NULL, the newest non-deleted period is used
        ' regardless of date.
        Dim exprPorUltima As String = "(SELECT v.colada FROM DodoM_material_aporte_colada_vigencia v " &
            "WHERE v.id_asunto = " & exprAsunto & " AND v.id_material_base = " & exprMaterial & " " &
            "AND v.f_eliminar IS NULL ORDER BY v.f_inicio DESC LIMIT 1)"
        ' Last resort is any non-blank colada from the legacy table. Without ORDER BY, which row
        ' is returned is not fixed.
        Dim exprHistorialLegado As String = "(SELECT leg.colada FROM gstpr_calidad_material_base_coladas_tipo_asunto leg " &
            "WHERE leg.id_asunto = " & exprAsunto & " AND leg.id_material_base = " & exprMaterial & " " &
            "AND leg.colada IS NOT NULL AND TRIM(leg.colada) <> '' LIMIT 1)"
        Return "COALESCE(" & exprPorFecha & ", " & exprPorUltima & ", " & exprHistorialLegado & ")"
    End Function

    Private Shared Function ExprEsVacioParaComparacion(expr As String) As String
        Dim valor = If(expr, "").Trim()
        ' An absent expression counts as empty, so this condition is always true.
        If valor.Length = 0 Then Return "1=1"
        Return "(" & valor & " IS NULL)"
    End Function

    Private Shared Function ExprTieneValorParaComparacion(expr As String) As String
        Dim valor = If(expr, "").Trim()
        ' An absent expression never has a value, so this condition is always false.
        If valor.Length = 0 Then Return "1=0"
        Return "(" & valor & " IS NOT NULL)"
    End Function

    Private Shared Function ExprTextoParaConcat(expr As String) As String
        Dim texto = If(expr, "").Trim()
        ' Empty text and the literal NULL both return NULL, which avoids converting NULL.
        If texto.Length = 0 OrElse String.Equals(texto, "NULL", StringComparison.OrdinalIgnoreCase) Then Return "NULL"
        ' Cast a latin1 sobre cada expresion antes de concatenarla.
        Return "CONVERT((" & texto & ") USING latin1)"
    End Function

    Private Shared Function ExpresionSqlValorCsvCodUnion(exprCsv As String) As String
        Dim expr = If(exprCsv, "").Trim()
        If expr.Length = 0 Then Return "NULL"
        ' Pads like ExprComparacionCodUnionNormalizado, for example 5 becomes '005'. It uses CAST
        ' AS CHAR and does not upper-case or convert to latin1. Empty input gives NULL.
        Dim valorTexto = "TRIM(CAST(" & expr & " AS CHAR))"
        Return "CASE WHEN " & valorTexto & " REGEXP '^[0-9]+$' THEN LPAD(" & valorTexto & ", GREATEST(3, CHAR_LENGTH(" & valorTexto & ")), '0') ELSE " & valorTexto & " END"
    End Function

    Private Shared Function ExpresionSqlComparacionFlexible(exprIzq As String, exprDer As String) As String
        Return ExpresionSqlComparacionFlexible(exprIzq, exprDer, False)
    End Function

    Private Shared Function ExpresionSqlComparacionFlexible(exprIzq As String, exprDer As String, compararCodUnion As Boolean) As String
        Dim left0 = If(exprIzq, "").Trim()
        Dim right0 = If(exprDer, "").Trim()
        ' A missing side gives 1=0, so an absent expression never matches. Both sides always go
        ' through the same normalization.
        If left0.Length = 0 OrElse right0.Length = 0 Then Return "1=0"
        If compararCodUnion Then
            ' Comparacion de union no debe perder ceros significativos (001..999):
            ' se normaliza a tres digitos solo en valores numericos puros (3 -> 003).
            Return ExprComparacionCodUnionNormalizado(left0) & " = " & ExprComparacionCodUnionNormalizado(right0)
        End If
        Return ExprComparacionTextoNormalizado(left0) & " = " & ExprComparacionTextoNormalizado(right0)
    End Function

    ''' <summary>
    ''' Case-insensitive substring check over campo, ids, lectura and table. For example, Campo
    ''' 'Espesor_mm' returns True because it contains 'espesor'.
    ''' </summary>
    Private Shared Function DebeAplicarComparacionNumericaFlexible(f As FilaDiccionarioImport) As Boolean
        If f Is Nothing Then Return False
        Dim candidatos As String() = {
            If(f.Campo, ""), If(f.ColOrId, ""), If(f.ColOrLectura, ""), If(f.TablaOrigen, "")
        }
        For Each v In candidatos
            Dim t = v.Trim().ToLowerInvariant()
            If t.Length = 0 Then Continue For
            If t.Contains("dia_inch") OrElse t.Contains("diam") OrElse t.Contains("thickness") OrElse t.Contains("grosor") OrElse t.Contains("espesor") Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Shared Function ExpresionSqlComparacionNumericaFlexible(exprIzq As String, exprDer As String) As String
        Dim left0 = If(exprIzq, "").Trim()
        Dim right0 = If(exprDer, "").Trim()
        If left0.Length = 0 OrElse right0.Length = 0 Then Return "1=0"
        ' "9.6" y "9,6" deben compararse como el mismo numero (9.6).
        ' Se exige formato numerico (enteros o decimales) para no convertir identificadores a 0.
        Dim l As String = "CAST(" & left0 & " AS CHAR)"
        Dim r As String = "CAST(" & right0 & " AS CHAR)"
        ' In the SQL string literal, \\ becomes one backslash for the regex, so a dot or a comma
        ' is accepted as decimal separator.
        Dim formatoNumerico As String = "'^-?[0-9]+([\\.,][0-9]+)?$'"
        ' For example, '9,6' and '9.60' both match, become 9.6 and 9.60, and cast to DECIMAL(18,6)
        ' as 9.600000, so they are equal. 'A12' fails the pattern, so the whole condition is
        ' false, not a comparison with 0.
        Return "(" & l & " REGEXP " & formatoNumerico & " AND " & r & " REGEXP " & formatoNumerico & " AND " &
               "CAST(REPLACE(" & l & ", ',', '.') AS DECIMAL(18,6)) = CAST(REPLACE(" & r & ", ',', '.') AS DECIMAL(18,6)))"
    End Function

    Private Shared Function DebeAplicarFallbackComparacionPorId(f As FilaDiccionarioImport) As Boolean
        If f Is Nothing Then Return False
        Dim tablaOrigen = If(f.TablaOrigen, "").Trim()
        Dim campo = If(f.Campo, "").Trim()
        Dim colId = If(f.ColOrId, "").Trim()
        Dim colLectura = If(f.ColOrLectura, "").Trim()
        ' Both columns must be present and must differ. Otherwise there is no id-to-readable step
        ' to take.
        If colId.Length = 0 OrElse colLectura.Length = 0 Then Return False
        ' El salto por id_* a valor legible solo aplica cuando la columna ID y la de lectura son distintas.
        If String.Equals(colId, colLectura, StringComparison.OrdinalIgnoreCase) Then Return False
        Return PermiteFallbackComparacionPorId(tablaOrigen, campo, colId, colLectura)
    End Function

    Private Shared Function PermiteFallbackComparacionPorId(tablaOrigen As String,
                                                            campoCsv As String,
                                                            columnaId As String,
                                                            columnaLectura As String) As Boolean
        Dim origen As String = If(tablaOrigen, "").Trim()
        Dim campo As String = If(campoCsv, "").Trim()
        Dim colId As String = If(columnaId, "").Trim()
        Dim colLec As String = If(columnaLectura, "").Trim()
        ' An empty origin table returns False even when the campo mentions welder.
        If origen.Length = 0 Then Return False
        ' Excepcion: empleados/welder se traducen siempre de su valor legible al id.
        If String.Equals(origen, "empleados", StringComparison.OrdinalIgnoreCase) Then Return True
        ' Any one of these substring matches, ignoring case, is enough. For example, campo
        ' 'Welder_ID' on any table returns True.
        If campo.IndexOf("welder", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
        If colId.IndexOf("cod_empleado", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
        If colLec.IndexOf("cod_soldador", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
        Return False
    End Function

End Class
