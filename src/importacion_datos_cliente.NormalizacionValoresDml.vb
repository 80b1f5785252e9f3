' Normalizes, compares and filters the values of proposed DML operations built from imported
' client data before they reach MySQL tables. Column-name rules map a source column to candidate
' id columns, which TryObtenerValorDesdeTablaIds reads from the DataTable's "ids__"-prefixed
' columns so that AplicarClavePreferenteOperacionPorTabla can set the operation's key.
' HayDiferenciasConBd compares each non-key value with the stored row through one shared text
' normalization. For inserts, values are normalized per column and filtered by name, table
' existence and emptiness. The audit values that CompletarColumnasAuditoriaObligatoriasInsertDml
' adds only appear in ListaColumnasInsertEjecutables when it runs first.
Imports MySqlConnector
Imports System.Globalization
Imports System.Text.RegularExpressions

Partial Public Class importacion_datos_cliente

    ' ===== MICROGESTIÓN: tablas wm_* =====

    ''' <summary>
    ''' Devuelve una lista de candidatos a nombre de columna para localizar un ID observado en el origen.
    '''
    ''' Reglas:
    '''   - "id_X" → ["X"]   (ej. id_empresa_cliente → empresa_cliente)
    '''   - "cod_X" → ["id_X"]   (ej. cod_segmento → id_segmento)
    '''   - "material" → ["id_material", "id_materiales"]
    '''   - "cod_empleado" o columnas con "soldador": ["id_empleado", "id_soldador", "id_soldador1"]
    '''   - "cod_especificacion", "schedule", "tipo_union", "diametro", "espesor": sus id_ correspondientes
    ''' Deduplica preservando el orden (primero los candidatos más probables).
    '''</summary>
    Private Shared Function ObtenerCandidatosColumnaIdsPreferente(columnaTablaIds As String) As List(Of String)
        Dim candidatos As New List(Of String)
        ' A null name is treated as empty, and an empty name yields an empty list rather than
        ' Nothing.
        Dim col = If(columnaTablaIds, "").Trim()
        If col.Length = 0 Then Return candidatos
        If col.StartsWith("id_", StringComparison.OrdinalIgnoreCase) Then
            ' The suffix keeps its original casing, so "ID_Tramo" yields "Tramo".
            candidatos.Add(col.Substring("id_".Length))
        End If
        If col.StartsWith("cod_", StringComparison.OrdinalIgnoreCase) Then
            candidatos.Add("id_" & col.Substring("cod_".Length))
        End If
        If String.Equals(col, "material", StringComparison.OrdinalIgnoreCase) Then
            candidatos.Add("id_material")
            candidatos.Add("id_materiales")
        End If
        If String.Equals(col, "cod_empleado", StringComparison.OrdinalIgnoreCase) OrElse
           col.IndexOf("soldador", StringComparison.OrdinalIgnoreCase) >= 0 Then
            candidatos.Add("id_empleado")
            candidatos.Add("id_soldador")
            candidatos.Add("id_soldador1")
        End If
        If String.Equals(col, "cod_especificacion", StringComparison.OrdinalIgnoreCase) Then
            candidatos.Add("id_especificacion")
        End If
        If String.Equals(col, "schedule", StringComparison.OrdinalIgnoreCase) Then
            candidatos.Add("id_schedule")
        End If
        If String.Equals(col, "tipo_union", StringComparison.OrdinalIgnoreCase) Then
            candidatos.Add("id_tipo_union")
            candidatos.Add("id_tipo_uniones")
        End If
        If String.Equals(col, "diametro", StringComparison.OrdinalIgnoreCase) Then
            candidatos.Add("id_diametro")
            candidatos.Add("id_diametros")
        End If
        If String.Equals(col, "espesor", StringComparison.OrdinalIgnoreCase) Then
            candidatos.Add("id_espesor")
            candidatos.Add("id_espesores")
        End If
        ' Distinct keeps the first occurrence, so the "cod_soldador" example ends as id_soldador,
        ' id_empleado, id_soldador1, with earlier rules ranking higher.
        Return candidatos.Distinct(StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ''' <summary>
    ''' Convierte marcadores típicos de "celda sin dato" (vacío, NA, N/A, NULL, -) en Nothing.
    ''' </summary>
    Private Shared Function NormalizarValorFechaImportacion(valor As Object) As Object
        ' Marker text is compared after trimming and ignoring case, so " n/a " also becomes
        ' Nothing.
        If valor Is Nothing OrElse valor Is DBNull.Value Then Return Nothing
        Dim s = Convert.ToString(valor, CultureInfo.InvariantCulture)
        If String.IsNullOrWhiteSpace(s) Then Return Nothing
        Dim t = s.Trim()
        If String.Equals(t, "NA", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(t, "N/A", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(t, "NULL", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(t, "-", StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        End If
        ' Values that are not markers come back as the original object, untrimmed and unconverted.
        Return valor
    End Function

    Private Shared Function EsValorNumericoCompatibleId(valor As Object) As Boolean
        If valor Is Nothing OrElse valor Is DBNull.Value Then Return False
        ' Any integral type counts, whatever its sign or magnitude.
        If TypeOf valor Is Byte OrElse TypeOf valor Is Short OrElse TypeOf valor Is Integer OrElse TypeOf valor Is Long Then
            Return True
        End If
        ' Floating types are accepted even when they have a fraction, so 2.5 returns True.
        If TypeOf valor Is Decimal OrElse TypeOf valor Is Double OrElse TypeOf valor Is Single Then
            Return True
        End If

        Dim s = Convert.ToString(valor, CultureInfo.InvariantCulture)
        If String.IsNullOrWhiteSpace(s) Then Return False
        Dim d As Long
        ' Text must parse as a whole Int64 under NumberStyles.Integer: "42", " 42 " and "-3" pass,
        ' while "4.0", "1e3" and values beyond the Int64 range fail.
        Return Long.TryParse(s.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, d)
    End Function

    ''' <summary>True si la columna destino es un id (o equivalente) obligatorio en la tabla destino.</summary>
    Private Shared Function EsColumnaDestinoIdObligatoria(tablaDestino As String, columnaDestino As String) As Boolean
        ' Both names are lowercased so that they can be compared with the lowercase literals
        ' below.
        Dim td = (If(tablaDestino, "")).Trim().ToLowerInvariant()
        Dim cd = (If(columnaDestino, "")).Trim().ToLowerInvariant()
        If td.Length = 0 OrElse cd.Length = 0 Then Return False
        ' Any name that EsNombreColumnaId accepts counts as mandatory in every table.
        If EsNombreColumnaId(cd) Then Return True
        If td = "gstpr_wm_datos_produccion_union" AndAlso cd = "soldador1" Then Return True
        ' In this table the reference columns count as mandatory in both their id_ and their code
        ' forms.
        If td = "gstpr_wm_datos_caracteristicas_union_generales" Then
            If cd = "id_especificacion" OrElse cd = "id_material" OrElse cd = "cod_especificacion" OrElse
               cd = "material" OrElse cd = "schedule" OrElse cd = "tipo_union" OrElse
               cd = "diametro" OrElse cd = "espesor" Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' True si el campo es código maestro de uniones, tramos o isométricos. No renombrar automáticamente por heurística.
    ''' </summary>
    Private Shared Function EsColumnaCodigoMaestroNoRenombrable(tablaDestino As String, columnaDestino As String) As Boolean
        Dim td = (If(tablaDestino, "")).Trim().ToLowerInvariant()
        Dim cd = (If(columnaDestino, "")).Trim().ToLowerInvariant()
        If td.Length = 0 OrElse cd.Length = 0 Then Return False
        ' Exactly three table/column pairs are master codes. HayDiferenciasConBd skips them, and
        ' so does the column list when keys are excluded.
        If td = TablaWmUniones AndAlso cd = "cod_union" Then Return True
        If td = TablaWmTramos AndAlso cd = "cod_tramo" Then Return True
        If td = TablaWmIsometricos AndAlso cd = "cod_isometrico" Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Según la tabla destino, toma la columna compañera de id (unión, tramo o isométrico) desde las columnas
    ''' "ids__" del DataTable y, si tiene valor, la usa como clave de la operación.
    ''' </summary>
    Private Sub AplicarClavePreferenteOperacionPorTabla(op As LorneRelOperacionDmlPropuesta, dt As DataTable, row As DataRow)
        If op IsNot Nothing AndAlso op.ColumnasValores IsNot Nothing AndAlso dt IsNot Nothing AndAlso row IsNot Nothing Then
            Dim tabla = (If(op.TablaDestino, "")).Trim().ToLowerInvariant()
            Dim colClave = ""
            ' Tables not listed leave colClave empty, and the operation stays untouched.
            Select Case tabla
                Case TablaWmUniones
                    colClave = ColCompaneroIdUnion
                Case TablaWmTramos
                    colClave = "id_tramo"
                Case TablaWmIsometricos
                    colClave = "id_isometrico"
                Case "gstpr_wm_datos_produccion_union", "gstpr_wm_datos_produccion"
                    colClave = ColCompaneroIdUnion
                Case "gstpr_wm_datos_caracteristicas_union_generales", "gstpr_wm_caracteristicas_uniones_generales"
                    colClave = ColCompaneroIdUnion
            End Select
            If colClave.Length <> 0 Then
                Dim valor As Object = Nothing
                ' When a value is found, the same value becomes a column value and a ClavesWhere
                ' entry, and its column becomes ColumnaClaveTabla. EsColumnaSoloClave then reports
                ' it as a key, and DebeIncluirColumnaEnInsertDml keeps it. When no ids__ column
                ' has a value, nothing on op changes.
                If TryObtenerValorDesdeTablaIds(dt, row, colClave, valor) Then
                    op.ColumnasValores(colClave) = valor
                    op.ClavesWhere(colClave) = valor
                    op.ColumnaClaveTabla = colClave
                End If
            End If
        End If
    End Sub

    Private Function TryObtenerValorDesdeTablaIds(dt As DataTable, row As DataRow, colBase As String, ByRef valor As Object) As Boolean
        valor = Nothing
        If dt Is Nothing OrElse row Is Nothing OrElse String.IsNullOrWhiteSpace(colBase) Then Return False
        ' colBase is tried before its derived candidates: for "id_tramo" the lookup order is
        ' "ids__id_tramo", then "ids__tramo".
        Dim candidatos As New List(Of String)
        candidatos.Add(colBase)
        candidatos.AddRange(ObtenerCandidatosColumnaIdsPreferente(colBase))
        For Each nombre In candidatos.Distinct(StringComparer.OrdinalIgnoreCase)
            Dim colIds = "ids__" & nombre
            ' Candidates with no matching ids__ column are skipped silently.
            If dt.Columns.Contains(colIds) Then
                Dim v As Object = row(colIds)
                ' Null and DBNull cells move on to the next candidate. An empty string counts as a
                ' value and is returned.
                If v IsNot Nothing AndAlso v IsNot DBNull.Value Then
                    valor = v
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    Private Shared Function EsIdentificadorSqlSeguro(nombre As String) As Boolean
        If String.IsNullOrEmpty(nombre) Then Return False
        ' The name must start with a letter or underscore and then hold only ASCII letters, digits
        ' and underscores: "id_union" passes, while "2col", "f-crear" and "tabla.col" fail.
        Return Regex.IsMatch(nombre, "^[a-zA-Z_][a-zA-Z0-9_]*$", RegexOptions.CultureInvariant)
    End Function

    ''' <summary>
    ''' True si algún valor a importar difiere del que hay en la BD (sin contar la clave ni los códigos maestros).
    ''' </summary>
    Private Shared Function HayDiferenciasConBd(op As LorneRelOperacionDmlPropuesta, rdr As MySqlDataReader, columnaClave As String) As Boolean
        ' The reader overload does not check op for Nothing, so callers must pass an operation
        ' with values.
        For Each kv In op.ColumnasValores
            If String.Equals(kv.Key, columnaClave, StringComparison.OrdinalIgnoreCase) Then Continue For
            If EsColumnaCodigoMaestroNoRenombrable(op.TablaDestino, kv.Key) Then Continue For
            Dim idx = OrdinalColumnaReader(rdr, kv.Key)
            ' Columns that are missing from the reader's result set are ignored, so they never
            ' count as a difference.
            If idx < 0 Then Continue For
            ' The method returns on the first non-equivalent value, so later columns are not
            ' checked.
            If ValoresImportacionEquivalentes(rdr.GetValue(idx), kv.Value) = False Then Return True
        Next
        Return False
    End Function

    Private Shared Function HayDiferenciasConBd(op As LorneRelOperacionDmlPropuesta, valoresBd As Dictionary(Of String, Object), columnaClave As String) As Boolean
        If op Is Nothing OrElse op.ColumnasValores Is Nothing Then Return False
        ' When there are no stored values at all, the operation counts as different.
        If valoresBd Is Nothing Then Return True
        For Each kv In op.ColumnasValores
            If String.Equals(kv.Key, columnaClave, StringComparison.OrdinalIgnoreCase) Then Continue For
            If EsColumnaCodigoMaestroNoRenombrable(op.TablaDestino, kv.Key) Then Continue For
            Dim valorBd As Object = Nothing
            ' Keys absent from valoresBd are ignored; whether this lookup ignores case depends on
            ' the comparer of the dictionary the caller built.
            If valoresBd.TryGetValue(kv.Key, valorBd) Then
                If ValoresImportacionEquivalentes(valorBd, kv.Value) = False Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    Private Shared Function OrdinalColumnaReader(rdr As MySqlDataReader, nombreColumna As String) As Integer
        ' A linear case-insensitive scan that returns the first match, or -1. It runs once per
        ' value, so cost grows with the number of columns times the number of values.
        For i = 0 To rdr.FieldCount - 1
            If String.Equals(rdr.GetName(i), nombreColumna, StringComparison.OrdinalIgnoreCase) Then
                Return i
            End If
        Next
        Return -1
    End Function

    Private Shared Function ValoresImportacionEquivalentes(valorBd As Object, valorArchivo As Object) As Boolean
        ' Both sides become canonical text and are compared ordinally, so Nothing, DBNull, "" and
        ' "   " all count as equal, and an Int64 5 from the database equals "5" from the file.
        Return String.Equals(
            NormalizarValorImportacion(valorBd),
            NormalizarValorImportacion(valorArchivo),
            StringComparison.Ordinal)
    End Function

    Private Shared Function EsValorVacioImportacionDml(valor As Object) As Boolean
        ' Only null, DBNull and blank strings count as empty; 0, False and an empty byte array do
        ' not.
        If valor Is Nothing OrElse TypeOf valor Is DBNull Then Return True
        If TypeOf valor Is String Then Return String.IsNullOrWhiteSpace(CStr(valor))
        Return False
    End Function

    Private Function DebeIncluirColumnaEnInsertDml(op As LorneRelOperacionDmlPropuesta, nombreColumna As String, valorNorm As Object, trans As MySqlTransaction) As Boolean
        If op Is Nothing OrElse String.IsNullOrWhiteSpace(nombreColumna) Then Return False
        ' Names that fail the identifier check are never included, whatever their value.
        If Not EsIdentificadorSqlSeguro(nombreColumna) Then Return False
        Dim tabla = (If(op.TablaDestino, "")).Trim()
        If tabla.Length = 0 OrElse Not EsIdentificadorSqlSeguro(tabla) Then Return False
        ' The column must exist in the target table of the current schema, checked within the
        ' given transaction.
        If Not ExisteColumnaEnTabla(EsquemaActual(), tabla, nombreColumna, trans) Then Return False
        ' Key columns are included even when their value is empty.
        If String.Equals(nombreColumna, op.ColumnaClaveTabla, StringComparison.OrdinalIgnoreCase) OrElse EsColumnaSoloClave(op, nombreColumna) Then
            Return True
        End If
        If EsColumnaDestinoIdObligatoria(tabla, nombreColumna) AndAlso Not EsValorVacioImportacionDml(valorNorm) Then
            Return True
        End If
        ' Every other column, mandatory id or not, is included only when its normalized value is
        ' not empty. Because NormalizarValorParametroInsert turns blank text into DBNull, a blank
        ' cell drops the column from the insert.
        Return Not EsValorVacioImportacionDml(valorNorm) AndAlso valorNorm IsNot Nothing AndAlso Not TypeOf valorNorm Is DBNull
    End Function

    Private Shared Function NormalizarValorImportacion(o As Object) As String
        ' Null and DBNull become "", which makes them equal to blank text after trimming.
        If o Is Nothing OrElse TypeOf o Is DBNull Then Return ""
        ' Only the date part is kept, so two values on the same day compare equal whatever their
        ' times.
        If TypeOf o Is DateTime Then Return DirectCast(o, DateTime).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        If TypeOf o Is Long OrElse TypeOf o Is Integer OrElse TypeOf o Is Short OrElse TypeOf o Is Byte Then
            ' Every integral type goes through Int64, so a Short 7 and a Long 7 both give "7".
            Return Convert.ToInt64(o, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
        End If
        If TypeOf o Is Decimal OrElse TypeOf o Is Double OrElse TypeOf o Is Single Then
            ' Floating values go through Decimal; a Double or Single outside the Decimal range
            ' makes Convert.ToDecimal throw OverflowException.
            Return Convert.ToDecimal(o, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
        End If
        ' Booleans become "1" or "0", so True matches a stored numeric 1.
        If TypeOf o Is Boolean Then Return If(CBool(o), "1", "0")

        Dim txt = (Convert.ToString(o, CultureInfo.InvariantCulture) & "").Trim()
        If txt.Length > 0 Then
            Dim dt As DateTime
            ' Exact formats from FormatosFechaImportacionEquivalencia are tried with the invariant
            ' culture, then with es-ES, and finally a general invariant parse is tried.
            If DateTime.TryParseExact(txt, FormatosFechaImportacionEquivalencia, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, dt) _
               OrElse DateTime.TryParseExact(txt, FormatosFechaImportacionEquivalencia, CultureInfo.GetCultureInfo("es-ES"), DateTimeStyles.AllowWhiteSpaces, dt) _
               OrElse DateTime.TryParse(txt, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, dt) Then
                ' Any parsed text date is reduced to yyyy-MM-dd, which lets it match a DateTime
                ' value from the database.
                Return dt.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            End If
        End If
        ' Text that is not a date is returned trimmed but with its case unchanged, so "abc" and
        ' "ABC" differ.
        Return txt
    End Function

    Private Shared Function ObjetoSqlParam(o As Object) As Object
        ' Maps Nothing and DBNull to DBNull.Value, and passes every other object through
        ' unchanged.
        If o Is Nothing OrElse TypeOf o Is DBNull Then Return DBNull.Value
        Return o
    End Function

    ''' <summary>
    ''' Convierte valores típicos de UI/archivo a tipos comunes de conector ADO.NET.
    ''' Mantiene null->DBNull y cubre tipos complejos como Guid/char/TimeSpan/DateTimeOffset/enums.
    ''' </summary>
    Private Shared Function NormalizarValorParametroAdo(valor As Object) As Object
        If valor Is Nothing OrElse TypeOf valor Is DBNull Then Return DBNull.Value
        ' The type checks run in order, and the first match wins. Byte arrays, DateTime and
        ' Boolean pass through unchanged.
        If TypeOf valor Is Byte() Then Return DirectCast(valor, Byte())
        If TypeOf valor Is DateTime Then Return DirectCast(valor, DateTime)
        If TypeOf valor Is Boolean Then Return DirectCast(valor, Boolean)
        ' A Guid is sent as its default string form.
        If TypeOf valor Is Guid Then Return DirectCast(valor, Guid).ToString()
        If TypeOf valor Is Char Then Return valor.ToString()
        ' Taking .DateTime keeps the clock value and drops the offset.
        If TypeOf valor Is DateTimeOffset Then Return DirectCast(valor, DateTimeOffset).DateTime
        If TypeOf valor Is TimeSpan Then Return DirectCast(valor, TimeSpan).ToString()
        ' An enum becomes its Int32 value; an enum whose underlying value does not fit Int32
        ' throws OverflowException.
        If valor.GetType().IsEnum Then Return Convert.ToInt32(valor, CultureInfo.InvariantCulture)
        If TypeOf valor Is SByte OrElse TypeOf valor Is Byte OrElse TypeOf valor Is Short OrElse TypeOf valor Is UShort OrElse
           TypeOf valor Is Integer OrElse TypeOf valor Is UInteger OrElse TypeOf valor Is Long Then
            ' Every signed integral type, and the unsigned ones that fit, widens to Int64.
            Return Convert.ToInt64(valor, CultureInfo.InvariantCulture)
        End If
        If TypeOf valor Is ULong OrElse TypeOf valor Is Decimal OrElse TypeOf valor Is Double OrElse TypeOf valor Is Single Then
            ' ULong goes to Decimal because it can exceed Int64; floating types also go to Decimal
            ' and can overflow as above.
            Return Convert.ToDecimal(valor, CultureInfo.InvariantCulture)
        End If

        If TypeOf valor Is String Then
            Return LorneRelConversionValores.ValorAlmacenableUtf8Mb4(CStr(valor))
        End If

        Dim txt As String = Nothing
        ' Types that Convert.ToString cannot handle fall back to their own ToString.
        Try
            txt = Convert.ToString(valor, CultureInfo.InvariantCulture)
        Catch ex As Exception
            txt = valor.ToString()
        End Try
        If txt Is Nothing Then Return DBNull.Value
        Return LorneRelConversionValores.ValorAlmacenableUtf8Mb4(txt)
    End Function

    Private Shared Function EsNombreColumnaFechaProbable(nombreColumna As String) As Boolean
        Dim n = (If(nombreColumna, "")).Trim().ToLowerInvariant()
        If n.Length = 0 Then Return False
        ' The match works on substrings, so "f_crear", "fecha_soldadura" and any name containing
        ' "date" all count as date columns.
        If n.StartsWith("f_", StringComparison.OrdinalIgnoreCase) Then Return True
        If n.Contains("fecha") Then Return True
        If n.Contains("date") Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Normaliza el valor de inserción de textos.
    ''' Si llega texto vacío, o marcadores NA en una columna de fecha probable, inserta NULL y no revienta el DML.
    ''' </summary>
    Private Shared Function NormalizarValorParametroInsert(nombreColumna As String, valor As Object) As Object
        ' Null and DBNull become DBNull.Value for the parameter.
        If valor Is Nothing OrElse TypeOf valor Is DBNull Then Return DBNull.Value

        ' Only strings are normalized here; values of every other type are returned unchanged.
        If TypeOf valor Is String Then
            Dim txt = (Convert.ToString(valor, CultureInfo.InvariantCulture) & "").Trim()
            ' Blank text becomes NULL rather than an empty string.
            If txt.Length = 0 Then Return DBNull.Value

            ' Missing-data markers become NULL only in probable date columns; elsewhere "N/A" is
            ' kept as text.
            If EsNombreColumnaFechaProbable(nombreColumna) Then
                If String.Equals(txt, "NA", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(txt, "N/A", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(txt, "NULL", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(txt, "-", StringComparison.OrdinalIgnoreCase) Then
                    Return DBNull.Value
                End If

                Dim dNow As Date
                ' Formats are tried in order and the first match wins, so slashed text is read day
                ' first. MMM uses the invariant English month abbreviations, as in "05-Mar-24".
                For Each fmt In {"yyyy-MM-dd", "dd/MM/yyyy", "dd-MM-yyyy", "dd-MMM-yyyy", "dd-MMM-yy"}
                    If DateTime.TryParseExact(txt, fmt, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, dNow) Then
                        Return dNow
                    End If
                Next
                ' The general invariant parse catches remaining date shapes, such as ones that
                ' carry a time.
                If DateTime.TryParse(txt, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, dNow) Then
                    Return dNow
                End If
            End If
            ' Date text that cannot be parsed, and all text in other columns, is trimmed and then
            ' passed to ValorAlmacenableUtf8Mb4.
            Return LorneRelConversionValores.ValorAlmacenableUtf8Mb4(txt)
        End If

        Return valor
    End Function

    Private Shared Function EsColumnaSoloClave(op As LorneRelOperacionDmlPropuesta, nombreColumna As String) As Boolean
        If op Is Nothing OrElse String.IsNullOrEmpty(nombreColumna) Then Return False
        ' The key column and every ClavesWhere key count, compared without regard to case.
        If String.Equals(nombreColumna, op.ColumnaClaveTabla, StringComparison.OrdinalIgnoreCase) Then Return True
        If op.ClavesWhere Is Nothing Then Return False
        For Each k In op.ClavesWhere.Keys
            If String.Equals(nombreColumna, k, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>Columnas de valores con nombre SQL válido, en orden alfabético ordinal; con excluirClaves quita claves y códigos maestros.</summary>
    Private Shared Function ListaColumnasValoresValidasOrdenadas(op As LorneRelOperacionDmlPropuesta, excluirClaves As Boolean) As List(Of String)
        Dim r As New List(Of String)
        If op?.ColumnasValores Is Nothing OrElse op.ColumnasValores.Count = 0 Then Return r
        Dim cols As New List(Of String)(op.ColumnasValores.Keys)
        ' Sorting makes the column order independent of the order the dictionary was filled in.
        cols.Sort(StringComparer.OrdinalIgnoreCase)
        For Each col In cols
            ' Columns with names that fail the identifier check are dropped silently.
            If Not EsIdentificadorSqlSeguro(col) Then Continue For
            If excluirClaves AndAlso EsColumnaSoloClave(op, col) Then Continue For
            ' With excluirClaves, both key columns and master code columns are removed.
            If excluirClaves AndAlso EsColumnaCodigoMaestroNoRenombrable(op.TablaDestino, col) Then Continue For
            r.Add(col)
        Next
        Return r
    End Function

    Private Function ListaColumnasInsertEjecutables(op As LorneRelOperacionDmlPropuesta, trans As MySqlTransaction) As List(Of String)
        ' Keys are kept here, because an insert needs them.
        Dim columnas = ListaColumnasValoresValidasOrdenadas(op, excluirClaves:=False)
        Dim resultado As New List(Of String)

        For Each col In columnas
            Dim valorRaw As Object = Nothing
            If op.ColumnasValores IsNot Nothing Then op.ColumnasValores.TryGetValue(col, valorRaw)
            ' The decision uses the normalized value: "N/A" in "f_alta" becomes DBNull and the
            ' column is left out, while "N/A" in a column that is not a date stays as text and is
            ' included.
            Dim valorNormalizado = NormalizarValorParametroInsert(col, valorRaw)
            ' Each column makes its own ExisteColumnaEnTabla call within the transaction.
            If DebeIncluirColumnaEnInsertDml(op, col, valorNormalizado, trans) Then
                resultado.Add(col)
            End If
        Next

        Return resultado
    End Function

    Private Sub CompletarColumnasAuditoriaObligatoriasInsertDml(op As LorneRelOperacionDmlPropuesta, trans As MySqlTransaction)
        If op Is Nothing OrElse String.IsNullOrWhiteSpace(op.TablaDestino) Then Return
        ' A missing dictionary is created case-insensitive, so "F_CREAR" and "f_crear" share one
        ' entry.
        If op.ColumnasValores Is Nothing Then
            op.ColumnasValores = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        End If

        Dim esquema = EsquemaActual()
        Dim tabla = op.TablaDestino.Trim()
        ' A table name that fails the identifier check means no audit values are added.
        If Not EsIdentificadorSqlSeguro(tabla) Then Return

        ' f_crear gets the local DateTime.Now only when the column exists and the value is missing
        ' or blank; a value already supplied is kept.
        If ExisteColumnaEnTabla(esquema, tabla, "f_crear", trans) Then
            Dim rawFCrear As Object = Nothing
            If Not op.ColumnasValores.TryGetValue("f_crear", rawFCrear) OrElse EsValorVacioImportacionDml(rawFCrear) Then
                op.ColumnasValores("f_crear") = DateTime.Now
            End If
        End If

        If ExisteColumnaEnTabla(esquema, tabla, "e_crear", trans) Then
            Dim rawECrear As Object = Nothing
            ' e_crear is filled under the same rule, using the importing user's id.
            If Not op.ColumnasValores.TryGetValue("e_crear", rawECrear) OrElse EsValorVacioImportacionDml(rawECrear) Then
                op.ColumnasValores("e_crear") = ResolverECrearImportadorDml()
            End If
        End If
    End Sub

    Private Function ResolverECrearImportadorDml() As Integer
        ' Concatenating with "" turns a Nothing _auth_id into an empty string.
        Dim authIdTxt = (_auth_id & "").Trim()
        Dim idExt As Integer
        ' Only a positive Int32 is accepted: "17" gives 17, while "0", "-3", "abc" or an empty
        ' value give 0.
        If authIdTxt.Length > 0 AndAlso Integer.TryParse(authIdTxt, NumberStyles.Integer, CultureInfo.InvariantCulture, idExt) AndAlso idExt > 0 Then
            Return idExt
        End If
        Return 0
    End Function

#Region "Control de Bloqueo por otro importador o por el usuario sin delegación/gestión sobre el cliente"
#End Region
End Class
