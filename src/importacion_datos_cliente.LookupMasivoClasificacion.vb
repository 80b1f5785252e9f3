' Builds and queries an in-memory index of existing destination rows so that classification can
' look up many keys at once, saves classification cache rows in batches, and derives a change
' fingerprint for a table. ConstruirIndiceLookupMasivoClasificacion groups the representative
' operations by table and key column, loads the matching rows in blocks, and files each row under
' a key from ConstruirClaveIndiceLookupMasivo. TryResolverDesdeIndiceLookupMasivo rebuilds that
' same key from an import value and uses CoincideFilaIndiceLookupMasivo to pick a candidate, so
' both sides must normalize values identically. The shared fields _asunto and _cnx.conexion supply
' the subject id and the fallback connection.
Imports MySqlConnector
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports System.Text
Imports System.Net.Mail
Imports OpenPop.Mime
Imports OpenPop.Pop3
Imports System.Security.Cryptography


Partial Public Class importacion_datos_cliente

    ''' <summary>
    ''' Writes the rows as multi-row INSERT ... ON DUPLICATE KEY UPDATE statements inside the
    ''' caller's transaction and returns how many rows were sent. With a batch size of 1000, for
    ''' example, 2500 rows go out as statements of 1000, 1000 and 500. A non-positive file id or an
    ''' empty list writes nothing and returns 0.
    ''' </summary>
    Private Function GuardarCacheClasificacionDmlLote(idFichero As Long,
                                                      filas As List(Of CacheClasificacionPendiente),
                                                      trans As MySqlTransaction) As Integer
        If idFichero <= 0 Then Return 0
        If filas Is Nothing OrElse filas.Count = 0 Then Return 0

        Dim insertadas As Integer = 0
        Try
            ' Parameter names restart at suffix 0 for every batch; each batch builds its own
            ' command, so the names never clash.
            For i = 0 To filas.Count - 1 Step FilasPorLoteCompaneroExcel
                Dim to_size = Math.Min(FilasPorLoteCompaneroExcel, filas.Count - i)
                Dim sbIns As New StringBuilder()
                sbIns.Append("INSERT INTO `").Append(TablaDmlClasificacionCache).Append("` ")
                sbIns.Append("(`id_fichero`,`id_asunto`,`clave_operacion`,`hash_archivo`,`huella_tabla`,`tipo_resuelto`,`comentario`) VALUES ")
                For bloque = 0 To to_size - 1
                    If bloque > 0 Then sbIns.Append(",")
                    sbIns.Append("(@idf").Append(bloque.ToString(Globalization.CultureInfo.InvariantCulture)).
                        Append(",@asunto").Append(bloque.ToString(Globalization.CultureInfo.InvariantCulture)).
                        Append(",@clave").Append(bloque.ToString(Globalization.CultureInfo.InvariantCulture)).
                        Append(",@hash").Append(bloque.ToString(Globalization.CultureInfo.InvariantCulture)).
                        Append(",@huella").Append(bloque.ToString(Globalization.CultureInfo.InvariantCulture)).
                        Append(",@tipo").Append(bloque.ToString(Globalization.CultureInfo.InvariantCulture)).
                        Append(",@comentario").Append(bloque.ToString(Globalization.CultureInfo.InvariantCulture)).Append(")")
                Next
                ' A duplicate key keeps the identifying columns, overwrites hash, fingerprint,
                ' type and comment, and stamps f_mod.
                sbIns.Append(" ON DUPLICATE KEY UPDATE `hash_archivo`=VALUES(`hash_archivo`),`huella_tabla`=VALUES(`huella_tabla`),`tipo_resuelto`=VALUES(`tipo_resuelto`),`comentario`=VALUES(`comentario`),`f_mod`=NOW();")
                Using cmd = CrearComando(sbIns.ToString(), trans)
                    For bloque = 0 To to_size - 1
                        Dim fila = filas(i + bloque)
                        cmd.Parameters.AddWithValue("@idf" & bloque.ToString(Globalization.CultureInfo.InvariantCulture), idFichero)
                        cmd.Parameters.AddWithValue("@asunto" & bloque.ToString(Globalization.CultureInfo.InvariantCulture), _asunto)
                        ' A null entry in the list is still written, with empty strings and type
                        ' 0, instead of raising.
                        cmd.Parameters.AddWithValue("@clave" & bloque.ToString(Globalization.CultureInfo.InvariantCulture), If(fila?.ClaveOperacion, ""))
                        cmd.Parameters.AddWithValue("@hash" & bloque.ToString(Globalization.CultureInfo.InvariantCulture), If(fila?.HashArchivo, ""))
                        cmd.Parameters.AddWithValue("@huella" & bloque.ToString(Globalization.CultureInfo.InvariantCulture), If(fila?.HuellaTabla, ""))
                        cmd.Parameters.AddWithValue("@tipo" & bloque.ToString(Globalization.CultureInfo.InvariantCulture), If(fila Is Nothing, 0, fila.TipoResuelto))
                        ' The comment is capped at 1900 characters before it is bound.
                        cmd.Parameters.AddWithValue("@comentario" & bloque.ToString(Globalization.CultureInfo.InvariantCulture), TruncarTextoDebug(If(fila?.Comentario, ""), 1900))
                    Next
                    cmd.ExecuteNonQuery()
                End Using
                ' The count includes rows that updated an existing record, not only new inserts.
                insertadas += to_size
            Next
        Catch
        End Try

        ' If any batch throws, the remaining batches are skipped and only the rows of the
        ' completed batches are counted. Rolling back the earlier batches is left to the owner of
        ' the transaction.
        Return insertadas
    End Function

    ''' <summary>
    ''' Returns a map from "table|column=value" to every live destination row holding that key
    ''' value. Any failure gives an empty map, which the resolver reads as "cannot answer".
    ''' </summary>
    Private Function ConstruirIndiceLookupMasivoClasificacion(ordenGrupos As List(Of String),
                                                              representanteGrupo As Dictionary(Of String, LorneRelOperacionDmlPropuesta),
                                                              cnLookup As MySqlConnection,
                                                              log As Action(Of String)) _
                                                              As Dictionary(Of String, List(Of Dictionary(Of String, Object)))
        Dim indice As New Dictionary(Of String, List(Of Dictionary(Of String, Object)))(StringComparer.Ordinal)
        If ordenGrupos Is Nothing OrElse representanteGrupo Is Nothing Then Return indice

        Dim grupos As New Dictionary(Of String, GrupoLookupMasivoClasificacion)(StringComparer.Ordinal)
        For Each clave In ordenGrupos
            Dim op As LorneRelOperacionDmlPropuesta = Nothing
            ' Table and column names are concatenated into the SQL, so an operation whose names
            ' are missing or fail EsIdentificadorSqlSeguro is left out.
            If Not representanteGrupo.TryGetValue(clave, op) OrElse op Is Nothing Then Continue For
            If String.IsNullOrWhiteSpace(op.TablaDestino) OrElse String.IsNullOrWhiteSpace(op.ColumnaClaveTabla) Then Continue For
            If Not EsIdentificadorSqlSeguro(op.TablaDestino) OrElse Not EsIdentificadorSqlSeguro(op.ColumnaClaveTabla) Then Continue For
            If op.ColumnasValores Is Nothing Then Continue For

            Dim kv As Object = Nothing
            ' The key value is the first entry whose column name matches the key column, ignoring
            ' case. An operation with no such entry, or with a null or DBNull value, adds nothing.
            For Each parCol In op.ColumnasValores
                If String.Equals(parCol.Key, op.ColumnaClaveTabla, StringComparison.OrdinalIgnoreCase) Then
                    kv = parCol.Value
                    Exit For
                End If
            Next
            If kv Is Nothing OrElse TypeOf kv Is DBNull Then Continue For

            ' Operations that target the same trimmed, lowercased table and key column share one
            ' group and one set of queries, and the HashSet drops repeated normalized values.
            Dim modeloKey = op.TablaDestino.Trim().ToLowerInvariant() & "|" & op.ColumnaClaveTabla.Trim().ToLowerInvariant()
            Dim grupo As GrupoLookupMasivoClasificacion = Nothing
            If Not grupos.TryGetValue(modeloKey, grupo) Then
                grupo = New GrupoLookupMasivoClasificacion With {
                    .TablaDestino = op.TablaDestino.Trim(),
                    .ColumnaClave = op.ColumnaClaveTabla.Trim(),
                    .TieneFeliminar = TablaTieneFeliminar(op.TablaDestino, Nothing),
                    .Claves = New HashSet(Of String)(StringComparer.Ordinal)
                }
                grupos(modeloKey) = grupo
            End If
            grupo.Claves.Add(NormalizarValorImportacion(kv))
        Next

        If grupos.Count = 0 Then Return indice

        ' Uses the supplied connection, or falls back to the shared one. A broken connection is
        ' closed before it is reopened, and a failure to open returns the empty index.
        Dim cn = If(cnLookup, _cnx.conexion)
        If cn Is Nothing Then Return indice
        Try
            If cn.State = ConnectionState.Broken Then
                Try : cn.Close() : Catch : End Try
            End If
            If cn.State <> ConnectionState.Open Then cn.Open()
        Catch
            Return indice
        End Try

        For Each item In grupos
            Dim grupo = item.Value
            If grupo Is Nothing OrElse grupo.Claves Is Nothing OrElse grupo.Claves.Count = 0 Then Continue For
            Dim claves As List(Of String) = grupo.Claves.ToList()

            ' Keys are queried 500 at a time. For example, 1200 keys take three queries, of 500,
            ' 500 and 200 values.
            For i = 0 To claves.Count - 1 Step 500
                Dim bloque = Math.Min(500, claves.Count - i)
                Dim sb As New StringBuilder()
                sb.Append("SELECT * FROM `").Append(grupo.TablaDestino).Append("` WHERE `").Append(grupo.ColumnaClave).Append("` IN (")
                For j = 0 To bloque - 1
                    If j > 0 Then sb.Append(",")
                    sb.Append("@k").Append(j.ToString(Globalization.CultureInfo.InvariantCulture))
                Next
                sb.Append(")")
                ' Rows marked deleted through f_eliminar are kept out of the index when the table
                ' has that column.
                If grupo.TieneFeliminar Then sb.Append(" AND `f_eliminar` IS NULL")

                Try
                    Using cmd As New MySqlCommand(sb.ToString(), cn)
                        For j = 0 To bloque - 1
                            cmd.Parameters.AddWithValue("@k" & j.ToString(Globalization.CultureInfo.InvariantCulture), claves(i + j))
                        Next
                        Using rd = cmd.ExecuteReader()
                            While rd.Read()
                                ' Each row is stored as a case-insensitive column-to-value map, so
                                ' later checks in CoincideFilaIndiceLookupMasivo find columns
                                ' regardless of case.
                                Dim fila As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                                For c = 0 To rd.FieldCount - 1
                                    fila(rd.GetName(c)) = rd.GetValue(c)
                                Next

                                Dim kvCampo As Object = Nothing
                                fila.TryGetValue(grupo.ColumnaClave, kvCampo)
                                ' The key is rebuilt from the value read back from the database,
                                ' so it matches a resolver key only when
                                ' NormalizarValorImportacion turns the database value and the
                                ' import value into the same text. Several rows may share one key.
                                Dim claveIndice = ConstruirClaveIndiceLookupMasivo(grupo.TablaDestino, grupo.ColumnaClave, kvCampo)
                                If claveIndice.Length = 0 Then Continue While

                                Dim lista As List(Of Dictionary(Of String, Object)) = Nothing
                                If Not indice.TryGetValue(claveIndice, lista) Then
                                    lista = New List(Of Dictionary(Of String, Object))()
                                    indice(claveIndice) = lista
                                End If
                                lista.Add(fila)
                            End While
                        End Using
                    End Using
                Catch
                    ' A block that cannot be read would leave existing targets out of the index, so
                    ' the index is returned empty and lookups report that it cannot answer.
                    If log IsNot Nothing Then log.Invoke("Fase 2: índice lookup masivo descartado por error de lectura en `" & grupo.TablaDestino & "`.")
                    indice.Clear()
                    Return indice
                End Try
            Next
        Next

        ' The logged count is of distinct keys, not of rows.
        If log IsNot Nothing Then log.Invoke("Fase 2: índice lookup masivo precargado (" & indice.Count.ToString(Globalization.CultureInfo.InvariantCulture) & " claves destino).")
        Return indice
    End Function

    ''' <summary>
    ''' Example: " Clientes ", "NIF" and a value give "clientes|nif=" followed by the normalized
    ''' value. If the table or column is blank, the result is an empty string, which callers treat
    ''' as having no key.
    ''' </summary>
    Private Shared Function ConstruirClaveIndiceLookupMasivo(tablaDestino As String,
                                                             claveNom As String,
                                                             keyVal As Object) As String
        Dim tabla = (If(tablaDestino, "")).Trim().ToLowerInvariant()
        Dim clave = (If(claveNom, "")).Trim().ToLowerInvariant()
        If tabla.Length = 0 OrElse clave.Length = 0 Then Return ""
        Return tabla & "|" & clave & "=" & NormalizarValorImportacion(keyVal)
    End Function

    ''' <summary>
    ''' Returns False when the index cannot answer: it is null or empty, or no key can be built, and
    ''' the caller must look elsewhere. True means the index answered, and filaEncontrada is Nothing
    ''' when no row qualified.
    ''' </summary>
    Private Function TryResolverDesdeIndiceLookupMasivo(tablaDestino As String,
                                                        claveNom As String,
                                                        keyVal As Object,
                                                        clavesPredefLookup As List(Of KeyValuePair(Of String, Object)),
                                                        usarFiltroRef As Boolean,
                                                        filtroCol As String,
                                                        filtroVal As Object,
                                                        indiceLookupMasivo As Dictionary(Of String, List(Of Dictionary(Of String, Object))),
                                                        ByRef filaEncontrada As Dictionary(Of String, Object)) As Boolean
        filaEncontrada = Nothing
        If indiceLookupMasivo Is Nothing OrElse indiceLookupMasivo.Count = 0 Then Return False

        Dim claveIndice = ConstruirClaveIndiceLookupMasivo(tablaDestino, claveNom, keyVal)
        If claveIndice.Length = 0 Then Return False

        Dim candidatos As List(Of Dictionary(Of String, Object)) = Nothing
        ' A key missing from a non-empty index is reported as answered, with no row found.
        If Not indiceLookupMasivo.TryGetValue(claveIndice, candidatos) Then
            Return True
        End If
        If candidatos Is Nothing OrElse candidatos.Count = 0 Then Return True

        ' Candidates keep the order in which the database returned them, and the first one that
        ' passes the extra filters is chosen.
        For Each candidata In candidatos
            If candidata Is Nothing Then Continue For
            If CoincideFilaIndiceLookupMasivo(candidata, clavesPredefLookup, usarFiltroRef, filtroCol, filtroVal) Then
                filaEncontrada = candidata
                Exit For
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' A row matches only if every predefined key pair is present in it with an equivalent value
    ''' and, when usarFiltroRef is set, the filter column is present with an equivalent value too. A
    ''' missing column counts as a mismatch. With no predefined pairs and no filter, any non-null
    ''' row matches.
    ''' </summary>
    Private Shared Function CoincideFilaIndiceLookupMasivo(fila As Dictionary(Of String, Object),
                                                           clavesPredefLookup As List(Of KeyValuePair(Of String, Object)),
                                                           usarFiltroRef As Boolean,
                                                           filtroCol As String,
                                                           filtroVal As Object) As Boolean
        If fila Is Nothing Then Return False

        If clavesPredefLookup IsNot Nothing Then
            For Each par In clavesPredefLookup
                Dim valorDestino As Object = Nothing
                If Not fila.TryGetValue(par.Key, valorDestino) Then Return False
                If Not ValoresImportacionEquivalentes(valorDestino, par.Value) Then Return False
            Next
        End If

        If usarFiltroRef Then
            Dim valorDestino As Object = Nothing
            If Not fila.TryGetValue(filtroCol, valorDestino) Then Return False
            If Not ValoresImportacionEquivalentes(valorDestino, filtroVal) Then Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Uses the latest non-null modification timestamp of the table, formatted to whole seconds, as
    ''' its change fingerprint. The result is an empty string when the name is blank or fails the
    ''' identifier check, when the table has no modification column, or when no row carries a date.
    ''' </summary>
    Private Function ObtenerHuellaCambiosTablaParaClasificacion(tabla As String, trans As MySqlTransaction) As String
        If String.IsNullOrWhiteSpace(tabla) Then Return ""
        If Not EsIdentificadorSqlSeguro(tabla) Then Return ""

        Dim colFechaMod = ObtenerColumnaFechaModificacion(tabla, trans)
        If String.IsNullOrWhiteSpace(colFechaMod) Then
            Return ""
        End If
        Dim sb As New StringBuilder()
        sb.Append("SELECT DATE_FORMAT(MAX(`").Append(colFechaMod).Append("`), '%Y-%m-%d %H:%i:%s') AS max_fecha FROM `").Append(tabla).Append("`")
        sb.Append(" WHERE `").Append(colFechaMod).Append("` IS NOT NULL")
        ' Soft-deleted rows are left out, so only the live rows' timestamps count toward the
        ' fingerprint.
        If TablaTieneFeliminar(tabla, Nothing) Then
            sb.Append(" AND `f_eliminar` IS NULL")
        End If

        Using cmd = CrearComando(sb.ToString(), trans)
            Dim scalar = cmd.ExecuteScalar()
            If scalar Is Nothing OrElse scalar Is DBNull.Value Then Return ""
            ' The formatted value is converted with invariant culture and trimmed, so the same
            ' data yields the same string on every machine.
            Return (Convert.ToString(scalar, Globalization.CultureInfo.InvariantCulture) & "").Trim()
        End Using
    End Function

End Class
