' Classifies every proposed DML operation in a list of import plans as INSERT, UPDATE or none by
' consulting the database through helpers. ResolverTiposOperacionDml opens the shared connection
' with auto-close suspended, optionally re-matches union ids and preloads per-breakdown data,
' precreates base rows, and then groups operations with ClaveConsolidacionClasificacionDml so that
' only one representative per group is classified and the rest copy its result. When a file id is
' given, a cache table keyed by file, subject and consolidation key lets a representative skip
' classification if both its SHA-256 hash from HashOperacionClasificacion and the target table
' fingerprint match the stored ones. On a hit, AplicarClasificacionDesdeCache restores the type
' and, for UPDATE, rebuilds ClavesWhere through PrepararClavesWhereParaUpdate. New results are
' gathered in memory and written in one batch after the loop.
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text
Imports MySqlConnector

Partial Public Class importacion_datos_cliente

    ''' <summary>Clasifica las operaciones DML de los planes como INSERT, UPDATE o ninguna,
    ''' consultando la BD sin escribir datos. Las operaciones que apuntan al mismo registro
    ''' se agrupan y comparten el tipo resuelto. Para ficheros identificados se usa una
    ''' cache persistente de clasificación.</summary>
    ''' <returns>Número de grupos de operaciones DML procesados.</returns>
    Public Function ResolverTiposOperacionDml(planes As List(Of LorneRelPlanFilaImportacion),
                                              Optional progreso As IProgress(Of LorneRelProgresoFilas) = Nothing,
                                              Optional log As Action(Of String) = Nothing,
                                              Optional idFichero As Long = 0) As Integer
        ' A null plan list returns 0 before the connection is touched. UltimoError is reset so
        ' that it only reflects errors from this run.
        If planes Is Nothing Then Return 0
        UltimoError = ""

        ' Counts groups (distinct consolidation keys), not individual operations, and is the
        ' function's return value.
        Dim procesadas As Integer = 0
        Try
            ' If the connection cannot be opened, the message goes to UltimoError and 0 is
            ' returned without running any other step.
            _cnx.AbrirConexion(True)
        Catch ex As Exception
            UltimoError = ex.Message
            Return 0
        End Try
        ' Suspending auto-close lets the many helper calls below reuse one open connection. The
        ' outer Finally resumes it on every exit from this block, including exceptions.
        _cnx.SuspenderAutoCierreConexion()
        Try

            ' Re-casar id_union obsoletos ANTES de clasificar DML y precargar los datos
            ' por desglose que usa la clasificación.
            Dim precargaWeldsPorDesglose As Dictionary(Of Long, String) = Nothing
            ' These preloaded collections stay Nothing when idFichero is 0, when the control table
            ' names cannot be resolved, or when the preload throws. They are passed to
            ' ResolverUnaOperacionDml as they stand.
            Dim precargaRevisionStatusPorDesglose As Dictionary(Of Long, String) = Nothing
            Dim precargaDesglosesUnionEliminada As HashSet(Of Long) = Nothing
            If idFichero > 0 Then
                Try
                    Dim ntPre As String = ""
                    Dim nuPre As String = ""
                    ' The whole re-match and preload block runs only when both control table names
                    ' resolve; otherwise it is skipped without any log line.
                    If ObtenerNombresTablasControlImportacion(ntPre, nuPre, Nothing) Then
                        Dim idsReemparejadosPre As Integer = 0
                        ' For the type reported by EsTipoFicheroSdumpImportacion, only pending
                        ' segments are re-matched. Other types re-match pending unions and then
                        ' removed ones, and only the removed-union count is kept for the log.
                        If EsTipoFicheroSdumpImportacion() Then
                            If log IsNot Nothing Then log.Invoke("DML: re-casando tramos pendientes en tabla_ids...")
                            ReemparejarTramosPendientesEnTablaIds(idFichero, ntPre, nuPre, Nothing)
                        Else
                            If log IsNot Nothing Then log.Invoke("DML: re-casando uniones pendientes y obsoletas en tabla_ids...")
                            ReemparejarUnionesPendientesEnTablaIds(idFichero, ntPre, nuPre, Nothing)
                            idsReemparejadosPre = ReemparejarUnionesEliminadasEnTablaIds(idFichero, ntPre, nuPre, Nothing)
                        End If
                        ' This runs before the grouping loop, so any values it changes in the
                        ' plans are already in place when consolidation keys and hashes are built
                        ' below.
                        Dim opsSincronizadasPre As Integer = ActualizarIdsUnionEnPlanesDesdeTablaIds(idFichero, planes)
                        precargaWeldsPorDesglose = CargarWeldPorDesgloseFichero(idFichero, ntPre, Nothing)
                        ' The revision-status map and the removed-union set are loaded only when
                        ' EsTipoFicheroSdumpImportacion is false; for the other type they stay
                        ' Nothing.
                        If Not EsTipoFicheroSdumpImportacion() Then
                            precargaRevisionStatusPorDesglose = CargarRevisionStatusPorDesgloseFichero(idFichero, ntPre, Nothing)
                            precargaDesglosesUnionEliminada = CargarDesglosesUnionEliminadaBd(idFichero, ntPre, Nothing)
                        End If
                        ' The log line is written only when at least one id was re-matched or one
                        ' operation was synchronized.
                        If log IsNot Nothing AndAlso (idsReemparejadosPre > 0 OrElse opsSincronizadasPre > 0) Then
                            log.Invoke("DML: ids re-casados=" & idsReemparejadosPre.ToString(CultureInfo.InvariantCulture) & _
                                       ", operaciones sincronizadas=" & opsSincronizadasPre.ToString(CultureInfo.InvariantCulture) & ".")
                        End If
                    End If
                Catch exPre As Exception
                    ' No abortar: la lógica base sigue funcionando sin el re-casado anticipado.
                    If log IsNot Nothing Then log.Invoke("WARNING: no se pudo re-casar id_union obsoletos antes de clasificar DML: " & exPre.Message)
                End Try
            End If

            ' Precrear filas base de las tablas destino antes de clasificar, para que la
            ' clasificación lea desde BD los registros ya existentes.
            Try
                ' Base rows are precreated before any classification so that lookups see them as
                ' existing. The per-file step additionally needs a positive idFichero and
                ' resolvable control table names.
                AsegurarFilasBaseImportadorPorAsunto(Nothing, log)
                If idFichero > 0 Then
                    Dim nTC As String = "", nTI As String = ""
                    If ObtenerNombresTablasControlImportacion(nTC, nTI, Nothing) Then
                        AsegurarEstadosYCaracteristicasIsometricoTramoPorFichero(idFichero, nTC, nTI, Nothing, log)
                    End If
                End If
            Catch exPrecreate As Exception
                ' No bloqueante: si falla, la clasificación continúa.
                If log IsNot Nothing Then log.Invoke("WARNING: no se pudo precrear filas base (estados/características/producción) antes de clasificar DML: " & exPrecreate.Message)
            End Try

            ' ============================================================
            ' Consolidación y clasificación DML, sin escrituras.
            ' ============================================================
            ' Agrupamos las operaciones DML por la clave que identifica al registro
            ' destino. Solo se clasifica un representante por grupo y el resto de
            ' operaciones del grupo heredan su tipo, comentario y ClavesWhere.
            ' ------------------------------------------------------------
            ' Clave de agrupacion:
            '   tabla_destino | clave_auto_increment = valor
            '   | claves WHERE secundarias (ordenadas)
            '   | columna_filtro_referencia = valor_filtro (si aplica)
            ' ------------------------------------------------------------
            Dim gruposPorClave As New Dictionary(Of String, List(Of LorneRelOperacionDmlPropuesta))(StringComparer.Ordinal)
            Dim primerRepresentante As New Dictionary(Of String, LorneRelOperacionDmlPropuesta)(StringComparer.Ordinal)
            ' Keeps keys in first-seen order so groups are classified in plan order, independent
            ' of the dictionary's enumeration order.
            Dim clavesInsertOrden As New List(Of String)
            ' Numbers the keyless operations so that each one gets a distinct synthetic key.
            Dim operacionesSinClave As Integer = 0

            For Each plan In planes
                If plan?.Operaciones Is Nothing Then Continue For
                For Each candidato In plan.Operaciones
                    If candidato Is Nothing Then Continue For
                    Dim clave As String = ClaveConsolidacionClasificacionDml(candidato)
                    ' An operation with no usable key becomes a group of its own. For example, the
                    ' third keyless operation met gets "RAW|2", because the counter starts at 0
                    ' and is incremented after use.
                    If clave.Length = 0 Then
                        clave = "RAW|" & operacionesSinClave.ToString(CultureInfo.InvariantCulture)
                        operacionesSinClave += 1
                    End If
                    Dim lista As List(Of LorneRelOperacionDmlPropuesta) = Nothing
                    If Not gruposPorClave.TryGetValue(clave, lista) Then
                        lista = New List(Of LorneRelOperacionDmlPropuesta)()
                        gruposPorClave(clave) = lista
                        clavesInsertOrden.Add(clave)
                    End If
                    lista.Add(candidato)
                    ' El representante del grupo es la última operación encontrada.
                    primerRepresentante(clave) = candidato
                Next
            Next

            ' The total is the number of groups, not of operations. It drives progress reports,
            ' the volume threshold and the lookup-index threshold.
            Dim totalCandidatasDmlInicial As Integer = clavesInsertOrden.Count

            ' Cache de filas destino compartida entre clasificaciones de esta ejecución.
            Dim cacheFilasDestino As New Dictionary(Of String, CacheFilaDestinoDml)(StringComparer.Ordinal)

            ' Cache local de huellas de tabla destino, calculadas una vez por tabla.
            Dim huellasPorTabla As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

            ' Cache persistente por fichero: claveOperacion -> resultado de clasificación
            ' anterior. Evita re-clasificar filas que no han cambiado ni en el fichero ni en
            ' la tabla destino.
            Dim cachePersistente As New Dictionary(Of String, CacheClasificacionPersistida)(StringComparer.Ordinal)
            Dim cacheHits As Integer = 0
            Dim cacheGuardados As Integer = 0
            Dim omitirGuardadoPorVolumen As Boolean = False
            ' The cache is read and consulted whenever idFichero > 0, but results are saved to the
            ' database only when this flag is set. For example, 120000 groups are still saved
            ' while 120001 are not, and omitirGuardadoPorVolumen records that for the final log.
            Dim modoCachePersistente As Boolean = (idFichero > 0)
            If modoCachePersistente AndAlso totalCandidatasDmlInicial > 120000 Then
                modoCachePersistente = False
                omitirGuardadoPorVolumen = True
            End If
            ' Pending writes are keyed by consolidation key, so each key is queued at most once
            ' per run.
            Dim cacheDictPendiente As New Dictionary(Of String, CacheClasificacionPendiente)(StringComparer.Ordinal)
            If idFichero > 0 Then
                Try
                    ' The table is created if absent and then loaded. On failure cachePersistente
                    ' stays the empty dictionary created above, so every representative is
                    ' classified.
                    EnsureTablaClasificacionDmlCache(Nothing)
                    cachePersistente = CargarCacheClasificacionDml(idFichero, Nothing)
                Catch exCache As Exception
                    ' No bloqueante: si falla, el ciclo sigue con el flujo estándar.
                    If log IsNot Nothing Then log.Invoke("AVISO: cache clasificación DML no disponible: " & exCache.Message)
                End Try
            End If

            ' An initial report at 0 of the group total is sent before the isolated connection and
            ' lookup index are built.
            If progreso IsNot Nothing Then
                progreso.Report(New LorneRelProgresoFilas() With {
                    .Actual = 0,
                    .Total = totalCandidatasDmlInicial,
                    .Etapa = "Fase 2: clasificando candidatas DML"
                })
            End If
            If log IsNot Nothing Then
                log.Invoke("Fase 2: clasificando candidatas DML (" & totalCandidatasDmlInicial.ToString(CultureInfo.InvariantCulture) & ").")
            End If

            Dim connStrFase2 As String = ""
            ' If(..., "") turns a null connection string into an empty one, which skips the
            ' isolated connection attempt below.
            If _cnx IsNot Nothing Then connStrFase2 = If(_cnx.ConnectionStringCompleta, "")

            ' Fase 2: clasificación de DML con una conexión aislada de lectura si es posible;
            ' si no se puede abrir, se usa el modo estándar.
            Dim cnxFase2 As MySqlConnection = Nothing
            Dim lookupMasivoUsuarios As Dictionary(Of String, List(Of Dictionary(Of String, Object))) = Nothing
            Try
                ' The isolated connection is opened only for a non-blank connection string. If
                ' opening fails, it is disposed and set back to Nothing, and every call to
                ' ResolverUnaOperacionDml then receives Nothing.
                If Not String.IsNullOrWhiteSpace(connStrFase2) Then
                    cnxFase2 = New MySqlConnection(connStrFase2)
                    cnxFase2.Open()
                    If log IsNot Nothing Then log.Invoke("Fase 2: clasificación DML con conexión aislada de lectura.")
                End If
            Catch exConexion As Exception
                If cnxFase2 IsNot Nothing Then
                    Try
                        cnxFase2.Dispose()
                    Catch
                    End Try
                    cnxFase2 = Nothing
                End If
                If log IsNot Nothing Then log.Invoke("AVISO: clasificación DML en modo estándar (sin conexión aislada).")
            End Try

            ' Índice de lookup masivo: solo para ficheros grandes
            ' (>= FilasPorLoteSincronizarControlCsv candidatas).
            If totalCandidatasDmlInicial >= FilasPorLoteSincronizarControlCsv Then
                lookupMasivoUsuarios = ConstruirIndiceLookupMasivoClasificacion(
                    clavesInsertOrden, primerRepresentante, cnxFase2, log)
            End If

            Try
                For Each claveOperacion In clavesInsertOrden
                    ' Every key in clavesInsertOrden also has an entry here, because both
                    ' collections are filled in the same grouping loop.
                    Dim representante As LorneRelOperacionDmlPropuesta = primerRepresentante(claveOperacion)
                    Try
                        Dim cacheHit As Boolean = False
                        ' Fast-path:
                        '   1. Calcular/recuperar huella de tabla destino (cache local por ejecución).
                        '   2. Comparar hash + huella contra cachePersistente.
                        '      Si coinciden -> aplicar tipo guardado y continuar.
                        Dim huellaTablaOperacion As String = ""
                        ' The fingerprint is fetched at most once per table name per run; the map
                        ' ignores case. With no representative or a blank table name, the
                        ' fingerprint stays empty, which rules out a cache hit and prevents
                        ' caching the result.
                        If representante IsNot Nothing AndAlso
                           Not String.IsNullOrWhiteSpace(representante.TablaDestino) AndAlso
                           Not huellasPorTabla.TryGetValue(representante.TablaDestino, huellaTablaOperacion) Then
                            huellaTablaOperacion = ObtenerHuellaCambiosTablaParaClasificacion(representante.TablaDestino, Nothing)
                            huellasPorTabla(representante.TablaDestino) = huellaTablaOperacion
                        End If
                        If idFichero > 0 AndAlso representante IsNot Nothing Then
                            ' The hash covers all normalized column values, so it changes whenever
                            ' any of them changes, even if the consolidation key does not.
                            Dim hashOperacion As String = HashOperacionClasificacion(representante)
                            Dim cached As CacheClasificacionPersistida = Nothing
                            ' A hit needs a stored entry, a non-blank current fingerprint, and an
                            ' equal hash and fingerprint. For example, identical row data with a
                            ' changed table fingerprint is a miss and is classified again.
                            If cachePersistente.TryGetValue(claveOperacion, cached) AndAlso
                               Not String.IsNullOrWhiteSpace(huellaTablaOperacion) AndAlso
                               String.Equals(cached.HashArchivo, hashOperacion, StringComparison.Ordinal) AndAlso
                               String.Equals(cached.HuellaTabla, huellaTablaOperacion, StringComparison.Ordinal) Then
                                ' Hit: aplicar tipo y continuar sin clasificar de nuevo.
                                AplicarClasificacionDesdeCache(representante, cached)
                                cacheHit = True
                                cacheHits += 1
                            End If
                            If Not cacheHit Then
                                ' Miss: clasificar y acumular el resultado para
                                ' persistirlo al final en un solo lote.
                                ResolverUnaOperacionDml(representante, cacheFilasDestino, cnxFase2, lookupMasivoUsuarios,
                                                        precargaWeldsPorDesglose, precargaRevisionStatusPorDesglose,
                                                        precargaDesglosesUnionEliminada)
                                ' A result whose fingerprint is blank is neither kept in memory
                                ' nor queued for saving.
                                If Not String.IsNullOrWhiteSpace(huellaTablaOperacion) Then
                                    cachePersistente(claveOperacion) = New CacheClasificacionPersistida() With {
                                        .HashArchivo = hashOperacion,
                                        .HuellaTabla = huellaTablaOperacion,
                                        .TipoResuelto = CInt(representante.Tipo),
                                        .Comentario = If(representante.Comentario, "")
                                    }
                                    ' Entries are queued for the batch write only in persistent
                                    ' mode. The comment is cut to 1900 characters, which fits the
                                    ' VARCHAR(2000) comentario column.
                                    If modoCachePersistente Then
                                        cacheDictPendiente(claveOperacion) = New CacheClasificacionPendiente() With {
                                            .ClaveOperacion = claveOperacion,
                                            .HashArchivo = hashOperacion,
                                            .HuellaTabla = huellaTablaOperacion,
                                            .TipoResuelto = CInt(representante.Tipo),
                                            .Comentario = TruncarTextoDebug(If(representante.Comentario, ""), 1900)
                                        }
                                    End If
                                End If
                            End If
                        Else
                            ' Sin cache de fichero: siempre clasifica.
                            ResolverUnaOperacionDml(representante, cacheFilasDestino, cnxFase2, lookupMasivoUsuarios,
                                                    precargaWeldsPorDesglose, precargaRevisionStatusPorDesglose,
                                                    precargaDesglosesUnionEliminada)
                        End If
                    Catch ex As Exception
                        ' On any error the representative becomes Ninguna with the error text, so
                        ' the propagation below gives the whole group Ninguna. Only the first
                        ' error of the run is kept in UltimoError.
                        If representante IsNot Nothing Then
                            representante.Tipo = LorneRelTipoOperacionDml.Ninguna
                            representante.Comentario = "Error clasificando operación DML: " & ex.Message
                        End If
                        If String.IsNullOrEmpty(UltimoError) Then UltimoError = "Error en clasificación DML: " & ex.Message
                    End Try

                    ' Propagation runs after every outcome (cache hit, fresh classification or
                    ' failure), so all members of a group end with the same Tipo and Comentario.
                    Dim duplicados As List(Of LorneRelOperacionDmlPropuesta) = Nothing
                    If gruposPorClave.TryGetValue(claveOperacion, duplicados) AndAlso duplicados IsNot Nothing Then
                        For Each dup In duplicados
                            ' ReferenceEquals skips the representative itself, which already holds
                            ' the result.
                            If dup IsNot Nothing AndAlso Not Object.ReferenceEquals(dup, representante) Then
                                dup.Tipo = representante.Tipo
                                dup.Comentario = representante.Comentario
                                ' Heredar las ClavesWhere del representante.
                                If dup.ClavesWhere Is Nothing Then
                                    dup.ClavesWhere = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                                Else
                                    ' The duplicate's own previous conditions are discarded before
                                    ' copying, so its WHERE matches the representative's exactly.
                                    ' Keys are copied, and values are the same object references.
                                    dup.ClavesWhere.Clear()
                                End If
                                If representante.ClavesWhere IsNot Nothing Then
                                    For Each kv In representante.ClavesWhere
                                        dup.ClavesWhere(kv.Key) = kv.Value
                                    Next
                                End If
                            End If
                        Next
                    End If

                    ' The group counts as processed even when its classification failed.
                    procesadas += 1

                    If progreso IsNot Nothing Then
                        Dim msgClasificacion As String = "Fase 2: clasificación candidatas DML " & _
                                                         procesadas.ToString(CultureInfo.InvariantCulture) & "/" & _
                                                         totalCandidatasDmlInicial.ToString(CultureInfo.InvariantCulture)
                        progreso.Report(New LorneRelProgresoFilas() With {
                            .Actual = procesadas,
                            .Total = totalCandidatasDmlInicial,
                            .Etapa = msgClasificacion
                        })
                    End If
                Next

                ' Persistir cache incremental en BD solo si el volumen no es extremo.
                If modoCachePersistente AndAlso cacheDictPendiente.Count > 0 Then
                    cacheGuardados = GuardarCacheClasificacionDmlLote(idFichero, cacheDictPendiente.Values.ToList(), Nothing)
                End If
            Finally
                ' Disposal errors are ignored so that they cannot hide an exception already in
                ' flight from the loop or the batch write.
                If cnxFase2 IsNot Nothing Then
                    Try
                        cnxFase2.Dispose()
                    Catch
                    End Try
                End If
            End Try

            If log IsNot Nothing Then
                ' The summary is computed over all plans after propagation. Per the log text,
                ' Item1 is the total and Item2 and Item3 are the INSERT and UPDATE counts.
                Dim resumen = ObtenerResumenModificacionesPreview(planes)
                log.Invoke("Fase 2: modificaciones detectadas = " & resumen.Item1.ToString(CultureInfo.InvariantCulture) & _
                           " (INSERT=" & resumen.Item2.ToString(CultureInfo.InvariantCulture) & _
                           ", UPDATE=" & resumen.Item3.ToString(CultureInfo.InvariantCulture) & ").")
                ' Cache statistics are logged only for an identified file. The volume message
                ' takes precedence over the persisted-count message.
                If idFichero > 0 Then
                    log.Invoke("Fase 2: clasificación DML cache reutilizada en " & cacheHits.ToString(CultureInfo.InvariantCulture) & _
                               " de " & totalCandidatasDmlInicial.ToString(CultureInfo.InvariantCulture) & " operaciones.")
                    If omitirGuardadoPorVolumen Then
                        log.Invoke("Fase 2: cache incremental no persistida por volumen alto (" & _
                                   totalCandidatasDmlInicial.ToString(CultureInfo.InvariantCulture) & _
                                   " candidatas); se mantiene solo cache en memoria para esta ejecución.")
                    ElseIf modoCachePersistente Then
                        log.Invoke("Fase 2: cache incremental persistida en lote (" & cacheGuardados.ToString(CultureInfo.InvariantCulture) & " claves).")
                    End If
                End If
            End If
        Finally
            ' Resumed in Finally so that an exception during classification does not leave
            ' auto-close suspended on the shared connection.
            _cnx.ReanudarAutoCierreConexion()
        End Try

        ' Returns the number of groups, including those that failed; it is 0 for a null plan list
        ' or a connection failure.
        Return procesadas
    End Function

#Region "Agrupacion y resolucion del tipo DML con cache de BD"

    ''' <summary>Construye la clave de consolidación usada por la fase de
    ''' resolución del tipo DML principal. Dos candidatas DML que apunten a la
    ''' misma fila de BD (misma tabla, mismo valor de clave auto_increment,
    ''' mismas claves WHERE secundarias y mismo filtro de referencia) comparten
    ''' clave y comparten tambien tipo resuelto. Devuelve cadena vacia si no hay
    ''' informacion suficiente para consolidar.</summary>
    Private Shared Function ClaveConsolidacionClasificacionDml(op As LorneRelOperacionDmlPropuesta) As String
        If op Is Nothing Then Return ""
        ' A missing table, key column or value map yields an empty string, which the caller turns
        ' into a unique RAW key.
        If String.IsNullOrWhiteSpace(op.TablaDestino) OrElse
           String.IsNullOrWhiteSpace(op.ColumnaClaveTabla) Then Return ""
        If op.ColumnasValores Is Nothing Then Return ""

        ' Trimming and lowercasing make table and column names that differ only in case or
        ' surrounding spaces produce the same key.
        Dim t As String = op.TablaDestino.Trim().ToLowerInvariant()
        Dim kAutoInc As String = op.ColumnaClaveTabla.Trim().ToLowerInvariant()
        If t.Length = 0 OrElse kAutoInc.Length = 0 Then Return ""

        ' Localizamos el valor de la clave auto_increment.
        Dim valorAutoInc As Object = Nothing
        ' The key column is matched case-insensitively, and the first matching entry in
        ' ColumnasValores wins.
        For Each kv In op.ColumnasValores
            If String.Equals(kv.Key, op.ColumnaClaveTabla, StringComparison.OrdinalIgnoreCase) Then
                valorAutoInc = kv.Value
                Exit For
            End If
        Next
        ' Sin valor de clave auto_increment no se consolida.
        If valorAutoInc Is Nothing OrElse TypeOf valorAutoInc Is DBNull Then Return ""

        Dim sb As New StringBuilder()
        ' For example, table " Uniones " with key column "id_union" and value 42 starts the key as
        ' "uniones|k:id_union=" followed by NormalizarValorImportacion(42).
        sb.Append(t).Append("|k:").Append(kAutoInc).Append("=").Append(
            NormalizarValorImportacion(valorAutoInc))

        ' Columnas secundarias del WHERE. Se meten ordenadas para que la clave sea estable.
        If op.ClavesWhere IsNot Nothing AndAlso op.ClavesWhere.Count > 0 Then
            Dim kws As New List(Of String)
            For Each kv In op.ClavesWhere
                ' The key column is skipped here because it is already in the prefix; null and
                ' DBNull conditions are left out entirely.
                If String.Equals(kv.Key, op.ColumnaClaveTabla, StringComparison.OrdinalIgnoreCase) Then Continue For
                If kv.Value Is Nothing OrElse TypeOf kv.Value Is DBNull Then Continue For
                kws.Add(If(kv.Key, "").Trim().ToLowerInvariant() & "=" & NormalizarValorImportacion(kv.Value))
            Next
            ' Ordinal sorting makes the key independent of insertion order: conditions {b=2, a=1}
            ' always append "|a:a=…" before "|a:b=…".
            kws.Sort(StringComparer.Ordinal)
            For Each w In kws
                sb.Append("|a:").Append(w)
            Next
        End If

        ' Filtro de referencia (columna + valor).
        Dim colFiltro As String = If(op.ColumnaFiltroReferenciaEnDestino, "").Trim()
        ' The filter part is added only when both a non-blank column and a non-null value are
        ' present, so an operation with only one of them groups like one with no filter.
        If colFiltro.Length > 0 AndAlso op.ValorFiltroReferencia IsNot Nothing AndAlso
           TypeOf op.ValorFiltroReferencia IsNot DBNull Then
            sb.Append("|f:").Append(colFiltro.ToLowerInvariant()).Append(
                "=").Append(NormalizarValorImportacion(op.ValorFiltroReferencia))
        End If

        Return sb.ToString()
    End Function

    ''' <summary>Aplica a una operacion el tipo DML y el comentario guardados en la
    ''' cache persistente de clasificacion.</summary>
    Private Sub AplicarClasificacionDesdeCache(op As LorneRelOperacionDmlPropuesta,
                                               cache As CacheClasificacionPersistida)
        If op Is Nothing OrElse cache Is Nothing Then Return
        ' A stored integer that is not a defined enum value falls back to Ninguna instead of being
        ' cast blindly.
        If [Enum].IsDefined(GetType(LorneRelTipoOperacionDml), cache.TipoResuelto) Then
            op.Tipo = CType(cache.TipoResuelto, LorneRelTipoOperacionDml)
        Else
            op.Tipo = LorneRelTipoOperacionDml.Ninguna
        End If
        ' A null cached comment becomes an empty string.
        op.Comentario = If(cache.Comentario, "")
        ' Para UPDATE, ClavesWhere debe contener la clave de tabla destino para
        ' generar SQL ejecutable aunque la operación salga por fast-path desde cache.
        If op.Tipo = LorneRelTipoOperacionDml.Update Then
            PrepararClavesWhereParaUpdate(op)
        End If
    End Sub

    ''' <summary>Garantiza ClaveTabla + filtro de referencia en ClavesWhere para UPDATE.
    ''' No agrega columnas no-clave desde ColumnasValores, evitando updates que
    ''' cambien datos no objetivo cuando la operación se restaura desde cache.</summary>
    Private Sub PrepararClavesWhereParaUpdate(op As LorneRelOperacionDmlPropuesta)
        ' Without ColumnasValores, ClavesWhere is left exactly as it was.
        If op Is Nothing OrElse op.ColumnasValores Is Nothing Then Return

        ' The existing conditions are copied first because the Clear below would otherwise lose
        ' them.
        Dim clavesPrevias As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        If op.ClavesWhere IsNot Nothing Then
            For Each kv In op.ClavesWhere
                clavesPrevias(kv.Key) = kv.Value
            Next
        End If

        ' The key value is taken from ColumnasValores (first case-insensitive match). If the
        ' column is absent, Nothing is still written as the key condition below.
        Dim valorAutoInc As Object = Nothing
        For Each kv In op.ColumnasValores
            If String.Equals(kv.Key, op.ColumnaClaveTabla, StringComparison.OrdinalIgnoreCase) Then
                valorAutoInc = kv.Value
                Exit For
            End If
        Next

        If op.ClavesWhere Is Nothing Then
            op.ClavesWhere = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Else
            op.ClavesWhere.Clear()
        End If

        ' The key condition always comes from ColumnasValores, replacing any earlier value under
        ' that name; the loop below skips that name so it cannot be overwritten.
        If Not String.IsNullOrWhiteSpace(op.ColumnaClaveTabla) Then
            op.ClavesWhere(op.ColumnaClaveTabla) = valorAutoInc
        End If

        ' Mantener las condiciones secundarias previas con identificador SQL seguro
        ' y valor no nulo.
        For Each kv In clavesPrevias
            If String.Equals(kv.Key, op.ColumnaClaveTabla, StringComparison.OrdinalIgnoreCase) Then Continue For
            ' Earlier conditions survive only if EsIdentificadorSqlSeguro accepts the name and the
            ' value is neither null nor DBNull.
            If Not EsIdentificadorSqlSeguro(kv.Key) Then Continue For
            If kv.Value Is Nothing OrElse TypeOf kv.Value Is DBNull Then Continue For
            op.ClavesWhere(kv.Key) = kv.Value
        Next

        ' The reference filter is assigned last, so it overrides any earlier condition with the
        ' same column name.
        If Not String.IsNullOrWhiteSpace(op.ColumnaFiltroReferenciaEnDestino) AndAlso
           op.ValorFiltroReferencia IsNot Nothing AndAlso
           TypeOf op.ValorFiltroReferencia IsNot DBNull Then
            op.ClavesWhere(op.ColumnaFiltroReferenciaEnDestino) = op.ValorFiltroReferencia
        End If
    End Sub

    ''' <summary>Hashea (SHA-256) los datos de una operacion DML que condicionan el
    ''' resultado de la clasificacion: tabla destino, clave auto-increment, filtro
    ''' de referencia y ColumnasValores normalizadas.</summary>
    Private Shared Function HashOperacionClasificacion(op As LorneRelOperacionDmlPropuesta) As String
        ' A null operation yields an empty string instead of a hash.
        If op Is Nothing Then Return ""
        Dim sb As New StringBuilder()
        ' Table, key column and filter column are trimmed and lowercased as in the consolidation
        ' key. A null filter value is still passed to NormalizarValorImportacion.
        sb.Append(If(op.TablaDestino, "").Trim().ToLowerInvariant()).Append("|k=").
           Append(If(op.ColumnaClaveTabla, "").Trim().ToLowerInvariant()).Append("|f=").
           Append(If(op.ColumnaFiltroReferenciaEnDestino, "").Trim().ToLowerInvariant()).Append(
           "|fv=").Append(NormalizarValorImportacion(op.ValorFiltroReferencia))
        If op.ColumnasValores IsNot Nothing Then
            Dim claves As New List(Of String)(op.ColumnasValores.Keys)
            ' Column names are sorted case-insensitively so the hash does not depend on dictionary
            ' order; each value is then read back using the original name.
            claves.Sort(StringComparer.OrdinalIgnoreCase)
            For Each clave In claves
                sb.Append("|").Append(If(clave, "").Trim().ToLowerInvariant()).Append(
                    "=").Append(NormalizarValorImportacion(op.ColumnasValores(clave)))
            Next
        End If
        Using sha As SHA256 = SHA256.Create()
            ' The output is 64 lowercase hex characters without dashes, matching the CHAR(64)
            ' hash_archivo column.
            Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(sb.ToString()))).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    ''' <summary>Asegura que la tabla auxiliar de cache
    ''' <c>DodoM_import_dml_clasificacion_cache</c> exista en BD.</summary>
    Private Sub EnsureTablaClasificacionDmlCache(trans As MySqlConnector.MySqlTransaction)
        ' IF NOT EXISTS makes repeated calls harmless. The unique key covers only the first 255
        ' characters of clave_operacion, so the ON DUPLICATE KEY upsert matches existing rows on
        ' that prefix together with file and subject.
        Const sqlCreate As String =
            "CREATE TABLE IF NOT EXISTS `DodoM_import_dml_clasificacion_cache` (" &
            "`id_cache` BIGINT UNSIGNED NOT NULL AUTO_INCREMENT," &
            "`id_fichero` BIGINT NOT NULL," &
            "`id_asunto` INT NOT NULL," &
            "`clave_operacion` VARCHAR(1024) NOT NULL," &
            "`hash_archivo` CHAR(64) NOT NULL," &
            "`huella_tabla` VARCHAR(64) NOT NULL," &
            "`tipo_resuelto` INT NOT NULL," &
            "`comentario` VARCHAR(2000) NULL," &
            "`f_mod` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP," &
            "PRIMARY KEY (`id_cache`)," &
            "UNIQUE KEY `ux_dml_cache` (`id_fichero`,`id_asunto`,`clave_operacion`(255))," &
            "KEY `ix_dml_cache_asunto` (`id_asunto`,`id_fichero`)," &
            "KEY `ix_dml_cache_huella` (`id_fichero`,`huella_tabla`)" &
            ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;"
        ' The statement runs through CrearComando with the supplied transaction; the caller passes
        ' Nothing.
        Using cmd As MySqlConnector.MySqlCommand = CrearComando(sqlCreate, trans)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Carga la cache persistente para el fichero actual.</summary>
    Private Function CargarCacheClasificacionDml(idFichero As Long,
                                                 trans As MySqlConnector.MySqlTransaction) As Dictionary(Of String, CacheClasificacionPersistida)
        ' Ordinal comparison matches the exact keys built by ClaveConsolidacionClasificacionDml.
        Dim cache As New Dictionary(Of String, CacheClasificacionPersistida)(StringComparer.Ordinal)
        ' A non-positive file id returns an empty cache without querying.
        If idFichero <= 0 Then Return cache
        Const sql As String =
            "SELECT clave_operacion, hash_archivo, huella_tabla, tipo_resuelto, comentario " &
            "FROM `DodoM_import_dml_clasificacion_cache` WHERE id_fichero=@idf AND id_asunto=@asunto;"
        Using cmd As MySqlConnector.MySqlCommand = CrearComando(sql, trans)
            cmd.Parameters.AddWithValue("@idf", idFichero)
            ' Entries are scoped to the current _asunto as well as the file, so another subject's
            ' results for the same file are never loaded.
            cmd.Parameters.AddWithValue("@asunto", _asunto)
            Using reader As MySqlConnector.MySqlDataReader = cmd.ExecuteReader()
                While reader.Read()
                    Dim key As String = Convert.ToString(reader("clave_operacion"), CultureInfo.InvariantCulture)
                    ' Blank keys are skipped, and a later row with the same key replaces an
                    ' earlier one.
                    If String.IsNullOrWhiteSpace(key) Then Continue While
                    cache(key) = New CacheClasificacionPersistida() With {
                        .HashArchivo = Convert.ToString(reader("hash_archivo"), CultureInfo.InvariantCulture),
                        .HuellaTabla = Convert.ToString(reader("huella_tabla"), CultureInfo.InvariantCulture),
                        .TipoResuelto = Convert.ToInt32(reader("tipo_resuelto"), CultureInfo.InvariantCulture),
                        .Comentario = Convert.ToString(reader("comentario"), CultureInfo.InvariantCulture)
                    }
                End While
            End Using
        End Using
        Return cache
    End Function

    ''' <summary>Persiste o actualiza una entrada de cache de clasificacion DML
    ''' para el fichero actual. Si ya existia con la misma clave_operacion se
    ''' sustituyen hash/huella/tipo/comentario y <c>f_mod</c> = <c>NOW()</c> vía
    ''' <c>ON DUPLICATE KEY UPDATE</c>.</summary>
    Private Sub GuardarCacheClasificacionDml(idFichero As Long,
                                             claveOperacion As String,
                                             hashArchivo As String,
                                             huellaTabla As String,
                                             op As LorneRelOperacionDmlPropuesta,
                                             trans As MySqlConnector.MySqlTransaction)
        ' Every input is required; if any is missing or blank the call does nothing, so entries
        ' without a fingerprint are never written.
        If idFichero <= 0 OrElse String.IsNullOrWhiteSpace(claveOperacion) _
           OrElse String.IsNullOrWhiteSpace(hashArchivo) _
           OrElse String.IsNullOrWhiteSpace(huellaTabla) _
           OrElse op Is Nothing Then Return
        ' Any exception is swallowed, so a failed write leaves the entry unsaved and the caller is
        ' not told.
        Try
            Const sql As String =
                "INSERT INTO `DodoM_import_dml_clasificacion_cache` " &
                "(`id_fichero`,`id_asunto`,`clave_operacion`,`hash_archivo`,`huella_tabla`,`tipo_resuelto`,`comentario`) " &
                "VALUES (@idf,@asunto,@clave,@hash,@huella,@tipo,@comentario) " &
                "ON DUPLICATE KEY UPDATE `hash_archivo`=VALUES(`hash_archivo`)," &
                "`huella_tabla`=VALUES(`huella_tabla`),`tipo_resuelto`=VALUES(`tipo_resuelto`)," &
                "`comentario`=VALUES(`comentario`),`f_mod`=NOW();"
            Using cmd As MySqlConnector.MySqlCommand = CrearComando(sql, trans)
                cmd.Parameters.AddWithValue("@idf", idFichero)
                cmd.Parameters.AddWithValue("@asunto", _asunto)
                cmd.Parameters.AddWithValue("@clave", claveOperacion)
                cmd.Parameters.AddWithValue("@hash", hashArchivo)
                cmd.Parameters.AddWithValue("@huella", huellaTabla)
                cmd.Parameters.AddWithValue("@tipo", CInt(op.Tipo))
                ' The comment is cut to 1900 characters, the same limit used for the batch queue.
                cmd.Parameters.AddWithValue("@comentario", TruncarTextoDebug(If(op.Comentario, ""), 1900))
                cmd.ExecuteNonQuery()
            End Using
        Catch
        End Try
    End Sub

#End Region

End Class
