' Moves the parsed rows of an import file from the breakdown table into the values table, resolves
' foreign keys there, and adjusts column types, all inside the caller's MySQL transaction.
' EjecutarSubfaseValoresPorSqlJoin first copies every breakdown row of the file with one INSERT
' ... SELECT. It then runs one batched UPDATE per foreign-key configuration, in the order given by
' ListarConfiguracionesFkValoresOrdenadas. The link-column helpers share a cached column name, so
' both the copy and the updates join on the same key.
' RefinarTiposColumnasDesgloseYValoresPorCatalogo narrows text columns to typed ones when every
' stored value fits the type from the dictionary. The shared helpers at the end read import files
' line by line and detect the CSV separator of the header.
Imports System.IO
Imports MySqlConnector
Imports System.Text
Imports System.Globalization

Partial Public Class importacion_datos_cliente

    ''' <summary>
    ''' Picks the values-table column that joins to the breakdown primary key, preferring
    ''' ColValoresIdDesgloseCsv over ColValoresIdDesglose. The first answer is cached in
    ''' _columnaIdDesgloseValoresResuelta and returned on later calls without querying the schema.
    ''' That includes the fallback chosen when there is no schema or the table does not exist yet.
    ''' </summary>
    Private Function ColumnaClaveDesgloseValoresEnTabla(Optional trans As MySqlTransaction = Nothing) As String
        If Not String.IsNullOrEmpty(_columnaIdDesgloseValoresResuelta) Then Return _columnaIdDesgloseValoresResuelta
        Dim esquema = EsquemaActual()
        ' With no schema or no table there is nothing to inspect, so the csv name is assumed and
        ' cached.
        If String.IsNullOrEmpty(esquema) OrElse Not ExisteTabla(esquema, TablaDesgloseValores, trans) Then
            _columnaIdDesgloseValoresResuelta = ColValoresIdDesgloseCsv
            Return _columnaIdDesgloseValoresResuelta
        End If
        If ExisteColumnaEnTabla(esquema, TablaDesgloseValores, ColValoresIdDesgloseCsv, trans) Then
            _columnaIdDesgloseValoresResuelta = ColValoresIdDesgloseCsv
        ElseIf ExisteColumnaEnTabla(esquema, TablaDesgloseValores, ColValoresIdDesglose, trans) Then
            _columnaIdDesgloseValoresResuelta = ColValoresIdDesglose
        Else
            _columnaIdDesgloseValoresResuelta = ColValoresIdDesgloseCsv
        End If
        Return _columnaIdDesgloseValoresResuelta
    End Function

    ''' <summary>Etiqueta para logs: columna de valores alineada con el PK de desglose (CSV vs importación estándar).</summary>
    Private Function EtiquetaIdDesgloseLog(Optional trans As MySqlTransaction = Nothing) As String
        Dim c = ColumnaClaveDesgloseValoresEnTabla(trans)
        ' Guards the log label against a blank result by falling back to the csv column name.
        If String.IsNullOrWhiteSpace(c) Then Return ColValoresIdDesgloseCsv
        Return c
    End Function

    ''' <summary>Columnas de enlace padre→hijo en desglose_valores: id_desglose_csv y/o id_desglose, según existan en la tabla.</summary>
    Private Function ObtenerColumnasEnlaceDesgloseValores(trans As MySqlTransaction) As List(Of String)
        ' Unlike ColumnaClaveDesgloseValoresEnTabla, this can return both link columns, csv first.
        ' It is not cached and queries the schema on every call.
        Dim resultado As New List(Of String)
        Dim esquema = EsquemaActual()
        If String.IsNullOrEmpty(esquema) OrElse Not ExisteTabla(esquema, TablaDesgloseValores, trans) Then
            resultado.Add(ColValoresIdDesgloseCsv)
            Return resultado
        End If
        If ExisteColumnaEnTabla(esquema, TablaDesgloseValores, ColValoresIdDesgloseCsv, trans) Then resultado.Add(ColValoresIdDesgloseCsv)
        ' Con la columna csv también se rellena el enlace físico al PK, si existe.
        If ExisteColumnaEnTabla(esquema, TablaDesgloseValores, ColValoresIdDesglose, trans) AndAlso Not resultado.Contains(ColValoresIdDesglose, StringComparer.OrdinalIgnoreCase) Then resultado.Add(ColValoresIdDesglose)
        ' If neither column exists, the single cached key column is used, so the list is never
        ' empty here.
        If resultado.Count = 0 Then resultado.Add(ColumnaClaveDesgloseValoresEnTabla(trans))
        Return resultado
    End Function

    ''' <summary>Devuelve las columnas de datos sin las columnas de enlace a desglose (p. ej. id_desglose, id_desglose_csv).</summary>
    Private Function ColumnasDatosValoresSinEnlace(columnasMysql As List(Of String), trans As MySqlTransaction) As List(Of String)
        ' The link columns are filled from the breakdown primary key by the INSERT, so they must
        ' not also be copied as data columns by name.
        Dim enlace = ObtenerColumnasEnlaceDesgloseValores(trans)
        Dim s As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each col In enlace
            s.Add(col)
        Next
        Dim r As New List(Of String)
        ' A null column list yields an empty list, so the INSERT then copies only the link
        ' columns.
        If columnasMysql Is Nothing Then Return r
        For Each c In columnasMysql
            ' Blank names are dropped, and matching against link names ignores case.
            If Not String.IsNullOrWhiteSpace(c) AndAlso Not s.Contains(c) Then r.Add(c)
        Next
        Return r
    End Function

    ''' <summary>
    ''' Returns the position of the first header equal to the field, ignoring case, or -1 when the
    ''' field is empty, the list is null or there is no match.
    ''' </summary>
    Private Function IndiceColumnaCatalogo(campoCatalogo As String, cabecerasCatalogo As List(Of String)) As Integer
        If String.IsNullOrEmpty(campoCatalogo) OrElse cabecerasCatalogo Is Nothing Then Return -1
        For i = 0 To cabecerasCatalogo.Count - 1
            If String.Equals(cabecerasCatalogo(i), campoCatalogo, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Builds one FK-resolution configuration per valid destination of every field that has a
    ''' source table. Each header in cabecerasCatalogo is assumed to sit at the same position as its
    ''' MySQL column in columnasMysql.
    ''' </summary>
    Private Function ListarConfiguracionesFkValoresOrdenadas(cabecerasCatalogo As List(Of String), columnasMysql As List(Of String), ctxMapeo As LorneRelMapeoCargaContexto, camposConTablaOrigen As HashSet(Of String)) As List(Of ConfigResolucionFkValores)
        Dim configs As New List(Of ConfigResolucionFkValores)
        Dim vistosCampo As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If camposConTablaOrigen Is Nothing OrElse ctxMapeo?.DestinosPorCampo Is Nothing Then Return configs
        For Each campoTablaOrigen In camposConTablaOrigen
            If String.IsNullOrEmpty(campoTablaOrigen) Then Continue For
            Dim idxCat = IndiceColumnaCatalogo(campoTablaOrigen, cabecerasCatalogo)
            ' A header with no column at the same index, such as index 5 when only 5 columns
            ' exist, is skipped silently.
            If idxCat < 0 OrElse columnasMysql Is Nothing OrElse idxCat >= columnasMysql.Count Then Continue For
            Dim colMysql = columnasMysql(idxCat)
            ' Every name that is later spliced into SQL between backticks must pass
            ' EsIdentificadorSqlSeguro, or the field or destination is skipped.
            If String.IsNullOrWhiteSpace(colMysql) OrElse Not EsIdentificadorSqlSeguro(colMysql) Then Continue For
            Dim lstDestinos As List(Of LorneRelMapeoCampoDestino) = Nothing
            If Not ctxMapeo.DestinosPorCampo.TryGetValue(campoTablaOrigen, lstDestinos) OrElse lstDestinos Is Nothing Then Continue For
            For Each d In lstDestinos
                If d Is Nothing Then Continue For
                Dim tOrigen = (If(d.TablaOrigen, "")).Trim()
                Dim campoLectura = (If(d.CampoLectura, "")).Trim()
                Dim campoId = (If(d.CampoId, "")).Trim()
                If tOrigen.Length = 0 OrElse campoLectura.Length = 0 OrElse campoId.Length = 0 Then Continue For
                If Not EsIdentificadorSqlSeguro(tOrigen) OrElse Not EsIdentificadorSqlSeguro(campoLectura) OrElse Not EsIdentificadorSqlSeguro(campoId) Then Continue For
                Dim cfg As New ConfigResolucionFkValores With {
                    .CampoCatalogo = campoTablaOrigen,
                    .ColMysql = colMysql,
                    .Orden = d.OrdenResolucion,
                    .Dest = d
                }
                Dim ck = ClaveConfigResolucionFkValores(cfg)
                ' Configurations that produce an empty key or repeat an earlier key are dropped,
                ' so each distinct key leads to only one UPDATE.
                If ck.Length = 0 OrElse Not vistosCampo.Add(ck) Then Continue For
                configs.Add(cfg)
            Next
        Next
        ' Sorts by OrdenResolucion, then by field name. A later configuration's reference filter
        ' reads the values table, so it sees ids already written by earlier ones. List.Sort is not
        ' stable, so ties on both keys have no fixed order.
        configs.Sort(Function(a, b)
                         Dim c = a.Orden.CompareTo(b.Orden)
                         If c <> 0 Then Return c
                         Return String.Compare(a.CampoCatalogo, b.CampoCatalogo, StringComparison.OrdinalIgnoreCase)
                     End Function)
        Return configs
    End Function


    Private Function EjecutarInsertValoresCopiaDesdeDesgloseSql(idFichero As Long, columnasMysql As List(Of String), trans As MySqlTransaction) As Boolean
        ' The breakdown primary key feeds every link column, so with both link columns present
        ' each gets the same id.
        Dim pkDesglose = ObtenerColumnaPkDesgloseFichero(EsquemaActual(), trans)
        If Not EsIdentificadorSqlSeguro(pkDesglose) Then
            UltimoError = "PK del desglose no válida para INSERT SELECT en valores."
            Return False
        End If

        Dim colsEnlace = ObtenerColumnasEnlaceDesgloseValores(trans)
        ' On failure the reason is left in UltimoError and False is returned; the caller stops the
        ' subphase.
        If colsEnlace.Count = 0 Then
            UltimoError = "No hay columna de enlace en " & TablaDesgloseValores & "."
            Return False
        End If

        ' Data columns are copied by name, so each one must exist in both the breakdown and the
        ' values tables.
        Dim colsDatos = ColumnasDatosValoresSinEnlace(columnasMysql, trans)

        Dim sb As New System.Text.StringBuilder()
        sb.Append("INSERT INTO `").Append(TablaDesgloseValores).Append("` (")
        For i = 0 To colsEnlace.Count - 1
            If i > 0 Then sb.Append(", ")
            sb.Append("`").Append(colsEnlace(i)).Append("`")
        Next
        For Each col In colsDatos
            sb.Append(", `").Append(col).Append("`")
        Next
        sb.Append(") SELECT ")
        For i = 0 To colsEnlace.Count - 1
            If i > 0 Then sb.Append(", ")
            sb.Append("d.`").Append(pkDesglose).Append("`")
        Next
        For Each col In colsDatos
            sb.Append(", d.`").Append(col).Append("`")
        Next
        ' Only the rows of this file are copied; idFichero is bound as a parameter, not spliced
        ' into the text.
        sb.Append(" FROM `").Append(TablaDesglose).Append("` d WHERE d.`").Append(ColDesgloseIdFichero).Append("` = @idf")

        Using cmd = CrearComando(sb.ToString(), trans)
            cmd.Parameters.AddWithValue("@idf", idFichero)
            Try
                cmd.ExecuteNonQuery()
                Return True
            Catch ex As Exception
                UltimoError = "INSERT SELECT desglose→valores: " & ex.Message
                Return False
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Rewrites one column of the values table from source text to destination id. It matches the
    ''' original text kept in the breakdown row (d) against the destination lookup column, and
    ''' writes the destination id column into v. Skipped configurations return True so the loop goes
    ''' on; missing keys or a bad reference column return False.
    ''' </summary>
    Private Function EjecutarUpdateResolucionFkValoresSql(idFichero As Long, cfg As ConfigResolucionFkValores, cabecerasCatalogo As List(Of String), columnasMysql As List(Of String), trans As MySqlTransaction, Optional idsDesglose As List(Of Long) = Nothing) As Boolean
        Dim d = cfg.Dest
        If d Is Nothing Then Return True
        Dim tDestino = (If(d.TablaOrigen, "")).Trim()
        Dim campoLectura = (If(d.CampoLectura, "")).Trim()
        Dim campoId = (If(d.CampoId, "")).Trim()
        Dim colSrc = cfg.ColMysql
        ' An unsafe identifier in the configuration skips this configuration rather than failing
        ' the whole load.
        If Not EsIdentificadorSqlSeguro(tDestino) OrElse Not EsIdentificadorSqlSeguro(campoLectura) OrElse Not EsIdentificadorSqlSeguro(campoId) OrElse Not EsIdentificadorSqlSeguro(colSrc) Then Return True

        Dim pkDesglose = ObtenerColumnaPkDesgloseFichero(EsquemaActual(), trans)
        If Not EsIdentificadorSqlSeguro(pkDesglose) Then Return False

        Dim pkValores = ColumnaClaveDesgloseValoresEnTabla(trans)
        If Not EsIdentificadorSqlSeguro(pkValores) Then Return False

        ' With FiltroCampo1 and FiltroRefCampo both set, the lookup also requires the
        ' destination's filter column to equal the value of the reference column in the same
        ' values row.
        Dim campoTrae1 = (If(d.FiltroCampo1, "")).Trim()
        Dim campoRef = (If(d.FiltroRefCampo, "")).Trim()
        Dim hayTrae1 = campoTrae1.Length > 0 AndAlso campoRef.Length > 0 AndAlso EsIdentificadorSqlSeguro(campoTrae1)
        Dim colRefCat As String = ""
        If hayTrae1 Then
            Dim idxRef = IndiceColumnaCatalogo(campoRef, cabecerasCatalogo)
            If idxRef < 0 OrElse columnasMysql Is Nothing OrElse idxRef >= columnasMysql.Count Then
                UltimoError = "col_dt_id_aux1 '" & campoRef & "' no está en las cabeceras del fichero."
                Return False
            End If
            colRefCat = columnasMysql(idxRef)
            If Not EsIdentificadorSqlSeguro(colRefCat) Then
                UltimoError = "Columna ref filtro no válida: " & colRefCat
                Return False
            End If
        End If

        ' Con muchas filas desglose_valores, el UPDATE con JOIN puede superar el timeout del servidor.
        ' Trabajamos por lotes de filas de desglose (IN sobre el PK de desglose). Sin lista (modo legacy), una sola pasada sin filtro de lote.
        Dim nLote = If(idsDesglose Is Nothing, 0, idsDesglose.Count)
        Dim hayLotes = nLote > 0
        Dim offset = 0
        Do
            Dim sb As New System.Text.StringBuilder()
            sb.Append("UPDATE `").Append(TablaDesgloseValores).Append("` v ")
            sb.Append("INNER JOIN `").Append(TablaDesglose).Append("` d ON v.`").Append(pkValores).Append("` = d.`").Append(pkDesglose).Append("` ")
            ' The join reads d.colSrc, not v.colSrc, so it still sees the original text even after
            ' an earlier pass has replaced v's copy with an id.
            sb.Append("INNER JOIN `").Append(tDestino).Append("` t ON t.`").Append(campoLectura).Append("` = d.`").Append(colSrc).Append("`")
            If hayTrae1 Then
                sb.Append(" AND t.`").Append(campoTrae1).Append("` = v.`").Append(colRefCat).Append("`")
            End If
            ' Logically deleted destination rows, those with f_eliminar set, are excluded from
            ' matching when the table has that column.
            If TablaTieneFeliminar(tDestino, Nothing) Then
                sb.Append(" AND t.`f_eliminar` IS NULL")
            End If
            sb.Append(" SET v.`").Append(colSrc).Append("` = t.`").Append(campoId).Append("`")
            sb.Append(" WHERE d.`").Append(ColDesgloseIdFichero).Append("` = @idf ")
            ' Rows whose source is NULL or blank are left untouched in v.
            sb.Append("AND d.`").Append(colSrc).Append("` IS NOT NULL AND TRIM(d.`").Append(colSrc).Append("`) <> ''")
            If hayTrae1 Then
                sb.Append(" AND v.`").Append(colRefCat).Append("` IS NOT NULL AND TRIM(v.`").Append(colRefCat).Append("`) <> ''")
            End If
            If hayLotes Then
                ' With 2500 ids and a batch size of 1000, the passes cover 1000, 1000 and 500 ids,
                ' and offset becomes 1000, 2000 and 2500. The Loop While then ends the loop.
                Dim fin = Math.Min(TamLoteUpdateFkSql, nLote - offset)
                sb.Append(" AND d.`").Append(pkDesglose).Append("` IN (")
                For i = 0 To fin - 1
                    If i > 0 Then sb.Append(","c)
                    ' Ids are Long values written with invariant culture, so they are inlined as
                    ' digits rather than sent as parameters.
                    sb.Append(idsDesglose(offset + i).ToString(CultureInfo.InvariantCulture))
                Next
                sb.Append(")")
                offset += fin
            End If

            Using cmd = CrearComando(sb.ToString(), trans)
                cmd.CommandTimeout = TimeoutSegundosUpdateFkSql
                cmd.Parameters.AddWithValue("@idf", idFichero)
                Try
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    Dim enPartes As String = ""
                    If hayLotes Then
                        ' offset has already moved past the failed batch, so with batches of 1000
                        ' a failure at offset 2500 reports ceil(2.5) = 3, the third batch.
                        Dim num = Math.Max(1, CInt(Math.Ceiling(CDbl(offset) / TamLoteUpdateFkSql)))
                        enPartes = " (lote " & num.ToString(CultureInfo.InvariantCulture) & ")"
                    End If
                    UltimoError = "UPDATE FK valores (" & cfg.CampoCatalogo & " → " & tDestino & ")" & enPartes & ": " & ex.Message
                    Return False
                End Try
            End Using
        Loop While hayLotes AndAlso offset < nLote
        Return True
    End Function

    Private Function EjecutarSubfaseValoresPorSqlJoin(idFichero As Long, filasEsperadas As Integer, columnasMysql As List(Of String), cabecerasCatalogo As List(Of String), ctxMapeo As LorneRelMapeoCargaContexto, camposConTablaOrigen As HashSet(Of String), progresoFilas As IProgress(Of LorneRelProgresoFilas), trans As MySqlTransaction) As Boolean
        ' The copy must come first: every UPDATE joins values rows to breakdown rows that the
        ' INSERT has just created.
        If Not EjecutarInsertValoresCopiaDesdeDesgloseSql(idFichero, columnasMysql, trans) Then Return False

        ' The breakdown ids of the file are fetched once and shared by all configurations for
        ' batching.
        Dim idsDesglose = ObtenerIdsDesgloseParaFichero(idFichero, trans)
        Dim configs = ListarConfiguracionesFkValoresOrdenadas(cabecerasCatalogo, columnasMysql, ctxMapeo, camposConTablaOrigen)
        ' The maximum of 1 avoids dividing by zero. With no configurations the loop does not run
        ' and no progress is reported.
        Dim totalPasos = Math.Max(1, configs.Count)
        Dim idxPaso = 0

        For Each cfg In configs
            idxPaso += 1
            If Not EjecutarUpdateResolucionFkValoresSql(idFichero, cfg, cabecerasCatalogo, columnasMysql, trans, idsDesglose) Then Return False
            If progresoFilas IsNot Nothing AndAlso filasEsperadas > 0 Then
                ' Progress is spread evenly over the steps: with 3 configurations and 900 expected
                ' rows it reports 300, 600 and 900.
                progresoFilas.Report(New LorneRelProgresoFilas With {
                    .Actual = Math.Min(filasEsperadas, (idxPaso * filasEsperadas) \ totalPasos),
                    .Total = filasEsperadas,
                    .Etapa = "Subfase valores: FK SQL " & idxPaso.ToString(CultureInfo.InvariantCulture) & "/" & totalPasos.ToString(CultureInfo.InvariantCulture) & " (" & cfg.CampoCatalogo & ")"
                })
            End If
        Next
        Return True
    End Function


    ''' <summary>
    ''' Reads a row's breakdown id from the csv link column first, then from the plain one. It
    ''' returns 0 when neither column is present or set, and Convert throws on a non-numeric value.
    ''' </summary>
    Private Function LeerIdDesgloseDesdeFilaTabla(row As DataRow, dt As DataTable) As Long
        If row Is Nothing OrElse dt Is Nothing Then Return 0L
        If dt.Columns.Contains(ColValoresIdDesgloseCsv) AndAlso row(ColValoresIdDesgloseCsv) IsNot Nothing AndAlso row(ColValoresIdDesgloseCsv) IsNot DBNull.Value Then
            Return Convert.ToInt64(row(ColValoresIdDesgloseCsv), CultureInfo.InvariantCulture)
        End If
        If dt.Columns.Contains(ColValoresIdDesglose) AndAlso row(ColValoresIdDesglose) IsNot Nothing AndAlso row(ColValoresIdDesglose) IsNot DBNull.Value Then
            Return Convert.ToInt64(row(ColValoresIdDesglose), CultureInfo.InvariantCulture)
        End If
        Return 0L
    End Function

    ''' <summary>
    ''' Identifies columns that belong to the load's own bookkeeping rather than to file data: file
    ''' id, line number, file name, FK link columns and the breakdown key. Type refinement must not
    ''' alter them. An empty name also counts as meta, so it is skipped.
    ''' </summary>
    Private Function EsColumnaMetaDesglose(nombreColumna As String, nombrePk As String) As Boolean
        If String.IsNullOrEmpty(nombreColumna) Then Return True
        If String.Equals(nombreColumna, ColDesgloseIdFichero, StringComparison.OrdinalIgnoreCase) Then Return True
        If String.Equals(nombreColumna, ColDesgloseNumLinea, StringComparison.OrdinalIgnoreCase) Then Return True
        If String.Equals(nombreColumna, "nombre_fichero", StringComparison.OrdinalIgnoreCase) Then Return True
        If EsNombreColumnaFkDesgloseValores(nombreColumna) Then Return True
        If Not String.IsNullOrEmpty(nombrePk) AndAlso String.Equals(nombreColumna, nombrePk, StringComparison.OrdinalIgnoreCase) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' NULL and blank values are not counted. Zero means every non-blank value of the table matches
    ''' the pattern.
    ''' </summary>
    Private Function ContarFilasDondeNoRegex(tabla As String, nombreColumna As String, idFichero As Long, patronRegex As String, trans As MySqlTransaction) As Long
        ' Trimming before the match means surrounding spaces do not make a value fail the pattern.
        Dim sql = "SELECT COUNT(*) FROM `" & tabla & "` WHERE `" & nombreColumna & "` IS NOT NULL AND TRIM(`" & nombreColumna & "`) <> '' AND TRIM(`" & nombreColumna & "`) NOT REGEXP @rx"
        Using cmd = CrearComando(sql, trans)
            cmd.Parameters.AddWithValue("@id", idFichero)
            cmd.Parameters.AddWithValue("@rx", patronRegex)
            Return Convert.ToInt64(cmd.ExecuteScalar(), CultureInfo.InvariantCulture)
        End Using
    End Function

    Private Function MaxCharLengthColumnaEnFichero(tabla As String, nombreColumna As String, idFichero As Long, trans As MySqlTransaction) As Long
        Dim sql = "SELECT IFNULL(MAX(CHAR_LENGTH(`" & nombreColumna & "`)), 0) FROM `" & tabla & "`"
        Using cmd = CrearComando(sql, trans)
            cmd.Parameters.AddWithValue("@id", idFichero)
            Return Convert.ToInt64(cmd.ExecuteScalar(), CultureInfo.InvariantCulture)
        End Using
    End Function

    ''' <summary>
    ''' The type fragment is appended as given, so it must be a complete MySQL column definition. In
    ''' MySQL an ALTER TABLE causes an implicit commit, so work already done under trans is
    ''' committed at this point.
    ''' </summary>
    Private Sub ModificarColumnaTabla(tabla As String, nombreColumna As String, fragmentoTipoSql As String, trans As MySqlTransaction)
        Dim sql = "ALTER TABLE `" & tabla & "` MODIFY COLUMN `" & nombreColumna & "` " & fragmentoTipoSql
        Using cmd = CrearComando(sql, trans)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' For each dictionary field of the current matter, changes the breakdown column, and its twin
    ''' in the values table, to a narrower type only when the stored values fit. Otherwise it leaves
    ''' the column as it is.
    ''' </summary>
    Private Sub RefinarTiposColumnasDesgloseYValoresPorCatalogo(esquema As String, idFichero As Long, trans As MySqlTransaction)
        If idFichero <= 0 OrElse String.IsNullOrEmpty(esquema) Then Return
        Dim pkDesglose = ObtenerColumnaPkDesgloseFichero(esquema, trans)

        Dim rows As New List(Of Tuple(Of String, String, String))()
        Dim sql = "SELECT `campo`, IFNULL(`tipo_dato`, ''), IFNULL(`formato`, '') FROM `dodoM_import_diccionario` WHERE `id_asunto` = @a"
        ' The command is created before its text because SqlFiltroDiccionarioTipoFichero adds its
        ' own parameters to it while returning the extra WHERE fragment.
        Using cmd = CrearComando("", trans)
            cmd.Parameters.AddWithValue("@a", _asunto)
            sql &= SqlFiltroDiccionarioTipoFichero(cmd, trans)
            cmd.CommandText = sql
            ' The dictionary is buffered into a list, and the reader is closed before any further
            ' command runs, since the connection cannot run other commands while a reader is open.
            Using rdr = cmd.ExecuteReader()
                While rdr.Read()
                    Dim campo = If(rdr.IsDBNull(0), "", Convert.ToString(rdr(0), CultureInfo.InvariantCulture)).Trim()
                    If campo.Length = 0 Then Continue While
                    Dim tipo = If(rdr.IsDBNull(1), "", Convert.ToString(rdr(1), CultureInfo.InvariantCulture))
                    Dim formato = If(rdr.IsDBNull(2), "", Convert.ToString(rdr(2), CultureInfo.InvariantCulture))
                    rows.Add(Tuple.Create(campo, tipo, formato))
                End While
            End Using
        End Using

        For Each t In rows
            ' Dictionary names are sanitized the same way as the created columns, so the names
            ' match the real table columns.
            Dim nombreCol = SanearNombreColumnaMysql(t.Item1)
            If EsColumnaMetaDesglose(nombreCol, pkDesglose) OrElse Not ExisteColumnaEnTabla(esquema, TablaDesglose, nombreCol, trans) Then Continue For

            Dim tipoEnum = LorneRelConversionValores.ParseTipoDatoCatalogo(t.Item2)
            Dim mySqlNuevo As String = Nothing

            Select Case tipoEnum
                Case LorneRelTipoDatoCampo.Entero
                    ' Accepts an optional leading minus and digits only, so -42 passes but +42 or
                    ' 4.0 keeps the column as text.
                    If ContarFilasDondeNoRegex(TablaDesglose, nombreCol, idFichero, "^-?[0-9]+$", trans) = 0 Then
                        mySqlNuevo = "BIGINT NULL"
                    End If

                Case LorneRelTipoDatoCampo.Decimal
                    ' A dot is required to have digits on both sides, so 12.5 passes but .5 or 12,
                    ' does not.
                    If ContarFilasDondeNoRegex(TablaDesglose, nombreCol, idFichero, "^-?[0-9]+(\.[0-9]+)?$", trans) = 0 Then
                        mySqlNuevo = "DECIMAL(24,8) NULL"
                    End If

                Case LorneRelTipoDatoCampo.Fecha
                    ' The pattern checks only the shape of four, two and two digits, not whether
                    ' month and day are in range.
                    If ContarFilasDondeNoRegex(TablaDesglose, nombreCol, idFichero, "^[0-9]{4}-[0-9]{2}-[0-9]{2}$", trans) = 0 Then
                        mySqlNuevo = "DATE NULL"
                    End If

                Case LorneRelTipoDatoCampo.Booleano
                    ' Only 0 and 1 are accepted after trimming: converting words such as true,
                    ' si or s to TINYINT would store them as 0, so such a column stays text.
                    Dim sqlBool = "SELECT COUNT(*) FROM `" & TablaDesglose & "` WHERE `" & nombreCol & "` IS NOT NULL AND TRIM(`" & nombreCol & "`) <> '' AND NOT (TRIM(`" & nombreCol & "`) REGEXP '^[01]$')"
                    Using cmdB = CrearComando(sqlBool, trans)
                        cmdB.Parameters.AddWithValue("@id", idFichero)
                        If Convert.ToInt64(cmdB.ExecuteScalar(), CultureInfo.InvariantCulture) = 0 Then
                            mySqlNuevo = "TINYINT(1) NULL"
                        End If
                    End Using

                Case Else
                    Dim maxLen = MaxCharLengthColumnaEnFichero(TablaDesglose, nombreCol, idFichero, trans)
                    ' The Continue For skips the ALTER entirely for such columns.
                    If maxLen > 8000 Then Continue For
                    ' Length is measured over all rows of the table. It adds 32 of headroom, with
                    ' a floor of 64 and a cap of 8000. Example: 10 gives 64, and 100 gives 132.
                    ' Over 8000 the column is left unchanged.
                    Dim varc = CInt(Math.Min(8000, Math.Max(64, maxLen + 32)))
                    mySqlNuevo = "VARCHAR(" & varc.ToString(CultureInfo.InvariantCulture) & ") CHARACTER SET utf8mb4 COLLATE utf8mb4_unicode_ci NULL"
            End Select

            ' No new type means at least one value failed the check, and the column keeps its
            ' current definition.
            If Not String.IsNullOrEmpty(mySqlNuevo) Then
                Try
                    ModificarColumnaTabla(TablaDesglose, nombreCol, mySqlNuevo, trans)
                    ' The values table gets the same type so that the INSERT ... SELECT copy
                    ' between the two tables stays compatible.
                    If ExisteColumnaEnTabla(esquema, TablaDesgloseValores, nombreCol, trans) Then
                        ModificarColumnaTabla(TablaDesgloseValores, nombreCol, mySqlNuevo, trans)
                    End If
                Catch
                    ' No abortar toda la carga por un ajuste de tipo opcional.
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Counts lines as StreamReader.ReadLine splits them. The UTF-8 default is overridden when a
    ''' byte-order mark is detected, and a final line break adds no extra empty line.
    ''' </summary>
    Private Shared Function ContarLineasFichero(ruta As String) As Integer
        Dim lineas = 0
        Using sr As New StreamReader(ruta, System.Text.Encoding.UTF8, True)
            While Not sr.EndOfStream
                sr.ReadLine()
                lineas += 1
            End While
        End Using
        Return lineas
    End Function

    ''' <summary>
    ''' Loads the whole file into memory as a list of lines and reports progress only when a sink
    ''' and a non-negative expected total are given.
    ''' </summary>
    Private Shared Function LeerLineasFichero(
        ruta As String,
        Optional progreso As IProgress(Of LorneRelProgresoFilas) = Nothing,
        Optional lineasTotales As Integer = -1) As List(Of String)

        Dim lineas As New List(Of String)
        Dim leidas = 0

        Using sr As New StreamReader(ruta, System.Text.Encoding.UTF8, True)
            While Not sr.EndOfStream
                lineas.Add(sr.ReadLine())
                leidas += 1

                If progreso IsNot Nothing AndAlso lineasTotales >= 0 Then
                    ' Reports every FilasPorLoteStaging lines and when the expected total is
                    ' reached.
                    If leidas = lineasTotales OrElse leidas Mod FilasPorLoteStaging = 0 Then
                        progreso.Report(New LorneRelProgresoFilas With {
                            .Actual = leidas,
                            .Total = lineasTotales,
                            .Etapa = "Leyendo fichero"
                        })
                    End If
                End If
            End While
        End Using

        ' The closing report always shows lineasTotales as done, even if the number of lines
        ' actually read differed from it.
        If progreso IsNot Nothing AndAlso lineasTotales >= 0 Then
            progreso.Report(New LorneRelProgresoFilas With {
                .Actual = lineasTotales,
                .Total = lineasTotales,
                .Etapa = "Leyendo fichero"
            })
        End If

        Return lineas
    End Function


    ' --------------------------------------------------------------------------
    ' Auxiliar: parsear una línea CSV manejando campos entrecomillados
    ' Separador por defecto ';'; se usa ',' cuando la cabecera tiene más comas
    ' que puntos y coma fuera de comillas.
    ' --------------------------------------------------------------------------
    Public Shared Function ParsearLineaCsv(linea As String) As String()
        ' Always splits with ';'; callers that need the detected separator call
        ' ParsearLineaConSeparador directly, as LeerCabeceraFicheroImportacion does.
        Return ParsearLineaConSeparador(linea, ";"c)
    End Function

    Public Shared Function DetectarSeparadorFicheroImportacion(lineaCabecera As String) As Char
        If String.IsNullOrEmpty(lineaCabecera) Then Return ";"c
        Dim nComa = ContarDelimitadorFueraComillas(lineaCabecera, ","c)
        Dim nPuntoComa = ContarDelimitadorFueraComillas(lineaCabecera, ";"c)
        ' Only separators outside quotes are counted, and a tie goes to ';': a,b;c gives ';',
        ' while a,b,c;d gives ','.
        If nComa > nPuntoComa Then Return ","c
        Return ";"c
    End Function

    Public Shared Function LeerCabeceraFicheroImportacion(rutaFichero As String) As String()
        ' A blank path or missing file yields an empty array instead of throwing.
        If String.IsNullOrWhiteSpace(rutaFichero) OrElse Not File.Exists(rutaFichero) Then Return Array.Empty(Of String)()
        Try
            ' File.ReadLines reads lazily, so only the lines up to the first non-blank one are
            ' read before the Return.
            For Each linea As String In File.ReadLines(rutaFichero)
                If String.IsNullOrWhiteSpace(linea) Then Continue For
                Dim sep = DetectarSeparadorFicheroImportacion(linea)
                Return ParsearLineaConSeparador(linea, sep)
            Next
        Catch
            Return Array.Empty(Of String)()
        End Try
        Return Array.Empty(Of String)()
    End Function

End Class
