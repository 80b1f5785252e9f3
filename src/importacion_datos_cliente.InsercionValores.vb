' Inserts the breakdown values for a batch of staged rows into the breakdown values table, each as
' one multi-row parameterized INSERT. Each cell becomes either plain text or a foreign-key id
' looked up in the origin table that the mapping names. EjecutarInsertValoresMultiples loads the
' staged cells, warms the FK cache and resolves the columns in a fixed order through
' ResolverCeldaParaInsertValores. That function can call ObtenerValorReferenciaFiltroParaFila for
' a filter value and BuscarIdPorCampoLecturaEnTabla, which uses the cache before querying.
' InsertarValoresDesdeResueltos writes values already resolved per id, and
' EjecutarSubfaseInsercionValoresStaging drives the SQL-join path and marks the file done.
' Failures return False and leave the reason in UltimoError.
Imports DocumentFormat.OpenXml.Math
Imports DocumentFormat.OpenXml.Office2010.Excel
Imports DocumentFormat.OpenXml.Spreadsheet
Imports MySqlConnector
Imports System.Globalization
Imports System.Text

Partial Public Class importacion_datos_cliente
    ' ----------------------------------------------------------------------------
    ' IMPORTACION: VALORES DEL DESGLOSE DESDE STAGING
    ' Insercion por lotes en la tabla de valores del desglose, con resolucion FK
    ' contra las tablas origen del mapeo (con filtro opcional y cache).
    ' ----------------------------------------------------------------------------

    ' Estado constantes reservadas para la fase 1 (staging) usadas por el resto de etapas.

    ' Conexion MySQL.

    ' Columna fisica que enlaza los valores con el desglose, una vez resuelta.

    Private Function InsertarValoresDesdeResueltos(columnasMysql As List(Of String), idsDesglose As List(Of Long), cabecerasCatalogo As List(Of String), resueltosPorFila As Dictionary(Of Long, Dictionary(Of String, Object)), trans As MySqlTransaction) As Boolean
        ' A null or empty batch counts as success and returns before the connection is even
        ' checked.
        If idsDesglose Is Nothing OrElse idsDesglose.Count = 0 Then
            Return True
        End If

        ' Every link column gets the same id_desglose value, so the statement works with one or
        ' several link columns.
        Dim columnasEnlace As List(Of String) = ObtenerColumnasEnlaceDesgloseValores(trans)
        ' The order of this list fixes the parameter suffix c<n> used for each data column below.
        Dim columnasDatos As List(Of String) = ColumnasDatosValoresSinEnlace(columnasMysql, trans)
        ' numCabeceras limits the header lookup further down, so a column at a position past the
        ' end of the header list gets no header instead of raising an error.
        Dim numCabeceras As Integer = If(cabecerasCatalogo Is Nothing, 0, cabecerasCatalogo.Count)

        Dim sql As New StringBuilder()
        sql.Append("INSERT INTO `").Append(TablaDesgloseValores).Append("` (")
        For i As Integer = 0 To columnasEnlace.Count - 1
            If i > 0 Then
                sql.Append(", ")
            End If
            sql.Append("`").Append(columnasEnlace(i)).Append("`")
        Next
        For Each columna As String In columnasDatos
            sql.Append(", `").Append(columna).Append("`")
        Next
        sql.Append(") VALUES ")

        ' One command holds the parameters of every row, so the whole batch goes out as one
        ' statement and one failure rejects all of its rows.
        Using cmd As New MySqlCommand()
            If _cnx Is Nothing OrElse _cnx.conexion Is Nothing Then
                UltimoError = "La conexión MySQL no está inicializada."
                Return False
            End If
            cmd.Connection = _cnx.conexion
            If trans IsNot Nothing Then
                cmd.Transaction = trans
            End If

            For fila As Integer = 0 To idsDesglose.Count - 1
                Dim idDesglose As Long = idsDesglose(fila)
                Dim resuelto As Dictionary(Of String, Object) = Nothing
                ' Each id in the batch needs a non-null resolved dictionary; the first missing one
                ' aborts before anything is executed.
                If resueltosPorFila Is Nothing OrElse Not resueltosPorFila.TryGetValue(idDesglose, resuelto) OrElse resuelto Is Nothing Then
                    UltimoError = "Subfase valores: faltan valores resueltos para id_desglose " & idDesglose.ToString(CultureInfo.InvariantCulture) & "."
                    Return False
                End If

                If fila > 0 Then
                    sql.Append(", ")
                End If
                sql.Append("(")

                Dim posEnlace As Integer = 0
                For Each columnaEnlace As String In columnasEnlace
                    If posEnlace > 0 Then
                        sql.Append(", ")
                    End If
                    ' Link parameter names combine the row and the link position, e.g. row 3,
                    ' second link column gives @e3x1.
                    Dim nombreParamEnlace As String = "@e" & fila.ToString(CultureInfo.InvariantCulture) & "x" & posEnlace.ToString(CultureInfo.InvariantCulture)
                    sql.Append(nombreParamEnlace)
                    cmd.Parameters.AddWithValue(nombreParamEnlace, idDesglose)
                    posEnlace += 1
                Next

                For c As Integer = 0 To columnasDatos.Count - 1
                    ' The placeholder text and the parameter name bound below must match exactly,
                    ' e.g. @v0c2 for the first row and third data column.
                    sql.Append(", @v").Append(fila.ToString(CultureInfo.InvariantCulture)).Append("c").Append(c.ToString(CultureInfo.InvariantCulture))
                    Dim columnaDato As String = columnasDatos(c)
                    Dim cabecera As String = ""
                    If columnasMysql IsNot Nothing Then
                        ' Finds the data column's position in columnasMysql, ignoring case, and
                        ' takes the header at the same position; the first match wins. Example:
                        ' columnasMysql {a, b} and headers {Cliente, Fecha} give header Fecha for
                        ' column B.
                        For k As Integer = 0 To columnasMysql.Count - 1
                            If String.Equals(columnasMysql(k), columnaDato, StringComparison.OrdinalIgnoreCase) AndAlso k < numCabeceras Then
                                cabecera = cabecerasCatalogo(k)
                                Exit For
                            End If
                        Next
                    End If

                    Dim valor As Object = DBNull.Value
                    ' A failed TryGetValue leaves valor as Nothing, so it is reset here; a missing
                    ' header or a header absent from the resolved row becomes SQL NULL.
                    If cabecera.Length <= 0 OrElse Not resuelto.TryGetValue(cabecera, valor) Then
                        valor = DBNull.Value
                    End If
                    Dim nombreParam As String = "@v" & fila.ToString(CultureInfo.InvariantCulture) & "c" & c.ToString(CultureInfo.InvariantCulture)
                    ' Nothing and DBNull are both bound as DBNull.Value.
                    cmd.Parameters.AddWithValue(nombreParam, If(valor Is Nothing OrElse TypeOf valor Is DBNull, DBNull.Value, valor))
                Next
                sql.Append(")")
            Next

            ' The text is assigned only once every row's placeholders have been appended.
            cmd.CommandText = sql.ToString()
            Try
                cmd.ExecuteNonQuery()
                Return True
            Catch ex As Exception
                ' The transaction, if any, is neither committed nor rolled back here; that is left
                ' to the caller.
                UltimoError = "Error insertando lote en " & TablaDesgloseValores & ": " & ex.Message
                Return False
            End Try
        End Using
    End Function

    Private Function BuscarIdPorCampoLecturaEnTablaSinCache(tabla As String, columnaLectura As String, columnaId As String, valorBuscado As Object, trans As MySqlTransaction, Optional columnaFiltroFisica As String = Nothing, Optional valorFiltro As Object = Nothing) As Object
        Dim sql As String = "SELECT `" & columnaId & "` FROM `" & tabla & "` WHERE `" & columnaLectura & "` = @v"
        Dim columnaFiltro As String = If(String.IsNullOrEmpty(columnaFiltroFisica), "", columnaFiltroFisica.Trim())
        ' The filter is added only when its column name passes EsIdentificadorSqlSeguro and its
        ' value is neither Nothing nor DBNull; otherwise the lookup runs unfiltered.
        Dim usarFiltro As Boolean = columnaFiltro.Length > 0 AndAlso EsIdentificadorSqlSeguro(columnaFiltro) AndAlso valorFiltro IsNot Nothing AndAlso Not TypeOf valorFiltro Is DBNull
        If usarFiltro Then
            sql = sql & " AND `" & columnaFiltro & "` = @vf"
        End If
        ' Tables that TablaTieneFeliminar reports as having f_eliminar only match rows where that
        ' column is NULL.
        If TablaTieneFeliminar(tabla, Nothing) Then
            sql &= " AND `f_eliminar` IS NULL"
        End If
        sql &= " LIMIT 1"

        Using cmd As MySqlCommand = CrearComando(sql, trans)
            cmd.Parameters.AddWithValue("@v", valorBuscado)
            If usarFiltro Then
                cmd.Parameters.AddWithValue("@vf", valorFiltro)
            End If
            Dim resultado As Object = cmd.ExecuteScalar()
            ' Both no match and a NULL id come back as DBNull.Value, so callers test a single
            ' sentinel.
            If resultado Is Nothing OrElse resultado Is DBNull.Value Then
                Return DBNull.Value
            End If
            Return resultado
        End Using
    End Function

    Private Function BuscarIdPorCampoLecturaEnTabla(tabla As String, columnaLectura As String, columnaId As String, valorBuscado As Object, trans As MySqlTransaction, Optional ctxCache As ContextoCacheFkResolucion = Nothing, Optional columnaFiltroFisica As String = Nothing, Optional valorFiltro As Object = Nothing) As Object
        ' A null search value returns NULL without a query and without touching the cache.
        If valorBuscado Is Nothing OrElse TypeOf valorBuscado Is DBNull Then
            Return DBNull.Value
        End If

        Dim columnaFiltro As String = If(String.IsNullOrEmpty(columnaFiltroFisica), "", columnaFiltroFisica.Trim())
        ' A filter column that fails the identifier check is dropped, so both the cache entry and
        ' the query then run unfiltered.
        If columnaFiltro.Length > 0 AndAlso Not EsIdentificadorSqlSeguro(columnaFiltro) Then
            columnaFiltro = ""
        End If
        Dim filtroNormalizado As String = ""
        ' filtroNormalizado stays empty when there is no usable filter value, so the cache key
        ' then depends on the searched value alone.
        If columnaFiltro.Length > 0 AndAlso valorFiltro IsNot Nothing AndAlso Not TypeOf valorFiltro Is DBNull Then
            filtroNormalizado = NormalizarValorImportacion(valorFiltro)
        End If

        If ctxCache IsNot Nothing Then
            ' Cache entries are kept per table, read column, id column and filter column.
            Dim entrada As EntradaCacheResolucionFk = ObtenerEntradaCacheResolucionFk(ctxCache, tabla, columnaLectura, columnaId, trans, columnaFiltro)
            Dim clave As String = ClaveMapaFkLecturaYFiltro(NormalizarValorImportacion(valorBuscado), filtroNormalizado)
            Dim idCache As Object = Nothing
            ' A hit returns the cached id. A miss in a fully loaded entry means no row exists, so
            ' NULL is returned without a query. Otherwise the database is queried and only found
            ' ids are stored, so unfound values are queried again on every call.
            If entrada.Mapa.TryGetValue(clave, idCache) Then
                Return idCache
            ElseIf entrada.EsCargaCompleta Then
                Return DBNull.Value
            Else
                Dim idEncontrado As Object = BuscarIdPorCampoLecturaEnTablaSinCache(tabla, columnaLectura, columnaId, valorBuscado, trans, columnaFiltro, valorFiltro)
                If idEncontrado IsNot Nothing AndAlso Not TypeOf idEncontrado Is DBNull Then
                    entrada.Mapa(clave) = idEncontrado
                End If
                Return idEncontrado
            End If
        Else
            ' Without a cache context, every call queries the table.
            Return BuscarIdPorCampoLecturaEnTablaSinCache(tabla, columnaLectura, columnaId, valorBuscado, trans, columnaFiltro, valorFiltro)
        End If
    End Function

    Private Function ObtenerValorReferenciaFiltroParaFila(refCampoCabecera As String, resuelto As Dictionary(Of String, Object), celdasFila As Object(), cabecerasCatalogo As List(Of String), ctxMapeo As LorneRelMapeoCargaContexto, tiposPorCampo As Dictionary(Of String, LorneRelTipoCampoCatalogo), trans As MySqlTransaction, camposConTablaOrigen As HashSet(Of String), ctxCache As ContextoCacheFkResolucion) As Object
        ' An empty reference returns Nothing rather than DBNull; the caller treats both the same.
        If String.IsNullOrWhiteSpace(refCampoCabecera) Then
            Return Nothing
        End If

        Dim campoRef As String = refCampoCabecera.Trim()
        If resuelto IsNot Nothing Then
            Dim valorResuelto As Object = Nothing
            ' Values resolved earlier in this row take priority and may be DBNull, in which case
            ' the caller skips that destination.
            If resuelto.TryGetValue(campoRef, valorResuelto) Then
                Return valorResuelto
            End If
        End If

        Dim indice As Integer = -1
        If cabecerasCatalogo IsNot Nothing Then
            ' Otherwise the referenced header is looked up in the catalogue, ignoring case, to
            ' find its cell in the raw row.
            For i As Integer = 0 To cabecerasCatalogo.Count - 1
                If String.Equals(cabecerasCatalogo(i), campoRef, StringComparison.OrdinalIgnoreCase) Then
                    indice = i
                    Exit For
                End If
            Next
        End If

        ' An unknown header or a row shorter than the header position gives no filter value.
        If indice < 0 OrElse celdasFila Is Nothing OrElse indice >= celdasFila.Length Then
            Return Nothing
        End If
        ' The referenced cell is resolved with the same rules, possibly through its own filter,
        ' but the result is not added to resuelto.
        Return ResolverCeldaParaInsertValores(celdasFila(indice), campoRef, ctxMapeo, tiposPorCampo, trans, camposConTablaOrigen, ctxCache, resuelto, celdasFila, cabecerasCatalogo)
    End Function

    Private Function ResolverCeldaParaInsertValores(celda As Object, campoCatalogo As String, ctxMapeo As LorneRelMapeoCargaContexto, tiposPorCampo As Dictionary(Of String, LorneRelTipoCampoCatalogo), trans As MySqlTransaction, Optional camposConTablaOrigen As HashSet(Of String) = Nothing, Optional ctxCache As ContextoCacheFkResolucion = Nothing, Optional resueltoAcumulado As Dictionary(Of String, Object) = Nothing, Optional celdasFilaCompleta As Object() = Nothing, Optional cabecerasCatalogo As List(Of String) = Nothing) As Object
        ' A null cell is NULL whatever the mapping says.
        If celda Is Nothing OrElse TypeOf celda Is DBNull Then
            Return DBNull.Value
        End If

        ' When a set of origin-table fields is given and this field is not in it, the cell is
        ' stored as invariant-culture text with no type conversion, and blank text becomes NULL.
        ' With no set given, the mapping below decides.
        If camposConTablaOrigen IsNot Nothing AndAlso Not String.IsNullOrEmpty(campoCatalogo) AndAlso Not camposConTablaOrigen.Contains(campoCatalogo) Then
            Dim texto As String = Convert.ToString(celda, CultureInfo.InvariantCulture)
            Dim valorTexto As Object
            If Not String.IsNullOrWhiteSpace(texto) Then
                valorTexto = texto
            Else
                valorTexto = DBNull.Value
            End If
            Return LorneRelConversionValores.ValorParaColumnaTextoDesglose(valorTexto)
        End If

        Dim tieneDestinoFk As Boolean = False
        Dim destinos As List(Of LorneRelMapeoCampoDestino) = Nothing
        ' Destinations are tried in list order, and the first one that yields an id wins.
        If ctxMapeo IsNot Nothing AndAlso ctxMapeo.DestinosPorCampo IsNot Nothing AndAlso Not String.IsNullOrEmpty(campoCatalogo) AndAlso ctxMapeo.DestinosPorCampo.TryGetValue(campoCatalogo, destinos) AndAlso destinos IsNot Nothing Then
            For Each destino As LorneRelMapeoCampoDestino In destinos
                If destino Is Nothing Then
                    Continue For
                End If
                Dim tablaOrigen As String = If(destino.TablaOrigen, "").Trim()
                Dim campoLectura As String = If(destino.CampoLectura, "").Trim()
                Dim campoId As String = If(destino.CampoId, "").Trim()
                ' A destination with a missing table, read or id name, or a name that fails the
                ' identifier check, is ignored and does not make the field an FK field.
                If tablaOrigen.Length = 0 OrElse campoLectura.Length = 0 OrElse campoId.Length = 0 OrElse Not EsIdentificadorSqlSeguro(tablaOrigen) OrElse Not EsIdentificadorSqlSeguro(campoLectura) OrElse Not EsIdentificadorSqlSeguro(campoId) Then
                    Continue For
                End If

                Dim filtroCampo As String = If(destino.FiltroCampo1, "").Trim()
                Dim filtroRefCampo As String = If(destino.FiltroRefCampo, "").Trim()
                ' From here on the field counts as an FK field, so a failed lookup yields NULL
                ' rather than the raw text.
                tieneDestinoFk = True

                ' The cell is converted with the destination's type and format before lookup; a
                ' NULL or blank result moves on to the next destination.
                Dim valorConvertido As Object = LorneRelConversionValores.ConvertirValorSegunTipo(celda, destino.TipoDato, destino.Formato)
                If valorConvertido Is Nothing OrElse TypeOf valorConvertido Is DBNull Then
                    Continue For
                End If
                If TypeOf valorConvertido Is String AndAlso String.IsNullOrWhiteSpace(CStr(valorConvertido)) Then
                    Continue For
                End If

                Dim idEncontrado As Object
                ' The filter applies only when both the filter column and the reference field are
                ' set; with just one of them the lookup runs unfiltered.
                If filtroCampo.Length > 0 AndAlso filtroRefCampo.Length > 0 Then
                    If Not EsIdentificadorSqlSeguro(filtroCampo) Then
                        Continue For
                    End If
                    Dim valorFiltro As Object = ObtenerValorReferenciaFiltroParaFila(filtroRefCampo, resueltoAcumulado, celdasFilaCompleta, cabecerasCatalogo, ctxMapeo, tiposPorCampo, trans, camposConTablaOrigen, ctxCache)
                    ' A filtered destination without a filter value is skipped rather than looked
                    ' up without the filter.
                    If valorFiltro Is Nothing OrElse TypeOf valorFiltro Is DBNull Then
                        Continue For
                    End If
                    idEncontrado = BuscarIdPorCampoLecturaEnTabla(tablaOrigen, campoLectura, campoId, valorConvertido, trans, ctxCache, filtroCampo, valorFiltro)
                Else
                    idEncontrado = BuscarIdPorCampoLecturaEnTabla(tablaOrigen, campoLectura, campoId, valorConvertido, trans, ctxCache, Nothing, Nothing)
                End If

                If idEncontrado IsNot Nothing AndAlso Not TypeOf idEncontrado Is DBNull Then
                    Return idEncontrado
                End If
            Next
        End If

        ' Example: a field whose only valid destination finds no matching row resolves to NULL.
        If tieneDestinoFk Then
            Return DBNull.Value
        End If

        ' A field with no usable FK destination is converted by its catalogue type when one is
        ' known, and otherwise passed on raw, before text formatting.
        Dim valor As Object = celda
        Dim tipoCampo As LorneRelTipoCampoCatalogo = Nothing
        If tiposPorCampo IsNot Nothing AndAlso Not String.IsNullOrEmpty(campoCatalogo) AndAlso tiposPorCampo.TryGetValue(campoCatalogo, tipoCampo) Then
            valor = LorneRelConversionValores.ConvertirValorSegunTipo(celda, tipoCampo.Tipo, tipoCampo.Formato)
        End If
        Return LorneRelConversionValores.ValorParaColumnaTextoDesglose(valor)
    End Function

    Private Function EjecutarSubfaseInsercionValoresStaging(idFichero As Long, filasEsperadas As Integer, columnasMysql As List(Of String), cabecerasCatalogo As List(Of String), tiposPorCampo As Dictionary(Of String, LorneRelTipoCampoCatalogo), ctxMapeo As LorneRelMapeoCargaContexto, progresoFilas As IProgress(Of LorneRelProgresoFilas), trans As MySqlTransaction, Optional camposConTablaOrigen As HashSet(Of String) = Nothing) As Boolean
        Dim camposOrigen As HashSet(Of String) = camposConTablaOrigen
        ' The set of origin-table fields is loaded here only when the caller did not supply it.
        If camposOrigen Is Nothing Then
            camposOrigen = CargarCamposConTablaOrigenCompleta(trans)
        End If

        EliminarFilasValoresParaFichero(idFichero, trans)
        ' The remembered link column is cleared before the values are inserted again.
        _columnaIdDesgloseValoresResuelta = Nothing

        ' Progress starts at 0 and is reported only when there is a receiver and a positive
        ' expected row count.
        If progresoFilas IsNot Nothing AndAlso filasEsperadas > 0 Then
            progresoFilas.Report(New LorneRelProgresoFilas() With {.Actual = 0, .Total = filasEsperadas, .Etapa = "Subfase valores: copia y resolución FK (SQL)"})
        End If

        ' There is only the SQL-join path: tiposPorCampo is not passed on, and on failure the
        ' earlier error is kept behind a prefix.
        If EjecutarSubfaseValoresPorSqlJoin(idFichero, filasEsperadas, columnasMysql, cabecerasCatalogo, ctxMapeo, camposOrigen, progresoFilas, trans) Then
            ' The file is marked completed only after the join succeeds, inside the same
            ' transaction.
            ActualizarEstadoFicheroFase1Staging(idFichero, EstadoFase1StagingCompletado, trans)
            Return True
        Else
            Dim errorPrevio As String = If(UltimoError, "")
            UltimoError = "Subfase valores SQL fallida (sin fallback memoria): " & errorPrevio
            Return False
        End If
    End Function

    Private Function EjecutarInsertValoresMultiples(columnasMysql As List(Of String), idsDesglose As List(Of Long), cabecerasCatalogo As List(Of String), tiposPorCampo As Dictionary(Of String, LorneRelTipoCampoCatalogo), ctxMapeo As LorneRelMapeoCargaContexto, trans As MySqlTransaction, Optional camposConTablaOrigen As HashSet(Of String) = Nothing, Optional ctxCacheFk As ContextoCacheFkResolucion = Nothing) As Boolean
        If idsDesglose Is Nothing OrElse idsDesglose.Count = 0 Then
            Return True
        End If

        ' A row count different from the id count aborts the batch, and a more specific error
        ' already set by the loader is kept.
        Dim filasPorId As Dictionary(Of Long, Object()) = CargarMapaFilasDesglosePorIds(columnasMysql, idsDesglose, trans)
        If filasPorId.Count <> idsDesglose.Count Then
            If String.IsNullOrEmpty(UltimoError) Then
                UltimoError = "Lote " & TablaDesgloseValores & ": no se pudieron leer todas las filas de " & TablaDesglose & " para los id_desglose del lote."
            End If
            Return False
        End If

        ' Warms the FK cache for the whole batch so the per-cell lookups below mostly avoid single
        ' queries.
        PrefetchCacheResolucionFkParaLoteDesdeMapa(ctxCacheFk, columnasMysql, cabecerasCatalogo, filasPorId, ctxMapeo, tiposPorCampo, camposConTablaOrigen, trans)

        ' Only one key column is written here, unlike InsertarValoresDesdeResueltos, which fills
        ' every link column.
        Dim columnaClave As String = ColumnaClaveDesgloseValoresEnTabla(trans)
        Dim sql As New StringBuilder()
        sql.Append("INSERT INTO `").Append(TablaDesgloseValores).Append("` (`").Append(columnaClave).Append("`")
        Dim numColumnas As Integer
        Dim indicesOrden As List(Of Integer)
        If columnasMysql IsNot Nothing Then
            ' Data columns follow columnasMysql in order, so position c matches the cell index and
            ' valores(c).
            For Each columna As String In columnasMysql
                sql.Append(", `").Append(columna).Append("`")
            Next
        End If
        sql.Append(") VALUES ")

        numColumnas = If(columnasMysql Is Nothing, 0, columnasMysql.Count)
        ' Cells are resolved in this order, so a column used as a filter reference can already be
        ' in resuelto when a later column needs it.
        indicesOrden = ConstruirIndicesColumnasPorOrdenResolucion(numColumnas, cabecerasCatalogo, ctxMapeo)

        Using cmd As New MySqlCommand()
            If _cnx Is Nothing OrElse _cnx.conexion Is Nothing Then
                UltimoError = "La conexión MySQL no está inicializada."
                Return False
            End If
            cmd.Connection = _cnx.conexion
            If trans IsNot Nothing Then
                cmd.Transaction = trans
            End If

            For fila As Integer = 0 To idsDesglose.Count - 1
                Dim idDesglose As Long = idsDesglose(fila)
                ' Equal counts do not prove the keys match, so each id is checked again.
                If Not filasPorId.ContainsKey(idDesglose) Then
                    UltimoError = "Lote " & TablaDesgloseValores & ": falta fila desglose para id_desglose " & idDesglose.ToString(CultureInfo.InvariantCulture) & "."
                    Return False
                End If

                Dim celdas As Object() = filasPorId(idDesglose)
                ' Keys ignore case so filter references match headers regardless of case.
                Dim resuelto As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                ' Columns missing from indicesOrden keep Nothing and are bound as NULL.
                Dim valores As Object() = If(numColumnas <= 0, New Object() {}, New Object(numColumnas - 1) {})

                For Each indice As Integer In indicesOrden
                    ' A missing header becomes an empty string, and a missing cell becomes
                    ' Nothing, which resolves to NULL.
                    Dim cabecera As String = If(cabecerasCatalogo IsNot Nothing AndAlso indice < cabecerasCatalogo.Count, cabecerasCatalogo(indice), "")
                    Dim celda As Object = If(celdas Is Nothing OrElse indice >= celdas.Length, Nothing, celdas(indice))
                    Dim valorResuelto As Object = ResolverCeldaParaInsertValores(celda, cabecera, ctxMapeo, tiposPorCampo, trans, camposConTablaOrigen, ctxCacheFk, resuelto, celdas, cabecerasCatalogo)
                    valores(indice) = valorResuelto
                    ' The stored value lets later columns in the order use it as a filter
                    ' reference.
                    If cabecera.Length > 0 Then
                        resuelto(cabecera) = valorResuelto
                    End If
                Next

                If fila > 0 Then
                    sql.Append(", ")
                End If
                ' Each row starts with @idd<row>, followed by @v<row>c<col> for every column.
                sql.Append("(@idd").Append(fila.ToString(CultureInfo.InvariantCulture))
                cmd.Parameters.AddWithValue("@idd" & fila.ToString(CultureInfo.InvariantCulture), idDesglose)

                For c As Integer = 0 To numColumnas - 1
                    sql.Append(", @v").Append(fila.ToString(CultureInfo.InvariantCulture)).Append("c").Append(c.ToString(CultureInfo.InvariantCulture))
                    Dim valor As Object = valores(c)
                    Dim nombreParam As String = "@v" & fila.ToString(CultureInfo.InvariantCulture) & "c" & c.ToString(CultureInfo.InvariantCulture)
                    If valor Is Nothing OrElse TypeOf valor Is DBNull Then
                        cmd.Parameters.AddWithValue(nombreParam, DBNull.Value)
                    Else
                        cmd.Parameters.AddWithValue(nombreParam, valor)
                    End If
                Next
                sql.Append(")")
            Next

            cmd.CommandText = sql.ToString()
            Try
                ' A single execution writes the whole batch.
                cmd.ExecuteNonQuery()
                Return True
            Catch ex As Exception
                UltimoError = "Error insertando lote en " & TablaDesgloseValores & ": " & ex.Message
                Return False
            End Try
        End Using
    End Function

End Class
