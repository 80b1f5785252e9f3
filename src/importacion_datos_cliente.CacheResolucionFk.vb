' Loads staging rows into a per-file control table, reads breakdown rows back, and keeps a per-run
' cache that maps normalized lookup values to foreign-key ids. Bulk inserts put many rows into one
' parameterized statement, and the two readers return maps of primary key to value arrays.
' CrearContextoCacheFkResolucion works out, from the mapping context, which columns each source
' table needs. ObtenerEntradaCacheResolucionFk then builds one entry per combination of table,
' read column, id column, deletion flag and filter column. An entry is filled from one whole-table
' dump shared by all entries of that table, or else from a dump of just that column pair, and both
' are capped at MaxFilasCargaCompletaCacheFk rows. The Acumular methods collect distinct pending
' lookups under the same cache key layout, and failures are reported through UltimoError.
Imports MySqlConnector
Imports System.Text
Imports System.Globalization

Partial Public Class importacion_datos_cliente

#Region "Desglose MySQL masivo"

    Private Function EjecutarInsertTablaControlCsvMultiples(tablaCsv As String, columnasMysql As List(Of String),
                                                            filas As List(Of FilaStagingPreparada), idFichero As Long,
                                                            trans As MySqlTransaction) As Boolean
        If String.IsNullOrWhiteSpace(tablaCsv) Then
            UltimoError = "Tabla CSV de control no resuelta para inserción."
            Return False
        End If
        ' An empty batch counts as success and no statement is sent.
        If filas Is Nothing OrElse filas.Count = 0 Then Return True

        Dim sb As New StringBuilder()
        ' The table and column names are only backtick-quoted and not parameterized, so they must
        ' come from code and not from file content.
        sb.Append("INSERT INTO `").Append(tablaCsv).Append("` (`").Append(ColDesgloseIdFichero).Append("`, `").Append(ColDesgloseNumLinea).Append("`")
        If columnasMysql IsNot Nothing Then
            For Each col In columnasMysql
                sb.Append(", `").Append(col).Append("`")
            Next
        End If
        sb.Append(") VALUES ")

        Using cmd As New MySqlCommand()
            cmd.Connection = _cnx.conexion
            If trans IsNot Nothing Then
                cmd.Transaction = trans
            End If
            cmd.Parameters.AddWithValue("@idf", idFichero)
            ' A null column list inserts only the file id and line number for each row.
            Dim nCol = If(columnasMysql Is Nothing, 0, columnasMysql.Count)
            For f = 0 To filas.Count - 1
                If f > 0 Then sb.Append(", ")
                sb.Append("(@idf, @nl").Append(f.ToString(CultureInfo.InvariantCulture))
                For c = 0 To nCol - 1
                    sb.Append(", @r").Append(f.ToString(CultureInfo.InvariantCulture)).Append("c").Append(c.ToString(CultureInfo.InvariantCulture))
                Next
                sb.Append(")")
                cmd.Parameters.AddWithValue("@nl" & f.ToString(CultureInfo.InvariantCulture), filas(f).NumLinea)
                For c = 0 To nCol - 1
                    Dim pName = "@r" & f.ToString(CultureInfo.InvariantCulture) & "c" & c.ToString(CultureInfo.InvariantCulture)
                    Dim v = filas(f).Valores(c)
                    ' Nothing and DBNull are both bound as DBNull.Value so the column receives SQL
                    ' NULL.
                    If v Is Nothing OrElse TypeOf v Is DBNull Then
                        cmd.Parameters.AddWithValue(pName, DBNull.Value)
                    Else
                        cmd.Parameters.AddWithValue(pName, v)
                    End If
                Next
            Next
            cmd.CommandText = sb.ToString()
            AplicarTimeoutComandoImportacion(cmd)
            Try
                cmd.ExecuteNonQuery()
                Return True
            Catch ex As Exception
                UltimoError = "Error insertando lote en " & tablaCsv & ": " & ex.Message
                Return False
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Returns the breakdown primary keys of one file, ordered by ascending line number so the
    ''' position in the list follows the file's line order.
    ''' </summary>
    Private Function ObtenerIdsDesgloseParaFichero(idFichero As Long, trans As MySqlTransaction) As List(Of Long)
        Dim ids As New List(Of Long)
        Dim schema = EsquemaActual()
        Dim pk = ObtenerColumnaPkDesgloseFichero(schema, trans)
        Dim sql = "SELECT `" & pk & "` FROM `" & TablaDesglose & "` WHERE `id_fichero` = @idf ORDER BY `num_linea_fichero` ASC"
        Using cmd = CrearComando(sql, trans)
            cmd.Parameters.AddWithValue("@idf", idFichero)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    ids.Add(Convert.ToInt64(dr(0), CultureInfo.InvariantCulture))
                End While
            End Using
        End Using
        Return ids
    End Function

    ''' <summary>
    ''' Loads the requested breakdown rows into a map from primary key to an array of column values
    ''' in columnasMysql order. A blank column name aborts with an empty map and sets UltimoError,
    ''' so an empty result does not by itself mean that no rows matched.
    ''' </summary>
    Private Function CargarMapaFilasDesglosePorIds(columnasMysql As List(Of String), ids As List(Of Long), trans As MySqlTransaction) As Dictionary(Of Long, Object())
        Dim mapa As New Dictionary(Of Long, Object())
        If ids Is Nothing OrElse ids.Count = 0 Then Return mapa
        If columnasMysql IsNot Nothing Then
            For i = 0 To columnasMysql.Count - 1
                If String.IsNullOrWhiteSpace(columnasMysql(i)) Then
                    UltimoError = "Se detectó un nombre de columna vacío en el desglose (índice " & i.ToString(CultureInfo.InvariantCulture) & ")."
                    Return New Dictionary(Of Long, Object())
                End If
            Next
        End If
        Dim schema = EsquemaActual()
        Dim pk = ObtenerColumnaPkDesgloseFichero(schema, trans)
        Dim sb As New StringBuilder()
        sb.Append("SELECT `").Append(pk).Append("`")
        If columnasMysql IsNot Nothing Then
            For Each col In columnasMysql
                sb.Append(", `").Append(col).Append("`")
            Next
        End If
        sb.Append(" FROM `").Append(TablaDesglose).Append("` WHERE `").Append(pk).Append("` IN (")
        ' The ids are Long values written in invariant format, for example {5, 9} gives "IN
        ' (5,9)", and all ids go into a single statement.
        For i = 0 To ids.Count - 1
            If i > 0 Then sb.Append(","c)
            sb.Append(ids(i).ToString(CultureInfo.InvariantCulture))
        Next
        sb.Append(")"c)
        Dim nCol = If(columnasMysql Is Nothing, 0, columnasMysql.Count)
        Using cmd = CrearComando(sb.ToString(), trans)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    ' The key is read by the primary key column's name. A duplicate row id simply
                    ' overwrites the same dictionary slot.
                    Dim idKey = Convert.ToInt64(dr(pk), CultureInfo.InvariantCulture)
                    ' When there are no columns the array is empty, so the map still records that
                    ' the id exists.
                    Dim arr = If(nCol <= 0, New Object() {}, New Object(nCol - 1) {})
                    For j = 0 To nCol - 1
                        arr(j) = dr(columnasMysql(j))
                    Next
                    mapa(idKey) = arr
                End While
            End Using
        End Using
        Return mapa
    End Function

    ''' <summary>
    ''' Same row-to-array mapping as the load by ids, but it selects every breakdown row of one file
    ''' with the file id bound as a parameter.
    ''' </summary>
    Private Function CargarMapaFilasDesglosePorFichero(idFichero As Long, columnasMysql As List(Of String), trans As MySqlTransaction) As Dictionary(Of Long, Object())
        Dim mapa As New Dictionary(Of Long, Object())
        Dim schema = EsquemaActual()
        Dim pk = ObtenerColumnaPkDesgloseFichero(schema, trans)
        Dim sb As New StringBuilder()
        sb.Append("SELECT `").Append(pk).Append("`")
        If columnasMysql IsNot Nothing Then
            For Each col In columnasMysql
                sb.Append(", `").Append(col).Append("`")
            Next
        End If
        sb.Append(" FROM `").Append(TablaDesglose).Append("` WHERE `").Append(ColDesgloseIdFichero).Append("` = @idf ORDER BY `").Append(ColDesgloseNumLinea).Append("` ASC")
        Dim nCol = If(columnasMysql Is Nothing, 0, columnasMysql.Count)
        Using cmd = CrearComando(sb.ToString(), trans)
            cmd.Parameters.AddWithValue("@idf", idFichero)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    Dim idKey = Convert.ToInt64(dr(pk), CultureInfo.InvariantCulture)
                    Dim arr = If(nCol <= 0, New Object() {}, New Object(nCol - 1) {})
                    For j = 0 To nCol - 1
                        arr(j) = dr(columnasMysql(j))
                    Next
                    mapa(idKey) = arr
                End While
            End Using
        End Using
        Return mapa
    End Function

#End Region

#Region "Cache FK por ejecución (volcado completo o resolución por SELECT)"

    ''' <summary>
    ''' Returns the OrdenResolucion of the first destination mapped to the field. It returns 9999
    ''' when the field is empty, the context or its map is missing, or the list is null, empty or
    ''' starts with Nothing, so unmapped fields sort last.
    ''' </summary>
    Private Shared Function ObtenerOrdenResolucionCampo(campoCatalogo As String, ctxMapeo As LorneRelMapeoCargaContexto) As Integer
        If String.IsNullOrEmpty(campoCatalogo) OrElse ctxMapeo?.DestinosPorCampo Is Nothing Then
            Return 9999
        End If
        Dim linea As List(Of LorneRelMapeoCampoDestino) = Nothing
        If ctxMapeo.DestinosPorCampo.TryGetValue(campoCatalogo, linea) AndAlso linea IsNot Nothing AndAlso linea.Count > 0 AndAlso linea(0) IsNot Nothing Then
            Return linea(0).OrdenResolucion
        End If
        Return 9999
    End Function

    ''' <summary>
    ''' Returns the column positions sorted by the resolution order of their catalog header. For
    ''' example, orders [3, 9999, 1] give indices [2, 0, 1]. Columns with no header, or whose header
    ''' is not mapped, get 9999.
    ''' </summary>
    Private Function ConstruirIndicesColumnasPorOrdenResolucion(nCol As Integer, cabecerasCatalogo As List(Of String), ctxMapeo As LorneRelMapeoCargaContexto) As List(Of Integer)
        Dim temp As New List(Of Tuple(Of Integer, Integer))()
        For c = 0 To nCol - 1
            Dim ord = 9999
            If cabecerasCatalogo IsNot Nothing AndAlso c < cabecerasCatalogo.Count Then
                Dim campo = cabecerasCatalogo(c)
                Dim linea As List(Of LorneRelMapeoCampoDestino) = Nothing
                If ctxMapeo IsNot Nothing AndAlso ctxMapeo.DestinosPorCampo IsNot Nothing AndAlso ctxMapeo.DestinosPorCampo.TryGetValue(campo, linea) AndAlso linea IsNot Nothing AndAlso linea.Count > 0 AndAlso linea(0) IsNot Nothing Then
                    ord = linea(0).OrdenResolucion
                End If
            End If
            temp.Add(Tuple.Create(ord, c))
        Next
        ' Ties are broken on the original index so columns with equal order keep their input
        ' sequence, because List.Sort is not stable.
        temp.Sort(Function(x, y)
                      If x.Item1 = y.Item1 Then Return x.Item2.CompareTo(y.Item2)
                      Return x.Item1.CompareTo(y.Item1)
                  End Function)
        Dim indices As New List(Of Integer)
        For Each par In temp
            indices.Add(par.Item2)
        Next
        Return indices
    End Function

    ''' <summary>
    ''' Builds the key of a single value inside an entry map: the normalized read value alone, or
    ''' joined to the normalized filter value with Chr(3). An empty filter value gives the same key
    ''' as an unfiltered lookup.
    ''' </summary>
    Private Shared Function ClaveMapaFkLecturaYFiltro(nkLectura As String, nkValorColumnaFiltro As String) As String
        If String.IsNullOrEmpty(nkValorColumnaFiltro) Then Return nkLectura
        Return nkLectura & Chr(3) & nkValorColumnaFiltro
    End Function

    ''' <summary>
    ''' Joins the trimmed table, read column, id column, "1" or "0" for the deletion flag, and the
    ''' filter column with Chr(1), always giving five parts. DesglosarClaveCacheResolucionFk depends
    ''' on this exact part order.
    ''' </summary>
    Private Shared Function ClaveCacheResolucionFk(tabla As String, columnaLectura As String, columnaId As String,
                                                   conFiltroEliminados As Boolean, Optional columnaFiltroFisica As String = Nothing) As String
        Dim cf = If(String.IsNullOrEmpty(columnaFiltroFisica), "", columnaFiltroFisica.Trim())
        Return (If(tabla, "").Trim()) & Chr(1) & (If(columnaLectura, "").Trim()) & Chr(1) &
               (If(columnaId, "").Trim()) & Chr(1) &
               If(conFiltroEliminados, "1", "0") & Chr(1) & cf
    End Function

    ''' <summary>
    ''' The dump key holds only the table and the flag, so every cache entry for that table reuses
    ''' one dump.
    ''' </summary>
    Private Shared Function ClaveVolcadoTablaOrigen(tabla As String, conFiltroEliminados As Boolean) As String
        Return (If(tabla, "").Trim()) & Chr(1) & If(conFiltroEliminados, "1", "0")
    End Function

    ''' <summary>
    ''' Reverses ClaveCacheResolucionFk and skips part 3, the flag. All outputs are reset first, so
    ''' a null key or one with fewer than four parts yields empty strings.
    ''' </summary>
    Private Shared Sub DesglosarClaveCacheResolucionFk(ck As String, ByRef tabla As String, ByRef columnaLectura As String, ByRef columnaId As String, ByRef columnaFiltroFisica As String)
        tabla = ""
        columnaLectura = ""
        columnaId = ""
        columnaFiltroFisica = ""
        If String.IsNullOrEmpty(ck) Then Exit Sub
        Dim p = ck.Split(Chr(1))
        If p.Length >= 4 Then
            tabla = p(0)
            columnaLectura = p(1)
            columnaId = p(2)
            If p.Length >= 5 Then columnaFiltroFisica = p(4)
        End If
    End Sub

    ''' <summary>
    ''' Groups by source table, case-insensitively, the read, id and filter columns that any
    ''' destination refers to. Tables and columns that fail EsIdentificadorSqlSeguro are skipped
    ''' because they are later concatenated into SELECT text.
    ''' </summary>
    Private Shared Function ConstruirRequisitosColumnasTablaOrigen(ctxMapeo As LorneRelMapeoCargaContexto) As Dictionary(Of String, RequisitosColumnasTablaOrigen)
        Dim req As New Dictionary(Of String, RequisitosColumnasTablaOrigen)(StringComparer.OrdinalIgnoreCase)
        If ctxMapeo?.DestinosPorCampo Is Nothing Then Return req
        For Each kv In ctxMapeo.DestinosPorCampo
            Dim lineas = kv.Value
            If lineas Is Nothing Then Continue For
            For Each d In lineas
                If d Is Nothing Then Continue For
                Dim tabla = (If(d.TablaOrigen, "")).Trim()
                Dim cl = (If(d.CampoLectura, "")).Trim()
                Dim cid = (If(d.CampoId, "")).Trim()
                If tabla.Length = 0 OrElse Not EsIdentificadorSqlSeguro(tabla) Then Continue For
                If Not req.ContainsKey(tabla) Then req(tabla) = New RequisitosColumnasTablaOrigen()
                Dim r = req(tabla)
                If EsIdentificadorSqlSeguro(cl) Then r.ColumnasLectura.Add(cl)
                If EsIdentificadorSqlSeguro(cid) Then r.ColumnasId.Add(cid)
                Dim cf = (If(d.FiltroCampo1, "")).Trim()
                If cf.Length > 0 AndAlso EsIdentificadorSqlSeguro(cf) Then r.ColumnasFiltro.Add(cf)
            Next
        Next
        Return req
    End Function

    ''' <summary>
    ''' Builds the run's cache context from the column requirements. It calls TablaTieneFeliminar
    ''' for each required table before any resolution and does not use the returned value here.
    ''' </summary>
    Private Function CrearContextoCacheFkResolucion(ctxMapeo As LorneRelMapeoCargaContexto) As ContextoCacheFkResolucion
        Dim req = ConstruirRequisitosColumnasTablaOrigen(ctxMapeo)
        Dim ctx As New ContextoCacheFkResolucion(req)
        For Each t In req.Keys
            TablaTieneFeliminar(t, Nothing)
        Next
        Return ctx
    End Function

    ''' <summary>
    ''' Returns id columns first, then read columns, then filter columns, dropping case-insensitive
    ''' repeats so each appears once in the dump SELECT.
    ''' </summary>
    Private Shared Function ListarColumnasSqlVolcadoTabla(req As RequisitosColumnasTablaOrigen) As List(Of String)
        Dim salida As New List(Of String)
        Dim vistos As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If req Is Nothing Then Return salida
        For Each c In req.ColumnasId
            If vistos.Add(c) Then salida.Add(c)
        Next
        For Each c In req.ColumnasLectura
            If vistos.Add(c) Then salida.Add(c)
        Next
        For Each c In req.ColumnasFiltro
            If vistos.Add(c) Then salida.Add(c)
        Next
        Return salida
    End Function

    ''' <summary>
    ''' Fills an entry map from a complete dump. Rows missing the read or id column are skipped, and
    ''' when two rows produce the same key the first row's id is kept. If the filter column is
    ''' absent from a row, its filter part is empty and the key matches an unfiltered lookup.
    ''' </summary>
    Private Shared Sub PoblarMapaDesdeVolcado(vol As VolcadoCompletoTablaOrigen, mapa As Dictionary(Of String, Object),
                                              columnaLectura As String, columnaId As String, columnaFiltroFisica As String)
        If vol Is Nothing OrElse Not vol.EsCargaCompleta OrElse mapa Is Nothing Then Exit Sub
        Dim ck = If(String.IsNullOrEmpty(columnaFiltroFisica), "", columnaFiltroFisica.Trim())
        For Each fila In vol.Filas
            If fila Is Nothing OrElse Not fila.ContainsKey(columnaLectura) OrElse Not fila.ContainsKey(columnaId) Then Continue For
            Dim nkFiltro As String = ""
            If ck.Length > 0 AndAlso fila.ContainsKey(ck) Then
                nkFiltro = NormalizarValorImportacion(fila(ck))
            End If
            Dim clave = ClaveMapaFkLecturaYFiltro(NormalizarValorImportacion(fila(columnaLectura)), nkFiltro)
            If Not mapa.ContainsKey(clave) Then mapa(clave) = fila(columnaId)
        Next
    End Sub

    ''' <summary>
    ''' Runs at most once per table and flag, because the placeholder is registered before the
    ''' query. A failed or oversized dump therefore stays recorded and is not retried during the
    ''' run.
    ''' </summary>
    Private Sub IntentarVolcadoCompletoTablaOrigen(ctxCache As ContextoCacheFkResolucion, tabla As String, conFeliminar As Boolean, trans As MySqlTransaction)
        If ctxCache Is Nothing OrElse String.IsNullOrEmpty(tabla) Then Exit Sub
        Dim vk = ClaveVolcadoTablaOrigen(tabla, conFeliminar)
        If ctxCache.VolcadosPorTabla.ContainsKey(vk) Then Exit Sub
        Dim vol As New VolcadoCompletoTablaOrigen()
        ctxCache.VolcadosPorTabla(vk) = vol
        Dim req As RequisitosColumnasTablaOrigen = Nothing
        ' A table with no recorded requirements cannot be dumped, and the dump is marked as
        ' failed.
        If ctxCache.RequisitosPorTabla Is Nothing OrElse Not ctxCache.RequisitosPorTabla.TryGetValue(tabla, req) OrElse req Is Nothing Then
            vol.FalloCarga = True
            Exit Sub
        End If
        Dim cols = ListarColumnasSqlVolcadoTabla(req)
        If cols.Count = 0 Then
            vol.FalloCarga = True
            Exit Sub
        End If
        Dim sql As New StringBuilder()
        sql.Append("SELECT ")
        For c = 0 To cols.Count - 1
            If c > 0 Then sql.Append(", ")
            sql.Append("`").Append(cols(c)).Append("`")
        Next
        sql.Append(" FROM `").Append(tabla).Append("`")
        If conFeliminar Then sql.Append(" WHERE `f_eliminar` IS NULL")
        ' Asks for one row more than the limit so that overflow can be detected. With a limit of
        ' 1000 the query says LIMIT 1001, and reading row 1001 discards everything already read.
        sql.Append(" LIMIT ").Append((MaxFilasCargaCompletaCacheFk + 1).ToString(CultureInfo.InvariantCulture))
        Try
            Using cmd = CrearComando(sql.ToString(), trans)
                Using dr = cmd.ExecuteReader()
                    Dim c = 0
                    While dr.Read()
                        c += 1
                        If c > MaxFilasCargaCompletaCacheFk Then
                            vol.Filas.Clear()
                            vol.EsCargaCompleta = False
                            vol.FalloCarga = True
                            Exit Sub
                        End If
                        Dim d As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                        For Each cn In cols
                            d(cn) = dr(cn)
                        Next
                        vol.Filas.Add(d)
                    End While
                End Using
            End Using
            ' Only reached when every row was read within the limit.
            vol.EsCargaCompleta = True
        Catch
            vol.Filas.Clear()
            vol.EsCargaCompleta = False
            vol.FalloCarga = True
        End Try
    End Sub

    'true = mapa cargado del todo sin exceder filas; false = tabla enorme (solo resolver por SELECT).
    Private Function IntentarVolcarMapaFkConLimite(mapa As Dictionary(Of String, Object), tabla As String, columnaLectura As String,
                                                   columnaId As String, conFeliminar As Boolean, trans As MySqlTransaction,
                                                   Optional columnaFiltroFisica As String = Nothing) As Boolean
        ' A filter column that fails the identifier check is dropped, and the map is then keyed by
        ' the read value only.
        Dim cf = If(String.IsNullOrEmpty(columnaFiltroFisica), "", columnaFiltroFisica.Trim())
        If cf.Length > 0 AndAlso Not EsIdentificadorSqlSeguro(cf) Then cf = ""

        Dim sql As New StringBuilder()
        sql.Append("SELECT `").Append(columnaId).Append("`, `").Append(columnaLectura).Append("`")
        If cf.Length > 0 Then sql.Append(", `").Append(cf).Append("`")
        sql.Append(" FROM `").Append(tabla).Append("`")
        If conFeliminar Then sql.Append(" WHERE `f_eliminar` IS NULL")
        sql.Append(" LIMIT ").Append((MaxFilasCargaCompletaCacheFk + 1).ToString(CultureInfo.InvariantCulture))
        Dim nFilas = 0
        Using cmd = CrearComando(sql.ToString(), trans)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    nFilas += 1
                    ' Rows read before the cap stay in mapa, so a False result leaves a partial
                    ' map. Unlike the whole-table dump, exceptions here propagate to the caller.
                    If nFilas > MaxFilasCargaCompletaCacheFk Then Return False
                    Dim vLect = dr(columnaLectura)
                    Dim vId = dr(columnaId)
                    Dim nkFiltro As String = ""
                    If cf.Length > 0 Then
                        nkFiltro = NormalizarValorImportacion(dr(cf))
                    End If
                    Dim clave = ClaveMapaFkLecturaYFiltro(NormalizarValorImportacion(vLect), nkFiltro)
                    If Not mapa.ContainsKey(clave) Then mapa(clave) = vId
                End While
            End Using
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Returns the cached entry for the key, or builds one. In SoloDistinctDelFichero mode it reads
    ''' nothing and returns an incomplete entry. Otherwise it uses the shared table dump. With a
    ''' context and a non-empty table the dump is always registered, so the per-pair limited dump
    ''' runs only without a context or with an empty table name.
    ''' </summary>
    Private Function ObtenerEntradaCacheResolucionFk(ctxCache As ContextoCacheFkResolucion, tabla As String,
                                                     columnaLectura As String, columnaId As String, trans As MySqlTransaction,
                                                     Optional columnaFiltroFisica As String = Nothing) As EntradaCacheResolucionFk
        Dim cf = If(String.IsNullOrEmpty(columnaFiltroFisica), "", columnaFiltroFisica.Trim())
        If cf.Length > 0 AndAlso Not EsIdentificadorSqlSeguro(cf) Then cf = ""
        Dim conF = TablaTieneFeliminar(tabla, Nothing)
        ' The key includes the deletion flag and filter column, so the same table and columns with
        ' different filter columns get separate maps.
        Dim ck = ClaveCacheResolucionFk(tabla, columnaLectura, columnaId, conF, cf)
        Dim e As EntradaCacheResolucionFk = Nothing
        If ctxCache IsNot Nothing AndAlso ctxCache.Entradas.TryGetValue(ck, e) Then Return e
        e = New EntradaCacheResolucionFk()
        If ctxCache IsNot Nothing AndAlso ctxCache.SoloDistinctDelFichero Then
            e.EsCargaCompleta = False
            ctxCache.Entradas(ck) = e
            Return e
        End If
        If ctxCache IsNot Nothing Then
            IntentarVolcadoCompletoTablaOrigen(ctxCache, tabla, conF, trans)
            Dim vk = ClaveVolcadoTablaOrigen(tabla, conF)
            Dim vol As VolcadoCompletoTablaOrigen = Nothing
            If ctxCache.VolcadosPorTabla.TryGetValue(vk, vol) AndAlso vol IsNot Nothing Then
                If vol.EsCargaCompleta Then
                    PoblarMapaDesdeVolcado(vol, e.Mapa, columnaLectura, columnaId, cf)
                    e.EsCargaCompleta = True
                Else
                    ' An oversized or failed dump leaves the map empty and the entry marked
                    ' incomplete.
                    e.EsCargaCompleta = False
                End If
                ctxCache.Entradas(ck) = e
                Return e
            End If
        End If
        If IntentarVolcarMapaFkConLimite(e.Mapa, tabla, columnaLectura, columnaId, conF, trans, cf) Then
            e.EsCargaCompleta = True
        Else
            e.EsCargaCompleta = False
        End If
        ' Without a context nothing is cached, and each call queries the table again.
        If ctxCache IsNot Nothing Then ctxCache.Entradas(ck) = e
        Return e
    End Function

    ''' <summary>
    ''' Records each distinct normalized value under the unfiltered cache key and keeps the first
    ''' original value for the later lookup. The inner dictionary compares keys ordinally.
    ''' </summary>
    Private Sub AcumularPendienteFkSinFiltro(pendiente As Dictionary(Of String, Dictionary(Of String, Object)), tbl As String, cl As String, cid As String, conFel As Boolean, vConv As Object)
        Dim ck = ClaveCacheResolucionFk(tbl, cl, cid, conFel, "")
        Dim nk = NormalizarValorImportacion(vConv)
        If Not pendiente.ContainsKey(ck) Then pendiente(ck) = New Dictionary(Of String, Object)(StringComparer.Ordinal)
        If Not pendiente(ck).ContainsKey(nk) Then pendiente(ck)(nk) = vConv
    End Sub

    ''' <summary>
    ''' Same as the unfiltered case, but the inner key is the combined read-and-filter map key. The
    ''' pair keeps ClaveMapa so a result can be stored under exactly the key the entry map uses.
    ''' </summary>
    Private Sub AcumularPendienteFkConFiltro(pendienteFiltrado As Dictionary(Of String, Dictionary(Of String, ParBusquedaFkFiltrado)),
                                             tbl As String, cl As String, cid As String, conFel As Boolean, colFiltD As String, vConv As Object, vFil As Object)
        Dim nkFil = NormalizarValorImportacion(vFil)
        Dim clave = ClaveMapaFkLecturaYFiltro(NormalizarValorImportacion(vConv), nkFil)
        ' The filter column is passed as given here, whereas ObtenerEntradaCacheResolucionFk trims
        ' it and blanks unsafe names, so the two keys match only when colFiltD is already trimmed
        ' and valid.
        Dim ck = ClaveCacheResolucionFk(tbl, cl, cid, conFel, colFiltD)
        If Not pendienteFiltrado.ContainsKey(ck) Then pendienteFiltrado(ck) = New Dictionary(Of String, ParBusquedaFkFiltrado)(StringComparer.Ordinal)
        If Not pendienteFiltrado(ck).ContainsKey(clave) Then
            pendienteFiltrado(ck)(clave) = New ParBusquedaFkFiltrado() With {
                .ValorLectura = vConv,
                .ValorFiltro = vFil,
                .ClaveMapa = clave
            }
        End If
    End Sub

#End Region

End Class
