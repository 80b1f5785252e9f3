' Resolves destination table and column names against the live schema and, when the requested name
' is missing, tries fixed alternate names for the production and union-characteristics tables. It
' reads a destination column's SQL data type from information_schema, which decides whether a
' mapped value is written as the numeric ID from the ID table or as text. It can also realign an
' ID by looking the original CSV value up in its master table. Per-instance dictionaries cache
' every answer, including misses stored as "" or DBNull, so a schema or data change later in the
' same instance is not seen. All queries run inside the caller's MySqlTransaction.
Imports MySqlConnector
Imports System.DirectoryServices.Protocols
Imports DocumentFormat.OpenXml.Math
Imports DocumentFormat.OpenXml.Wordprocessing
Imports System.Text

Partial Public Class importacion_datos_cliente

    ''' <summary>
    ''' Returns the column name that actually exists in the table: the requested name if present,
    ''' otherwise the first existing alternate, otherwise "". Tables are matched by the name given
    ''' here and are not passed through ResolverTablaDestinoCompatible.
    ''' </summary>
    Private Function ResolverColumnaDestinoCompatible(tablaDestino As String, columnaDestino As String, trans As MySqlTransaction) As String
        Dim t = (If(tablaDestino, "")).Trim()
        Dim c = (If(columnaDestino, "")).Trim()
        ' Empty or rejected names return "" before the cache is touched, so they are never cached.
        If t.Length = 0 OrElse c.Length = 0 Then Return ""
        If Not EsIdentificadorSqlSeguro(t) OrElse Not EsIdentificadorSqlSeguro(c) Then Return ""

        ' The key is lowercased, so "WPS" and "wps" share one entry. A cached "" is returned as a
        ' definitive miss without querying again.
        Dim claveCache = t.ToLowerInvariant() & "|" & c.ToLowerInvariant()
        Dim cacheByValue As String = Nothing
        If _columnaDestinoCompatCache.TryGetValue(claveCache, cacheByValue) Then
            Return cacheByValue
        End If

        Dim esquema = EsquemaActual()
        ' An exact match is cached and returned as the caller spelled it after trimming.
        If ExisteColumnaEnTabla(esquema, t, c, trans) Then
            _columnaDestinoCompatCache(claveCache) = c
            Return c
        End If

        Dim candidatos As New List(Of String)()
        ' This alias applies to every table. If only cod_empleado exists, "cod_soldador_Portugal"
        ' resolves to "cod_empleado" after soldador1 fails.
        If String.Equals(c, "cod_soldador_Portugal", StringComparison.OrdinalIgnoreCase) Then
            candidatos.Add("soldador1")
            candidatos.Add("cod_empleado")
        End If
        If String.Equals(t, "gstpr_wm_datos_produccion_union", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(t, "gstpr_wm_datos_produccion", StringComparison.OrdinalIgnoreCase) Then
            If String.Equals(c, "id_wps", StringComparison.OrdinalIgnoreCase) Then
                candidatos.Add("wps")
            ElseIf String.Equals(c, "wps", StringComparison.OrdinalIgnoreCase) Then
                candidatos.Add("id_wps")
            End If
        End If
        ' Compatibilidad nombres id_<campo> en tabla legacy/nueva de Caracteristicas de Uniones datos Generales.
        If String.Equals(t, "gstpr_wm_datos_caracteristicas_union_generales", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(t, "gstpr_wm_caracteristicas_uniones_generales", StringComparison.OrdinalIgnoreCase) Then
            ' Toggles the id_ prefix. For example, "id_material" adds "material" and "material"
            ' adds "id_material". Because this runs before the Select Case below,
            ' "cod_especificacion" tries "id_cod_especificacion" before "id_especificacion".
            If c.StartsWith("id_", StringComparison.OrdinalIgnoreCase) Then
                candidatos.Add(c.Substring(3))
            Else
                candidatos.Add("id_" & c)
            End If
        End If
        ' Fallback explícito Caracteristicas de Uniones datos Generales:
        ' alterna nombre de columna en la tabla canónica u homónima.
        If String.Equals(t, "gstpr_wm_datos_caracteristicas_union_generales", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(t, "gstpr_wm_caracteristicas_uniones_generales", StringComparison.OrdinalIgnoreCase) Then
            ' Explicit pairs that the prefix toggle cannot produce, such as id_materiales to
            ' material or cod_especificacion to id_especificacion. A candidate already added above
            ' may be added again, which only costs a repeated existence check.
            Select Case c.ToLowerInvariant()
                Case "id_especificacion" : candidatos.Add("cod_especificacion")
                Case "id_material", "id_materiales" : candidatos.Add("material")
                Case "id_schedule" : candidatos.Add("schedule")
                Case "id_tipo_union", "id_tipo_uniones" : candidatos.Add("tipo_union")
                Case "id_diametro", "id_diametros" : candidatos.Add("diametro")
                Case "id_espesor", "id_espesores" : candidatos.Add("espesor")

                Case "cod_especificacion" : candidatos.Add("id_especificacion")
                Case "material" : candidatos.Add("id_material") : candidatos.Add("id_materiales")
                Case "schedule" : candidatos.Add("id_schedule")
                Case "tipo_union" : candidatos.Add("id_tipo_union") : candidatos.Add("id_tipo_uniones")
                Case "diametro" : candidatos.Add("id_diametro") : candidatos.Add("id_diametros")
                Case "espesor" : candidatos.Add("id_espesor") : candidatos.Add("id_espesores")
            End Select
        End If

        ' Candidates are checked in insertion order and the first existing one wins, so reordering
        ' the Add calls changes the result when several alternates exist.
        For Each cand In candidatos
            If cand.Length = 0 Then Continue For
            If Not EsIdentificadorSqlSeguro(cand) Then Continue For
            If ExisteColumnaEnTabla(esquema, t, cand, trans) Then
                _columnaDestinoCompatCache(claveCache) = cand
                Return cand
            End If
        Next

        ' Misses are cached as "" so later rows for the same pair skip the schema queries.
        _columnaDestinoCompatCache(claveCache) = ""
        Return ""
    End Function

    ''' <summary>
    ''' Table counterpart of the column resolver. The cache key is the trimmed name with its
    ''' original casing, so differently cased spellings get separate entries, while the alias Select
    ''' Case compares in lowercase.
    ''' </summary>
    Private Function ResolverTablaDestinoCompatible(tablaDestino As String, trans As MySqlTransaction) As String
        Dim t = (If(tablaDestino, "")).Trim()
        If t.Length = 0 OrElse Not EsIdentificadorSqlSeguro(t) Then Return ""

        Dim cacheByValue As String = Nothing
        If _tablaDestinoCompatCache.TryGetValue(t, cacheByValue) Then
            Return cacheByValue
        End If

        Dim esquema = EsquemaActual()
        If ExisteTabla(esquema, t, trans) Then
            _tablaDestinoCompatCache(t) = t
            Return t
        End If

        Dim candidatos As New List(Of String)()
        ' Each alias is tried only when the requested table does not exist. Production and
        ' production_union alias each other, and so do the two generales tables. The short
        ' "caracteristicas_union" name tries the datos_ variant first.
        Select Case t.ToLowerInvariant()
            Case "gstpr_wm_datos_producciion" 'tabla mal escrita con doble "i"
                candidatos.Add("gstpr_wm_datos_produccion")
                candidatos.Add("gstpr_wm_datos_produccion_union")
            Case "gstpr_wm_datos_produccion"
                candidatos.Add("gstpr_wm_datos_produccion_union")
            Case "gstpr_wm_datos_produccion_union"
                candidatos.Add("gstpr_wm_datos_produccion")
            Case "gstpr_wm_datos_caracteristicas_union"
                candidatos.Add("gstpr_wm_datos_caracteristicas_union_generales")
                candidatos.Add("gstpr_wm_caracteristicas_uniones_generales")
            Case "gstpr_wm_caracteristicas_uniones_generales"
                candidatos.Add("gstpr_wm_datos_caracteristicas_union_generales")
            Case "gstpr_wm_datos_caracteristicas_union_generales"
                candidatos.Add("gstpr_wm_caracteristicas_uniones_generales")
        End Select

        For Each cand In candidatos
            cand = (If(cand, "")).Trim()
            If cand.Length = 0 Then Continue For
            If Not EsIdentificadorSqlSeguro(cand) Then Continue For
            If ExisteTabla(esquema, cand, trans) Then
                _tablaDestinoCompatCache(t) = cand
                Return cand
            End If
        Next

        ' An unresolved table is cached as "" so it is not probed again.
        _tablaDestinoCompatCache(t) = ""
        Return ""
    End Function

    ''' <summary>
    ''' True for exactly "id" or any name starting with "id_", ignoring case. "ID_Material" is true,
    ''' while "idx" and "cod_id" are false.
    ''' </summary>
    Private Shared Function EsNombreColumnaId(nombreColumna As String) As Boolean
        Dim c = (If(nombreColumna, "")).Trim()
        If c.Length = 0 Then Return False
        If String.Equals(c, "id", StringComparison.OrdinalIgnoreCase) Then Return True
        Return c.StartsWith("id_", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns the lowercased information_schema DATA_TYPE, for example "varchar" or "int", without
    ''' length. Returns "" when the column is not found.
    ''' </summary>
    Private Function ObtenerTipoDatoColumnaDestino(tablaDestino As String, columnaDestino As String, trans As MySqlTransaction) As String
        Dim t = (If(tablaDestino, "")).Trim()
        Dim c = (If(columnaDestino, "")).Trim()
        If t.Length = 0 OrElse c.Length = 0 Then Return ""
        If Not EsIdentificadorSqlSeguro(t) OrElse Not EsIdentificadorSqlSeguro(c) Then Return ""

        Dim claveCache = t.ToLowerInvariant() & "|" & c.ToLowerInvariant()
        Dim tipoCacheado As String = Nothing
        If _tipoDatoColumnaDestinoCache.TryGetValue(claveCache, tipoCacheado) Then
            Return tipoCacheado
        End If

        Dim esquema = EsquemaActual()
        Try
            ' LIMIT 1 guards against several rows. A missing row produces a cached "", which
            ' callers treat as an untyped column.
            Using cmd = CrearComando("SELECT DATA_TYPE FROM information_schema.COLUMNS WHERE TABLE_SCHEMA=@s AND TABLE_NAME=@t AND COLUMN_NAME=@c LIMIT 1", trans)
                cmd.Parameters.AddWithValue("@s", esquema)
                cmd.Parameters.AddWithValue("@t", t)
                cmd.Parameters.AddWithValue("@c", c)
                Dim raw = cmd.ExecuteScalar()
                Dim tipo As String = If(raw Is Nothing OrElse raw Is DBNull.Value, "", Convert.ToString(raw, Globalization.CultureInfo.InvariantCulture))
                tipo = (If(tipo, "")).Trim().ToLowerInvariant()
                _tipoDatoColumnaDestinoCache(claveCache) = tipo
                Return tipo
            End Using
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Compares bare DATA_TYPE names only, so a full column type such as "varchar(50)" would not
    ''' match. Types outside the three lists, such as enum or bit, fall through to the mapping
    ''' heuristic.
    ''' </summary>
    Private Shared Function EsTipoDatoTextoSql(tipoDato As String) As Boolean
        Dim t = (If(tipoDato, "")).Trim().ToLowerInvariant()
        If t.Length = 0 Then Return False
        Return t = "varchar" OrElse t = "char" OrElse t = "text" OrElse t = "tinytext" OrElse t = "mediumtext" OrElse t = "longtext"
    End Function

    Private Shared Function EsTipoDatoFechaSql(tipoDato As String) As Boolean
        Dim t = (If(tipoDato, "")).Trim().ToLowerInvariant()
        If t.Length = 0 Then Return False
        Return t = "date" OrElse t = "datetime" OrElse t = "timestamp" OrElse t = "time" OrElse t = "year"
    End Function

    Private Shared Function EsTipoDatoNumericoSql(tipoDato As String) As Boolean
        Dim t = (If(tipoDato, "")).Trim().ToLowerInvariant()
        If t.Length = 0 Then Return False
        Return t = "tinyint" OrElse t = "smallint" OrElse t = "mediumint" OrElse t = "int" OrElse t = "integer" OrElse
               t = "bigint" OrElse t = "decimal" OrElse t = "double" OrElse t = "float" OrElse t = "real"
    End Function

    ''' <summary>
    ''' Decides whether the value written to the destination column is the resolved ID from the ID
    ''' table (True) or the read text (False). Rules are applied in priority order and the first one
    ''' that fires wins.
    ''' </summary>
    Private Function DebeUsarIdsSegunTipoDestino(tablaDestino As String, colLecturaDestino As String, dest As LorneRelMapeoCampoDestino, colTablaIds As String, trans As MySqlTransaction) As Boolean
        Dim columnaDestino = (If(colLecturaDestino, "")).Trim()
        If columnaDestino.Length = 0 Then Return False
        If String.IsNullOrWhiteSpace(colTablaIds) Then Return False

        ' Prioridad máxima para Caracteristicas de Uniones datos Generales:
        ' si alguno de los campos participa del ID semántico, debe priorizarse ID.
        Dim tablaDest = (If(tablaDestino, "")).Trim().ToLowerInvariant()
        Dim colIdsNorm = (If(colTablaIds, "")).Trim().ToLowerInvariant()
        ' Only the canonical generales table name triggers this rule, not its alternate name.
        ' Either the destination column or the ID-table column being one of the six semantic
        ' fields is enough, even if the destination column is varchar.
        If tablaDest = "gstpr_wm_datos_caracteristicas_union_generales" Then
            If EsCampoCaracteristicaGeneralConIdSemantico(columnaDestino) OrElse EsCampoCaracteristicaGeneralConIdSemantico(colIdsNorm) Then
                Return True
            End If
        End If

        ' Fecha: siempre número de serie.
        If dest IsNot Nothing AndAlso dest.TipoDato = LorneRelTipoDatoCampo.Fecha Then Return True

        ' Columnas ID reales del destino: siempre número.
        If EsColumnaDestinoIdObligatoria(tablaDestino, columnaDestino) Then Return True

        ' The SQL type is consulted only after the name-based rules. Date types win over text
        ' types, and text over numeric. An untyped column ("") reaches the heuristic below.
        Dim tipoDestino = ObtenerTipoDatoColumnaDestino(tablaDestino, columnaDestino, trans)
        If EsTipoDatoFechaSql(tipoDestino) Then Return True
        If EsTipoDatoTextoSql(tipoDestino) Then Return False
        If EsTipoDatoNumericoSql(tipoDestino) Then Return True

        ' Si no pudimos tipar la columna, usamos heurística por mapeo.
        Return DebeUsarValorResueltoTablaIdsEnDestino(dest, columnaDestino, colTablaIds)
    End Function

    ''' <summary>
    ''' Exact lowercase match on six unprefixed names. Their id_ forms such as "id_material" return
    ''' False here.
    ''' </summary>
    Private Shared Function EsCampoCaracteristicaGeneralConIdSemantico(nombreColumna As String) As Boolean
        Dim c = (If(nombreColumna, "")).Trim().ToLowerInvariant()
        If c.Length = 0 Then Return False
        Return c = "cod_especificacion" OrElse
               c = "material" OrElse
               c = "schedule" OrElse
               c = "tipo_union" OrElse
               c = "diametro" OrElse
               c = "espesor"
    End Function

    ''' <summary>
    ''' True only when the mapping names a master table, read column and ID column, and the
    ''' destination is one of two combinations: a semantic field of the canonical generales table,
    ''' or soldador1 in production_union.
    ''' </summary>
    Private Shared Function DebeRevalidarIdContraMaestra(tablaDestino As String, columnaDestino As String, dest As LorneRelMapeoCampoDestino) As Boolean
        If dest Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(dest.TablaOrigen) OrElse
           String.IsNullOrWhiteSpace(dest.CampoLectura) OrElse
           String.IsNullOrWhiteSpace(dest.CampoId) Then
            Return False
        End If
        Dim t = (If(tablaDestino, "")).Trim().ToLowerInvariant()
        Dim c = (If(columnaDestino, "")).Trim().ToLowerInvariant()
        If t = "gstpr_wm_datos_caracteristicas_union_generales" AndAlso
           EsCampoCaracteristicaGeneralConIdSemantico(c) Then
            Return True
        End If
        If t = "gstpr_wm_datos_produccion_union" AndAlso c = "soldador1" Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Looks the original CSV text up in the master table and returns True with the master's ID
    ''' only when exactly one distinct ID matches. The ByRef output starts as the already resolved
    ''' ID, so callers can keep using it when the function returns False.
    ''' </summary>
    Private Function IntentarAlinearIdConMaestra(dest As LorneRelMapeoCampoDestino,
                                                 valorCsvOriginal As Object,
                                                 valorIdResuelto As Object,
                                                 trans As MySqlTransaction,
                                                 ByRef valorIdAlineado As Object) As Boolean
        valorIdAlineado = valorIdResuelto
        If dest Is Nothing Then Return False

        If valorCsvOriginal Is Nothing OrElse valorCsvOriginal Is DBNull.Value Then Return False
        Dim v = Convert.ToString(valorCsvOriginal, Globalization.CultureInfo.InvariantCulture)
        If String.IsNullOrWhiteSpace(v) Then Return False
        v = v.Trim()

        Dim tablaMaestra = (If(dest.TablaOrigen, "")).Trim()
        Dim colLectura = (If(dest.CampoLectura, "")).Trim()
        Dim colId = (If(dest.CampoId, "")).Trim()
        If tablaMaestra.Length = 0 OrElse colLectura.Length = 0 OrElse colId.Length = 0 Then Return False
        If Not EsIdentificadorSqlSeguro(tablaMaestra) OrElse
           Not EsIdentificadorSqlSeguro(colLectura) OrElse
           Not EsIdentificadorSqlSeguro(colId) Then
            Return False
        End If

        Dim esquema = EsquemaActual()
        ' The key includes _asunto and the value uppercased, so "abc" and "ABC" share one cached
        ' result within a subject, but different subjects never do.
        Dim claveCache = _asunto.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & tablaMaestra.ToLowerInvariant() & "|" &
                         colLectura.ToLowerInvariant() & "|" & colId.ToLowerInvariant() & "|" & v.ToUpperInvariant()
        Dim cached As Object = Nothing
        If _cacheIdMaestraPorValor.TryGetValue(claveCache, cached) Then
            ' A cached DBNull records an earlier miss or ambiguity, and the function returns False
            ' without querying.
            If cached Is Nothing OrElse cached Is DBNull.Value Then Return False
            valorIdAlineado = cached
            Return True
        End If

        Try
            If Not ExisteTabla(esquema, tablaMaestra, trans) Then
                _cacheIdMaestraPorValor(claveCache) = DBNull.Value
                Return False
            End If
            If Not ExisteColumnaEnTabla(esquema, tablaMaestra, colLectura, trans) OrElse
               Not ExisteColumnaEnTabla(esquema, tablaMaestra, colId, trans) Then
                _cacheIdMaestraPorValor(claveCache) = DBNull.Value
                Return False
            End If

            ' The subject filter and the soft-delete filter are added only when the master table
            ' has those columns.
            Dim tieneAsunto = ExisteColumnaEnTabla(esquema, tablaMaestra, ColIdAsunto, trans)
            Dim tieneFEliminar = ExisteColumnaEnTabla(esquema, tablaMaestra, "f_eliminar", trans)
            ' When allowed, the ID column's text is also compared with the CSV value, so a CSV
            ' that already holds the ID still matches.
            Dim permiteFallbackId = PermiteFallbackComparacionPorId(tablaMaestra, If(dest.CampoFichero, ""), colId, colLectura)

            ' Buscamos coincidencias por texto normalizado y, adicionalmente,
            ' por numérico tolerando "," y variantes decimales (ej. 152.4 vs 152.40).
            Dim sql = New System.Text.StringBuilder()
            sql.Append("SELECT DISTINCT m.`").Append(colId).Append("` ")
            sql.Append("FROM `").Append(tablaMaestra).Append("` m WHERE ")
            If tieneAsunto Then sql.Append("m.`").Append(ColIdAsunto).Append("` = @asunto AND ")
            If tieneFEliminar Then sql.Append("m.`f_eliminar` IS NULL AND ")
            ' The same normalizing expression wraps both sides, so the column and the parameter
            ' are compared in the same normalized form.
            sql.Append("(" & ExprComparacionTextoNormalizado("m.`" & colLectura & "`") & " = " & ExprComparacionTextoNormalizado("@vTxt"))
            If permiteFallbackId Then
                sql.Append(" OR " & ExprComparacionTextoNormalizado("m.`" & colId & "`") & " = " & ExprComparacionTextoNormalizado("@vTxt"))
            End If

            Dim vNum As Decimal
            ' The comma is replaced before parsing, so "152,40" parses as 152.40 and can match a
            ' master value "152.4" through the DECIMAL(18,6) cast. "1.234,5" becomes "1.234.5",
            ' fails to parse, and only the text comparison runs.
            Dim esNumero = Decimal.TryParse(v.Replace(",", "."),
                                            Globalization.NumberStyles.Any,
                                            Globalization.CultureInfo.InvariantCulture,
                                            vNum)
            If esNumero Then
                ' The doubled backslash is needed inside the SQL string literal. Only master rows
                ' whose text is a plain signed decimal take part in the cast, so non-numeric rows
                ' never reach the DECIMAL conversion.
                sql.Append(" OR (CAST(m.`").Append(colLectura).Append("` AS CHAR) REGEXP '^-?[0-9]+([\\.,][0-9]+)?$'")
                sql.Append(" AND CAST(REPLACE(CAST(m.`").Append(colLectura).Append("` AS CHAR), ',', '.') AS DECIMAL(18,6)) = @vNum)")
            End If
            ' Two rows are enough to tell a unique match from an ambiguous one.
            sql.Append(") LIMIT 2")

            Dim ids As New List(Of Object)()
            Using cmd = CrearComando(sql.ToString(), trans)
                If tieneAsunto Then cmd.Parameters.AddWithValue("@asunto", _asunto)
                cmd.Parameters.AddWithValue("@vTxt", v)
                If esNumero Then cmd.Parameters.AddWithValue("@vNum", vNum)

                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        If Not rd.IsDBNull(0) Then ids.Add(rd(0))
                    End While
                End Using
            End Using

            ' Distinctness is checked on trimmed text, ignoring case, so IDs that differ only in
            ' surrounding spaces or letter case count as one.
            Dim idsDistintos = ids.
                Select(Function(x) Convert.ToString(x, Globalization.CultureInfo.InvariantCulture)).
                Where(Function(s) Not String.IsNullOrWhiteSpace(s)).
                Select(Function(s) s.Trim()).
                Distinct(StringComparer.OrdinalIgnoreCase).
                ToList()

            ' Zero or several candidate IDs are cached as a miss, and the resolved ID is left
            ' unchanged.
            If idsDistintos.Count <> 1 Then
                _cacheIdMaestraPorValor(claveCache) = DBNull.Value
                Return False
            End If

            ' Returns the original database object rather than its string form, so the ID keeps
            ' the type the reader produced.
            Dim nuevoId = ids.FirstOrDefault(Function(x) String.Equals(Convert.ToString(x, Globalization.CultureInfo.InvariantCulture).Trim(), idsDistintos(0), StringComparison.OrdinalIgnoreCase))
            If nuevoId Is Nothing Then
                _cacheIdMaestraPorValor(claveCache) = DBNull.Value
                Return False
            End If

            _cacheIdMaestraPorValor(claveCache) = nuevoId
            valorIdAlineado = nuevoId
            Return True
        Catch
            _cacheIdMaestraPorValor(claveCache) = DBNull.Value
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Name-based fallback used when the column type is unknown. True means write the ID from the
    ''' ID table. The first rule that fires wins.
    ''' </summary>
    Private Shared Function DebeUsarValorResueltoTablaIdsEnDestino(dest As LorneRelMapeoCampoDestino,
                                                                   colLecturaDestino As String,
                                                                   colTablaIds As String) As Boolean
        Dim columnaDestino = (If(colLecturaDestino, "")).Trim()
        Dim columnaIdsOrigen = (If(colTablaIds, "")).Trim()
        If columnaDestino.Length = 0 OrElse columnaIdsOrigen.Length = 0 Then Return False

        ' Caso normal CSV -> campo ID destino: siempre número.
        If dest IsNot Nothing AndAlso dest.TipoDato = LorneRelTipoDatoCampo.Fecha Then
            ' Los valores de tabla_ids del origen son numeros, pero en el destino deben formatearse como fecha.
            Return True
        End If
        ' Any ID-style destination name (id or id_...) takes the numeric ID, whatever the ID-table
        ' column is called.
        If EsNombreColumnaId(columnaDestino) Then Return True
        If EsNombreColumnaId(columnaDestino) AndAlso EsNombreColumnaId(columnaIdsOrigen) Then
            ' Los valores de tabla_ids del origen son numeros, en el destino los ID.
            Return True
        End If

        ' Recalculate/N comparación: si entra en cualquier columna de comparación
        ' (ID o NO ID), convertimos a numero. Así quedan homogéneos aunque difieran
        ' tipos (varchar/int) entre destino, tabla de ids y maestras.
        If dest IsNot Nothing Then
            ' Applies when the destination is the mapping's own ID column and that column is
            ' ID-named, or when it is one of the mapping's auxiliary destination keys.
            If String.Equals(columnaDestino, (If(dest.CampoId, "")).Trim(), StringComparison.OrdinalIgnoreCase) Then
                If EsNombreColumnaId(dest.CampoId) Then Return True
            End If
            If dest.ClavesDestinoAuxiliares IsNot Nothing AndAlso dest.ClavesDestinoAuxiliares.Any(Function(x) String.Equals(columnaDestino, (If(x, "")).Trim(), StringComparison.OrdinalIgnoreCase)) Then
                Return True
            End If
        End If

        ' Salvaguarda para requisito funcional punto 16:
        ' el soldador de producción se alimenta desde tablas_ids.soldador1.
        If String.Equals(columnaDestino, "soldador1", StringComparison.OrdinalIgnoreCase) Then Return True

        ' Anything else keeps the read text value.
        Return False
    End Function

End Class
