' Resolves the active import file type (a code such as WDUMP, SDUMP or FJDUMP, defaulting to
' WDUMP) and the per-asunto control table names built from it. The type code in
' CodTipoFicheroImportacion is turned into a catalogue id cached in _idTipoFicheroImportacion, and
' that id filters file listings and dictionary queries. ObtenerCodigoAsuntoParaNombres sets
' _codigoAsuntoNombresFallido, which its callers read immediately afterwards to tell a failed read
' from an empty code. The derived table names are cached, with legacy names used as a fallback.
' Other methods validate or activate a file id for the session and build unique SQL column aliases
' for the ids table.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports System.Text.RegularExpressions
Imports MySqlConnector

Partial Public Class importacion_datos_cliente

    ''' <summary>
    ''' Reads DATA_TYPE from information_schema and returns True only when it is exactly "date"
    ''' after trimming and lowercasing, so datetime or timestamp columns give False. A column that
    ''' does not exist gives no row and also returns False.
    ''' </summary>
    Private Function EsTipoColumnaDate(esquema As String, tabla As String, columna As String, trans As MySqlTransaction) As Boolean
        Using cmd As MySqlCommand = CrearComando(
                "SELECT DATA_TYPE FROM information_schema.COLUMNS " &
                "WHERE TABLE_SCHEMA=@s AND TABLE_NAME=@t AND COLUMN_NAME=@c LIMIT 1", trans)
            cmd.Parameters.AddWithValue("@s", esquema)
            cmd.Parameters.AddWithValue("@t", tabla)
            cmd.Parameters.AddWithValue("@c", columna)
            Dim obj As Object = cmd.ExecuteScalar()
            If obj Is Nothing OrElse obj Is DBNull.Value Then Return False
            Dim tipo As String = Convert.ToString(obj, System.Globalization.CultureInfo.InvariantCulture).Trim().ToLowerInvariant()
            Return tipo = "date"
        End Using
    End Function


    ''' <summary>
    ''' Set again on every call to ObtenerCodigoAsuntoParaNombres. It must be read straight after
    ''' that call, because the next call overwrites it.
    ''' </summary>
    Private _codigoAsuntoNombresFallido As Boolean

    ''' <summary>Código legible del asunto (columna asunto) para nombres de tablas de control (sin tocar nombres reales).</summary>
    Private Function ObtenerCodigoAsuntoParaNombres(Optional trans As MySqlTransaction = Nothing) As String
        ' The flag is reset first so it reflects only the outcome of this call.
        Dim resultado As String = ""
        _codigoAsuntoNombresFallido = False
        Try
            _cnx.AbrirConexion(True)
            Dim sql As String = "SELECT `asunto` FROM `asuntos` WHERE `id_asunto` = @a LIMIT 1"
            Using cmd As MySqlCommand = CrearComando(sql, trans)
                cmd.Parameters.AddWithValue("@a", _asunto)
                Dim obj As Object = cmd.ExecuteScalar()
                ' A missing asunto row or a NULL code returns "" without setting the failure flag.
                ' The caller then falls back to the numeric id instead of failing.
                If obj IsNot Nothing AndAlso obj IsNot DBNull.Value Then
                    resultado = Convert.ToString(obj, System.Globalization.CultureInfo.InvariantCulture).Trim()
                End If
            End Using
        Catch
            ' Any error gives "" and marks the lookup as failed for the caller.
            resultado = ""
            _codigoAsuntoNombresFallido = True
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Builds the "_&lt;type&gt;" suffix for control table names. For the code " SDUMP", the
    ''' sanitiser receives "sdump". An empty code is treated as WDUMP, and an empty sanitised result
    ''' becomes "wdump".
    ''' </summary>
    Private Function ObtenerSufijoTablasPorTipoFichero() As String
        Dim cod As String = CodTipoFicheroImportacion
        If String.IsNullOrWhiteSpace(cod) Then cod = "WDUMP"
        Dim s As String = SanearNombreTablaControlImportacion(cod.Trim().ToLowerInvariant())
        If String.IsNullOrWhiteSpace(s) Then s = "wdump"
        Return "_" & s
    End Function

    ''' <summary>
    ''' When there is no current schema, this returns False, so callers behave as if the dictionary
    ''' table had no type column.
    ''' </summary>
    Private Function DiccionarioTieneColumnaTipoFichero(trans As MySqlTransaction) As Boolean
        Dim esquema As String = EsquemaActual()
        Return Not String.IsNullOrEmpty(esquema) AndAlso
               ExisteColumnaEnTabla(esquema, TablaCampos, ColTipoFichero, trans)
    End Function

    ''' <summary>
    ''' Lets the code run against file tables that have no type column; callers then treat every
    ''' file as WDUMP or skip type filtering.
    ''' </summary>
    Private Function FicherosTieneColumnaTipoFichero(trans As MySqlTransaction) As Boolean
        Dim esquema As String = EsquemaActual()
        Return Not String.IsNullOrEmpty(esquema) AndAlso
               ExisteColumnaEnTabla(esquema, TablaFichero, ColTipoFichero, trans)
    End Function

    Private Function ObtenerIdTipoFicheroImportacion(Optional trans As MySqlTransaction = Nothing) As Integer
        ' Once a positive id is cached, it is returned without querying, even if
        ' CodTipoFicheroImportacion changes later.
        If _idTipoFicheroImportacion > 0 Then Return _idTipoFicheroImportacion
        Dim cod As String = CodTipoFicheroImportacion
        If String.IsNullOrWhiteSpace(cod) Then cod = "WDUMP"
        Try
            Dim sql As String = "SELECT `id_tipo_fichero` FROM `DodoM_import_tipos_fichero` " &
                                "WHERE UPPER(TRIM(`cod_tipo_fichero`)) = @c LIMIT 1"
            Using cmd As MySqlCommand = CrearComando(sql, trans)
                ' Both sides are trimmed and uppercased, so padding or casing in the catalogue
                ' does not stop a match.
                cmd.Parameters.AddWithValue("@c", cod.Trim().ToUpperInvariant())
                Dim obj As Object = cmd.ExecuteScalar()
                If obj IsNot Nothing AndAlso obj IsNot DBNull.Value Then
                    _idTipoFicheroImportacion = Convert.ToInt32(obj, System.Globalization.CultureInfo.InvariantCulture)
                    Return _idTipoFicheroImportacion
                End If
            End Using
        Catch
        End Try
        ' Zero means "unresolved" and is not cached as a success, so the next call queries again.
        ' Callers treat an id of zero or less as "apply no type filter".
        _idTipoFicheroImportacion = 0
        Return 0
    End Function

    ''' <summary>Tipo (cod_tipo_fichero) del fichero según dodoM_import_ficheros.id_tipo_fichero.</summary>
    Public Function ObtenerCodTipoFicheroPorIdFichero(idFichero As Long, Optional trans As MySqlTransaction = Nothing) As String
        ' A non-positive id gives "". If the file table has no type column, every file is reported
        ' as WDUMP.
        If idFichero <= 0 Then Return ""
        If Not FicherosTieneColumnaTipoFichero(trans) Then Return "WDUMP"
        Try
            Dim sql As String = "SELECT tf.`cod_tipo_fichero` FROM `dodoM_import_ficheros` f " &
                                "INNER JOIN `DodoM_import_tipos_fichero` tf ON tf.`id_tipo_fichero` = f.`id_tipo_fichero` " &
                                "WHERE f.`id_fichero_csv` = @id LIMIT 1"
            Using cmd As MySqlCommand = CrearComando(sql, trans)
                cmd.Parameters.AddWithValue("@id", idFichero)
                Dim obj As Object = cmd.ExecuteScalar()
                ' The code comes back trimmed and uppercased. A missing file, a type id absent
                ' from the catalogue (dropped by the inner join) or any error gives "".
                If obj IsNot Nothing AndAlso obj IsNot DBNull.Value Then
                    Return Convert.ToString(obj, System.Globalization.CultureInfo.InvariantCulture).Trim().ToUpperInvariant()
                End If
            End Using
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>Indica si el id_fichero pertenece al tipo de importación activo (WDUMP/SDUMP/FJDUMP).</summary>
    Public Function IdFicheroCompatibleConTipoImportacion(idFichero As Long, Optional trans As MySqlTransaction = Nothing) As Boolean
        If idFichero <= 0 Then Return False
        ' The check is lenient: a missing type column or an unresolvable type counts as
        ' compatible. Only a known type that differs, compared case-insensitively, returns False.
        If Not FicherosTieneColumnaTipoFichero(trans) Then Return True
        Dim tipoFichero As String = ObtenerCodTipoFicheroPorIdFichero(idFichero, trans)
        If String.IsNullOrWhiteSpace(tipoFichero) Then Return True
        Return String.Equals(tipoFichero, CodTipoFicheroImportacion, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Valida un id_fichero antes de fase 2 (tipo de importación activo).</summary>
    Public Function ValidarIdFicheroParaImportacion(idFichero As Long, Optional ByRef mensaje As String = Nothing) As Boolean
        ' On success mensaje stays Nothing; on failure it holds a readable reason.
        mensaje = Nothing
        If idFichero <= 0 Then
            mensaje = "id_fichero no válido."
            Return False
        End If
        If IdFicheroCompatibleConTipoImportacion(idFichero) Then Return True
        ' The type is looked up a second time only to build the message, with "?" shown when it
        ' cannot be resolved.
        Dim tipoFichero As String = ObtenerCodTipoFicheroPorIdFichero(idFichero)
        mensaje = "El fichero id=" & idFichero.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                  " es tipo " & If(String.IsNullOrWhiteSpace(tipoFichero), "?", tipoFichero) &
                  " y la importación activa es " & CodTipoFicheroImportacion & "."
        Return False
    End Function

    ''' <summary>Alinea CodTipoFicheroImportacion con el fichero elegido en la grid (sesión coherente).</summary>
    Public Sub SincronizarTipoFicheroImportacionDesdeIdFichero(idFichero As Long, Optional trans As MySqlTransaction = Nothing)
        If idFichero <= 0 Then Return
        Dim tipo As String = ObtenerCodTipoFicheroPorIdFichero(idFichero, trans)
        ' An unresolvable type leaves the current session type unchanged instead of blanking it.
        If Not String.IsNullOrWhiteSpace(tipo) Then
            CodTipoFicheroImportacion = tipo
        End If
    End Sub

    ''' <summary>
    ''' Returns up to 150 files of the current asunto, highest id first, optionally limited to the
    ''' active type. On error it returns whatever rows were read so far and sets UltimoError.
    ''' </summary>
    Public Function ListarFicherosImportacionAsunto(Optional soloTipoActivo As Boolean = True,
                                                    Optional trans As MySqlTransaction = Nothing) As DataTable
        Dim dt As New DataTable()
        ' The reader reads this column by ColDesgloseIdFichero, so that constant has to match the
        ' id_fichero alias in the SELECT.
        dt.Columns.Add(ColDesgloseIdFichero, GetType(Long))
        dt.Columns.Add("fichero", GetType(String))
        dt.Columns.Add("fecha", GetType(DateTime))
        dt.Columns.Add("estado", GetType(String))
        dt.Columns.Add("tipo_fichero", GetType(String))
        Try
            _cnx.AbrirConexion(True)
            Dim joinTipo As String = ""
            ' Without a type column, every row reports WDUMP. With one, the LEFT JOIN keeps files
            ' whose type id is null or missing from the catalogue, and these are reported as
            ' WDUMP.
            Dim selTipo As String = "'WDUMP' AS tipo_fichero"
            If FicherosTieneColumnaTipoFichero(trans) Then
                joinTipo = " LEFT JOIN `DodoM_import_tipos_fichero` tf ON tf.`id_tipo_fichero` = f.`id_tipo_fichero` "
                selTipo = "IFNULL(tf.`cod_tipo_fichero`, 'WDUMP') AS tipo_fichero"
            End If
            Dim sql As String =
                "SELECT f.`id_fichero_csv` AS id_fichero, f.`cod_fichero_csv` AS fichero, f.`f_crear` AS fecha, " &
                "IFNULL(f.`estado_fase1_staging`, '') AS estado, " & selTipo &
                " FROM `dodoM_import_ficheros` f " & joinTipo &
                "WHERE f.`id_asunto` = @a "
            ' The command starts with empty text because the WHERE clause may still gain the @t
            ' filter. The final SQL is assigned once the filter has been decided.
            Using cmd As MySqlCommand = CrearComando("", trans)
                cmd.Parameters.AddWithValue("@a", _asunto)
                If soloTipoActivo AndAlso FicherosTieneColumnaTipoFichero(trans) Then
                    Dim idTipo As Integer = ObtenerIdTipoFicheroImportacion(trans)
                    ' If the active type id cannot be resolved, no type filter is added and files
                    ' of all types are listed.
                    If idTipo > 0 Then
                        sql &= " AND f.`id_tipo_fichero` = @t "
                        cmd.Parameters.AddWithValue("@t", idTipo)
                    End If
                End If
                sql &= " ORDER BY f.`id_fichero_csv` DESC LIMIT 150"
                cmd.CommandText = sql
                Using rd As MySqlDataReader = cmd.ExecuteReader()
                    While rd.Read()
                        Dim row As DataRow = dt.NewRow()
                        row(ColDesgloseIdFichero) = Convert.ToInt64(rd(ColDesgloseIdFichero), System.Globalization.CultureInfo.InvariantCulture)
                        row("fichero") = If(rd.IsDBNull(rd.GetOrdinal("fichero")), "", Convert.ToString(rd("fichero"), System.Globalization.CultureInfo.InvariantCulture))
                        ' A NULL date becomes DateTime.MinValue, so the typed column never holds
                        ' DBNull.
                        row("fecha") = If(rd.IsDBNull(rd.GetOrdinal("fecha")), DateTime.MinValue, Convert.ToDateTime(rd("fecha"), System.Globalization.CultureInfo.InvariantCulture))
                        row("estado") = Convert.ToString(rd("estado"), System.Globalization.CultureInfo.InvariantCulture).Trim()
                        row("tipo_fichero") = Convert.ToString(rd("tipo_fichero"), System.Globalization.CultureInfo.InvariantCulture).Trim().ToUpperInvariant()
                        dt.Rows.Add(row)
                    End While
                End Using
            End Using
        Catch ex As Exception
            ' Errors are swallowed here; callers must check UltimoError to tell an empty result
            ' from a failure.
            UltimoError = ex.Message
        End Try
        Return dt
    End Function

    ''' <summary>Fija el fichero activo para fases posteriores (ej. fase 2) sin ejecutar fase 1.</summary>
    Public Function ActivarFicheroImportacionSesion(idFichero As Long,
                                                    Optional ByRef mensaje As String = Nothing) As Boolean
        ' Checks run in order: valid id, ownership by the current asunto, type sync, then staging
        ' row count. UltimoIdFichero is set only when every check passes.
        mensaje = Nothing
        If idFichero <= 0 Then
            mensaje = "id_fichero no válido."
            Return False
        End If
        If Not FilaFicheroExisteParaAsuntoYId(idFichero, Nothing) Then
            mensaje = "El id_fichero " & idFichero.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                      " no pertenece al asunto actual."
            Return False
        End If
        ' The session type is switched to the file's type before the count. It stays switched even
        ' if the count then finds no rows.
        SincronizarTipoFicheroImportacionDesdeIdFichero(idFichero)
        Dim nFilas As Integer = ContarFilasDesgloseParaFichero(idFichero, Nothing)
        If nFilas <= 0 Then
            mensaje = "El fichero id=" & idFichero.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                      " no tiene filas de staging. Ejecute fase 1 con el tipo correcto (WDUMP/SDUMP)."
            Return False
        End If
        UltimoIdFichero = idFichero
        mensaje = "Sesión activa: id_fichero=" & idFichero.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                  " (" & CodTipoFicheroImportacion & ", " & nFilas.ToString(System.Globalization.CultureInfo.InvariantCulture) & " filas staging)."
        Return True
    End Function

    Private Function SqlFiltroDiccionarioTipoFichero(cmd As MySqlCommand, trans As MySqlTransaction) As String
        If cmd Is Nothing OrElse Not DiccionarioTieneColumnaTipoFichero(trans) Then Return ""
        Dim idTipo As Integer = ObtenerIdTipoFicheroImportacion(trans)
        If idTipo <= 0 Then Return ""
        cmd.Parameters.AddWithValue("@idTipoFic", idTipo)
        Return " AND `id_tipo_fichero` = @idTipoFic"
    End Function

    ''' <summary>
    ''' Por tipo de fichero, nombres de columnas CSV para emparejar (paso 2).
    ''' SDUMP: ISO Number=0, Spool No.=1. FJDUMP: Commissioning Package=0, BT No.=1.
    ''' WDUMP: ISO Number=0, Weld No.=1.
    ''' </summary>
    Private Function ObtenerCamposClaveEmparejamientoImportacion() As String()
        ' SDUMP is checked first, then FJDUMP. Any other type, including WDUMP, gets the ISO
        ' Number/Weld No. pair.
        If EsTipoFicheroSdumpImportacion() Then
            Return New String() {"ISO Number", "Spool No."}
        End If
        If EsTipoFicheroFjdumpImportacion() Then
            Return New String() {"Commissioning Package", "BT No."}
        End If
        Return New String() {"ISO Number", "Weld No."}
    End Function

    Private Function ResolverColumnaCsvClaveImportacion(indice As Integer) As String
        Dim claves As String() = ObtenerCamposClaveEmparejamientoImportacion()
        ' An index outside the key array (currently 0 or 1 are valid) returns "" rather than
        ' throwing.
        If indice < 0 OrElse indice >= claves.Length Then Return ""
        Return SanearNombreColumnaMysql(claves(indice))
    End Function

    ''' <summary>Columna Spool saneada para SDUMP/WDUMP; "" en FJDUMP (sin Spool).</summary>
    Private Function ResolverColumnaSpoolImportacion() As String
        ' FJDUMP has no spool column, so callers get "" and must handle that.
        If EsTipoFicheroFjdumpImportacion() Then Return ""
        Return SanearNombreColumnaMysql("Spool No.")
    End Function

    Private Function SqlExprMaxColumnaCsv(aliasCsv As String, colCsv As String) As String
        ' An empty column yields the literal NULL, keeping the SQL valid for types without that
        ' key. For example, a spool expression for FJDUMP becomes NULL. A blank alias defaults to
        ' "c".
        If String.IsNullOrWhiteSpace(colCsv) Then Return "NULL"
        Dim [alias] As String = If(String.IsNullOrWhiteSpace(aliasCsv), "c", aliasCsv.Trim())
        Return "MAX(" & [alias] & ".`" & colCsv & "`)"
    End Function

    Private Function SqlExprColumnaCsv(aliasCsv As String, colCsv As String) As String
        If String.IsNullOrWhiteSpace(colCsv) Then Return "NULL"
        Dim [alias] As String = If(String.IsNullOrWhiteSpace(aliasCsv), "c", aliasCsv.Trim())
        Return [alias] & ".`" & colCsv & "`"
    End Function

    ''' <summary>
    ''' Produces "DodoM_import_&lt;base&gt;&lt;suffix&gt;_csv" and "..._ids". With a sanitised base
    ''' "abc" and type SDUMP, these are DodoM_import_abc_sdump_csv and DodoM_import_abc_sdump_ids.
    ''' Both outputs are cleared first, so on failure they are "".
    ''' </summary>
    Public Function ObtenerNombresTablasControlImportacion(ByRef tablaCsv As String,
                                                           ByRef tablaIds As String,
                                                           Optional trans As MySqlTransaction = Nothing) As Boolean
        tablaCsv = ""
        tablaIds = ""
        Dim nombreBase As String = SanearNombreTablaControlImportacion(ObtenerCodigoAsuntoParaNombres(trans))
        ' A failed read aborts the name resolution, whereas an empty code falls back to the
        ' numeric id below.
        If _codigoAsuntoNombresFallido Then
            UltimoError = "No se pudo leer asuntos.asunto para nombres de tablas de control."
            Return False
        End If
        If String.IsNullOrWhiteSpace(nombreBase) Then
            ' Falls back to the numeric id_asunto when the asunto code is empty or missing.
            nombreBase = SanearNombreTablaControlImportacion(_asunto.ToString(System.Globalization.CultureInfo.InvariantCulture))
            If String.IsNullOrWhiteSpace(nombreBase) Then
                UltimoError = "No se pudo resolver el nombre base para tablas de control desde asuntos.asunto."
                Return False
            End If
        End If
        Dim sufijoTipo As String = ObtenerSufijoTablasPorTipoFichero()
        tablaCsv = "DodoM_import_" & nombreBase & sufijoTipo & "_csv"
        tablaIds = "DodoM_import_" & nombreBase & sufijoTipo & "_ids"
        Return True
    End Function

    ''' <summary>
    ''' If the names cannot be resolved, both tables fall back to the legacy LorneRel names. The
    ''' flag is set unless reading the asunto code failed, so the lookup does not repeat on later calls.
    ''' </summary>
    Private Sub InicializarCacheTablasControl(Optional trans As MySqlTransaction = Nothing)
        If _tablasControlCacheInicializada Then Return
        Dim tn As String = ""
        Dim ti As String = ""
        If ObtenerNombresTablasControlImportacion(tn, ti, trans) AndAlso
           Not String.IsNullOrWhiteSpace(tn) AndAlso
           Not String.IsNullOrWhiteSpace(ti) Then
            _tablaControlCsvCache = tn
            _tablaControlIdsCache = ti
        Else
            _tablaControlCsvCache = TablaDesgloseLegacy
            _tablaControlIdsCache = TablaDesgloseValoresLegacy
        End If
        ' After a failed asunto read, the flag stays False so the next call retries, while the
        ' legacy names fill the cache meanwhile.
        _tablasControlCacheInicializada = Not _codigoAsuntoNombresFallido
    End Sub

    ''' <summary>
    ''' The cache counts as legacy if either of the two names matches its legacy table.
    ''' </summary>
    Private Function EsCacheTablasControlEnLegado() As Boolean
        Return String.Equals(_tablaControlCsvCache, TablaDesgloseLegacy, StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(_tablaControlIdsCache, TablaDesgloseValoresLegacy, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function ObtenerTablaControlCsvActiva(Optional trans As MySqlTransaction = Nothing) As String
        InicializarCacheTablasControl(trans)
        ' With a transaction, a legacy cache is discarded and rebuilt, so a lookup that fell back
        ' earlier gets another try inside the transaction. This repeats on every such call while
        ' the names remain legacy.
        If trans IsNot Nothing AndAlso EsCacheTablasControlEnLegado() Then
            _tablasControlCacheInicializada = False
            InicializarCacheTablasControl(trans)
        End If
        ' An empty cached name still falls back to the legacy table.
        Return If(String.IsNullOrWhiteSpace(_tablaControlCsvCache), TablaDesgloseLegacy, _tablaControlCsvCache)
    End Function

    Private Function ObtenerTablaControlIdsActiva(Optional trans As MySqlTransaction = Nothing) As String
        InicializarCacheTablasControl(trans)
        If trans IsNot Nothing AndAlso EsCacheTablasControlEnLegado() Then
            _tablasControlCacheInicializada = False
            InicializarCacheTablasControl(trans)
        End If
        Return If(String.IsNullOrWhiteSpace(_tablaControlIdsCache), TablaDesgloseValoresLegacy, _tablaControlIdsCache)
    End Function

    ''' <summary>
    ''' The key is "table|column", trimmed and lowercased, with Nothing treated as "".
    ''' </summary>
    Private Shared Function ClaveAliasColumna(tablaOrigen As String, colOrId As String) As String
        Return (If(tablaOrigen, "")).Trim().ToLowerInvariant() & "|" & (If(colOrId, "")).Trim().ToLowerInvariant()
    End Function
    Private Shared Function EsColumnaTablaIdsCanonica(nombreColumna As String) As Boolean
        Return ColumnasTablaIdsCanonicas.Contains((If(nombreColumna, "")).Trim())
    End Function
    ''' <summary>
    ''' Takes the segment after the last underscore, lowercases it, replaces runs of other
    ''' characters with "_", collapses repeated underscores and trims them from the ends. For
    ''' example, "DodoM_import_Spools" becomes "spools", and "x_" (empty last segment) or "" becomes
    ''' "origen".
    ''' </summary>
    Private Shared Function ObtenerSufijoAliasTabla(tablaOrigen As String) As String
        Dim t As String = (If(tablaOrigen, "")).Trim()
        If t.Length = 0 Then Return "origen"
        Dim partes() As String = t.Split(New Char() {"_"c})
        Dim ultima As String = If(partes IsNot Nothing AndAlso partes.Length > 0, partes(partes.Length - 1), t)
        Dim s As String = Regex.Replace(ultima.ToLowerInvariant(), "[^a-z0-9_]+", "_")
        s = Regex.Replace(s, "_{2,}", "_").Trim("_"c)
        If s.Length = 0 Then s = "origen"
        Return s
    End Function

    ''' <summary>
    ''' Maps each "table|column" key to a unique SQL alias. Blank columns are skipped. A
    ''' non-canonical column found in more than one distinct table gets a table suffix, and the
    ''' alias is sanitised and capped at 60 characters. Remaining collisions get _2, _3 and so on.
    ''' </summary>
    Private Shared Function ConstruirAliasColumnasTablaIds(descriptores As IEnumerable(Of (Tabla As String, Col As String))) As Dictionary(Of String, String)
        Dim resultado As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If descriptores Is Nothing Then Return resultado

        Dim lista =
            descriptores _
                .Where(Function(x) Not String.IsNullOrWhiteSpace(x.Col)) _
                .Select(Function(x) New With {.Tabla = (If(x.Tabla, "")).Trim(), .Col = (If(x.Col, "")).Trim()}) _
                .Where(Function(x) x.Col.Length > 0) _
                .ToList()

        If lista.Count = 0 Then Return resultado

        Dim duplicadosPorColumna As Dictionary(Of String, Integer) =
            lista _
                .GroupBy(Function(x) x.Col, StringComparer.OrdinalIgnoreCase) _
                .ToDictionary(Function(g) g.Key, Function(g) g.Select(Function(x) x.Tabla).Distinct(StringComparer.OrdinalIgnoreCase).Count(), StringComparer.OrdinalIgnoreCase)

        Dim usados As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each item In lista
            Dim keyAlias As String = ClaveAliasColumna(item.Tabla, item.Col)
            ' A repeated table and column pair keeps the alias assigned on its first occurrence.
            If resultado.ContainsKey(keyAlias) Then Continue For

            Dim baseAlias As String = item.Col
            Dim vecesColumna As Integer = 0
            If Not EsColumnaTablaIdsCanonica(item.Col) AndAlso
               duplicadosPorColumna.TryGetValue(item.Col, vecesColumna) AndAlso vecesColumna > 1 Then
                ' Example: column "Ref" in tables "a_spools" and "b_welds" becomes "Ref_spools"
                ' and "Ref_welds" before sanitising. Canonical ids-table columns keep their plain
                ' name.
                baseAlias = item.Col & "_" & ObtenerSufijoAliasTabla(item.Tabla)
            End If

            baseAlias = LimitarIdentificadorSql(SanearNombreColumnaMysql(baseAlias), 60)
            ' If sanitising removes every character, the alias falls back to "id_ref".
            If baseAlias.Length = 0 Then baseAlias = "id_ref"

            Dim aliasFinal As String = baseAlias
            Dim idx As Integer = 2
            While usados.Contains(aliasFinal)
                ' The base is cut to 56 characters to leave room for "_" plus a counter. Each
                ' attempt rebuilds from the base, so "x" collides as "x_2", then "x_3", and
                ' suffixes never stack.
                aliasFinal = LimitarIdentificadorSql(baseAlias, 56) & "_" & idx.ToString(System.Globalization.CultureInfo.InvariantCulture)
                idx += 1
            End While

            usados.Add(aliasFinal)
            resultado(keyAlias) = aliasFinal
        Next

        Return resultado
    End Function
End Class
