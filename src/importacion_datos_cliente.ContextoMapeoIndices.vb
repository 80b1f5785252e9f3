' Builds the in-memory import mapping for the current case (_asunto) from the dictionary table and
' keeps the supporting MySQL schema in shape. CargarContextoMapeo first works out which dictionary
' column names exist. It then runs one positional SELECT, turns each row into a
' LorneRelMapeoCampoDestino grouped by file field, and finally loads a second map from sanitized
' column names back to raw field names. The remaining helpers query information_schema for
' indexes, column types and foreign keys, add performance indexes, and align a child column's type
' with its parent. They also classify exceptions as lock, connection or command-timeout failures.
' Every query goes through CrearComando with the caller's transaction.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports MySqlConnector
Imports JalnoVio.LorneRelConversionValores

Partial Public Class importacion_datos_cliente

    ''' <summary>
    ''' The returned context is never Nothing. On a connection failure or an unrecognised dictionary
    ''' layout it comes back empty with UltimoError set, so callers must check UltimoError rather
    ''' than the return value. With usarColumnasDestinoDml the query reads destination-oriented
    ''' column names and fills the auxiliary key lists. Without it, every auxiliary column is
    ''' selected as an empty literal and this method adds nothing to those lists. soloImportables
    ''' and soloConTablaOrigen only add WHERE conditions.
    ''' </summary>
    Public Function CargarContextoMapeo(
            Optional soloConTablaOrigen As Boolean = True,
            Optional soloImportables As Boolean = True,
            Optional trans As MySqlTransaction = Nothing,
            Optional usarColumnasDestinoDml As Boolean = False) As LorneRelMapeoCargaContexto

        Dim contexto As New LorneRelMapeoCargaContexto()
        ' Cleared up front so a message left by an earlier call is not mistaken for a failure of
        ' this one.
        UltimoError = ""

        Try
            _cnx.AbrirConexion(True)
        Catch ex As Exception
            UltimoError = ex.Message
            Return contexto
        End Try

        Dim esquemaCtx = EsquemaActual()
        ' Prefers the col_or_* column names and falls back to campo_lectura/campo_id; the check
        ' below catches a dictionary that has neither form.
        Dim colLectura As String = If(ExisteColumnaEnTabla(esquemaCtx, TablaCampos, "col_or_lectura", trans), "col_or_lectura", "campo_lectura")
        Dim colId As String = If(ExisteColumnaEnTabla(esquemaCtx, TablaCampos, "col_or_id", trans), "col_or_id", "campo_id")
        If Not ExisteColumnaEnTabla(esquemaCtx, TablaCampos, colLectura, trans) OrElse Not ExisteColumnaEnTabla(esquemaCtx, TablaCampos, colId, trans) Then
            UltimoError = "No se reconoce la columna de lectura/id en diccionario (dodoM_import_diccionario)."
            Return contexto
        End If
        ' An optional catalog column that resolves to an empty string is treated as absent, and
        ' the SELECT then substitutes a literal ('' or 9999) so that column positions never shift.
        Dim columnaTipoDato As String = ResolverNombreColumnaCatalogo(esquemaCtx, trans, ColCatalogoCampoTablaIds, ColCatalogoColumnaDestino)
        Dim tipoDato As String = ResolverNombreColumnaCatalogo(esquemaCtx, trans, ColCatalogoTipoDato)
        Dim formato As String = ResolverNombreColumnaCatalogo(esquemaCtx, trans, ColCatalogoFormato)
        Dim columnaFiltroCriterioLectura As String = ResolverNombreColumnaCatalogo(esquemaCtx, trans, ColCatalogoFiltroCampo1)
        Dim columnaFiltroCriterioRefCampo As String = ResolverNombreColumnaCatalogo(esquemaCtx, trans, ColCatalogoFiltroRefCampo)
        Dim columnaOrdenResolucion As String = ResolverNombreColumnaCatalogo(esquemaCtx, trans, ColCatalogoOrdenResolucion)

        ' Columnas DML v3.1 (si se usa la versión de mapeo enriquecida)
        Dim colTablaOrigen As String = If(usarColumnasDestinoDml, ResolverNombreColumnaCatalogo(esquemaCtx, trans, "tabla_destino", "tabla_origen"), "tabla_origen")
        Dim colCampoLecturaDml As String = If(usarColumnasDestinoDml, ResolverNombreColumnaCatalogoEscrituraDml(esquemaCtx, trans, colLectura), colLectura)
        Dim colRefCampoDml As String = If(usarColumnasDestinoDml, ResolverNombreColumnaCatalogo(esquemaCtx, trans, ColCatalogoFiltroRefCampo), "")
        Dim colDtAux2Dml As String = If(usarColumnasDestinoDml, ResolverNombreColumnaCatalogo(esquemaCtx, trans, "col_dt_id_aux2"), "")
        Dim colDtAux3Dml As String = If(usarColumnasDestinoDml, ResolverNombreColumnaCatalogo(esquemaCtx, trans, "col_dt_id_aux3"), "")
        Dim colDtAux4Dml As String = If(usarColumnasDestinoDml, ResolverNombreColumnaCatalogo(esquemaCtx, trans, "col_dt_id_aux4"), "")
        Dim colOrAux1Dml As String = If(usarColumnasDestinoDml, ResolverNombreColumnaCatalogo(esquemaCtx, trans, ColCatalogoFiltroCampo1), "")
        Dim colOrAux2Dml As String = If(usarColumnasDestinoDml, ResolverNombreColumnaCatalogo(esquemaCtx, trans, "col_or_id_aux2"), "")
        Dim colOrAux3Dml As String = If(usarColumnasDestinoDml, ResolverNombreColumnaCatalogo(esquemaCtx, trans, "col_or_id_aux3"), "")
        Dim colOrAux4Dml As String = If(usarColumnasDestinoDml, ResolverNombreColumnaCatalogo(esquemaCtx, trans, "col_or_id_aux4"), "")

        ' The result is read by position, not by alias: 0 campo, 1 origin table, 2 read column, 3
        ' id column, 4 ids column, 5 data type, 6 format, 7 and 8 the two filter columns, 9
        ' resolution order, 10–13 the four destination auxiliaries, 14–17 the four origin
        ' auxiliaries, then optionally the DML mode at 18 and the destination stage id after it.
        ' Some aliases repeat, which does not matter because nothing here reads by name. Adding or
        ' reordering a column means shifting every index in the reader loop.
        Dim sb As New StringBuilder()
        sb.Append("SELECT `campo`, `").Append(colTablaOrigen).Append("` AS `tabla_origen`, `").Append(colCampoLecturaDml).Append("` AS `campo_lectura`, `").Append(colId).Append("` AS `campo_id`, ")
        sb.Append(If(columnaTipoDato.Length > 0, "`" & columnaTipoDato & "`", "''")).Append(" AS `campo_tabla_ids`, ")
        sb.Append(If(tipoDato.Length > 0, "`" & tipoDato & "`", "''")).Append(" AS `tipo_dato`, ")
        sb.Append(If(formato.Length > 0, "`" & formato & "`", "''")).Append(" AS `formato`, ")
        sb.Append(If(columnaFiltroCriterioLectura.Length > 0, "IFNULL(`" & columnaFiltroCriterioLectura & "`, '')", "''")).Append(" AS `col_or_id_aux1`, ")
        sb.Append(If(columnaFiltroCriterioRefCampo.Length > 0, "IFNULL(`" & columnaFiltroCriterioRefCampo & "`, '')", "''")).Append(" AS `col_dt_id_aux1`, ")
        ' NULL orders become 9999 in SQL, the same default the reader applies to a NULL in
        ' position 9, so both paths give unset rows the same value.
        sb.Append(If(columnaOrdenResolucion.Length > 0, "IFNULL(`" & columnaOrdenResolucion & "`, 9999)", "9999")).Append(" AS `orden_resolucion`, ")
        ' Aliases y columnas Auxiliares DML v3.1 (siempre devueltas para que el DAO pueda parsearlas)
        sb.Append(If(colRefCampoDml.Length > 0, "IFNULL(TRIM(`" & colRefCampoDml & "`), '')", "''")).Append(" AS `col_dt_id_aux1`, ")
        sb.Append(If(colDtAux2Dml.Length > 0, "IFNULL(TRIM(`" & colDtAux2Dml & "`), '')", "''")).Append(" AS `col_dt_id_aux2`, ")
        sb.Append(If(colDtAux3Dml.Length > 0, "IFNULL(TRIM(`" & colDtAux3Dml & "`), '')", "''")).Append(" AS `col_dt_id_aux3`, ")
        sb.Append(If(colDtAux4Dml.Length > 0, "IFNULL(TRIM(`" & colDtAux4Dml & "`), '')", "''")).Append(" AS `col_dt_id_aux4`, ")
        sb.Append(If(colOrAux1Dml.Length > 0, "IFNULL(TRIM(`" & colOrAux1Dml & "`), '')", "''")).Append(" AS `col_or_id_aux1`, ")
        sb.Append(If(colOrAux2Dml.Length > 0, "IFNULL(TRIM(`" & colOrAux2Dml & "`), '')", "''")).Append(" AS `col_or_id_aux2`, ")
        sb.Append(If(colOrAux3Dml.Length > 0, "IFNULL(TRIM(`" & colOrAux3Dml & "`), '')", "''")).Append(" AS `col_or_id_aux3`, ")
        sb.Append(If(colOrAux4Dml.Length > 0, "IFNULL(TRIM(`" & colOrAux4Dml & "`), '')", "''")).Append(" AS `col_or_id_aux4`")

        ' These two columns are optional and appended after position 17 so the fixed positions
        ' stay put whether or not they exist; the reader uses the same two flags to find them.
        Dim tieneModoDml = DiccionarioTieneColumnaModoDml(trans)
        Dim tieneIdEtapaDestino = DiccionarioTieneColumnaIdEtapaDestino(trans)

        If tieneModoDml Then
            sb.Append(", IFNULL(TRIM(`").Append(ColCatalogoModoDml).Append("`), '') AS `").Append(ColCatalogoModoDml).Append("`")
        End If
        If tieneIdEtapaDestino Then
            sb.Append(", `").Append(ColCatalogoIdEtapaDestino).Append("`")
        End If

        ' Only the case id is a parameter; table and column names are concatenated into the text,
        ' so they come from the names resolved above.
        sb.Append(" FROM `").Append(TablaCampos).Append("` WHERE `id_asunto` = @asunto ")
        ' Filtro opcional: solo campos importables (is_importable = 1)
        If soloImportables Then
            sb.Append(" AND IFNULL(`is_importable`,0) = 1 ")
        End If
        ' Drops rows whose origin table is NULL or only whitespace, testing whichever column
        ' colTablaOrigen resolved to.
        If soloConTablaOrigen Then
            sb.Append(" AND `" & colTablaOrigen & "` IS NOT NULL AND TRIM(`" & colTablaOrigen & "`) <> '' ")
        End If
        Using cmdDic = CrearComando("", trans)
            cmdDic.Parameters.AddWithValue("@asunto", _asunto)
            ' The file-type filter is appended after all other WHERE conditions and is handed this
            ' command, so anything it adds must go on this same command before execution.
            Dim sqlDic = sb.ToString() & SqlFiltroDiccionarioTipoFichero(cmdDic, trans)
            cmdDic.CommandText = sqlDic
            Using rd = cmdDic.ExecuteReader()
                While rd.Read()
                    ' Rows with a NULL or empty field name are skipped; the trimmed name is the
                    ' grouping key for DestinosPorCampo.
                    Dim campoFichero As String = If(rd.IsDBNull(0), "", System.Convert.ToString(rd(0), CultureInfo.InvariantCulture).Trim())
                    If campoFichero.Length = 0 Then Continue While

                    ' Text columns are trimmed and NULLs become empty strings, except Formato,
                    ' which keeps Nothing for a NULL and is passed on that way to
                    ' ResolverFormatoImportacion below.
                    Dim destino As New LorneRelMapeoCampoDestino() With {
                        .CampoFichero = campoFichero,
                        .TablaOrigen = If(rd.IsDBNull(1), "", System.Convert.ToString(rd(1), CultureInfo.InvariantCulture).Trim()),
                        .CampoLectura = If(rd.IsDBNull(2), "", System.Convert.ToString(rd(2), CultureInfo.InvariantCulture).Trim()),
                        .CampoId = If(rd.IsDBNull(3), "", System.Convert.ToString(rd(3), CultureInfo.InvariantCulture).Trim()),
                        .CampoTablaIds = If(rd.IsDBNull(4), "", System.Convert.ToString(rd(4), CultureInfo.InvariantCulture).Trim()),
                        .TipoDato = LorneRelConversionValores.ParseTipoDatoCatalogo(If(rd.IsDBNull(5), "", System.Convert.ToString(rd(5), CultureInfo.InvariantCulture))),
                        .Formato = If(rd.IsDBNull(6), Nothing, System.Convert.ToString(rd(6), CultureInfo.InvariantCulture).Trim()),
                        .FiltroCampo1 = If(rd.IsDBNull(7), "", System.Convert.ToString(rd(7), CultureInfo.InvariantCulture).Trim()),
                        .FiltroRefCampo = If(rd.IsDBNull(8), "", System.Convert.ToString(rd(8), CultureInfo.InvariantCulture).Trim()),
                        .OrdenResolucion = If(rd.IsDBNull(9), 9999, System.Convert.ToInt32(rd(9), CultureInfo.InvariantCulture))
                        }

                    ' Lectura de Auxiliares DML v3.1 (Creadas con Alias Idénticos para mantener índices de columna estáticos)
                    ' Primeras 4 siempre son col_dt_id_auxN
                    For aux As Integer = 0 To 3
                        ' Slot N pairs the destination auxiliary at 10+N with the origin auxiliary
                        ' at 14+N. Example: position 10 holds id_cliente and 14 is empty, so the
                        ' map gets id_cliente → id_cliente. If 14 held cod_cli, the map would get
                        ' id_cliente → cod_cli instead. An origin name that fails
                        ' EsIdentificadorSqlSeguro also falls back to the destination name.
                        Dim idxAux = 10 + aux
                        Dim idxOrAux = 14 + aux
                        ' Guards against a shorter result; with the fixed SELECT above, positions
                        ' up to 17 are always present.
                        If idxAux >= rd.FieldCount Then Exit For
                        Dim alias_clave = If(rd.IsDBNull(idxAux), "", System.Convert.ToString(rd(idxAux), CultureInfo.InvariantCulture).Trim())
                        If alias_clave.Length = 0 OrElse Not EsIdentificadorSqlSeguro(alias_clave) Then Continue For
                        ' A key repeated across slots is listed once (case-insensitive), while its
                        ' map entry is set again by the later slot.
                        If Not destino.ClavesDestinoAuxiliares.Any(Function(x) x.Equals(alias_clave, StringComparison.OrdinalIgnoreCase)) Then
                            destino.ClavesDestinoAuxiliares.Add(alias_clave)
                        End If
                        Dim nombreColumnaIds = alias_clave
                        If idxOrAux < rd.FieldCount AndAlso Not rd.IsDBNull(idxOrAux) Then
                            Dim nombreAuxOrigen = System.Convert.ToString(rd(idxOrAux), CultureInfo.InvariantCulture).Trim()
                            If nombreAuxOrigen.Length > 0 AndAlso EsIdentificadorSqlSeguro(nombreAuxOrigen) Then
                                nombreColumnaIds = nombreAuxOrigen
                            End If
                        End If
                        destino.MapeoAuxDestinoATablaIds(alias_clave) = nombreColumnaIds
                    Next

                    ' Si estamos usando columnas destino, el CampoId es el primer auxiliar
                    If usarColumnasDestinoDml Then
                        ' In DML mode the first auxiliary key replaces the id column read from
                        ' position 3; with no valid auxiliary the original CampoId is kept.
                        If destino.ClavesDestinoAuxiliares.Count > 0 Then
                            destino.CampoId = destino.ClavesDestinoAuxiliares(0)
                        End If
                    End If

                    ' Position 18 holds the DML mode only when that column was selected; otherwise
                    ' the stage id sits at 18, so idxBase advances just past the mode column.
                    Dim idxBase = 18
                    If tieneModoDml Then
                        If idxBase < rd.FieldCount AndAlso Not rd.IsDBNull(idxBase) Then
                            destino.ModoDml = System.Convert.ToString(rd(idxBase), CultureInfo.InvariantCulture).Trim()
                        End If
                        idxBase += 1
                    End If

                    If tieneIdEtapaDestino AndAlso idxBase < rd.FieldCount AndAlso Not rd.IsDBNull(idxBase) Then
                        ' A NULL or absent stage id leaves IdEtapaDestino at its initial value.
                        destino.IdEtapaDestino = System.Convert.ToInt32(rd(idxBase), CultureInfo.InvariantCulture)
                    End If

                    ' Normalizar Auxiliares vacíos
                    If String.IsNullOrWhiteSpace(destino.FiltroCampo1) Then destino.FiltroCampo1 = Nothing
                    If String.IsNullOrWhiteSpace(destino.FiltroRefCampo) Then destino.FiltroRefCampo = Nothing

                    ' Runs after the auxiliary override, so the format resolver sees the final
                    ' CampoId.
                    destino.Formato = LorneRelConversionValores.ResolverFormatoImportacion(campoFichero, destino.CampoLectura, destino.CampoId, destino.Formato)
                    ' When no ids column is configured the id column stands in for it; if both are
                    ' blank the value is Nothing rather than an empty string.
                    If String.IsNullOrWhiteSpace(destino.CampoTablaIds) Then
                        destino.CampoTablaIds = If(String.IsNullOrWhiteSpace(destino.CampoId), Nothing, destino.CampoId)
                    End If

                    ' A file field may map to several destinations, and each row appends to that
                    ' field's list in the order the reader returns it.
                    If Not contexto.DestinosPorCampo.ContainsKey(campoFichero) Then
                        contexto.DestinosPorCampo(campoFichero) = New List(Of LorneRelMapeoCampoDestino)()
                    End If
                    contexto.DestinosPorCampo(campoFichero).Add(destino)
                End While
            End Using
        End Using

        ' ── Carga Columnas Raw (Tablas de Ficheros) para validaciones de catálogo ──
        Dim sqlCols As String = "SELECT DISTINCT `campo` FROM `dodoM_import_diccionario` WHERE `campo` IS NOT NULL AND TRIM(`campo`) <> '' AND `id_asunto` = @asunto"
        ' Second pass over the dictionary with the case and file-type filter but without the
        ' importable or origin-table filters. It is keyed by the sanitized MySQL column name so a
        ' table column can be traced back to its dictionary field. When two fields sanitize to the
        ' same name, the first one read wins.
        Using cmdDicCols = CrearComando("", trans)
            cmdDicCols.Parameters.AddWithValue("@asunto", _asunto)
            sqlCols &= SqlFiltroDiccionarioTipoFichero(cmdDicCols, trans)
            cmdDicCols.CommandText = sqlCols
            Using rd = cmdDicCols.ExecuteReader()
                While rd.Read()
                    ' The SQL already excludes NULL and blank names, so there is no DBNull check
                    ' here; the length test is a second guard after trimming.
                    Dim nombreCol = System.Convert.ToString(rd(0), CultureInfo.InvariantCulture).Trim()
                    If nombreCol.Length = 0 Then Continue While

                    Dim clave = SanearNombreColumnaMysql(nombreCol)
                    If Not contexto.CampoCatalogoPorColumnaDesglose.ContainsKey(clave) Then
                        contexto.CampoCatalogoPorColumnaDesglose(clave) = nombreCol
                    End If
                End While
            End Using
        End Using

        Return contexto
    End Function


    ''' <summary>
    ''' Turns a case code into a lower-case table-name fragment. Characters outside a–z, 0–9 and _
    ''' become underscores, runs collapse, edge underscores are removed, a leading digit gets v_,
    ''' and the result is cut to 32 characters including that prefix. Example: '7-Cliente X' →
    ''' '7_cliente_x' → 'v_7_cliente_x'. Nothing, blank or all-symbol input gives an empty string.
    ''' </summary>
    Private Shared Function SanearNombreTablaControlImportacion(codigoAsunto As String) As String
        Dim s = (If(codigoAsunto, "")).Trim().ToLowerInvariant()
        If s.Length = 0 Then Return ""
        s = Regex.Replace(s, "[^a-z0-9_]", "_", RegexOptions.CultureInvariant)
        s = Regex.Replace(s, "_+", "_", RegexOptions.CultureInvariant).Trim("_"c)
        If s.Length = 0 Then Return ""
        If Char.IsDigit(s(0)) Then s = "v_" & s
        If s.Length > 32 Then s = s.Substring(0, 32)
        Return s
    End Function


    ''' <summary>
    ''' Same steps as the table-name sanitizer, but it keeps letter case, prefixes i_ to a leading
    ''' digit and cuts to maxLen. Example: 'Tabla.Ventas 2' → 'Tabla_Ventas_2'. The index-name
    ''' builders below pass 16–24 so that 'ix_' plus the parts stays under MySQL's 64-character
    ''' identifier limit. Truncation can leave a trailing underscore.
    ''' </summary>
    Private Shared Function LimitarIdentificadorSql(nombre As String, Optional maxLen As Integer = 62) As String
        Dim s = (If(nombre, "")).Trim()
        If s.Length = 0 Then Return ""
        s = Regex.Replace(s, "[^a-zA-Z0-9_]", "_", RegexOptions.CultureInvariant)
        s = Regex.Replace(s, "_+", "_", RegexOptions.CultureInvariant).Trim("_"c)
        If s.Length = 0 Then Return ""
        If Char.IsDigit(s(0)) Then s = "i_" & s
        If s.Length > maxLen Then s = s.Substring(0, maxLen)
        Return s
    End Function


    ''' <summary>
    ''' A row exists for each column of an index, so LIMIT 1 is enough; ExecuteScalar gives Nothing
    ''' when no row matches, which yields False.
    ''' </summary>
    Private Function ExisteIndice(esquema As String, tabla As String, indice As String, trans As MySqlTransaction) As Boolean
        Using cmd = CrearComando(
            "SELECT 1 FROM information_schema.STATISTICS WHERE TABLE_SCHEMA = @s AND TABLE_NAME = @t AND INDEX_NAME = @i LIMIT 1", trans)
            cmd.Parameters.AddWithValue("@s", esquema)
            cmd.Parameters.AddWithValue("@t", tabla)
            cmd.Parameters.AddWithValue("@i", indice)
            Dim o = cmd.ExecuteScalar()
            Return o IsNot Nothing AndAlso Not o Is DBNull.Value
        End Using
    End Function


    ''' <summary>
    ''' Unlike ExisteIndice, this matches any index, of any name or column position, that contains
    ''' the column.
    ''' </summary>
    Private Function ExisteIndiceEnColumna(esquema As String, tabla As String, columna As String, trans As MySqlTransaction) As Boolean
        Using cmd = CrearComando(
            "SELECT 1 FROM information_schema.STATISTICS WHERE TABLE_SCHEMA = @s AND TABLE_NAME = @t AND COLUMN_NAME = @c LIMIT 1", trans)
            cmd.Parameters.AddWithValue("@s", esquema)
            cmd.Parameters.AddWithValue("@t", tabla)
            cmd.Parameters.AddWithValue("@c", columna)
            Dim o = cmd.ExecuteScalar()
            Return o IsNot Nothing AndAlso Not o Is DBNull.Value
        End Using
    End Function


    ''' <summary>
    ''' Returns the full COLUMN_TYPE text, for example 'int(11) unsigned', or an empty string when
    ''' the column is not found; AsegurarTipoCompatibleFk compares and reuses this text verbatim.
    ''' </summary>
    Private Function ObtenerColumnType(esquema As String, tabla As String, columna As String, trans As MySqlTransaction) As String
        Using cmd = CrearComando(
            "SELECT COLUMN_TYPE FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = @s AND TABLE_NAME = @t AND COLUMN_NAME = @c LIMIT 1", trans)
            cmd.Parameters.AddWithValue("@s", esquema)
            cmd.Parameters.AddWithValue("@t", tabla)
            cmd.Parameters.AddWithValue("@c", columna)
            Dim o = cmd.ExecuteScalar()
            If o Is Nothing OrElse o Is DBNull.Value Then Return ""
            Return System.Convert.ToString(o, Globalization.CultureInfo.InvariantCulture).Trim()
        End Using
    End Function


    ''' <summary>
    ''' Only the four TEXT types count, because MySQL needs a prefix length to index them; any other
    ''' type, or a column that is not found, returns False.
    ''' </summary>
    Private Function EsColumnaTextoParaIndicePrefijo(esquema As String, tabla As String, columna As String, trans As MySqlTransaction) As Boolean
        Using cmd = CrearComando(
            "SELECT DATA_TYPE FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = @s AND TABLE_NAME = @t AND COLUMN_NAME = @c LIMIT 1", trans)
            cmd.Parameters.AddWithValue("@s", esquema)
            cmd.Parameters.AddWithValue("@t", tabla)
            cmd.Parameters.AddWithValue("@c", columna)
            Dim o = cmd.ExecuteScalar()
            If o Is Nothing OrElse o Is DBNull.Value Then Return False
            Dim tipo = System.Convert.ToString(o, Globalization.CultureInfo.InvariantCulture).Trim().ToLowerInvariant()
            Return tipo = "text" OrElse tipo = "tinytext" OrElse tipo = "mediumtext" OrElse tipo = "longtext"
        End Using
    End Function


    ''' <summary>
    ''' Builds the column part of an ADD KEY clause. Example: a TEXT column nota gives `nota`(120),
    ''' and an INT column id gives `id`. The name is wrapped in backticks but not escaped, so
    ''' callers check names first.
    ''' </summary>
    Private Function FragmentoColumnaIndice(esquema As String,
                                            tabla As String,
                                            columna As String,
                                            trans As MySqlTransaction,
                                            Optional prefijoTexto As Integer = 120) As String
        If EsColumnaTextoParaIndicePrefijo(esquema, tabla, columna, trans) Then
            Return "`" & columna & "`(" & prefijoTexto.ToString(Globalization.CultureInfo.InvariantCulture) & ")"
        End If
        Return "`" & columna & "`"
    End Function


    ''' <summary>
    ''' Each missing index is created and logged, and any DDL error is logged and skipped rather
    ''' than thrown. Nothing happens for blank names, no rows or a missing CSV table. Three kinds of
    ''' index are added: one on id_fichero plus id_desglose_csv, one per field column on id_fichero
    ''' plus that column, and one per distinct origin table, auxiliary and read-column triple. ALTER
    ''' TABLE commits implicitly in MySQL, so running this inside trans ends whatever that
    ''' transaction held.
    ''' </summary>
    Private Sub AsegurarIndicesRendimientoControlIds(esquema As String,
                                                       tablaCsv As String,
                                                       filas As List(Of FilaDiccionarioImport),
                                                       trans As MySqlTransaction,
                                                       Optional log As Action(Of String) = Nothing)
        If String.IsNullOrWhiteSpace(esquema) OrElse String.IsNullOrWhiteSpace(tablaCsv) OrElse filas Is Nothing OrElse filas.Count = 0 Then Return
        If Not ExisteTabla(esquema, tablaCsv, trans) Then Return
        ' Existence is tested by this exact name, e.g. table clientes_csv gives
        ' ix_clientes_csv_idf_desg; an equivalent index under another name is not detected, and a
        ' second one is added.
        Dim ixCabecera = "ix_" & LimitarIdentificadorSql(tablaCsv, 24) & "_idf_desg"
        If ExisteColumnaEnTabla(esquema, tablaCsv, ColDesgloseIdFichero, trans) AndAlso
           ExisteColumnaEnTabla(esquema, tablaCsv, ColValoresIdDesgloseCsv, trans) AndAlso
           Not ExisteIndice(esquema, tablaCsv, ixCabecera, trans) Then
            Dim ddlCab = "ALTER TABLE `" & tablaCsv & "` ADD KEY `" & ixCabecera & "` (`id_fichero`, `id_desglose_csv`)"
            Try
                Using cmd = CrearComando(ddlCab, trans)
                    cmd.ExecuteNonQuery()
                End Using
                If log IsNot Nothing Then log("Control IDs: índice creado " & tablaCsv & "." & ixCabecera)
            Catch ex As Exception
                If log IsNot Nothing Then log("Control IDs: índice omitido " & tablaCsv & "." & ixCabecera & " (" & ex.Message & ")")
            End Try
        End If

        ' Índice de soporte para matching por identificador vía ColOr*Aux.
        ' Evita escaneo completo de la tabla origen en cada cabecera.
        Dim auxPareja As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each d In filas
            If d Is Nothing OrElse String.IsNullOrWhiteSpace(d.Campo) OrElse String.IsNullOrWhiteSpace(d.TablaOrigen) OrElse String.IsNullOrWhiteSpace(d.ColOrLectura) Then Continue For
            ' The CSV column is the sanitized field name; a row whose column is not in this table
            ' is skipped before any index work.
            Dim colCsv = SanearNombreColumnaMysql(d.Campo)
            If Not EsIdentificadorSqlSeguro(colCsv) OrElse Not ExisteColumnaEnTabla(esquema, tablaCsv, colCsv, trans) Then Continue For

            Dim ixCsv = "ix_" & LimitarIdentificadorSql(tablaCsv, 24) & "_idf_" & LimitarIdentificadorSql(colCsv, 24)

            ' Checked per row, so a second field that sanitizes to the same column finds the index
            ' the first one created and skips it.
            If Not ExisteIndice(esquema, tablaCsv, ixCsv, trans) Then
                Dim fragCsv = FragmentoColumnaIndice(esquema, tablaCsv, colCsv, trans, 120)
                Dim ddlCsv = "ALTER TABLE `" & tablaCsv & "` ADD KEY `" & ixCsv & "` (`id_fichero`, " & fragCsv & ")"
                Try
                    Using cmd = CrearComando(ddlCsv, trans)
                        cmd.ExecuteNonQuery()
                    End Using
                    If log IsNot Nothing Then log("Control IDs: índice creado " & tablaCsv & "." & ixCsv)
                Catch ex As Exception
                    If log IsNot Nothing Then log("Control IDs: índice omitido " & tablaCsv & "." & ixCsv & " (" & ex.Message & ")")
                End Try
            End If

            ' The origin-table index needs a safe, existing table, read column and auxiliary
            ' column; failing any check skips only this row's origin index, after its CSV index
            ' has already been handled.
            If Not EsIdentificadorSqlSeguro(d.TablaOrigen) OrElse Not EsIdentificadorSqlSeguro(d.ColOrLectura) Then Continue For
            If Not ExisteTabla(esquema, d.TablaOrigen, trans) Then Continue For
            If Not ExisteColumnaEnTabla(esquema, d.TablaOrigen, d.ColOrLectura, trans) Then Continue For

            Dim auxOr = ColAuxOrDefault(d.ColOrIdAux, ColIdAsunto)
            If Not EsIdentificadorSqlSeguro(auxOr) OrElse Not ExisteColumnaEnTabla(esquema, d.TablaOrigen, auxOr, trans) Then Continue For

            ' Lower-cased key, for example clientes|id_asunto|nif, so rows sharing the same origin
            ' table, auxiliary and read column attempt the index once per call.
            Dim key = (d.TablaOrigen & "|" & auxOr & "|" & d.ColOrLectura).ToLowerInvariant()
            If auxPareja.Contains(key) Then Continue For
            auxPareja.Add(key)

            ' At most 3+22+1+16+1+16 = 59 characters.
            Dim ixAux = "ix_" & LimitarIdentificadorSql(d.TablaOrigen, 22) & "_" & LimitarIdentificadorSql(auxOr, 16) & "_" & LimitarIdentificadorSql(d.ColOrLectura, 16)

            If Not ExisteIndice(esquema, d.TablaOrigen, ixAux, trans) Then
                Dim fragAux = FragmentoColumnaIndice(esquema, d.TablaOrigen, auxOr, trans, 120)
                Dim fragLec = FragmentoColumnaIndice(esquema, d.TablaOrigen, d.ColOrLectura, trans, 120)
                ' When the origin table has f_eliminar, it sits between the auxiliary and read
                ' columns, giving (aux, f_eliminar, read) instead of (aux, read).
                Dim tieneFEliminar = ExisteColumnaEnTabla(esquema, d.TablaOrigen, "f_eliminar", trans)
                Dim ddlAux = "ALTER TABLE `" & d.TablaOrigen & "` ADD KEY `" & ixAux & "` (" & fragAux & ", " & If(tieneFEliminar, "`f_eliminar`, ", "") & fragLec & ")"
                Try
                    Using cmd = CrearComando(ddlAux, trans)
                        cmd.ExecuteNonQuery()
                    End Using
                    If log IsNot Nothing Then log("Control IDs: índice creado " & d.TablaOrigen & "." & ixAux)
                Catch ex As Exception
                    If log IsNot Nothing Then log("Control IDs: índice omitido " & d.TablaOrigen & "." & ixAux & " (" & ex.Message & ")")
                End Try
            End If
        Next
    End Sub


    ''' <summary>
    ''' Returns False without touching UltimoError when any name is blank, and False with
    ''' UltimoError set when either column type cannot be read. Returns True when the types already
    ''' match or after the child column is altered, and an ALTER error is not caught here. Example:
    ''' parent bigint(20) unsigned, child int(11), permiteNullHija True gives ALTER TABLE `h` MODIFY
    ''' COLUMN `c` bigint(20) unsigned NULL. MODIFY redefines the whole column, so a default or
    ''' comment not in this text is not carried over.
    ''' </summary>
    Private Function AsegurarTipoCompatibleFk(esquema As String,
                                              tablaHija As String,
                                              colHija As String,
                                              tablaPadre As String,
                                              colPadre As String,
                                              permiteNullHija As Boolean,
                                              trans As MySqlTransaction) As Boolean
        If String.IsNullOrWhiteSpace(esquema) OrElse
           String.IsNullOrWhiteSpace(tablaHija) OrElse
           String.IsNullOrWhiteSpace(colHija) OrElse
           String.IsNullOrWhiteSpace(tablaPadre) OrElse
           String.IsNullOrWhiteSpace(colPadre) Then
            Return False
        End If

        Dim typePadre = ObtenerColumnType(esquema, tablaPadre, colPadre, trans)
        If String.IsNullOrWhiteSpace(typePadre) Then
            UltimoError = "No se pudo resolver tipo de columna padre para FK: " & tablaPadre & "." & colPadre
            Return False
        End If

        Dim typeHija = ObtenerColumnType(esquema, tablaHija, colHija, trans)
        If String.IsNullOrWhiteSpace(typeHija) Then
            UltimoError = "No se pudo resolver tipo de columna hija para FK: " & tablaHija & "." & colHija
            Return False
        End If

        ' A case-insensitive text comparison, so any difference, even only in display width or
        ' unsigned, triggers the ALTER.
        If String.Equals(typeHija, typePadre, StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        Dim ddl = "ALTER TABLE `" & tablaHija & "` MODIFY COLUMN `" & colHija & "` " & typePadre & If(permiteNullHija, " NULL", " NOT NULL")
        Using cmd = CrearComando(ddl, trans)
            cmd.ExecuteNonQuery()
        End Using
        Return True
    End Function


    ''' <summary>
    ''' Matches only FOREIGN KEY constraints on this table, so a primary or unique key with the same
    ''' name does not count.
    ''' </summary>
    Private Function ExisteForeignKey(esquema As String, tabla As String, constraintName As String, trans As MySqlTransaction) As Boolean
        Using cmd = CrearComando(
            "SELECT 1 FROM information_schema.TABLE_CONSTRAINTS WHERE TABLE_SCHEMA = @s AND TABLE_NAME = @t " &
            "AND CONSTRAINT_TYPE = 'FOREIGN KEY' AND CONSTRAINT_NAME = @c LIMIT 1", trans)
            cmd.Parameters.AddWithValue("@s", esquema)
            cmd.Parameters.AddWithValue("@t", tabla)
            cmd.Parameters.AddWithValue("@c", constraintName)
            Dim o = cmd.ExecuteScalar()
            Return o IsNot Nothing AndAlso Not o Is DBNull.Value
        End Using
    End Function

    ''' <summary>
    ''' Only the exception itself is inspected, so a lock error wrapped as an InnerException returns
    ''' False, unlike the two checks below.
    ''' </summary>
    Private Shared Function EsErrorBloqueoMySql(ex As Exception) As Boolean
        Dim my = TryCast(ex, MySqlException)
        If my Is Nothing Then Return False
        Return my.Number = 1205 OrElse my.Number = 1213  ' lock wait timeout / deadlock
    End Function

    ''' <summary>
    ''' Tests the exception's own MySQL error number against three codes, then walks the whole
    ''' InnerException chain for connection-loss wording, lower-casing each message; a match at any
    ''' depth returns True.
    ''' </summary>
    Private Shared Function EsErrorConexionTransitorioMySql(ex As Exception) As Boolean
        Dim my = TryCast(ex, MySqlException)
        If my IsNot Nothing AndAlso (my.Number = 2006 OrElse my.Number = 2013 OrElse my.Number = 2055) Then
            Return True
        End If

        Dim cur = ex
        While cur IsNot Nothing
            Dim msg = (If(cur.Message, "")).ToLowerInvariant()
            If msg.Contains("failed to read the result set") OrElse
               msg.Contains("incomplete response") OrElse
               msg.Contains("endofstream") OrElse
               msg.Contains("connection unexpectedly") OrElse
               msg.Contains("lost connection") Then
                Return True
            End If
            cur = cur.InnerException
        End While

        Return False
    End Function

    ''' <summary>
    ''' Purely message-based and independent of exception type, so a timeout wrapped inside another
    ''' exception is recognised at any depth; message wording is the only signal.
    ''' </summary>
    Private Shared Function EsErrorTimeoutComandoMySql(ex As Exception) As Boolean
        Dim cur = ex
        While cur IsNot Nothing
            Dim msg = (If(cur.Message, "")).ToLowerInvariant()
            If msg.Contains("command timeout") OrElse
               msg.Contains("timeout expired") OrElse
               msg.Contains("execution timeout") Then
                Return True
            End If
            cur = cur.InnerException
        End While
        Return False
    End Function


End Class
