' Classifies one proposed row operation from an imported file as INSERT, UPDATE or no action by
' looking up the matching row in the destination table and comparing it with the mapped file
' values. The lookup tries a caller-supplied row cache first, then a bulk lookup index, then a
' parameterized SELECT with one reconnect-and-retry. Each result is stored back into the row cache
' under a key built by ConstruirClaveCacheFilaDestino, so operations with the same lookup share
' it. When an id_union is not found, the code tries to remap it to an active union with the same
' isometric and Weld. The outcome is written into op.Tipo, op.ClavesWhere and op.Comentario; the
' first error message of a run also goes to UltimoError.
Option Strict On
Imports System.Data
Imports System.Globalization
Imports System.Text
Imports MySqlConnector

Partial Public Class importacion_datos_cliente


    ''' <summary>
    ''' Resolves a single operation in place. Every optional argument may be Nothing: without
    ''' cacheFilasDestino nothing is cached, and without cnLookup the shared _cnx connection is
    ''' used. Any early exit leaves op.Tipo as Ninguna, with op.Comentario stating the reason.
    ''' </summary>
    Private Sub ResolverUnaOperacionDml(op As LorneRelOperacionDmlPropuesta,
                                          Optional cacheFilasDestino As Dictionary(Of String, CacheFilaDestinoDml) = Nothing,
                                          Optional cnLookup As MySqlConnection = Nothing,
                                          Optional indiceLookupMasivo As Dictionary(Of String, List(Of Dictionary(Of String, Object))) = Nothing,
                                          Optional cacheWeldPorDesglose As Dictionary(Of Long, String) = Nothing,
                                          Optional cacheRevisionStatusPorDesglose As Dictionary(Of Long, String) = Nothing,
                                          Optional desglosesUnionEliminadaBd As HashSet(Of Long) = Nothing)
        ' Any unexpected exception below reaches the outer Catch, which forces Tipo back to
        ' Ninguna and records the message.
        Try
            If op Is Nothing Then
                Exit Sub
            End If

            ' ClavesWhere may arrive as Nothing; a case-insensitive dictionary keeps later key
            ' matching consistent with the rest of the method.
            If op.ClavesWhere Is Nothing Then
                op.ClavesWhere = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            End If

            ' The incoming where-keys are copied before the Clear below. They serve as extra
            ' lookup predicates and are re-added to ClavesWhere for an UPDATE; clearing first
            ' would lose them.
            Dim clavesWhereOriginales As New Dictionary(Of String, Object)(op.ClavesWhere, StringComparer.OrdinalIgnoreCase)
            If op.ColumnasValores Is Nothing Then
                op.ColumnasValores = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            End If
            ' Resetting here means every validation failure below ends as "no operation" rather
            ' than keeping a stale Tipo from an earlier pass.
            op.Tipo = LorneRelTipoOperacionDml.Ninguna
            op.ClavesWhere.Clear()

            ' Table and column names are concatenated into the SQL inside backticks, so they must
            ' pass EsIdentificadorSqlSeguro; values are only ever sent as parameters.
            If String.IsNullOrWhiteSpace(op.TablaDestino) OrElse Not EsIdentificadorSqlSeguro(op.TablaDestino) Then
                op.Comentario = "Tabla destino vacía o no segura para SQL."
                Exit Sub
            End If

            If String.IsNullOrWhiteSpace(op.ColumnaClaveTabla) OrElse Not EsIdentificadorSqlSeguro(op.ColumnaClaveTabla) Then
                op.Comentario = "campo_id no definido o no válido en catálogo para esta fila."
                Exit Sub
            End If

            ' Only non-sdump imports with a positive IdDesglose are checked. The skip reason comes
            ' from MotivoExclusionDesgloseWdump with the same inputs, so the message matches the
            ' exclusion decision.
            If Not EsTipoFicheroSdumpImportacion() AndAlso op.IdDesglose > 0 AndAlso EsDesgloseWdumpExcluidoImportacion(op.IdDesglose, cacheRevisionStatusPorDesglose, desglosesUnionEliminadaBd) Then
                op.Comentario = MotivoExclusionDesgloseWdump(op.IdDesglose, cacheRevisionStatusPorDesglose, desglosesUnionEliminadaBd)
                Exit Sub
            End If

            ' Checked even when cnLookup is supplied, because the retry path and
            ' TablaTieneFeliminar rely on _cnx.
            If _cnx Is Nothing OrElse _cnx.conexion Is Nothing Then
                op.Comentario = "Conexión no inicializada para clasificar operación DML."
                Exit Sub
            End If

            Dim claveNom As String = op.ColumnaClaveTabla
            Dim paramVal As Object = Nothing
            ' Case-insensitive linear search for the key column among the mapped values; the first
            ' match wins.
            For Each par In op.ColumnasValores
                If String.Equals(par.Key, claveNom, StringComparison.OrdinalIgnoreCase) Then
                    paramVal = par.Value
                    Exit For
                End If
            Next

            If paramVal Is Nothing OrElse TypeOf paramVal Is DBNull Then
                op.Comentario = "Falta valor en el fichero para la columna clave '" & claveNom & "'."
                Exit Sub
            End If

            Dim paramTexto As String
            ' Dates keep their Date type for the parameter; the yyyy-MM-dd text is only used in
            ' messages. Decimals are also passed through unchanged.
            If TypeOf paramVal Is Date Then
                Dim dtParam As Date = CDate(paramVal)
                paramVal = dtParam
                paramTexto = dtParam.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            ElseIf TypeOf paramVal Is Decimal Then
                paramTexto = (Convert.ToString(paramVal, CultureInfo.InvariantCulture) & "").Trim()
            Else
                ' Other values are sent as the most specific type their trimmed text parses to.
                ' For example, "0042" becomes Long 42, "1,000" fails the integer parse but becomes
                ' Decimal 1000 (thousands allowed), and "A-12" stays a string. Blank text counts
                ' as a missing key.
                paramTexto = (Convert.ToString(paramVal, CultureInfo.InvariantCulture) & "").Trim()
                If paramTexto.Length = 0 Then
                    op.Comentario = "Falta valor en el fichero para la columna clave '" & claveNom & "'."
                    Exit Sub
                End If

                Dim paramSql As Object = paramTexto
                Dim paramLng As Long
                If Long.TryParse(paramTexto, NumberStyles.Integer, CultureInfo.InvariantCulture, paramLng) Then
                    paramSql = paramLng
                Else
                    Dim paramDec As Decimal
                    If Decimal.TryParse(paramTexto, NumberStyles.Number, CultureInfo.InvariantCulture, paramDec) Then
                        paramSql = paramDec
                    End If
                End If
                paramVal = paramSql
            End If

            Dim sqlFel As String = ""
            ' When the table has an f_eliminar column, soft-deleted rows are ignored by the
            ' lookup, so such rows appear as not found.
            If TablaTieneFeliminar(op.TablaDestino) Then
                sqlFel = " AND `f_eliminar` IS NULL"
            End If

            ' The reference filter is applied only if its column name is non-empty and safe and
            ' its value is neither Nothing nor DBNull.
            Dim filtroCol As String = If(op.ColumnaFiltroReferenciaEnDestino, "").Trim()
            Dim filtroVal As Object = op.ValorFiltroReferencia
            Dim usarFiltro As Boolean = filtroCol.Length > 0 AndAlso EsIdentificadorSqlSeguro(filtroCol) AndAlso filtroVal IsNot Nothing AndAlso Not TypeOf filtroVal Is DBNull

            ' Extra predicates come from the original where-keys, leaving out the key column and
            ' any unsafe or null entries. They are then sorted by name so parameter numbering and
            ' the cache key do not depend on dictionary order; keys {zona, Area} become @ka0=Area
            ' and @ka1=zona.
            Dim clavesPredefLookup As New List(Of KeyValuePair(Of String, Object))()
            For Each parPred In clavesWhereOriginales
                If String.Equals(parPred.Key, claveNom, StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If
                If Not EsIdentificadorSqlSeguro(parPred.Key) OrElse parPred.Value Is Nothing OrElse TypeOf parPred.Value Is DBNull Then
                    Continue For
                End If
                clavesPredefLookup.Add(New KeyValuePair(Of String, Object)(parPred.Key, parPred.Value))
            Next
            clavesPredefLookup = clavesPredefLookup.OrderBy(Function(x) x.Key, StringComparer.OrdinalIgnoreCase).ToList()

            ' The whole row is fetched because HayDiferenciasConBd compares the mapped values
            ' against the destination columns; with LIMIT 1, only the first matching row is
            ' considered.
            Dim sqlCheck As String = "SELECT * FROM `" & op.TablaDestino & "` WHERE `" & claveNom & "` = @k"
            For i As Integer = 0 To clavesPredefLookup.Count - 1
                sqlCheck &= " AND `" & clavesPredefLookup(i).Key & "` = @ka" & i.ToString(CultureInfo.InvariantCulture)
            Next
            If usarFiltro Then
                sqlCheck &= " AND `" & filtroCol & "` = @kf"
            End If
            sqlCheck &= sqlFel & " LIMIT 1"
            ' sqlDebug appears only in the error message below; it is never executed.
            Dim sqlDebug As String = sqlCheck & " | @k=" & FormatearValorDebug(paramVal)
            For i2 As Integer = 0 To clavesPredefLookup.Count - 1
                sqlDebug &= " | @ka" & i2.ToString(CultureInfo.InvariantCulture) & "=" & FormatearValorDebug(clavesPredefLookup(i2).Value)
            Next
            If usarFiltro Then
                sqlDebug &= " | @kf=" & FormatearValorDebug(filtroVal)
            End If
            ' The cache key is built from the same pieces as the WHERE clause, so equal lookups
            ' hit the same entry whichever source filled it.
            Dim claveCacheFila As String = ConstruirClaveCacheFilaDestino(op.TablaDestino, claveNom, paramVal, clavesPredefLookup, usarFiltro, filtroCol, filtroVal, sqlFel)

            Dim filaExiste As Boolean
            Dim hayDifs As Boolean
            Try
                Dim cachedFila As CacheFilaDestinoDml = Nothing
                ' A cached entry that is Nothing or has Existe = False counts as "row absent", and
                ' therefore no differences.
                If cacheFilasDestino IsNot Nothing AndAlso cacheFilasDestino.TryGetValue(claveCacheFila, cachedFila) Then
                    filaExiste = cachedFila IsNot Nothing AndAlso cachedFila.Existe
                    If filaExiste Then
                        hayDifs = HayDiferenciasConBd(op, cachedFila.Valores, claveNom)
                    Else
                        hayDifs = False
                    End If
                Else
                    Dim valoresDesdeIndice As Dictionary(Of String, Object) = Nothing
                    ' A True result with Nothing values means the index knows the row is absent;
                    ' False means the index cannot answer, and the code falls back to the SELECT.
                    ' Both answers are cached.
                    If TryResolverDesdeIndiceLookupMasivo(op.TablaDestino, claveNom, paramVal, clavesPredefLookup, usarFiltro, filtroCol, filtroVal, indiceLookupMasivo, valoresDesdeIndice) Then
                        If valoresDesdeIndice Is Nothing Then
                            filaExiste = False
                            hayDifs = False
                            If cacheFilasDestino IsNot Nothing Then
                                cacheFilasDestino(claveCacheFila) = New CacheFilaDestinoDml() With {.Existe = False, .Valores = Nothing}
                            End If
                        Else
                            filaExiste = True
                            hayDifs = HayDiferenciasConBd(op, valoresDesdeIndice, claveNom)
                            If cacheFilasDestino IsNot Nothing Then
                                cacheFilasDestino(claveCacheFila) = New CacheFilaDestinoDml() With {.Existe = True, .Valores = valoresDesdeIndice}
                            End If
                        End If
                    Else
                    Dim ultErr As Exception = Nothing
                    Dim completado As Boolean = False

                    ' At most two attempts. Before the second, the dedicated cnLookup is reopened,
                    ' or else the shared _cnx is closed and reopened. A failure on attempt 2 is
                    ' rethrown to the surrounding Catch, which records it on op.
                    For intentoSelect As Integer = 1 To 2
                        Try
                            If intentoSelect > 1 Then
                                ' Reabrir conexión dedicada si falló en el primer intento.
                                If cnLookup IsNot Nothing Then
                                    If cnLookup.State = ConnectionState.Broken Then
                                        Try : cnLookup.Close() : Catch : End Try
                                    End If
                                    If cnLookup.State <> ConnectionState.Open Then
                                        cnLookup.Open()
                                    End If
                                ElseIf _cnx IsNot Nothing Then
                                    _cnx.CerrarConexion()
                                    _cnx.AbrirConexion(True)
                                End If
                            End If

                            ' cnLookup takes precedence over the shared connection whenever it is
                            ' given.
                            Dim cnActual As MySqlConnection = If(cnLookup, _cnx.conexion)
                            If cnActual Is Nothing Then
                                Throw New InvalidOperationException("Conexión no disponible para clasificación DML.")
                            End If
                            ' A Broken connection is closed first, with errors ignored, so that
                            ' the Open below can be attempted on it.
                            If cnActual.State = ConnectionState.Broken Then
                                Try : cnActual.Close() : Catch : End Try
                            End If
                            If cnActual.State <> ConnectionState.Open Then
                                cnActual.Open()
                            End If

                            Using cmd As New MySqlConnector.MySqlCommand(sqlCheck, cnActual)
                                cmd.Parameters.AddWithValue("@k", ObjetoSqlParam(paramVal))
                                For i3 As Integer = 0 To clavesPredefLookup.Count - 1
                                    cmd.Parameters.AddWithValue("@ka" & i3.ToString(CultureInfo.InvariantCulture), ObjetoSqlParam(clavesPredefLookup(i3).Value))
                                Next
                                If usarFiltro Then
                                    cmd.Parameters.AddWithValue("@kf", ObjetoSqlParam(filtroVal))
                                End If
                                Using dr As MySqlConnector.MySqlDataReader = cmd.ExecuteReader()
                                    If Not dr.Read() Then
                                        filaExiste = False
                                        hayDifs = False
                                        If cacheFilasDestino IsNot Nothing Then
                                            cacheFilasDestino(claveCacheFila) = New CacheFilaDestinoDml() With {.Existe = False, .Valores = Nothing}
                                        End If
                                    Else
                                        filaExiste = True
                                        ' The row is copied into a case-insensitive dictionary
                                        ' keyed by column name. The comparison and the cached
                                        ' values therefore outlive the reader and ignore
                                        ' column-name case.
                                        Dim valoresDestinoTemp As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                                        For fieldIndex As Integer = 0 To dr.FieldCount - 1
                                            valoresDestinoTemp(dr.GetName(fieldIndex)) = dr.GetValue(fieldIndex)
                                        Next
                                        hayDifs = HayDiferenciasConBd(op, valoresDestinoTemp, claveNom)
                                        If cacheFilasDestino IsNot Nothing Then
                                            cacheFilasDestino(claveCacheFila) = New CacheFilaDestinoDml() With {.Existe = True, .Valores = valoresDestinoTemp}
                                        End If
                                    End If
                                End Using
                            End Using
                            completado = True
                            Exit For
                        Catch exLookup As Exception
                            ultErr = exLookup
                            If intentoSelect = 2 Then Throw
                        End Try
                    Next

                    If Not completado AndAlso ultErr IsNot Nothing Then
                        Throw ultErr
                    End If
                    End If
                End If
            Catch exSel As Exception
                ' A lookup failure is not fatal for the run. The message carries the exception
                ' type, table, key and the SQL with its parameter values, truncated to 1800
                ' characters. UltimoError keeps only the first error.
                Dim m As String = "Error consultando tabla destino: " & exSel.Message _
                    & " | tipo=" & exSel.GetType().Name _
                    & " | tabla=" & op.TablaDestino _
                    & " | clave=" & claveNom _
                    & " | sql=" & sqlDebug
                op.Comentario = TruncarTextoDebug(m, 1800)
                If String.IsNullOrWhiteSpace(UltimoError) Then
                    UltimoError = op.Comentario
                End If
                Exit Sub
            End Try

            ' No row was found. If the key column is the companion id_union column, a remap by
            ' isometric plus Weld is tried before falling back to a plain INSERT.
            If Not filaExiste Then
                If String.Equals(claveNom, ColCompaneroIdUnion, StringComparison.OrdinalIgnoreCase) Then
                    Dim nuevoIdUnion As Object = Nothing
                    Dim valoresDestinoPorWeld As Dictionary(Of String, Object) = Nothing
                    Dim idAntesRemapeo As String = paramTexto
                    ' On a remap, the operation's key value is replaced with the active union's id
                    ' and compared with that union's row. An UPDATE then targets the new id plus
                    ' the same extra predicates and filter as the normal update path.
                    If TryResolverUnionActivaPorIsometricoWeld(op, cacheWeldPorDesglose, cnLookup, nuevoIdUnion, valoresDestinoPorWeld) Then
                        filaExiste = True
                        paramVal = nuevoIdUnion
                        op.ColumnasValores(claveNom) = nuevoIdUnion
                        hayDifs = HayDiferenciasConBd(op, valoresDestinoPorWeld, claveNom)
                        ' Stored under the cache key built from the obsolete id, so later
                        ' operations carrying the same obsolete id reuse the remapped row.
                        If cacheFilasDestino IsNot Nothing Then
                            cacheFilasDestino(claveCacheFila) = New CacheFilaDestinoDml() With {.Existe = True, .Valores = valoresDestinoPorWeld}
                        End If

                        If hayDifs Then
                            op.Tipo = LorneRelTipoOperacionDml.Update
                            op.ClavesWhere(claveNom) = nuevoIdUnion
                            For Each parPred In clavesWhereOriginales
                                If String.Equals(parPred.Key, claveNom, StringComparison.OrdinalIgnoreCase) Then
                                    Continue For
                                End If
                                If Not EsIdentificadorSqlSeguro(parPred.Key) OrElse parPred.Value Is Nothing OrElse TypeOf parPred.Value Is DBNull Then
                                    Continue For
                                End If
                                op.ClavesWhere(parPred.Key) = parPred.Value
                            Next
                            If usarFiltro Then
                                op.ClavesWhere(filtroCol) = filtroVal
                            End If
                            op.Comentario = "id_union " & idAntesRemapeo & " ausente/eliminado; remapeado a " & NormalizarValorImportacion(nuevoIdUnion) & " por ISO+Weld; se propone UPDATE."
                        Else
                            op.Comentario = "id_union " & idAntesRemapeo & " ausente/eliminado; remapeado a " & NormalizarValorImportacion(nuevoIdUnion) & " por ISO+Weld; valores coinciden con BD."
                        End If
                        Exit Sub
                    End If

                    ' Without a usable remapped row, a single active union for the same isometric
                    ' and Weld still decides the case. The unions table itself gets no INSERT,
                    ' since that union already exists. Other tables get an INSERT with the
                    ' remapped id.
                    If ExisteUnionActivaUnicaPorIsometricoWeld(op, cacheWeldPorDesglose, cnLookup, nuevoIdUnion) Then
                        If String.Equals(op.TablaDestino, TablaWmUniones, StringComparison.OrdinalIgnoreCase) Then
                            op.Tipo = LorneRelTipoOperacionDml.Ninguna
                            op.Comentario = "No se propone INSERT en gstpr_wm_uniones: ya existe unión activa id_union=" & NormalizarValorImportacion(nuevoIdUnion) & " para el mismo isométrico y Weld (id en ids obsoleto: " & idAntesRemapeo & ")."
                            Exit Sub
                        End If
                        op.ColumnasValores(claveNom) = nuevoIdUnion
                        ' paramTexto is updated so the message shows the remapped id, while
                        ' idAntesRemapeo keeps the obsolete one.
                        paramTexto = NormalizarValorImportacion(nuevoIdUnion)
                        Dim filtroTxtNoExiste As String = claveNom & "=" & paramTexto
                        If usarFiltro Then
                            filtroTxtNoExiste &= " AND " & filtroCol & "=" & NormalizarValorImportacion(filtroVal)
                        End If
                        op.Comentario = "No hay fila con " & filtroTxtNoExiste & " (id obsoleto " & idAntesRemapeo & "); se propone INSERT con id_union remapeado por ISO+Weld."
                        op.Tipo = LorneRelTipoOperacionDml.Insert
                        Exit Sub
                    End If
                End If
                ' A plain INSERT needs no WHERE keys, so ClavesWhere stays as cleared at the
                ' start.
                op.Tipo = LorneRelTipoOperacionDml.Insert
                Dim filtroTxt As String = claveNom & "=" & paramTexto
                If usarFiltro Then
                    filtroTxt &= " AND " & filtroCol & "=" & NormalizarValorImportacion(filtroVal)
                End If
                op.Comentario = "No hay fila con " & filtroTxt & "; se propone INSERT."
            ElseIf hayDifs Then
                ' The UPDATE's WHERE repeats the lookup conditions: key value, the same filtered
                ' original predicates, and the reference filter. It therefore targets the row the
                ' SELECT found. f_eliminar is not added here.
                op.Tipo = LorneRelTipoOperacionDml.Update
                op.ClavesWhere(claveNom) = paramVal
                For Each parPred In clavesWhereOriginales
                    If String.Equals(parPred.Key, claveNom, StringComparison.OrdinalIgnoreCase) Then
                        Continue For
                    End If
                    If Not EsIdentificadorSqlSeguro(parPred.Key) OrElse parPred.Value Is Nothing OrElse TypeOf parPred.Value Is DBNull Then
                        Continue For
                    End If
                    op.ClavesWhere(parPred.Key) = parPred.Value
                Next
                If usarFiltro Then
                    op.ClavesWhere(filtroCol) = filtroVal
                End If
                op.Comentario = "Fila existente; hay diferencias en columnas mapeadas; se propone UPDATE."
            Else
                ' Tipo stays Ninguna from the reset at the start.
                op.Comentario = "Fila existente; valores mapeados coinciden con la BBDD."
            End If
        Catch exOp As Exception
            ' Tipo is set again because the failure may have happened after it was changed.
            op.Tipo = LorneRelTipoOperacionDml.Ninguna
            Dim m As String = "Error clasificando operación DML: " & exOp.Message _
                & " | tabla=" & op.TablaDestino _
                & " | columna_clave=" & op.ColumnaClaveTabla _
                & " | linea=" & op.NumLineaFichero.ToString(CultureInfo.InvariantCulture)
            op.Comentario = TruncarTextoDebug(m, 1800)
            If String.IsNullOrWhiteSpace(UltimoError) Then
                UltimoError = op.Comentario
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Renders a value for diagnostic text only: Nothing or DBNull becomes unquoted NULL, and
    ''' anything else is single-quoted with inner quotes doubled, so O'Neil becomes 'O''Neil'.
    ''' </summary>
    Private Shared Function FormatearValorDebug(v As Object) As String
        If v Is Nothing OrElse TypeOf v Is DBNull Then
            Return "NULL"
        End If
        Return "'" & NormalizarValorImportacion(v).Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Keeps the result within maxLen by cutting to maxLen-3 characters and appending "...". A
    ''' 2000-character message with maxLen 1800 becomes 1797 characters plus "...". A maxLen of zero
    ''' or less returns the text unchanged.
    ''' </summary>
    Private Shared Function TruncarTextoDebug(txt As String, maxLen As Integer) As String
        Dim s As String = If(txt, "")
        If maxLen <= 0 OrElse s.Length <= maxLen Then
            Return s
        End If
        Return s.Substring(0, Math.Max(0, maxLen - 3)) & "..."
    End Function

    ''' <summary>
    ''' Key layout is table|k:key=value, then |a:name=value per extra predicate, |f:col=value when
    ''' the filter is used, and |fel:1 when soft-deleted rows are excluded. Names are trimmed and
    ''' lowercased; values are rendered by NormalizarValorImportacion. Callers must pass the
    ''' predicates in the same sorted order to get the same key.
    ''' </summary>
    Private Shared Function ConstruirClaveCacheFilaDestino(tablaDestino As String, claveNom As String, paramVal As Object, clavesPredefLookup As List(Of KeyValuePair(Of String, Object)), usarFiltroRef As Boolean, filtroCol As String, filtroVal As Object, filtroFel As String) As String
        Dim sb As New StringBuilder()
        sb.Append(If(tablaDestino, "").Trim().ToLowerInvariant()).Append("|k:").Append(If(claveNom, "").Trim().ToLowerInvariant()).Append("=").Append(NormalizarValorImportacion(paramVal))
        If clavesPredefLookup IsNot Nothing Then
            For Each par In clavesPredefLookup
                sb.Append("|a:").Append(If(par.Key, "").Trim().ToLowerInvariant()).Append("=").Append(NormalizarValorImportacion(par.Value))
            Next
        End If
        If usarFiltroRef Then
            sb.Append("|f:").Append(If(filtroCol, "").Trim().ToLowerInvariant()).Append("=").Append(NormalizarValorImportacion(filtroVal))
        End If
        If Not String.IsNullOrWhiteSpace(filtroFel) Then
            sb.Append("|fel:1")
        End If
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Reports whether the table has an f_eliminar column in the current schema, falling back to
    ''' "intranet" when that is blank. Both True and False results are cached per table name. A
    ''' missing connection or a failed query returns False without caching, so a later call queries
    ''' again.
    ''' </summary>
    Private Function TablaTieneFeliminar(tabla As String, Optional trans As MySqlConnector.MySqlTransaction = Nothing) As Boolean
        If String.IsNullOrEmpty(tabla) Then Return False
        If _cnx Is Nothing OrElse _cnx.conexion Is Nothing Then Return False
        If _tablaTieneFeliminarCache.ContainsKey(tabla) Then Return _tablaTieneFeliminarCache(tabla)

        Dim sc As String = EsquemaActual()
        If String.IsNullOrWhiteSpace(sc) Then sc = "intranet"
        Dim resultado As Boolean = False
        Try
            ' The optional transaction lets the check run inside a caller's open transaction.
            Using cmd As MySqlConnector.MySqlCommand = CrearComando("SELECT 1 FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = @s AND TABLE_NAME = @t AND COLUMN_NAME = 'f_eliminar' LIMIT 1", trans)
                cmd.Parameters.AddWithValue("@s", sc)
                cmd.Parameters.AddWithValue("@t", tabla)
                Dim res As Object = cmd.ExecuteScalar()
                ' ExecuteScalar returns Nothing when no row matches, which means the column does
                ' not exist.
                resultado = (res IsNot Nothing AndAlso res IsNot DBNull.Value)
            End Using
        Catch
            Return False
        End Try
        _tablaTieneFeliminarCache(tabla) = resultado
        Return resultado
    End Function
End Class
