' Builds and manages the phase-2 DML review grid for an imported file, and applies its decisions
' back to the import plans. ListarRevisionDmlFase2DesdePlanes consolidates the plans into INSERT
' and UPDATE operations and compares each UPDATE column with the current destination row. It emits
' one review row per proposed INSERT and per differing column, restoring any earlier decision for
' the same id_revision. GuardarDecisionRevisionDmlFase2 edits that grid in memory, and
' AplicarDecisionesRevisionDmlFase2EnPlanes then strips excluded columns and INSERTs from the
' plans. Both sides rebuild the same id_revision through ClaveRevisionDmlFase2, so a decision
' finds its operation only while both calls are built with identical arguments.
Imports System.Data
Imports System.Globalization
Imports System.Text
Imports MySqlConnector

Partial Public Class importacion_datos_cliente

#Region "Constantes DML Inteligente – columnas SQL / dump"
    ''' <summary>
    ''' Column names shared by the INSERT and UPDATE review rows; the table from
    ''' CrearTablaRevisionDmlFase2 must contain them or the row assignments below throw.
    ''' </summary>
    Private Const ColValoresIdDesgloseCsv As String = "id_desglose_csv"
    Private Const ColDesgloseIdFichero As String = "id_fichero"
    Private Const ColDesgloseNumLinea As String = "num_linea_fichero"
    Private Const ColCompaneroIdUnion As String = "id_union"
#End Region

#Region "Miembros y conexión"

    ''' <summary>
    ''' Supplies the connection string for the read-only destination connection in the listing, and
    ''' the connection opened when a conflict decision is saved.
    ''' </summary>
    Private ReadOnly _cnx As Conexion
    ''' <summary>
    ''' Written into auth_decisor when a conflict decision is persisted; it is sent as a parameter
    ''' exactly as it stands.
    ''' </summary>
    Public _auth_id As String

#End Region

#Region "DML Inteligente (INSERT + UPDATE columna a columna)"
    ''' <summary>
    ''' Lista solo columnas que realmente cambian (UPDATE) respecto a la configuración efectiva
    ''' de todas las tablas afectadas por BULK/DUMP.
    ''' Incluye INSERT propuesto en fase 2 para fila destino hueca (sin registro para la base del fichero).
    ''' El campo <c>decision_usuario</c> conserva la decisión previa recibida para el mismo
    ''' <c>id_revision</c>; si esa fila quedó EXCLUIDO, sugerencia pasa a GANA_BD.
    ''' <c>sql_solucion</c> del UPDATE incluye <c>f_eliminar IS NULL</c> cuando la tabla destino tiene esa columna.
    ''' </summary>
    Public Function ListarRevisionDmlFase2DesdePlanes(
        idFichero As Long,
        planes As List(Of LorneRelPlanFilaImportacion),
        Optional decisionesPrevias As DataTable = Nothing) As DataTable

        ' Created before the guard, so invalid input still returns an empty table with the full
        ' schema rather than Nothing.
        Dim revisionDml As DataTable = CrearTablaRevisionDmlFase2()

        ' A non-positive file id, or no plans at all, yields that empty grid without touching the
        ' database.
        If idFichero <= 0 OrElse planes Is Nothing OrElse planes.Count = 0 Then
            Return revisionDml
        End If

        ' Saved conflict decisions are applied first, as the write step does, so the list shows what phase 2 runs.
        AplicarDecisionesConflictosImportacionAPlanes(idFichero, planes)

        ' id_revision -> fila decisionesPrevias (decision_usuario / estado)
        Dim previasPorRevision As New Dictionary(Of String, DataRow)(StringComparer.OrdinalIgnoreCase)
        ' Indexes earlier decisions by id_revision, case-insensitively. Blank ids are skipped, and
        ' a duplicate id keeps the last row seen.
        If decisionesPrevias IsNot Nothing Then
            For Each drD As DataRow In decisionesPrevias.Rows
                Dim idRev As String = Convert.ToString(drD("id_revision"), CultureInfo.InvariantCulture)
                If Not String.IsNullOrWhiteSpace(idRev) Then
                    previasPorRevision(idRev) = drD
                End If
            Next
        End If

        ' Valor actual en BBDD (post BULK + DUMP) por fila tabla (léxico), antes de la cola DML
        Dim contextoBd As Dictionary(Of Long, Dictionary(Of String, Object)) =
            CargarContextoFilasRevisionDml(idFichero)

        ' Counter handed to ConsolidarOperacionesEjecutablesParaDml along with the plans; its
        ' value is not used afterwards here.
        Dim seq As Integer = 0
        Dim operaciones As List(Of LorneRelOperacionDmlPropuesta) =
            ConsolidarOperacionesEjecutablesParaDml(planes, seq)

        ' Cache de filas destino
        Dim cacheFilasDestino As New Dictionary(Of String, Dictionary(Of String, Object))(StringComparer.Ordinal)

        ' Conexión de solo lectura para leer valores destino (misma BD que propone el DML)
        Dim strConexionDestino As String = If(_cnx IsNot Nothing, (_cnx.ConnectionStringCompleta & ""), "")
        ' Without a connection string cnxDestino stays Nothing, and that Nothing is what
        ' LeerFilaDestinoParaConflicto receives.
        Dim cnxDestino As MySqlConnection = Nothing
        If Not String.IsNullOrWhiteSpace(strConexionDestino) Then
            cnxDestino = New MySqlConnection(strConexionDestino)
            cnxDestino.Open()
        End If

        ' Suspends notifications and index upkeep while rows are added. The Finally block ends the
        ' load even when a row or a read throws.
        revisionDml.BeginLoadData()

        Try

            For Each op As LorneRelOperacionDmlPropuesta In operaciones
                If op Is Nothing Then Continue For
                ' Only Update and Insert operations produce review rows; every other type, such as
                ' operations already set to Ninguna, is skipped.
                If op.Tipo <> LorneRelTipoOperacionDml.Update AndAlso op.Tipo <> LorneRelTipoOperacionDml.Insert Then Continue For
                If String.IsNullOrWhiteSpace(op.TablaDestino) Then Continue For

                Dim ctxRev As Dictionary(Of String, Object) = Nothing
                ' When the breakdown id has no context entry, iso/spool/weld become empty strings
                ' and id_union becomes DBNull in the rows.
                contextoBd.TryGetValue(op.IdDesglose, ctxRev)
                Dim isoRev As String = If(ctxRev Is Nothing, "", Convert.ToString(ctxRev("iso_number"), CultureInfo.InvariantCulture))
                Dim spoolRev As String = If(ctxRev Is Nothing, "", Convert.ToString(ctxRev("spool_no"), CultureInfo.InvariantCulture))
                Dim weldRev As String = If(ctxRev Is Nothing, "", Convert.ToString(ctxRev("weld_no"), CultureInfo.InvariantCulture))
                Dim idUnionRev As Object = If(ctxRev Is Nothing, Nothing, ctxRev(ColCompaneroIdUnion))

                ' ── INSERT propuesto (huecos destino tras BULK/DUMP) ──────────────────
                If op.Tipo = LorneRelTipoOperacionDml.Insert Then
                    ' Runs before the column summary and SQL preview are built, so whatever it
                    ' adds to the operation shows up in both.
                    CompletarColumnasAuditoriaObligatoriasInsertDml(op, Nothing)

                    Dim colsInsert As String = CompactarColumnasValoresParaRevision(op)
                    ' The literal "(INSERT)"/"INSERT" pair must match the one in
                    ' AplicarDecisionesRevisionDmlFase2EnPlanes, or an omitted INSERT would never
                    ' be found there.
                    Dim idRevIns As String = ClaveRevisionDmlFase2(op.IdDesglose, op.TablaDestino, "(INSERT)", "INSERT")
                    Dim rowIns As DataRow = revisionDml.NewRow()
                    rowIns("id_revision") = idRevIns
                    rowIns("id_conflicto") = 0L
                    rowIns(ColDesgloseIdFichero) = idFichero
                    rowIns(ColValoresIdDesgloseCsv) = op.IdDesglose
                    rowIns(ColCompaneroIdUnion) = If(idUnionRev, DBNull.Value)
                    rowIns("iso_number") = isoRev
                    rowIns("spool_no") = spoolRev
                    rowIns("weld_no") = weldRev
                    rowIns(ColDesgloseNumLinea) = op.NumLineaFichero
                    rowIns("campo_diccionario") = "(INSERT fila)"
                    rowIns("tabla_destino") = op.TablaDestino
                    rowIns("columna_destino") = "(INSERT)"
                    rowIns("tipo_conflicto") = "DML_FASE2_INSERT"
                    rowIns("valor_fichero") = colsInsert
                    rowIns("valor_bbdd") = "(no existe)"
                    ' Inserts into master tables are fixed as excluded and skip
                    ' RestaurarDecisionRevisionDmlFase2, so an earlier decision can never reopen
                    ' them when the grid is rebuilt.
                    If EsTablaMaestroControlIdsImportacion(op.TablaDestino) Then
                        rowIns("sugerencia") = "GANA_BD"
                        rowIns("estado") = "EXCLUIDO"
                        rowIns("decision_usuario") = "BD"
                        rowIns("motivo_sugerencia") =
                            "INSERT maestros prohibido en fase 2; use paso 2 (control IDs 2/7-7/7)."
                        rowIns("sql_solucion") = "-- BLOQUEADO: " & op.TablaDestino
                    Else
                        rowIns("sugerencia") = "GANA_EXCEL"
                        rowIns("motivo_sugerencia") = "INSERT propuesto en fase 2 (hueco destino)"
                        rowIns("sql_solucion") = ConstruirSqlPreviewOperacion(op)
                        ' A new INSERT row starts PENDIENTE with a blank decision. An earlier
                        ' EXCLUIDO turns the suggestion back to GANA_BD.
                        RestaurarDecisionRevisionDmlFase2(rowIns, previasPorRevision, idRevIns)
                    End If
                    revisionDml.Rows.Add(rowIns)
                    Continue For
                End If

                ' ── UPDATE: comparar columnas con valores actuales post-BULK/DUMP ─────
                Dim claveCache As String = ConstruirClaveCacheFilaDestinoDesdeOp(op)
                Dim filaDestino As Dictionary(Of String, Object) = Nothing

                ' Operations that share a cache key read the destination row only once. A Nothing
                ' result is cached as well, so a missing row is not queried again.
                If Not cacheFilasDestino.TryGetValue(claveCache, filaDestino) Then
                    ' Lee de la misma fuente de conexión que utiliza el DML
                    filaDestino = LeerFilaDestinoParaConflicto(op, Nothing, Nothing, True, cnxDestino)
                    cacheFilasDestino(claveCache) = filaDestino
                End If

                ' Each listed column is checked against the current schema, and columns the
                ' destination table lacks are dropped silently.
                For Each columna As String In ListaColumnasValoresValidasOrdenadas(op, True)
                    If Not ExisteColumnaEnTabla(EsquemaActual(), op.TablaDestino, columna, Nothing) Then
                        Continue For
                    End If

                    Dim valorFichero As String =
                        NormalizarValorImportacion(op.ColumnasValores(columna))
                    ' A column missing from the destination row, or a row that was not found,
                    ' compares as an empty string.
                    Dim valorBD As String =
                        If(filaDestino IsNot Nothing AndAlso filaDestino.ContainsKey(columna),
                           NormalizarValorImportacion(filaDestino(columna)), "")

                    ' UPDATE innecesario si ya son iguales
                    If String.Equals(valorFichero, valorBD, StringComparison.Ordinal) Then Continue For

                    ' The key comes from breakdown, table and column, so each differing column
                    ' gets its own decision.
                    Dim idRev As String = ClaveRevisionDmlFase2(op.IdDesglose, op.TablaDestino, columna, "UPDATE")

                    Dim row As DataRow = revisionDml.NewRow()
                    row("id_revision") = idRev
                    row("id_conflicto") = 0L
                    row(ColDesgloseIdFichero) = idFichero
                    row(ColValoresIdDesgloseCsv) = op.IdDesglose
                    row(ColCompaneroIdUnion) = If(idUnionRev, DBNull.Value)
                    row("iso_number") = isoRev
                    row("spool_no") = spoolRev
                    row("weld_no") = weldRev
                    row(ColDesgloseNumLinea) = op.NumLineaFichero
                    row("campo_diccionario") = columna
                    row("tabla_destino") = op.TablaDestino
                    row("columna_destino") = columna
                    row("tipo_conflicto") = "DML_FASE2"
                    ' The "val=" prefix means an empty value still shows as a visible cell, for
                    ' example "val=" against "val=ABC".
                    row("valor_fichero") = "val=" & valorFichero
                    row("valor_bbdd") = "val=" & valorBD
                    ' Only a blank database value facing a non-blank file value is offered to
                    ' the user. Every other difference is excluded by default, but an earlier
                    ' explicit EXCEL choice (DECIDIDO) for that id_revision is restored when the review is rebuilt.
                    If EsValorHuecoImportacion(valorBD) AndAlso Not EsValorHuecoImportacion(valorFichero) Then
                        row("sugerencia") = "GANA_EXCEL"
                        row("motivo_sugerencia") = "Hueco en BD; WDUMP aporta valor (incremental)"
                        row("sql_solucion") = ConstruirSqlPreviewColumnaDml(op, columna)
                        RestaurarDecisionRevisionDmlFase2(row, previasPorRevision, idRev)
                    Else
                        row("sugerencia") = "GANA_BD"
                        row("estado") = "EXCLUIDO"
                        row("decision_usuario") = "BD"
                        row("motivo_sugerencia") =
                            "BD manda: valor en BD distinto de WDUMP (no entra al lote salvo GANA_EXCEL explícito)"
                        row("sql_solucion") =
                            "-- EXCLUIDO (GANA_BD): " & ConstruirSqlPreviewColumnaDml(op, columna)
                        Dim anterior As DataRow = Nothing
                        ' Only a previous DECIDIDO overrides the default exclusion. A previous
                        ' PENDIENTE or IGNORADO leaves the row excluded as set above.
                        If previasPorRevision.TryGetValue(idRev, anterior) AndAlso String.Equals(Convert.ToString(anterior("estado"), CultureInfo.InvariantCulture),
                                "DECIDIDO", StringComparison.OrdinalIgnoreCase) Then
                            RestaurarDecisionRevisionDmlFase2(row, previasPorRevision, idRev)
                            ' Set after the restore, because the restore only forces GANA_BD for
                            ' EXCLUIDO and leaves the GANA_BD chosen above in place otherwise.
                            row("sugerencia") = "GANA_EXCEL"
                            row("sql_solucion") = ConstruirSqlPreviewColumnaDml(op, columna)
                        End If
                    End If
                    revisionDml.Rows.Add(row)
                Next
            Next

        Finally
            revisionDml.EndLoadData()
            If cnxDestino IsNot Nothing Then cnxDestino.Dispose()
        End Try

        Return revisionDml

    End Function

    ' ========= Revisión DML Fase 2 (re-diff tras BULK, sin tocar maestros; decisiones en planes) =========

    ''' <summary>
    ''' Reaplica la decisión previa del usuario cuando el motor regenera la revisión
    ''' para el mismo <c>id_revision</c>. Si la decisión quedó <c>EXCLUIDO</c>, fuerza sugerencia
    ''' GANA_BD (la fase 2 por defecto manda BD salvo GANA_EXCEL explícito).
    ''' </summary>
    Private Shared Sub RestaurarDecisionRevisionDmlFase2(
        row As DataRow,
        previas As Dictionary(Of String, DataRow),
        idRev As String)
        ' With no earlier row, the decision is blanked and the row becomes PENDIENTE, whatever the
        ' caller set before.
        Dim anterior As DataRow = Nothing
        If previas Is Nothing OrElse Not previas.TryGetValue(idRev, anterior) OrElse anterior Is Nothing Then
            row("decision_usuario") = ""
            row("estado") = "PENDIENTE"
            Return
        End If
        ' Null decision and state columns fall back to "" and PENDIENTE, so a half-filled earlier
        ' row still gives usable values.
        row("decision_usuario") = If(anterior.IsNull("decision_usuario"), "",
            System.Convert.ToString(anterior("decision_usuario"), System.Globalization.CultureInfo.InvariantCulture))
        row("estado") = If(anterior.IsNull("estado"), "PENDIENTE",
            System.Convert.ToString(anterior("estado"), System.Globalization.CultureInfo.InvariantCulture))
        ' Runs after the copy, so an EXCLUIDO carried over always overrides a GANA_EXCEL
        ' suggestion the caller already wrote.
        If String.Equals(System.Convert.ToString(row("estado"),
                System.Globalization.CultureInfo.InvariantCulture),
                "EXCLUIDO",
                System.StringComparison.OrdinalIgnoreCase) Then
            row("sugerencia") = "GANA_BD"
        End If
    End Sub

    ''' <summary>
    ''' Produces the INSERT summary "key=value | key=value". Blank keys are dropped and keys are
    ''' sorted case-insensitively, so the text is stable between runs.
    ''' </summary>
    Private Shared Function CompactarColumnasValoresParaRevision(op As LorneRelOperacionDmlPropuesta) As String
        If op?.ColumnasValores Is Nothing OrElse op.ColumnasValores.Count = 0 Then Return ""
        Return String.Join(" | ",
            op.ColumnasValores.
                Where(Function(kv) Not String.IsNullOrWhiteSpace(kv.Key)).
                OrderBy(Function(kv) kv.Key, StringComparer.OrdinalIgnoreCase).
                Select(Function(kv) kv.Key & "=" & NormalizarValorImportacion(kv.Value)))
    End Function

    ''' <summary>SQL previsualización de un UPDATE limitado a una columna (decisión GANA_EXCEL).</summary>
    Private Function ConstruirSqlPreviewColumnaDml(op As LorneRelOperacionDmlPropuesta, columna As String) As String
        ' Every failed check returns "" instead of a partial statement, so an empty preview means
        ' the column or keys could not be rendered.
        If op Is Nothing OrElse String.IsNullOrWhiteSpace(columna) Then Return ""
        ' INSERTs and other types are delegated to the whole-operation preview; only UPDATEs are
        ' narrowed to one column.
        If op.Tipo <> LorneRelTipoOperacionDml.Update Then
            Return ConstruirSqlPreviewOperacion(op)
        End If

        Dim col As String = columna.Trim()
        If Not EsIdentificadorSqlSeguro(col) Then Return ""
        If op.ColumnasValores Is Nothing OrElse Not op.ColumnasValores.ContainsKey(col) Then Return ""
        If op.ClavesWhere Is Nothing OrElse op.ClavesWhere.Count = 0 Then Return ""

        Dim tabla As String = op.TablaDestino.Trim()
        If Not EsIdentificadorSqlSeguro(tabla) Then Return ""

        ' WHERE keys are sorted so the same operation always renders the same text.
        Dim cols As New List(Of String)(op.ClavesWhere.Keys)
        cols.Sort(StringComparer.OrdinalIgnoreCase)

        Dim sb As New Text.StringBuilder()
        sb.Append("UPDATE `").Append(tabla).Append("` SET `").Append(col).Append("` = ").
            Append(ValorSqlLiteralPreview(op.ColumnasValores(col))).Append(" WHERE ")
        For i As Integer = 0 To cols.Count - 1
            If i > 0 Then sb.Append(" AND ")
            ' MySQL's <=> is NULL-safe equality, so a NULL key value matches a NULL in the row
            ' instead of matching nothing.
            sb.Append("`").Append(cols(i)).Append("` <=> ").Append(ValorSqlLiteralPreview(op.ClavesWhere(cols(i))))
        Next
        ' Rows marked deleted through f_eliminar are left out of the preview's target.
        If TablaTieneFeliminar(tabla, Nothing) Then
            sb.Append(" AND `f_eliminar` IS NULL")
        End If
        ' Example: table t, column desc and key id give "UPDATE `t` SET `desc` = … WHERE `id` <=>
        ' … LIMIT 1;", with literals from ValorSqlLiteralPreview.
        sb.Append(" LIMIT 1;")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Counts rows whose estado is PENDIENTE in any case. A null estado counts as "" and is not
    ''' pending.
    ''' </summary>
    Public Function ContarRevisionDmlFase2Pendiente(revision As DataTable) As Integer
        If revision Is Nothing OrElse revision.Rows.Count = 0 Then Return 0
        Return revision.AsEnumerable().
        Count(Function(r) String.Equals(If(r("estado")?.ToString(), ""), "PENDIENTE", StringComparison.OrdinalIgnoreCase))
    End Function

    ' Devuelve los núcleos: (Total, NInsertPropuesto, NUpdateConflicto, NPendiente)
    Public Function ResumirRevisionDmlFase2(revision As DataTable) As (Integer, Integer, Integer, Integer)
        ' Example: an INSERT row PENDIENTE, a DML_FASE2 row EXCLUIDO and a DML_FASE2 row DECIDIDO
        ' give (3, 1, 1, 1).
        If revision Is Nothing OrElse revision.Rows.Count = 0 Then Return (0, 0, 0, 0)
        Dim nt As Integer = revision.Rows.Count
        Dim ni As Integer = 0, nu As Integer = 0, np As Integer = 0
        For Each r As DataRow In revision.Rows
            Dim tipo As String = If(r.IsNull("tipo_conflicto"), "",
                Convert.ToString(r("tipo_conflicto"), CultureInfo.InvariantCulture))
            Dim est As String = If(r.IsNull("estado"), "",
                Convert.ToString(r("estado"), CultureInfo.InvariantCulture))
            If String.Equals(est, "PENDIENTE", StringComparison.OrdinalIgnoreCase) Then np += 1
            ' Excluded and ignored rows still count in the total and are tallied as pending on
            ' their own, but they are not counted as INSERT or UPDATE.
            If Not String.Equals(est, "EXCLUIDO", StringComparison.OrdinalIgnoreCase) AndAlso
               Not String.Equals(est, "IGNORADO", StringComparison.OrdinalIgnoreCase) Then
                If String.Equals(tipo, "DML_FASE2_INSERT", StringComparison.OrdinalIgnoreCase) Then
                    ni += 1
                ElseIf String.Equals(tipo, "DML_FASE2", StringComparison.OrdinalIgnoreCase) Then
                    nu += 1
                End If
            End If
        Next
        Return (nt, ni, nu, np)
    End Function

    ' Guarda decisión en la grilla en memoria de la revisión DML fase 2.
    Public Function GuardarDecisionRevisionDmlFase2(
    revision As DataTable,
    idRevision As String,
    decision As String) As Boolean

        ' Accepts FICHERO, EXCEL, BD, CSV or IGNORAR in any case. Anything else sets UltimoError
        ' and changes nothing.
        If revision Is Nothing OrElse String.IsNullOrWhiteSpace(idRevision) Then Return False

        Dim dec As String = (If(decision, "")).Trim().ToUpperInvariant()
        If dec <> "FICHERO" AndAlso dec <> "EXCEL" AndAlso dec <> "BD" AndAlso dec <> "CSV" AndAlso dec <> "IGNORAR" Then
            UltimoError = "Decisión no válida: " & decision
            Return False
        End If

        ' Only the first row whose id_revision matches case-insensitively is updated. An unknown
        ' id returns False.
        Dim r As DataRow = revision.AsEnumerable().
        FirstOrDefault(Function(row)
                           Return String.Equals(
                               If(row("id_revision")?.ToString(), ""),
                               idRevision,
                               StringComparison.OrdinalIgnoreCase)
                       End Function)
        If r Is Nothing Then Return False

        ' FICHERO is stored as written here, unlike the conflict-table save, which rewrites it to
        ' EXCEL.
        r("decision_usuario") = dec
        ' IGNORAR and BD/CSV both suggest GANA_BD but keep separate states.
        ' AplicarDecisionesRevisionDmlFase2EnPlanes strips both, matching on the decision text.
        If dec = "IGNORAR" Then
            r("estado") = "IGNORADO"
            r("sugerencia") = "GANA_BD"
        ElseIf dec = "BD" OrElse dec = "CSV" Then
            r("estado") = "EXCLUIDO"
            r("sugerencia") = "GANA_BD"
        Else
            r("estado") = "DECIDIDO"
            ' Elegir Excel en DML significa publicar el dato (y el INSERT) -> GANA_EXCEL
            r("sugerencia") = "GANA_EXCEL"
        End If
        Return True

    End Function

    ''' <summary>
    ''' Elimina de los planes DML (Fase 2) toda columna cuya <c>id_revision</c> coincida
    ''' con una fila de <paramref name="revision"/> ya resuelta por el usuario como GANA_BD
    ''' (estado EXCLUIDO, o decision_usuario BD/CSV/IGNORAR). De este modo el SQL de la
    ''' Fase 2 nunca incluye columnas donde la BD manda.
    '''
    ''' Si tras el filtrado un UPDATE queda sin columnas "libres" (todas son clave o no hay
    ''' nada útil), la operación se marca como Ninguna (no-op).
    ''' </summary>
    ''' <param name="planes">Planes cargados en el cliente para la pasada 2; se modifican en sitio.</param>
    ''' <param name="revision">Tabla de revisión Fase 2 con decisiones del usuario.</param>
    ''' <returns>Número de columnas eliminadas de los planes más los INSERTs omitidos.</returns>
    Public Function AplicarDecisionesRevisionDmlFase2EnPlanes(
        planes As List(Of LorneRelPlanFilaImportacion),
        revision As DataTable) As Integer

        ' Nothing is removed when the grid is empty, so pending rows and rows DECIDIDO for EXCEL
        ' always stay in the plans.
        If planes Is Nothing OrElse revision Is Nothing OrElse revision.Rows.Count = 0 Then Return 0

        Dim idRevPorKeepUpdate As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim insertOmitir As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each r As DataRow In revision.Rows
            Dim idRev As String = Convert.ToString(r("id_revision"), CultureInfo.InvariantCulture)
            ' A null estado counts as PENDIENTE and a null decision as "", so such rows stay in
            ' the plans.
            Dim estado As String = If(r.IsNull("estado"), "PENDIENTE", Convert.ToString(r("estado"), CultureInfo.InvariantCulture).Trim())
            Dim dec As String = If(r.IsNull("decision_usuario"), "", Convert.ToString(r("decision_usuario"), CultureInfo.InvariantCulture).Trim())
            If String.Equals(estado, "EXCLUIDO", StringComparison.OrdinalIgnoreCase) _
               OrElse String.Equals(dec, "BD", StringComparison.OrdinalIgnoreCase) _
               OrElse String.Equals(dec, "CSV", StringComparison.OrdinalIgnoreCase) _
               OrElse String.Equals(dec, "IGNORAR", StringComparison.OrdinalIgnoreCase) Then
                Dim tipo As String = If(r.IsNull("tipo_conflicto"), "", Convert.ToString(r("tipo_conflicto"), CultureInfo.InvariantCulture))
                ' Rejected INSERT rows and rejected column rows are kept in separate sets, because
                ' they are matched against different operation types.
                If String.Equals(tipo, "DML_FASE2_INSERT", StringComparison.OrdinalIgnoreCase) Then
                    insertOmitir.Add(idRev)
                Else
                    idRevPorKeepUpdate.Add(idRev)
                End If
            End If
        Next

        If idRevPorKeepUpdate.Count = 0 AndAlso insertOmitir.Count = 0 Then Return 0

        Dim columnasQuitadas As Integer = 0

        For Each plan As LorneRelPlanFilaImportacion In planes
            If plan Is Nothing OrElse plan.Operaciones Is Nothing Then Continue For
            For Each op As LorneRelOperacionDmlPropuesta In plan.Operaciones
                If op Is Nothing Then Continue For
                ' The INSERT key is rebuilt exactly as in the listing. On a match the operation is
                ' turned into Ninguna in place and counts as one.
                If op.Tipo = LorneRelTipoOperacionDml.Insert Then
                    Dim idRevIns As String = ClaveRevisionDmlFase2(op.IdDesglose, op.TablaDestino, "(INSERT)", "INSERT")
                    If insertOmitir.Contains(idRevIns) Then
                        op.Tipo = LorneRelTipoOperacionDml.Ninguna
                        op.Comentario = "INSERT omitido tras revisión fase 2 (gana BD / no aplicar)."
                        columnasQuitadas += 1
                    End If
                ElseIf op.Tipo = LorneRelTipoOperacionDml.Update Then
                    ' An UPDATE with no column map cannot lose columns, so it is left as it is.
                    If op.ColumnasValores Is Nothing Then Continue For

                    ' Columns are collected first and removed afterwards, because removing from
                    ' the dictionary while enumerating it would throw.
                    Dim colsAQuitar As New List(Of String)
                    For Each kv As KeyValuePair(Of String, Object) In op.ColumnasValores
                        ' Keys are trimmed to build the id_revision, but the original key is what
                        ' gets removed from the map.
                        Dim col As String = (kv.Key & "").Trim()
                        If col.Length = 0 Then Continue For
                        Dim idRev As String = ClaveRevisionDmlFase2(op.IdDesglose, op.TablaDestino, col, "UPDATE")
                        If idRevPorKeepUpdate.Contains(idRev) Then
                            colsAQuitar.Add(kv.Key)
                        End If
                    Next

                    For Each col As String In colsAQuitar
                        op.ColumnasValores.Remove(col)
                        columnasQuitadas += 1
                    Next

                    ' ¿Quedan columnas libres (no clave) para emitir el UPDATE?
                    Dim quedaUtil As Boolean = False
                    ' Only columns that EsColumnaSoloClave does not report for this operation
                    ' count as useful, so an UPDATE left with key columns alone is treated as
                    ' empty.
                    For Each kv As KeyValuePair(Of String, Object) In op.ColumnasValores
                        Dim col As String = (kv.Key & "").Trim()
                        If col.Length = 0 OrElse EsColumnaSoloClave(op, col) Then Continue For
                        quedaUtil = True
                        Exit For
                    Next

                    ' Example: columns id (key), desc and peso with desc excluded stays an UPDATE.
                    ' If peso is excluded too, the operation becomes Ninguna.
                    If Not quedaUtil Then
                        op.Tipo = LorneRelTipoOperacionDml.Ninguna
                        op.Comentario = "Sin cambios tras revisión fase 2 (gana BD)."
                    End If
                End If
            Next
        Next

        Return columnasQuitadas
    End Function
    ''' <summary>
    ''' Persists one conflict decision to the conflicts table, recording the decider and the server
    ''' time. It returns True only when a row with that id was updated.
    ''' </summary>
    Public Function GuardarDecisionConflictoImportacion(idConflicto As Long, decision As String) As Boolean
        If idConflicto <= 0 Then Return False

        Dim dec As String = (If(decision, "")).Trim().ToUpperInvariant()
        If dec <> "FICHERO" AndAlso dec <> "EXCEL" AndAlso dec <> "BD" AndAlso dec <> "CSV" AndAlso dec <> "IGNORAR" Then
            UltimoError = "Decisión no válida: " & decision
            Return False
        End If
        ' FICHERO and EXCEL are stored as EXCEL, so the conflicts table holds only EXCEL, BD, CSV
        ' or IGNORAR.
        If dec = "FICHERO" Then dec = "EXCEL"

        Dim tablaConflictos As String = ObtenerNombreTablaConflictosImportacion(Nothing)
        ' With no conflicts table name the method fails without opening the connection.
        If String.IsNullOrWhiteSpace(tablaConflictos) Then Return False

        Try
            _cnx.AbrirConexion(True)
            ' Every decision except IGNORAR is stored as DECIDIDO, including BD and CSV.
            Dim est As String = If(dec = "IGNORAR", "IGNORADO", "DECIDIDO")
            Using cmd As MySqlCommand = CrearComando(
            "UPDATE `" & tablaConflictos & "` " &
            "SET `decision_usuario`=@dec,`estado`=@est,`auth_decisor`=@auth,`f_decision`=NOW() " &
            "WHERE `id_conflicto`=@id;", Nothing)
                cmd.Parameters.AddWithValue("@dec", dec)
                cmd.Parameters.AddWithValue("@est", est)
                cmd.Parameters.AddWithValue("@auth", _auth_id)
                cmd.Parameters.AddWithValue("@id", idConflicto)
                ' Zero affected rows, meaning an unknown id, gives False. Exceptions go to
                ' UltimoError instead of reaching the caller.
                Return cmd.ExecuteNonQuery() > 0
            End Using
        Catch ex As Exception
            UltimoError = ex.Message
            Return False
        End Try
    End Function
#End Region

End Class
