' Inspects the header rows of customer import files and maintains the MySQL tables and catalogue
' rows that hold the per-row breakdown of those files. The header helpers compare trimmed labels
' without regard to case. They classify a header as WDUMP, SDUMP or FJDUMP, or check it against
' the active type, in which case the reason for a rejection is left in UltimoError. Line parsing
' splits on a delimiter only outside double quotes. The schema helpers query information_schema
' and keep column-existence answers in _existeColumnaEnTablaCache, which the ALTER helpers update
' so that later checks skip the query. Breakdown values rows are found through a join to their
' breakdown rows, so they must be deleted while those rows still exist.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports MySqlConnector

Partial Public Class importacion_datos_cliente

    ''' <summary>
    ''' Null header labels count as empty, and both sides are trimmed before the case-insensitive
    ''' comparison, so " weld no. " matches "Weld No.". A null list or a blank field name gives
    ''' False. The sequence is enumerated again on every call, and callers below call this many
    ''' times per header.
    ''' </summary>
    Public Shared Function CabeceraContieneCampoImportacion(headersRaw As IEnumerable(Of String), nombreCampo As String) As Boolean
        If headersRaw Is Nothing OrElse String.IsNullOrWhiteSpace(nombreCampo) Then Return False
        For Each h As String In headersRaw
            If String.Equals(If(h, "").Trim(), nombreCampo.Trim(), StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Stops at the first column of ColumnasTipicasSdumpImportacion found in the header. An empty
    ''' list of typical columns gives False.
    ''' </summary>
    Public Shared Function CabeceraTieneColumnasTipicasSdump(headersRaw As IEnumerable(Of String)) As Boolean
        If headersRaw Is Nothing Then Return False
        For Each col As String In ColumnasTipicasSdumpImportacion
            If CabeceraContieneCampoImportacion(headersRaw, col) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Same test as the SDUMP version, run against ColumnasTipicasFjdumpImportacion.
    ''' </summary>
    Public Shared Function CabeceraTieneColumnasTipicasFjdump(headersRaw As IEnumerable(Of String)) As Boolean
        If headersRaw Is Nothing Then Return False
        For Each col As String In ColumnasTipicasFjdumpImportacion
            If CabeceraContieneCampoImportacion(headersRaw, col) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' The order of checks decides the result: "Weld No." wins outright. "BT No." alone is not
    ''' enough, because it also needs a typical FJDUMP column or "Commissioning Package". Example:
    ''' {"ISO Number", "BT No.", "Spool No."} with neither extra column fails the BT branch and
    ''' falls to the spool branch, giving Sdump.
    ''' </summary>
    Public Shared Function InferirTipoFicheroDesdeCabecera(headersRaw As IEnumerable(Of String)) As ResultadoInferenciaTipoFicheroImportacion
        If headersRaw Is Nothing Then Return ResultadoInferenciaTipoFicheroImportacion.Ambiguo
        Dim tieneWeldNo As Boolean = CabeceraContieneCampoImportacion(headersRaw, "Weld No.")
        Dim tieneBtNo As Boolean = CabeceraContieneCampoImportacion(headersRaw, "BT No.")
        Dim tieneSpoolNo As Boolean = CabeceraContieneCampoImportacion(headersRaw, "Spool No.")
        Dim tieneTipicasSdump As Boolean = CabeceraTieneColumnasTipicasSdump(headersRaw)
        Dim tieneTipicasFjdump As Boolean = CabeceraTieneColumnasTipicasFjdump(headersRaw)
        If tieneWeldNo Then Return ResultadoInferenciaTipoFicheroImportacion.Wdump
        If tieneBtNo AndAlso Not tieneWeldNo Then
            If tieneTipicasFjdump OrElse CabeceraContieneCampoImportacion(headersRaw, "Commissioning Package") Then
                Return ResultadoInferenciaTipoFicheroImportacion.Fjdump
            End If
        End If
        ' Any header that reaches this point lacks "Weld No.", so "Spool No." alone selects Sdump
        ' here.
        If tieneSpoolNo Then
            If tieneTipicasSdump OrElse Not tieneWeldNo Then
                Return ResultadoInferenciaTipoFicheroImportacion.Sdump
            End If
        End If
        ' Covers headers with no key column at all but with at least one typical SDUMP column.
        If tieneTipicasSdump Then Return ResultadoInferenciaTipoFicheroImportacion.Sdump
        Return ResultadoInferenciaTipoFicheroImportacion.Ambiguo
    End Function

    ''' <summary>
    ''' Ambiguo maps to an empty string, so callers can test for an empty result instead of handling
    ''' the enum.
    ''' </summary>
    Public Shared Function InferirCodTipoFicheroDesdeCabecera(headersRaw As IEnumerable(Of String)) As String
        Select Case InferirTipoFicheroDesdeCabecera(headersRaw)
            Case ResultadoInferenciaTipoFicheroImportacion.Wdump
                Return "WDUMP"
            Case ResultadoInferenciaTipoFicheroImportacion.Sdump
                Return CodTipoFicheroSdump
            Case ResultadoInferenciaTipoFicheroImportacion.Fjdump
                Return CodTipoFicheroFjdump
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Builds a readable list of recognised labels for messages. The order is the four fixed
    ''' labels, then the typical SDUMP columns, then the typical FJDUMP columns. The labels are
    ''' spelled as in these lists, not as written in the file.
    ''' </summary>
    Public Shared Function DescribirPistasCabeceraTipoFichero(headersRaw As IEnumerable(Of String)) As String
        If headersRaw Is Nothing Then Return "(sin cabecera)"
        Dim pistas As New List(Of String)()
        If CabeceraContieneCampoImportacion(headersRaw, "ISO Number") Then pistas.Add("ISO Number")
        If CabeceraContieneCampoImportacion(headersRaw, "Weld No.") Then pistas.Add("Weld No.")
        If CabeceraContieneCampoImportacion(headersRaw, "Spool No.") Then pistas.Add("Spool No.")
        If CabeceraContieneCampoImportacion(headersRaw, "BT No.") Then pistas.Add("BT No.")
        For Each col As String In ColumnasTipicasSdumpImportacion
            If CabeceraContieneCampoImportacion(headersRaw, col) Then pistas.Add(col)
        Next
        For Each col As String In ColumnasTipicasFjdumpImportacion
            If CabeceraContieneCampoImportacion(headersRaw, col) Then pistas.Add(col)
        Next
        If pistas.Count = 0 Then Return "(cabecera sin columnas reconocidas)"
        ' A case-insensitive Distinct keeps the first occurrence of a label that appears in more
        ' than one list.
        Return String.Join(", ", pistas.Distinct(StringComparer.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' UltimoError is cleared first, so a True result always leaves it empty. Every missing key
    ''' column is listed in one message rather than stopping at the first. After that, the method
    ''' runs cross-checks that reject a header which looks like a different file type from the one
    ''' selected in the combo.
    ''' </summary>
    Public Function ValidarCabeceraConTipoImportacionActivo(headersRaw As String()) As Boolean
        UltimoError = ""
        If headersRaw Is Nothing OrElse headersRaw.Length = 0 Then
            UltimoError = "Cabecera vacía."
            Return False
        End If
        Dim camposClave As String() = ObtenerCamposClaveEmparejamientoImportacion()
        Dim faltan As New List(Of String)()
        For Each campo As String In camposClave
            If Not CabeceraContieneCampoImportacion(headersRaw, campo) Then faltan.Add(campo)
        Next
        If faltan.Count > 0 Then
            UltimoError = "Tipo activo " & CodTipoFicheroImportacion & ": faltan columnas obligatorias en cabecera: " & String.Join(", ", faltan) & ". Revise el combo WDUMP/SDUMP/FJDUMP o el fichero seleccionado."
            Return False
        End If
        ' FJDUMP rejects any header that contains "Weld No.".
        If EsTipoFicheroFjdumpImportacion() Then
            If CabeceraContieneCampoImportacion(headersRaw, "Weld No.") Then
                UltimoError = "Tipo activo FJDUMP pero la cabecera incluye «Weld No.» (probable WDUMP). Cambie el combo a WDUMP."
                Return False
            End If
        ElseIf EsTipoFicheroSdumpImportacion() Then
            If CabeceraContieneCampoImportacion(headersRaw, "Weld No.") AndAlso Not CabeceraTieneColumnasTipicasSdump(headersRaw) Then
                UltimoError = "Tipo activo SDUMP pero la cabecera incluye «Weld No.» sin columnas típicas de seguimiento spool (FABRICATED, PAINTED, ERECTED…). Probable fichero WDUMP: cambie el combo a WDUMP."
                Return False
            End If
        ElseIf Not EsTipoFicheroSdumpImportacion() Then
            ' Unlike the inference, this check needs a typical FJDUMP column; "Commissioning
            ' Package" alone does not trigger the rejection.
            If CabeceraContieneCampoImportacion(headersRaw, "BT No.") AndAlso Not CabeceraContieneCampoImportacion(headersRaw, "Weld No.") AndAlso CabeceraTieneColumnasTipicasFjdump(headersRaw) Then
                UltimoError = "Tipo activo WDUMP pero la cabecera parece FJDUMP (BT No. / Flange Joint Progress). Cambie el combo a FJDUMP antes de importar."
                Return False
            End If
            If Not CabeceraContieneCampoImportacion(headersRaw, "Weld No.") AndAlso CabeceraTieneColumnasTipicasSdump(headersRaw) Then
                UltimoError = "Tipo activo WDUMP pero la cabecera parece SDUMP (Spool + fechas de spool, sin «Weld No.»). Cambie el combo a SDUMP antes de importar."
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Each double quote toggles the quoted state, so a doubled quote inside a field toggles twice
    ''' and leaves the state unchanged. Example: a,"b,c",d with ',' counts 2. A null or empty line
    ''' gives 0.
    ''' </summary>
    Private Shared Function ContarDelimitadorFueraComillas(linea As String, delimitador As Char) As Integer
        If String.IsNullOrEmpty(linea) Then Return 0
        Dim n As Integer = 0
        Dim enComillas As Boolean = False
        For i As Integer = 0 To linea.Length - 1
            Dim ch As Char = linea(i)
            If ch = """"c Then
                enComillas = Not enComillas
            ElseIf ch = delimitador AndAlso Not enComillas Then
                n += 1
            End If
        Next
        Return n
    End Function

    ''' <summary>
    ''' Quote characters only toggle the state and are never copied, so a doubled quote inside a
    ''' field disappears rather than becoming one quote. Fields are not trimmed. Example: a,"b,c",d
    ''' gives ["a", "b,c", "d"]. A null line gives an empty array, while an empty line gives one
    ''' empty field.
    ''' </summary>
    Public Shared Function ParsearLineaConSeparador(linea As String, delimitador As Char) As String()
        If linea Is Nothing Then Return Array.Empty(Of String)()
        Dim campos As New List(Of String)()
        Dim actual As New StringBuilder()
        Dim enComillas As Boolean = False
        For i As Integer = 0 To linea.Length - 1
            Dim ch As Char = linea(i)
            If ch = """"c Then
                enComillas = Not enComillas
            ElseIf ch = delimitador AndAlso Not enComillas Then
                campos.Add(actual.ToString())
                actual.Clear()
            Else
                actual.Append(ch)
            End If
        Next
        ' The final field is added after the loop, so a trailing delimiter yields a trailing empty
        ' field, and a line with n delimiters always yields n + 1 fields.
        campos.Add(actual.ToString())
        Return campos.ToArray()
    End Function

    ''' <summary>
    ''' Derives a column name from a header label. If the label is empty after normalising and
    ''' trimming, the result is "col_invalido" when the normaliser returned Nothing and "col_vacia"
    ''' otherwise. Example: "Weld No." becomes "Weld_No", and "2nd Date" becomes "c_2nd_Date".
    ''' Distinct labels can map to the same name, as "Weld No." and "Weld-No" both give "Weld_No".
    ''' </summary>
    Private Shared Function SanearNombreColumnaMysql(etiquetaCabecera As String) As String
        Dim normalizado As String = LorneRelConversionValores.NormalizarTextoParaAlmacenUtf8Mb4(If(etiquetaCabecera, ""))
        Dim s As String = If(normalizado, "").Trim()
        If s.Length = 0 Then
            Return If(normalizado Is Nothing, "col_invalido", "col_vacia")
        End If
        ' Each character that is neither a word character nor in the U+00C0–U+024F range becomes
        ' an underscore. Runs of underscores are then collapsed and leading and trailing ones
        ' removed.
        s = Regex.Replace(s, "[^\w\u00C0-\u024F]", "_", RegexOptions.CultureInvariant)
        s = Regex.Replace(s, "_+", "_")
        s = s.Trim("_"c)
        If s.Length = 0 Then s = "col"
        If Char.IsDigit(s(0)) Then s = "c_" & s
        ' The cut at 60 characters keeps the name under MySQL's 64-character identifier limit,
        ' even after the "c_" prefix.
        If s.Length > 60 Then s = s.Substring(0, 60)
        Return s
    End Function

    ''' <summary>
    ''' Looks for a dictionary row matching the label and _asunto, narrowed by the file-type filter.
    ''' The command is created with empty text because SqlFiltroDiccionarioTipoFichero receives the
    ''' command and may add its own parameters before the final text is known.
    ''' </summary>
    Private Function ExisteCampoCatalogo(headerOriginal As String, trans As MySqlTransaction) As Boolean
        Dim sql As String = "SELECT 1 FROM `dodoM_import_diccionario` WHERE `campo` = @c AND `id_asunto` = @a"
        Using cmd As MySqlCommand = CrearComando("", trans)
            cmd.Parameters.AddWithValue("@c", headerOriginal)
            cmd.Parameters.AddWithValue("@a", _asunto)
            ' LIMIT is appended after the filter so that it stays at the end of the statement.
            sql = sql & SqlFiltroDiccionarioTipoFichero(cmd, trans) & " LIMIT 1"
            cmd.CommandText = sql
            Dim r As Object = cmd.ExecuteScalar()
            Return r IsNot Nothing AndAlso r IsNot DBNull.Value
        End Using
    End Function

    ''' <summary>
    ''' Any nonzero importable value is stored as 1. The 0/1 value is written into the SQL as an
    ''' invariant-culture literal rather than as a parameter.
    ''' </summary>
    Private Sub InsertarCampoCatalogo(headerOriginal As String, importable As Integer, trans As MySqlTransaction)
        Dim valorImportable As Integer = If(importable <> 0, 1, 0)
        Dim columnas As New List(Of String) From {"`campo`", "`is_importable`", "`id_asunto`"}
        Dim valores As New List(Of String) From {"@c", valorImportable.ToString(CultureInfo.InvariantCulture), "@a"}
        ' id_tipo_fichero is written only when the dictionary has that column and the current file
        ' type resolves to a positive id. Otherwise the row is inserted without a type.
        If DiccionarioTieneColumnaTipoFichero(trans) AndAlso ObtenerIdTipoFicheroImportacion(trans) > 0 Then
            columnas.Add("`id_tipo_fichero`")
            valores.Add("@idTipoFic")
        End If
        Dim sql As String = "INSERT INTO `dodoM_import_diccionario` (" & String.Join(", ", columnas) & ") VALUES (" & String.Join(", ", valores) & ")"
        Using cmd As MySqlCommand = CrearComando(sql, trans)
            cmd.Parameters.Add("@c", MySqlDbType.VarChar, 512).Value = If(headerOriginal, "")
            cmd.Parameters.Add("@a", MySqlDbType.Int32).Value = Convert.ToInt32(_asunto)
            If columnas.Contains("`id_tipo_fichero`") Then
                cmd.Parameters.AddWithValue("@idTipoFic", ObtenerIdTipoFicheroImportacion(trans))
            End If
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Updates every dictionary row matching the label, _asunto and the type filter. If no row
    ''' matches, nothing is inserted and nothing fails.
    ''' </summary>
    Private Sub PonerCampoNoImportable(headerOriginal As String, trans As MySqlTransaction)
        Dim sql As String = "UPDATE `dodoM_import_diccionario` SET `is_importable` = 0 WHERE `campo` = @c AND `id_asunto` = @a"
        Using cmd As MySqlCommand = CrearComando("", trans)
            cmd.Parameters.AddWithValue("@c", headerOriginal)
            cmd.Parameters.AddWithValue("@a", _asunto)
            sql &= SqlFiltroDiccionarioTipoFichero(cmd, trans)
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Mirror of PonerCampoNoImportable. It builds its filter the same way, so both update the same
    ''' set of rows.
    ''' </summary>
    Private Sub MarcarCampoImportable(headerOriginal As String, trans As MySqlTransaction)
        Dim sql As String = "UPDATE `dodoM_import_diccionario` SET `is_importable` = 1 WHERE `campo` = @c AND `id_asunto` = @a"
        Using cmd As MySqlCommand = CrearComando("", trans)
            cmd.Parameters.AddWithValue("@c", headerOriginal)
            cmd.Parameters.AddWithValue("@a", _asunto)
            sql &= SqlFiltroDiccionarioTipoFichero(cmd, trans)
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Cache keys have the form "schema|table|column", trimmed and lower-cased. A blank column
    ''' removes every entry for the table. Matching keys are collected first because removing
    ''' entries while enumerating Keys would throw. A blank schema or table removes nothing.
    ''' </summary>
    Private Sub InvalidarCacheExisteColumnaEnTabla(esquema As String, tabla As String, columna As String)
        If Not String.IsNullOrWhiteSpace(esquema) AndAlso Not String.IsNullOrWhiteSpace(tabla) Then
            Dim prefijo As String = esquema.Trim().ToLowerInvariant() & "|" & tabla.Trim().ToLowerInvariant() & "|"
            Dim aEliminar As New List(Of String)()
            For Each clave As String In _existeColumnaEnTablaCache.Keys
                If clave.StartsWith(prefijo, StringComparison.OrdinalIgnoreCase) Then
                    If String.IsNullOrWhiteSpace(columna) OrElse String.Equals(clave, prefijo & columna.Trim().ToLowerInvariant(), StringComparison.OrdinalIgnoreCase) Then
                        aEliminar.Add(clave)
                    End If
                End If
            Next
            For Each clave As String In aEliminar
                _existeColumnaEnTablaCache.Remove(clave)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Records a column as existing right after it is added, so ExisteColumnaEnTabla answers from
    ''' the cache instead of querying information_schema.
    ''' </summary>
    Private Sub MarcarColumnaExistenteEnCache(esquema As String, tabla As String, columna As String)
        If Not String.IsNullOrWhiteSpace(esquema) AndAlso Not String.IsNullOrWhiteSpace(tabla) AndAlso Not String.IsNullOrWhiteSpace(columna) Then
            Dim clave As String = esquema.Trim().ToLowerInvariant() & "|" & tabla.Trim().ToLowerInvariant() & "|" & columna.Trim().ToLowerInvariant()
            _existeColumnaEnTablaCache(clave) = True
        End If
    End Sub

    ''' <summary>
    ''' A cached False is returned as it stands, so a column added without going through the helpers
    ''' that mark or invalidate the cache stays reported missing. Only a completed query is cached.
    ''' A missing or closed connection, or any exception, returns False without caching.
    ''' </summary>
    Private Function ExisteColumnaEnTabla(esquema As String, tabla As String, columna As String, trans As MySqlTransaction) As Boolean
        If String.IsNullOrWhiteSpace(esquema) OrElse String.IsNullOrWhiteSpace(tabla) OrElse String.IsNullOrWhiteSpace(columna) Then Return False
        Dim clave As String = esquema.Trim().ToLowerInvariant() & "|" & tabla.Trim().ToLowerInvariant() & "|" & columna.Trim().ToLowerInvariant()
        Dim existe As Boolean
        If _existeColumnaEnTablaCache.TryGetValue(clave, existe) Then Return existe
        Try
            ' Without a transaction, an open service connection is required; if none is available
            ' the method answers False instead of running the query.
            If trans Is Nothing AndAlso ObtenerConexionServicioAbierta() Is Nothing Then Return False
            Using cmd As MySqlCommand = CrearComando("SELECT 1 FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = @s AND TABLE_NAME = @t AND COLUMN_NAME = @c LIMIT 1", trans)
                cmd.Parameters.AddWithValue("@s", esquema.Trim())
                cmd.Parameters.AddWithValue("@t", tabla.Trim())
                cmd.Parameters.AddWithValue("@c", columna.Trim())
                If cmd.Connection Is Nothing OrElse cmd.Connection.State <> ConnectionState.Open Then Return False
                Dim r As Object = cmd.ExecuteScalar()
                existe = r IsNot Nothing AndAlso r IsNot DBNull.Value
                _existeColumnaEnTablaCache(clave) = existe
                Return existe
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns " AND alias.`f_eliminar` IS NULL" only when the flag is on, the column exists and
    ''' the alias is not blank; otherwise it returns an empty string, so callers can append the
    ''' result unconditionally. Example: alias "m" gives " AND m.`f_eliminar` IS NULL".
    ''' </summary>
    Private Function FiltroSqlEliminarMaestroAnd(esquema As String, tabla As String, aliasSql As String, usarFiltroEliminar As Boolean, Optional trans As MySqlTransaction = Nothing) As String
        If Not usarFiltroEliminar Then Return ""
        If Not ExisteColumnaEnTabla(esquema, tabla, "f_eliminar", trans) Then Return ""
        Dim aliasLimpio As String = If(aliasSql, "").Trim()
        If aliasLimpio.Length = 0 Then Return ""
        Return " AND " & aliasLimpio & ".`f_eliminar` IS NULL"
    End Function

    ''' <summary>
    ''' WHERE form of the same filter, for statements that have no WHERE clause of their own.
    ''' </summary>
    Private Function FiltroSqlEliminarMaestroWhere(esquema As String, tabla As String, usarFiltroEliminar As Boolean, Optional trans As MySqlTransaction = Nothing) As String
        If Not usarFiltroEliminar Then Return ""
        If Not ExisteColumnaEnTabla(esquema, tabla, "f_eliminar", trans) Then Return ""
        Return " WHERE `f_eliminar` IS NULL"
    End Function

    ''' <summary>
    ''' Unlike the column check, this result is not cached, so each call queries information_schema.
    ''' A missing connection or any exception gives False.
    ''' </summary>
    Private Function ExisteTabla(esquema As String, tabla As String, trans As MySqlTransaction) As Boolean
        If String.IsNullOrWhiteSpace(esquema) OrElse String.IsNullOrWhiteSpace(tabla) Then Return False
        Try
            If trans Is Nothing AndAlso ObtenerConexionServicioAbierta() Is Nothing Then Return False
            Using cmd As MySqlCommand = CrearComando("SELECT 1 FROM information_schema.TABLES WHERE TABLE_SCHEMA = @s AND TABLE_NAME = @t LIMIT 1", trans)
                cmd.Parameters.AddWithValue("@s", esquema.Trim())
                cmd.Parameters.AddWithValue("@t", tabla.Trim())
                If cmd.Connection Is Nothing OrElse cmd.Connection.State <> ConnectionState.Open Then Return False
                Dim r As Object = cmd.ExecuteScalar()
                Return r IsNot Nothing AndAlso r IsNot DBNull.Value
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Takes the first primary-key column by ordinal position. If the schema or table is missing,
    ''' or the table has no primary key, it falls back to "id", then to ColValoresIdDesglose, and
    ''' finally to "id" again.
    ''' </summary>
    Private Function ObtenerColumnaPkDesgloseFichero(esquema As String, trans As MySqlTransaction) As String
        If String.IsNullOrEmpty(esquema) OrElse Not ExisteTabla(esquema, TablaDesglose, trans) Then Return "id"
        Using cmd As MySqlCommand = CrearComando("SELECT COLUMN_NAME FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = @s AND TABLE_NAME = @t AND COLUMN_KEY = 'PRI' ORDER BY ORDINAL_POSITION LIMIT 1", trans)
            cmd.Parameters.AddWithValue("@s", esquema)
            cmd.Parameters.AddWithValue("@t", TablaDesglose)
            Dim r As Object = cmd.ExecuteScalar()
            If r IsNot Nothing AndAlso r IsNot DBNull.Value Then
                Dim col As String = Convert.ToString(r, CultureInfo.InvariantCulture).Trim()
                If col.Length > 0 Then Return col
            End If
        End Using
        If ExisteColumnaEnTabla(esquema, TablaDesglose, "id", trans) Then Return "id"
        If ExisteColumnaEnTabla(esquema, TablaDesglose, ColValoresIdDesglose, trans) Then Return ColValoresIdDesglose
        Return "id"
    End Function

    ''' <summary>
    ''' The new table holds only the key column. Value columns are added later one by one as TEXT.
    ''' Clearing _columnaIdDesgloseValoresResuelta makes the key column be resolved again against
    ''' the new table.
    ''' </summary>
    Private Sub AsegurarTablaDesgloseValores(esquema As String, trans As MySqlTransaction)
        If Not ExisteTabla(esquema, TablaDesgloseValores, trans) Then
            Dim sql As String = "CREATE TABLE `" & TablaDesgloseValores & "` (`id_desglose_csv` BIGINT NOT NULL COMMENT 'PK = tabla csv de control por asunto.PK', PRIMARY KEY (`id_desglose_csv`)) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci"
            Using cmd As MySqlCommand = CrearComando(sql, trans)
                cmd.ExecuteNonQuery()
            End Using
            _columnaIdDesgloseValoresResuelta = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The key column is added only when neither key name exists, and it is nullable because rows
    ''' may already be present. Every run also drops the legacy columns and resets the resolved key
    ''' column.
    ''' </summary>
    Private Sub AsegurarColumnasMetadatoDesgloseValores(esquema As String, trans As MySqlTransaction)
        If ExisteTabla(esquema, TablaDesgloseValores, trans) Then
            Dim tieneIdCsv As Boolean = ExisteColumnaEnTabla(esquema, TablaDesgloseValores, ColValoresIdDesgloseCsv, trans)
            Dim tieneIdDesglose As Boolean = ExisteColumnaEnTabla(esquema, TablaDesgloseValores, ColValoresIdDesglose, trans)
            If Not tieneIdCsv AndAlso Not tieneIdDesglose Then
                Dim sql As String = "ALTER TABLE `" & TablaDesgloseValores & "` ADD COLUMN `id_desglose_csv` BIGINT NULL COMMENT 'PK lógica = PK en tabla csv de control por asunto'"
                Using cmd As MySqlCommand = CrearComando(sql, trans)
                    cmd.ExecuteNonQuery()
                End Using
                MarcarColumnaExistenteEnCache(esquema, TablaDesgloseValores, ColValoresIdDesgloseCsv)
            End If
            _columnaIdDesgloseValoresResuelta = Nothing
            EliminarColumnasLegacyDesgloseValoresSiExisten(esquema, trans)
        End If
    End Sub

    ''' <summary>
    ''' Each legacy column is checked and dropped separately. The cache entry for a dropped column
    ''' is invalidated so that later checks query again instead of reporting the column as still
    ''' present.
    ''' </summary>
    Private Sub EliminarColumnasLegacyDesgloseValoresSiExisten(esquema As String, trans As MySqlTransaction)
        If ExisteTabla(esquema, TablaDesgloseValores, trans) Then
            If ExisteColumnaEnTabla(esquema, TablaDesgloseValores, ColDesgloseIdFichero, trans) Then
                Dim sql As String = "ALTER TABLE `" & TablaDesgloseValores & "` DROP COLUMN `id_fichero`"
                Using cmd As MySqlCommand = CrearComando(sql, trans)
                    cmd.ExecuteNonQuery()
                End Using
                InvalidarCacheExisteColumnaEnTabla(esquema, TablaDesgloseValores, ColDesgloseIdFichero)
            End If
            If ExisteColumnaEnTabla(esquema, TablaDesgloseValores, ColDesgloseNumLinea, trans) Then
                Dim sql2 As String = "ALTER TABLE `" & TablaDesgloseValores & "` DROP COLUMN `num_linea_fichero`"
                Using cmd2 As MySqlCommand = CrearComando(sql2, trans)
                    cmd2.ExecuteNonQuery()
                End Using
                InvalidarCacheExisteColumnaEnTabla(esquema, TablaDesgloseValores, ColDesgloseNumLinea)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The name is placed between backticks without escaping, so it must already be a sanitised
    ''' name such as one produced by SanearNombreColumnaMysql.
    ''' </summary>
    Private Sub AlterDesgloseValoresAgregarColumna(nombreColumna As String, trans As MySqlTransaction)
        Dim sql As String = "ALTER TABLE `" & TablaDesgloseValores & "` ADD COLUMN `" & nombreColumna & "` TEXT NULL"
        Using cmd As MySqlCommand = CrearComando(sql, trans)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Deletes values rows whose key matches the primary key of a breakdown row from any file of
    ''' _asunto. The join needs those breakdown rows, so this must run before
    ''' EliminarDesglosePorAsunto; in the other order it would find nothing to delete.
    ''' </summary>
    Private Sub EliminarFilasValoresPorAsunto(trans As MySqlTransaction)
        Dim esquema As String = EsquemaActual()
        Dim colPk As String = ObtenerColumnaPkDesgloseFichero(esquema, trans)
        Dim colClave As String = ColumnaClaveDesgloseValoresEnTabla(trans)
        Dim sql As String = "DELETE v FROM `" & TablaDesgloseValores & "` v INNER JOIN `" & TablaDesglose & "` d ON d.`" & colPk & "` = v.`" & colClave & "` WHERE d.`id_fichero` IN (SELECT `id_fichero_csv` FROM `dodoM_import_ficheros` WHERE `id_asunto` = @a)"
        Using cmd As MySqlCommand = CrearComando(sql, trans)
            cmd.Parameters.AddWithValue("@a", _asunto)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' After the ALTER succeeds, the new column is marked in the cache under EsquemaActual().
    ''' </summary>
    Private Sub AlterDesgloseAgregarColumna(nombreColumna As String, trans As MySqlTransaction)
        Dim sql As String = "ALTER TABLE `" & TablaDesglose & "` ADD COLUMN `" & nombreColumna & "` TEXT NULL"
        Using cmd As MySqlCommand = CrearComando(sql, trans)
            cmd.ExecuteNonQuery()
        End Using
        MarcarColumnaExistenteEnCache(EsquemaActual(), TablaDesglose, nombreColumna)
    End Sub

    ''' <summary>
    ''' Does nothing when the table or column name is blank; otherwise it works like
    ''' AlterDesgloseAgregarColumna for any table.
    ''' </summary>
    Private Sub AlterTablaAgregarColumnaTexto(nombreTabla As String, nombreColumna As String, trans As MySqlTransaction)
        If Not String.IsNullOrWhiteSpace(nombreTabla) AndAlso Not String.IsNullOrWhiteSpace(nombreColumna) Then
            Dim sql As String = "ALTER TABLE `" & nombreTabla & "` ADD COLUMN `" & nombreColumna & "` TEXT NULL"
            Using cmd As MySqlCommand = CrearComando(sql, trans)
                cmd.ExecuteNonQuery()
            End Using
            MarcarColumnaExistenteEnCache(EsquemaActual(), nombreTabla, nombreColumna)
        End If
    End Sub

    ''' <summary>
    ''' Removes the breakdown rows of every file registered for _asunto in dodoM_import_ficheros.
    ''' </summary>
    Private Sub EliminarDesglosePorAsunto(trans As MySqlTransaction)
        Dim sql As String = "DELETE FROM `" & TablaDesglose & "` WHERE `id_fichero` IN (SELECT `id_fichero_csv` FROM `dodoM_import_ficheros` WHERE `id_asunto` = @a)"
        Using cmd As MySqlCommand = CrearComando(sql, trans)
            cmd.Parameters.AddWithValue("@a", _asunto)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' An id of zero or below deletes nothing.
    ''' </summary>
    Private Sub EliminarDesgloseParaFichero(idFichero As Long, trans As MySqlTransaction)
        If idFichero > 0L Then
            Dim sql As String = "DELETE FROM `" & TablaDesglose & "` WHERE `id_fichero` = @id"
            Using cmd As MySqlCommand = CrearComando(sql, trans)
                cmd.Parameters.AddWithValue("@id", idFichero)
                cmd.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Runs only when a current schema is known. It passes no transaction, so the work runs on the
    ''' service connection.
    ''' </summary>
    Private Sub AsegurarFicheroCsvPreconsultaSiConexionLista()
        Dim esquema As String = EsquemaActual()
        If Not String.IsNullOrEmpty(esquema) Then
            AsegurarColumnasFicheroCsv(esquema, Nothing)
        End If
    End Sub
End Class
