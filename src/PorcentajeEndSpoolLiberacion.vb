' Builds and queries an in-memory index of spool segments, each keyed by an optional isometric,
' the spool code and the field/shop value. For every END code, the index counts how many countable
' unions have their remittance and their test satisfied, and from those counts it derives two
' release flags per segment. ConstruirIndiceDesdePivot walks a pivoted DataTable and resolves
' sampling carriers three ways: by union code, through batch keys, and through a database carrier
' map. ConstruirIndiceAsuntoPorLotesIsometrico runs that builder over chunks of isometrics and
' merges the results. Every build leaves its union-to-segment map in _ultimoIndiceUnionSegmento,
' and EstablecerIndiceSegmentos or FusionarSegmentosEnIndiceVigente pick that map up when they
' install module-wide state. The lookups (color, tooltip, summary, id expansion) read only that
' installed state, so before an index is set they return 0, an empty text, Nothing or the
' unexpanded ids.
Imports System.Text

Public Module PorcentajeEndSpoolLiberacion
    ''' <summary>
    ''' Return codes of ResolverColorFondoSpool: 1 means only remittances are complete, 2 means END
    ''' is complete. That function returns 0 for no highlight.
    ''' </summary>
    Public Const ColorFondoSpoolRemesa As Integer = 1
    Public Const ColorFondoSpoolEnd As Integer = 2

    ''' <summary>END compuesto que agrupa UT y Rx en la fila spool.</summary>
    Public Const CodEndMetricaUtRxAgrupada As String = "UT/Rx"

    ''' <summary>Hook opcional para solicitar la carga del índice completo.</summary>
    Public AccionSolicitarIndiceCompleto As Action

    ''' <summary>
    ''' Installed segment index, stored by reference as passed in. Builds in this module key it with
    ''' ClaveSegmentoSpool output and an OrdinalIgnoreCase comparer, and every lookup function reads
    ''' it.
    ''' </summary>
    Private _indiceSegmentos As Dictionary(Of String, ResumenSegmentoSpool) = Nothing
    ''' <summary>
    ''' Installed map from union id to segment key. BuscarResumenSegmentoSpool tries it first, and
    ''' ExpandirIdsUnionMismoSegmentoSpool depends on it entirely.
    ''' </summary>
    Private _indiceUnionSegmento As Dictionary(Of Integer, String) = Nothing
    ''' <summary>
    ''' Set only by EstablecerIndiceSegmentos. Merging a partial index into an existing one leaves
    ''' this flag unchanged, and a first install done through a merge sets it to False.
    ''' </summary>
    Private _indiceCompletoAsunto As Boolean = False
    ''' <summary>
    ''' Handoff slot that every index build overwrites with its own union map.
    ''' EstablecerIndiceSegmentos (when given no explicit map), FusionarSegmentosEnIndiceVigente and
    ''' ConsumirUltimoIndiceUnionSegmento read it and clear it, so it must be consumed before the
    ''' next build replaces it.
    ''' </summary>
    Private _ultimoIndiceUnionSegmento As Dictionary(Of Integer, String) = Nothing

    ''' <summary>
    ''' True only after an install with completoAsunto set to True. LimpiarIndiceSegmentos resets it
    ''' to False.
    ''' </summary>
    Public ReadOnly Property IndiceEsCompletoAsunto As Boolean
        Get
            Return _indiceCompletoAsunto
        End Get
    End Property

    ''' <summary>
    ''' Replaces the installed index with the given dictionary instance. An explicit union map wins;
    ''' otherwise the map left by the most recent build is adopted. Call this right after the build,
    ''' so that the handoff map belongs to this index.
    ''' </summary>
    Public Sub EstablecerIndiceSegmentos(indice As Dictionary(Of String, ResumenSegmentoSpool),
                                          Optional ByVal completoAsunto As Boolean = False,
                                          Optional ByVal unionSegmento As Dictionary(Of Integer, String) = Nothing)
        _indiceSegmentos = indice
        If unionSegmento IsNot Nothing Then
            _indiceUnionSegmento = unionSegmento
        Else
            _indiceUnionSegmento = _ultimoIndiceUnionSegmento
        End If
        ' The handoff is cleared in both branches, so a later install without an explicit map
        ' cannot pick up a map that belongs to an older build.
        _ultimoIndiceUnionSegmento = Nothing
        _indiceCompletoAsunto = completoAsunto
    End Sub

    ''' <summary>
    ''' Drops all installed state. Afterwards color lookups return 0, tooltips return an empty text
    ''' and id expansion only deduplicates the seeds.
    ''' </summary>
    Public Sub LimpiarIndiceSegmentos()
        _indiceSegmentos = Nothing
        _indiceUnionSegmento = Nothing
        _ultimoIndiceUnionSegmento = Nothing
        _indiceCompletoAsunto = False
    End Sub

    ''' <summary>
    ''' Read-and-clear: a second call without an intervening build returns Nothing. Callers can use
    ''' it to keep the map themselves and later pass it explicitly to EstablecerIndiceSegmentos.
    ''' </summary>
    Public Function ConsumirUltimoIndiceUnionSegmento() As Dictionary(Of Integer, String)
        Dim u = _ultimoIndiceUnionSegmento
        _ultimoIndiceUnionSegmento = Nothing
        Return u
    End Function

    ''' <summary>Métricas END por spool para distintos subconjuntos de columnas END (todo el asunto).</summary>
    Public Class MetricaEndSpool
        ''' <summary>
        ''' Each counted union adds one to both RemesaTotal and EnsayoTotal, so the two totals stay
        ''' equal for metrics built here. The Hechas fields count only the satisfied part.
        ''' </summary>
        Public CodEnd As String = ""
        Public RemesaHechas As Integer
        Public RemesaTotal As Integer
        Public EnsayoHechos As Integer
        Public EnsayoTotal As Integer
    End Class

    ''' <summary>Resumen de liberacion por segmento (codigo + campo/taller y opcionalmente isométrico).</summary>
    Public Class ResumenSegmentoSpool
        ''' <summary>
        ''' Filled from the segment key by ParsearClaveSegmentoSpool, so CodIsometrico is empty when
        ''' the key was built without an isometric.
        ''' </summary>
        Public CodIsometrico As String = ""
        Public CodSpool As String = ""
        Public CampoTaller As String = ""
        ''' <summary>
        ''' Both flags are True when no metric has totals and no union lacks production. Both are
        ''' forced to False whenever UnionesSinProduccion is above 0.
        ''' </summary>
        Public LibRemesaCompleto As Boolean
        Public LibEndCompleto As Boolean
        ''' <summary>
        ''' Number of distinct CWR-countable union ids in the segment that have no fecha_soldado.
        ''' </summary>
        Public UnionesSinProduccion As Integer
        ''' <summary>
        ''' Metrics are added in OrdenMetricaSpool order, which is the column order the tooltip
        ''' uses. The reference is read-only, but the list itself is filled after construction.
        ''' </summary>
        Public ReadOnly Metricas As New List(Of MetricaEndSpool)
    End Class

    ''' <summary>
    ''' The default value, with all fields False, means the union does not count for that END column
    ''' at all.
    ''' </summary>
    Private Structure EvalObligacion
        Public CuentaEnTotal As Boolean
        Public RemesaSatisfecha As Boolean
        Public EnsayoSatisfecho As Boolean
    End Structure

    ''' <summary>Construir índice de todo el asunto consultando la BD por lotes de isométricos.
    ''' ConstruirIndiceDesdePivot mantiene el contexto completo de portadores UT/Rx en cada lote;
    '''  las filas de otros isométricos del batch simplemente no generan entradas en el índice.</summary>
    Public Function ConstruirIndiceAsuntoPorLotesIsometrico(idAsunto As Integer,
                                                            Optional ByVal tamChunkIso As Integer = 40,
                                                            Optional ByVal progreso As System.Action(Of Integer, Integer) = Nothing,
                                                            Optional ByVal cancelado As System.Func(Of Boolean) = Nothing) _
        As Dictionary(Of String, ResumenSegmentoSpool)

        ' The result uses case-insensitive keys, and unionSegmento collects the union maps of all
        ' chunks into one.
        Dim indice As New Dictionary(Of String, ResumenSegmentoSpool)(StringComparer.OrdinalIgnoreCase)
        Dim unionSegmento As New Dictionary(Of Integer, String)()
        ' For an invalid asunto id, the function still publishes an empty map, so a following
        ' EstablecerIndiceSegmentos installs that empty map instead of a stale one.
        If idAsunto <= 0 Then
            _ultimoIndiceUnionSegmento = unionSegmento
            Return indice
        End If

        Dim codEnds As List(Of String) = PorcentajeEndLiberacionConsultas.CargarCodEndsMarcajeAsunto(idAsunto)
        Dim listaIso As List(Of String) = PorcentajeEndLiberacionConsultas.ListarCodIsometricosMarcajeAsunto(idAsunto)
        ' With no isometrics or no END codes there is nothing to evaluate, so the result is an
        ' empty index, not Nothing.
        If listaIso.Count = 0 OrElse codEnds Is Nothing OrElse codEnds.Count = 0 Then
            _ultimoIndiceUnionSegmento = unionSegmento
            Return indice
        End If

        ' Math.Max keeps the step at 1 or more; a step of 0 would never advance the loop. Example:
        ' 95 isometrics in chunks of 40 give Ceiling(2.375) = 3 lots, starting at 0, 40 and 80.
        Dim tam As Integer = Math.Max(1, tamChunkIso)
        Dim totalLotes As Integer = CInt(Math.Ceiling(CDbl(listaIso.Count) / CDbl(tam)))
        Dim loteActual As Integer = 0

        For desde As Integer = 0 To listaIso.Count - 1 Step tam
            ' Cancellation is checked before each lot and returns Nothing, which callers can tell
            ' apart from an empty result. The union map gathered so far is still published.
            If cancelado IsNot Nothing AndAlso cancelado.Invoke() Then
                _ultimoIndiceUnionSegmento = unionSegmento
                Return Nothing  ' null = cancelado, distinto de dict vacío
            End If
            loteActual += 1
            ' Progress is reported with a 1-based lot number before the lot is loaded, so lots
            ' that are later skipped are also reported.
            If progreso IsNot Nothing Then progreso.Invoke(loteActual, totalLotes)

            ' hasta is a count, not an end index. For the last of the 3 lots above it is Min(40,
            ' 95 - 80) = 15.
            Dim hasta As Integer = Math.Min(tam, listaIso.Count - desde)
            Dim chunk As List(Of String) = listaIso.GetRange(desde, hasta)
            Dim idsUnion = PorcentajeEndLiberacionConsultas.ListarIdsUnionPorCodIsometricos(idAsunto, chunk)
            ' A chunk whose isometrics have no unions is skipped without touching the index.
            If idsUnion.Count = 0 Then Continue For

            ' Usar el idAsunto completo: así los portadores UT/Rx se resuelven correctamente
            ' aunque el portador viva en otro isométrico dentro del mismo lote.
            Dim dt = PorcentajeEndLiberacionConsultas.CargarDetalleMarcajeEndPorUniones(idAsunto, idsUnion, "", "", "", 0, False, False, Nothing, True)
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Continue For

            ' Grouping by isometric puts the isometric into every key, so equal spool codes from
            ' different isometrics stay separate. The idAsunto is passed so that the carrier map
            ' and the CWR resolution cover the whole asunto.
            Dim indLote = ConstruirIndiceDesdePivot(dt, codEnds, True, idAsunto)
            ' Merging overwrites: a key produced by more than one lot keeps the later lot's
            ' summary, and counts are not added.
            FusionarIndiceSegmentos(indice, indLote)
            ' Reads the handoff map that ConstruirIndiceDesdePivot has just written for this lot;
            ' later lots overwrite union ids that repeat.
            If _ultimoIndiceUnionSegmento IsNot Nothing Then
                For Each kv In _ultimoIndiceUnionSegmento
                    unionSegmento(kv.Key) = kv.Value
                Next
            End If
        Next

        ' Replaces the per-lot handoff left by the last inner build with the combined map of all
        ' lots.
        _ultimoIndiceUnionSegmento = unionSegmento
        Return indice
    End Function

    Public Sub FusionarSegmentosEnIndiceVigente(parcial As Dictionary(Of String, ResumenSegmentoSpool),
                                                Optional ByVal unionSegmentoParcial As Dictionary(Of Integer, String) = Nothing)
        ' An empty partial index is ignored, and the handoff slot is left untouched in that case.
        If parcial Is Nothing OrElse parcial.Count = 0 Then Return
        ' With nothing installed, the partial index is installed as is, marked as not complete,
        ' and its union map comes from the parameter or the handoff.
        If _indiceSegmentos Is Nothing Then
            EstablecerIndiceSegmentos(parcial, False, unionSegmentoParcial)
            Return
        End If
        ' Writes into the installed dictionary instance itself, overwriting summaries whose keys
        ' repeat.
        FusionarIndiceSegmentos(_indiceSegmentos, parcial)
        ' An explicit map is merged and leaves the handoff in place. Otherwise the handoff from
        ' the last build is merged and then cleared.
        If unionSegmentoParcial IsNot Nothing Then
            If _indiceUnionSegmento Is Nothing Then
                _indiceUnionSegmento = New Dictionary(Of Integer, String)()
            End If
            For Each kv As KeyValuePair(Of Integer, String) In unionSegmentoParcial
                _indiceUnionSegmento(kv.Key) = kv.Value
            Next
        ElseIf _ultimoIndiceUnionSegmento IsNot Nothing Then
            If _indiceUnionSegmento Is Nothing Then
                _indiceUnionSegmento = New Dictionary(Of Integer, String)()
            End If
            For Each kv As KeyValuePair(Of Integer, String) In _ultimoIndiceUnionSegmento
                _indiceUnionSegmento(kv.Key) = kv.Value
            Next
            _ultimoIndiceUnionSegmento = Nothing
        End If
    End Sub

    ''' <summary>Expande ids de unión al mismo segmento spool (codSpool + campoTaller + codIsometrico),
    ''' aunque en el grid se muestren como filas independientes (ej. Rx y ENSAYO ultrasonido).</summary>
    Public Function ExpandirIdsUnionMismoSegmentoSpool(idsSemilla As IEnumerable(Of Integer)) As List(Of Integer)
        ' Keeps the positive seed ids in their first-seen order without duplicates, then appends
        ' every other union whose segment key matches a seed's key. Example: seeds {12, 12, 0}
        ' with a map of 12 and 15 to "ISO1|S1|Taller" and 20 to another key give [12, 15].
        Dim ids As New List(Of Integer)()
        Dim vistos As New HashSet(Of Integer)()

        If idsSemilla Is Nothing Then Return ids

        For Each idUnion As Integer In idsSemilla
            If idUnion <= 0 Then Continue For
            If vistos.Add(idUnion) Then ids.Add(idUnion)
        Next

        ' Without an installed union map, only the cleaned seeds are returned.
        If _indiceUnionSegmento Is Nothing OrElse _indiceUnionSegmento.Count = 0 OrElse ids.Count = 0 Then
            Return ids
        End If

        ' Seed keys are trimmed and compared ignoring case; seeds with no mapping or a blank key
        ' add nothing.
        Dim clavesSegmento As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each idUnion As Integer In ids
            Dim clave As String = Nothing
            If _indiceUnionSegmento.TryGetValue(idUnion, clave) AndAlso Not String.IsNullOrWhiteSpace(clave) Then
                clavesSegmento.Add(clave.Trim())
            End If
        Next

        If clavesSegmento.Count = 0 Then Return ids

        ' Scans the whole map, so the added ids follow the dictionary's enumeration order and come
        ' after the seeds.
        For Each kv As KeyValuePair(Of Integer, String) In _indiceUnionSegmento
            If kv.Key <= 0 Then Continue For
            If Not clavesSegmento.Contains(kv.Value) Then Continue For
            If vistos.Add(kv.Key) Then ids.Add(kv.Key)
        Next

        Return ids
    End Function

    Private Sub FusionarIndiceSegmentos(destino As Dictionary(Of String, ResumenSegmentoSpool),
                                        origen As Dictionary(Of String, ResumenSegmentoSpool))
        ' Overwrite merge; if either side is Nothing, nothing happens.
        If destino Is Nothing OrElse origen Is Nothing Then Return
        For Each kv As KeyValuePair(Of String, ResumenSegmentoSpool) In origen
            destino(kv.Key) = kv.Value
        Next
    End Sub


    ''' <summary>
    ''' Key format is "iso|spool|campoTaller" or, without an isometric, "spool|campoTaller".
    ''' Example: (" S-01 ", "taller", "ISO-7") gives "ISO-7|S-01|Taller", and ("S-01", "", Nothing)
    ''' gives "S-01|-". The parts must not contain "|" if ParsearClaveSegmentoSpool is to split them
    ''' back.
    ''' </summary>
    Public Function ClaveSegmentoSpool(codSpool As String, campoTaller As String,
                                       Optional codIsometrico As String = Nothing) As String
        Dim cod As String = If(codSpool, "").Trim()
        Dim ct As String = NormalizarCampoTaller(campoTaller)
        Dim iso As String = If(codIsometrico, "").Trim()
        If iso <> "" Then Return iso & "|" & cod & "|" & ct
        Return cod & "|" & ct
    End Function

    Private Sub ParsearClaveSegmentoSpool(clave As String, ByRef codIsometrico As String,
                                          ByRef codSpool As String, ByRef campoTaller As String)
        codIsometrico = ""
        codSpool = ""
        campoTaller = "-"
        Dim p() As String = If(clave, "").Split("|"c)
        If p.Length >= 3 Then
            codIsometrico = p(0).Trim()
            codSpool = p(1).Trim()
            campoTaller = p(2).Trim()
        ElseIf p.Length = 2 Then
            codSpool = p(0).Trim()
            campoTaller = p(1).Trim()
        End If
    End Sub

    ''' <summary>
    ''' Returns the isometric part of a key: empty when not grouping, which gives two-part keys.
    ''' When grouping and the row has no isometric, it returns the "(sin iso)" placeholder, which
    ''' BuscarResumenSegmentoSpool also tries.
    ''' </summary>
    Private Function IsoSegmentoFila(row As DataRow, ByVal agruparPorIsometrico As Boolean) As String
        If Not agruparPorIsometrico Then
            Return ""
        Else
            Dim iso As String = LeerTextoFila(row, "cod_isometrico")
            If iso = "" Then iso = "(sin iso)"
            Return iso
        End If
    End Function

    ''' <summary>
    ''' Gives canonical casing for Campo and Taller, "-" for blank or Nothing, and any other value
    ''' trimmed but otherwise unchanged. Example: "  CAMPO " gives "Campo".
    ''' </summary>
    Public Function NormalizarCampoTaller(valor As String) As String
        Dim v As String = If(valor, "").Trim()
        If String.Equals(v, "Campo", StringComparison.OrdinalIgnoreCase) Then Return "Campo"
        If String.Equals(v, "Taller", StringComparison.OrdinalIgnoreCase) Then Return "Taller"
        If v = "" Then Return "-"
        Return v
    End Function

    ''' <summary>La unión tiene ejecución contable en SS si la fecha de soldado viene en la unión.</summary>
    Public Function TieneProduccionFilaPivot(row As DataRow) As Boolean
        ' True only when fecha_soldado exists, is not null, converts to a date and has a year
        ' above 1, which rules out DateTime.MinValue. Text that does not convert counts as no
        ' production.
        If row Is Nothing OrElse row.Table Is Nothing Then Return False
        If Not row.Table.Columns.Contains("fecha_soldado") OrElse row.IsNull("fecha_soldado") Then Return False
        Try
            Dim fs As Date = CDate(Convert.ToDateTime(row("fecha_soldado"), Globalization.CultureInfo.InvariantCulture))
            Return fs.Year > 1
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Construye el índice de liberación a partir del datatable pivoteado ya cargado (Seguimiento Fabricación).
    ''' <paramref name="idAsunto"/>: cuando se proporciona y la tabla tiene columna id_union, se usa para
    ''' consultar qué uniones son contables CWR antes de sumar al total. Las uniones no contables CWR
    ''' no cuentan.
    ''' </summary>
    Public Function ConstruirIndiceDesdePivot(dt As DataTable, codEnds As IList(Of String),
                                              Optional ByVal agruparPorIsometrico As Boolean = False,
                                              Optional ByVal idAsunto As Integer = 0) _
        As Dictionary(Of String, ResumenSegmentoSpool)

        ' On empty input, an empty map is still published so that the handoff matches the returned
        ' empty index.
        Dim indice As New Dictionary(Of String, ResumenSegmentoSpool)(StringComparer.OrdinalIgnoreCase)
        Dim unionSegmento As New Dictionary(Of Integer, String)()
        If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse codEnds Is Nothing OrElse codEnds.Count = 0 Then
            _ultimoIndiceUnionSegmento = unionSegmento
            Return indice
        End If

        ' Maps the trimmed cod_union, ignoring case, to its row; for duplicate codes the last row
        ' wins. Carriers named in a row's estado text are resolved through this map.
        Dim porCodUnion As New Dictionary(Of String, DataRow)(StringComparer.OrdinalIgnoreCase)
        For Each rowIdx As DataRow In dt.Rows
            If dt.Columns.Contains("cod_union") AndAlso Not rowIdx.IsNull("cod_union") Then
                Dim cuIdx As String = Convert.ToString(rowIdx("cod_union"), Globalization.CultureInfo.InvariantCulture).Trim()
                If cuIdx <> "" Then porCodUnion(cuIdx) = rowIdx
            End If
        Next

        ' Built once per table so that covered rows can find a carrier by batch even when the
        ' union code in the estado text does not resolve.
        Dim idxPortadoresBatch As Dictionary(Of String, DataRow) =
            ConstruirIndicePortadoresBatchActivos(dt, codEnds, agruparPorIsometrico)
        Dim mapaPortadorBd As Dictionary(Of String, PorcentajeEndLiberacionConsultas.PortadorBatchAsuntoInfo) = Nothing
        ' The database carrier map is loaded only for a positive asunto id. Any exception leaves
        ' it Nothing, and evaluation then relies on the grid data alone.
        If idAsunto > 0 Then
            Try
                mapaPortadorBd = PorcentajeEndLiberacionConsultas.ObtenerMapaPortadoresBatchAsunto(idAsunto)
            Catch
                mapaPortadorBd = Nothing
            End Try
        End If

        ' Uniones con ejecución complementaria CWR (contables en el asunto), aunque la columna de
        ' producción venga vacía en el grid.
        Dim idsUnionContablesCwr As HashSet(Of Integer) =
            PorcentajeEndLiberacionConsultas.ResolverContablesCwrParaTabla(dt, idAsunto)

        ' Segmentos (codSpool+campoTaller[+iso]) con uniones CWR contables:
        '  - Las uniones con producción (fecha_soldado) suman métricas END.
        '  - Las uniones sin producción se cuentan aparte y bloquean la liberación del segmento.
        Dim segExisten As New Dictionary(Of String, Dictionary(Of String, MetricaEndSpool))(StringComparer.OrdinalIgnoreCase)
        ' HashSets make repeated rows for the same union count once per segment.
        Dim uniSinProdPorSegmento As New Dictionary(Of String, HashSet(Of Integer))(StringComparer.OrdinalIgnoreCase)

        ' First pass: countable unions without production. They block the release of their segment
        ' and are also recorded in the union-to-segment map.
        For Each row0 As DataRow In dt.Rows
            If TieneProduccionFilaPivot(row0) Then Continue For
            Dim idUnion0 As Integer = LeerIdUnionFila(row0)
            ' Rows without a usable id_union (0 or less) never count, whatever their other columns
            ' hold.
            If idUnion0 <= 0 OrElse Not PorcentajeEndUnionCwr.EsIdUnionContableCwr(idUnion0, idsUnionContablesCwr) Then
                Continue For
            End If
            Dim cs0 As String = LeerTextoFila(row0, "cod_spool")
            If cs0 = "" Then Continue For
            Dim ct0 As String = NormalizarCampoTaller(LeerTextoFila(row0, "campo_taller"))
            Dim iso0 As String = IsoSegmentoFila(row0, agruparPorIsometrico)
            Dim clave0 As String = ClaveSegmentoSpool(cs0, ct0, iso0)
            Dim hs As HashSet(Of Integer) = Nothing
            If Not uniSinProdPorSegmento.TryGetValue(clave0, hs) Then
                hs = New HashSet(Of Integer)()
                uniSinProdPorSegmento(clave0) = hs
            End If
            hs.Add(idUnion0)
            RegistrarUnionSegmentoSpool(unionSegmento, idUnion0, clave0)
        Next

        ' Second pass: only rows with production add END metrics.
        For Each row As DataRow In dt.Rows
            If Not TieneProduccionFilaPivot(row) Then Continue For
            Dim idUnion As Integer = LeerIdUnionFila(row)
            If idUnion <= 0 OrElse Not PorcentajeEndUnionCwr.EsIdUnionContableCwr(idUnion, idsUnionContablesCwr) Then
                Continue For
            End If
            Dim codSpool As String = LeerTextoFila(row, "cod_spool")
            If codSpool = "" Then Continue For
            Dim ct As String = NormalizarCampoTaller(LeerTextoFila(row, "campo_taller"))
            Dim seg As String = IsoSegmentoFila(row, agruparPorIsometrico)
            Dim clave As String = ClaveSegmentoSpool(codSpool, ct, seg)
            ' The union is registered before any END is evaluated, so a produced union maps to its
            ' segment even when none of its END columns counts.
            RegistrarUnionSegmentoSpool(unionSegmento, idUnion, clave)

            Dim porEnd As Dictionary(Of String, MetricaEndSpool) = Nothing
            ' A segment entry is created for every produced countable row, even one that later
            ' gets no metrics; such a segment ends up released unless it has unions without
            ' production.
            If Not segExisten.TryGetValue(clave, porEnd) Then
                porEnd = New Dictionary(Of String, MetricaEndSpool)(StringComparer.OrdinalIgnoreCase)
                segExisten(clave) = porEnd
            End If

            ' UT/Rx complementary codes are skipped here and counted once per union by
            ' AcumularMetricaUtRxPorUnion. Codes whose _req column is missing from the table are
            ' skipped.
            For Each codEnd As String In codEnds
                If PorcentajeEndLiberacionConsultas.EsEndUtRxComplementario(codEnd) Then Continue For
                Dim pref As String = PorcentajeEndLiberacionConsultas.SafeCodEndCol(codEnd)
                If Not dt.Columns.Contains(pref & "_req") Then Continue For
                Dim eval As EvalObligacion = EvaluarObligacionUnionEnd(row, pref, porCodUnion, idxPortadoresBatch, agruparPorIsometrico, mapaPortadorBd)
                If Not eval.CuentaEnTotal Then Continue For
                Dim m As MetricaEndSpool = Nothing
                If Not porEnd.TryGetValue(codEnd, m) Then
                    m = New MetricaEndSpool() With {.CodEnd = codEnd}
                    porEnd(codEnd) = m
                End If
                ' Both totals rise together. Hechas rises separately for remittance and for test,
                ' depending on the evaluation.
                m.RemesaTotal += 1
                m.EnsayoTotal += 1
                If eval.RemesaSatisfecha Then m.RemesaHechas += 1
                If eval.EnsayoSatisfecho Then m.EnsayoHechos += 1
            Next
            ' Adds at most one unit per union to the grouped UT/Rx metric of the same segment.
            AcumularMetricaUtRxPorUnion(row, porEnd, porCodUnion, idxPortadoresBatch, codEnds, agruparPorIsometrico, mapaPortadorBd)
        Next

        ' Third pass turns the metric dictionaries into summaries with release flags.
        For Each kv As KeyValuePair(Of String, Dictionary(Of String, MetricaEndSpool)) In segExisten
            Dim codIso As String = Nothing
            Dim codSpool As String = Nothing
            Dim campoTaller As String = Nothing
            ParsearClaveSegmentoSpool(kv.Key, codIso, codSpool, campoTaller)

            Dim seg As New ResumenSegmentoSpool() With {
                .CodIsometrico = codIso,
                .CodSpool = codSpool,
                .CampoTaller = campoTaller
            }
            Dim hayProduccion As Boolean = False
            Dim remesasOk As Boolean = True
            Dim endsOk As Boolean = True
            Dim utRxOk As Boolean = True
            Dim tieneFilaUtRx As Boolean = False
            Dim metricasSeg As List(Of MetricaEndSpool) = kv.Value.Values.ToList()
            ' Example: RT with remittance 3/3 and test 3/3, plus UT/Rx with remittance 2/2 and
            ' test 1/2, gives remesasOk True, utRxOk False and endsOk False, so both flags end up
            ' False.
            For Each m As MetricaEndSpool In metricasSeg.OrderBy(Function(x) OrdenMetricaSpool(x.CodEnd))
                seg.Metricas.Add(m)
                If m.RemesaTotal > 0 OrElse m.EnsayoTotal > 0 Then
                    hayProduccion = True
                    If m.RemesaHechas < m.RemesaTotal Then remesasOk = False
                    If m.EnsayoHechos < m.EnsayoTotal Then endsOk = False
                    ' A grouped UT/Rx test still pending also blocks the remittance flag, not only
                    ' the END flag.
                    If String.Equals(m.CodEnd, CodEndMetricaUtRxAgrupada, StringComparison.OrdinalIgnoreCase) Then
                        tieneFilaUtRx = True
                        If m.EnsayoHechos < m.EnsayoTotal Then utRxOk = False
                    End If
                End If
            Next
            ' A segment with no counted obligations is released on both flags.
            If Not hayProduccion Then
                seg.LibRemesaCompleto = True
                seg.LibEndCompleto = True
            Else
                seg.LibRemesaCompleto = remesasOk AndAlso (Not tieneFilaUtRx OrElse utRxOk)
                seg.LibEndCompleto = endsOk
            End If
            ' Unions without production override the computed flags; ResolverColorFondoSpool also
            ' returns 0 for them.
            Dim syn As HashSet(Of Integer) = Nothing
            If uniSinProdPorSegmento.TryGetValue(kv.Key, syn) AndAlso syn IsNot Nothing Then
                seg.UnionesSinProduccion = syn.Count
            End If
            If seg.UnionesSinProduccion > 0 Then
                seg.LibRemesaCompleto = False
                seg.LibEndCompleto = False
            End If
            indice(kv.Key) = seg
        Next

        ' Segments that only have unions without production still get a summary with no metrics
        ' and both flags False.
        For Each kv As KeyValuePair(Of String, HashSet(Of Integer)) In uniSinProdPorSegmento
            If indice.ContainsKey(kv.Key) Then Continue For
            Dim codIso As String = Nothing
            Dim codSpool As String = Nothing
            Dim campoTaller As String = Nothing
            ParsearClaveSegmentoSpool(kv.Key, codIso, codSpool, campoTaller)
            indice(kv.Key) = New ResumenSegmentoSpool() With {
                .CodIsometrico = codIso,
                .CodSpool = codSpool,
                .CampoTaller = campoTaller,
                .UnionesSinProduccion = If(kv.Value Is Nothing, 0, kv.Value.Count),
                .LibRemesaCompleto = False,
                .LibEndCompleto = False
            }
        Next

        ' Publishes this table's union map for the next install or merge to pick up.
        _ultimoIndiceUnionSegmento = unionSegmento
        Return indice
    End Function

    Private Sub RegistrarUnionSegmentoSpool(unionSegmento As Dictionary(Of Integer, String),
                                            idUnion As Integer,
                                            claveSegmento As String)
        ' A later registration for the same id replaces the earlier one; a non-positive id or a
        ' blank key is ignored.
        If unionSegmento Is Nothing Then Exit Sub
        Dim ck As String = If(claveSegmento, "").Trim()
        If idUnion <= 0 OrElse ck = "" Then Exit Sub
        unionSegmento(idUnion) = ck
    End Sub

    ''' <summary>Ordena columnas END y UT/Rx en un único indicador (sin duplicar ambas columnas).</summary>
    Public Function ResolverColumnasMetricaSpool(codEnds As IList(Of String)) As List(Of String)
        ' Builds the display column list: codes trimmed, deduplicated ignoring case, and all UT/Rx
        ' complementary codes collapsed into the single "UT/Rx" column. The list is sorted by
        ' global order, then by name ignoring case.
        Dim res As New List(Of String)
        Dim tieneUt As Boolean = False
        If codEnds IsNot Nothing Then
            For Each codEnd As String In codEnds
                Dim c As String = If(codEnd, "").Trim()
                If c = "" Then Continue For
                If PorcentajeEndLiberacionConsultas.EsEndUtRxComplementario(c) Then
                    tieneUt = True
                ElseIf Not res.Any(Function(x) String.Equals(x, c, StringComparison.OrdinalIgnoreCase)) Then
                    res.Add(c)
                End If
            Next
        End If
        If tieneUt AndAlso Not res.Any(Function(x) String.Equals(x, CodEndMetricaUtRxAgrupada, StringComparison.OrdinalIgnoreCase)) Then
            res.Add(CodEndMetricaUtRxAgrupada)
        End If
        res.Sort(Function(a As String, b As String)
                     Dim oa As Integer = OrdenMetricaSpool(a)
                     Dim ob As Integer = OrdenMetricaSpool(b)
                     If oa <> ob Then Return oa.CompareTo(ob)
                     Return String.Compare(a, b, StringComparison.OrdinalIgnoreCase)
                 End Function)
        Return res
    End Function

    ''' <summary>
    ''' The grouped column takes the position that "UT" has in the global order.
    ''' </summary>
    Private Function OrdenMetricaSpool(codEnd As String) As Integer
        If String.Equals(If(codEnd, "").Trim(), CodEndMetricaUtRxAgrupada, StringComparison.OrdinalIgnoreCase) Then
            Return PorcentajeEndLiberacionConsultas.IndiceOrdenGlobalCodEnd("UT")
        End If
        Return PorcentajeEndLiberacionConsultas.IndiceOrdenGlobalCodEnd(codEnd)
    End Function

    ''' <summary>Acumula la métrica agrupada UT/Rx: en muchos asuntos solo hay un END por portador,
    ''' no dos filas UT y Rx separadas.</summary>
    Private Sub AcumularMetricaUtRxPorUnion(row As DataRow,
                                            porEnd As Dictionary(Of String, MetricaEndSpool),
                                            porCodUnion As Dictionary(Of String, DataRow),
                                            idxPortadoresBatch As Dictionary(Of String, DataRow),
                                            codEnds As IList(Of String),
                                            ByVal agruparPorIsometrico As Boolean,
                                            Optional ByVal mapaPortadorBd As Dictionary(Of String, PorcentajeEndLiberacionConsultas.PortadorBatchAsuntoInfo) = Nothing)
        ' For one union, any complementary code that counts adds exactly one unit to the UT/Rx
        ' metric. A part is satisfied if any of those codes satisfies it. Example: UT counts with
        ' only the remittance satisfied and Rx counts with only the test satisfied; the result is
        ' one unit with both Hechas raised.
        If row Is Nothing OrElse codEnds Is Nothing OrElse codEnds.Count = 0 Then Exit Sub

        Dim tieneObligacion As Boolean = False
        Dim remesaOk As Boolean = False
        Dim ensayoOk As Boolean = False

        For Each codEnd As String In codEnds
            If Not PorcentajeEndLiberacionConsultas.EsEndUtRxComplementario(codEnd) Then Continue For
            Dim pref As String = PorcentajeEndLiberacionConsultas.SafeCodEndCol(codEnd)
            If Not row.Table.Columns.Contains(pref & "_req") Then Continue For
            Dim eval As EvalObligacion = EvaluarObligacionUnionEnd(row, pref, porCodUnion, idxPortadoresBatch, agruparPorIsometrico, mapaPortadorBd)
            If Not eval.CuentaEnTotal Then Continue For
            tieneObligacion = True
            If eval.RemesaSatisfecha Then remesaOk = True
            If eval.EnsayoSatisfecho Then ensayoOk = True
        Next

        ' Unions with no counting complementary code leave the grouped metric untouched, so it is
        ' not created for them.
        If Not tieneObligacion Then Exit Sub

        Dim m As MetricaEndSpool = Nothing
        If Not porEnd.TryGetValue(CodEndMetricaUtRxAgrupada, m) Then
            m = New MetricaEndSpool() With {.CodEnd = CodEndMetricaUtRxAgrupada}
            porEnd(CodEndMetricaUtRxAgrupada) = m
        End If
        m.RemesaTotal += 1
        m.EnsayoTotal += 1
        If remesaOk Then m.RemesaHechas += 1
        If ensayoOk Then m.EnsayoHechos += 1
    End Sub

    Private Function ClavePortadorBatchSegmento(codSpool As String, campoTaller As String,
                                                pref As String, batch As String,
                                                Optional ByVal codIsometrico As String = Nothing) As String
        ' The per-END carrier key is the segment key followed by "|pref|batch".
        Return ClaveSegmentoSpool(codSpool, campoTaller, codIsometrico) & "|" & pref & "|" & batch
    End Function

    ''' <summary>Indexa las filas portadoras (rol activo o cumplido) de cada batch END por segmento y globalmente.</summary>
    Private Function ConstruirIndicePortadoresBatchActivos(dt As DataTable, codEnds As IList(Of String),
                                                           ByVal agruparPorIsometrico As Boolean) As Dictionary(Of String, DataRow)
        ' Registers carrier rows (produced, role "activo" or "cumplido", non-empty batch) under
        ' four keys: segment plus END, segment UT/Rx group, global END and global UT/Rx group. The
        ' group keys are filled from every END column, not only UT/Rx ones.
        Dim indice As New Dictionary(Of String, DataRow)(StringComparer.OrdinalIgnoreCase)
        If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse codEnds Is Nothing OrElse codEnds.Count = 0 Then Return indice

        For Each row As DataRow In dt.Rows
            If Not TieneProduccionFilaPivot(row) Then Continue For
            Dim cs As String = LeerTextoFila(row, "cod_spool")
            Dim ct As String = NormalizarCampoTaller(LeerTextoFila(row, "campo_taller"))
            Dim seg As String = IsoSegmentoFila(row, agruparPorIsometrico)
            For Each codEnd As String In codEnds
                Dim pref As String = PorcentajeEndLiberacionConsultas.SafeCodEndCol(codEnd)
                If Not dt.Columns.Contains(pref & "_batch") Then Continue For
                Dim rol As String = LeerTextoFila(row, pref & "_rol_muestreo")
                ' The role is compared as read, trimmed but with its case unchanged.
                If rol <> "activo" AndAlso rol <> "cumplido" Then Continue For
                Dim batch As String = LeerTextoFila(row, pref & "_batch")
                If batch = "" Then Continue For
                Dim claveSeg As String = ClavePortadorBatchSegmento(cs, ct, pref, batch, seg)
                RegistrarPortadorBatchIndice(indice, claveSeg, row, pref, rol)
                Dim claveUtRx As String = ClavePortadorBatchGrupoUtRx(cs, ct, batch, seg)
                RegistrarPortadorBatchIndice(indice, claveUtRx, row, pref, rol)
                RegistrarPortadorBatchIndice(indice, ClavePortadorBatchGlobal(pref, batch), row, pref, rol)
                RegistrarPortadorBatchIndice(indice, ClavePortadorBatchGlobalUtRx(batch), row, pref, rol)
            Next
        Next

        Return indice
    End Function

    ''' <summary>
    ''' Portadores UT/Rx generan sus END del mismo batch con nomenclaturas distintas.
    ''' Se indexa por spool/segmento sin preferencia END.
    ''' </summary>
    Private Function ClavePortadorBatchGrupoUtRx(codSpool As String, campoTaller As String,
                                                 batch As String,
                                                 Optional ByVal codIsometrico As String = Nothing) As String
        ' Group key shared by every END of the same batch within a segment, regardless of the END
        ' column.
        Return ClaveSegmentoSpool(codSpool, campoTaller, codIsometrico) & "|UTRX|" & batch
    End Function

    Private Function ClavePortadorBatchGlobal(pref As String, batch As String) As String
        ' Global keys start with "BATCH|" and put the batch before the END prefix.
        Return "BATCH|" & If(batch, "").Trim() & "|" & If(pref, "").Trim()
    End Function

    ''' <summary>Clave global del grupo UT/Rx por batch.</summary>
    Private Function ClavePortadorBatchGlobalUtRx(batch As String) As String
        Return "BATCH|UTRX|" & If(batch, "").Trim()
    End Function

    ''' <summary>
    ''' Una unión cuenta como obligación END si tiene porcentaje o marca END.
    ''' </summary>
    Private Function EvaluarObligacionUnionEnd(row As DataRow, pref As String,
                                               porCodUnion As Dictionary(Of String, DataRow),
                                               idxPortadoresBatch As Dictionary(Of String, DataRow),
                                               ByVal agruparPorIsometrico As Boolean,
                                               Optional ByVal mapaPortadorBd As Dictionary(Of String, PorcentajeEndLiberacionConsultas.PortadorBatchAsuntoInfo) = Nothing) As EvalObligacion
        ' Decides, for one union and one END column, whether it counts toward the totals and
        ' whether its remittance and test are satisfied. Any early return of n means the union
        ' does not count.
        Dim n As New EvalObligacion()
        If row Is Nothing OrElse row.Table Is Nothing OrElse String.IsNullOrWhiteSpace(pref) Then Return n

        Dim dtTabla As DataTable = row.Table
        ' When the _aplica_ut_rx column is absent or null, the END applies; otherwise only the
        ' value 1 means it applies.
        Dim aplicaSolDes As Boolean = True
        If dtTabla.Columns.Contains(pref & "_aplica_ut_rx") AndAlso Not row.IsNull(pref & "_aplica_ut_rx") Then
            aplicaSolDes = (Convert.ToInt32(row(pref & "_aplica_ut_rx"), Globalization.CultureInfo.InvariantCulture) = 1)
        End If

        ' These four roles mark a row that takes part in a sampling batch group.
        Dim rol As String = LeerTextoFila(row, pref & "_rol_muestreo").ToLowerInvariant()
        Dim rowMismoGrupoBatch As Boolean =
            rol = "cubierto" OrElse rol = "consolidado" OrElse rol = "cumplido" OrElse rol = "activo"
        ' An exclusive UT/Rx END that does not apply is dropped unless the row belongs to a batch
        ' group.
        If PorcentajeEndLiberacionConsultas.EndUsaExclusionMutuaUtRx(pref) AndAlso
           Not aplicaSolDes AndAlso Not rowMismoGrupoBatch Then
            Return n
        End If

        ' The union must carry a percentage or a mark for this END to count at all.
        If Not PorcentajeEndLiberacionConsultas.FilaPivotTienePorcentajeEnd(row, pref) AndAlso
           Not PorcentajeEndLiberacionConsultas.FilaPivotMarcadaEnd(row, pref) Then
            Return n
        End If

        ' For a "cumplido" row, the group checks see the row's own role and return True, so it
        ' always counts as fully satisfied.
        If rol = "cumplido" Then
            Return New EvalObligacion() With {
                .CuentaEnTotal = True,
                .RemesaSatisfecha = FilaPivotRemesaGrupoSatisfecho(row, pref),
                .EnsayoSatisfecho = FilaPivotEnsayoGrupoSatisfecho(row, pref)
            }
        End If

        Dim rowParaEvaluar As DataRow = row
        ' Covered rows take their status from a carrier. The carrier is first looked up by the
        ' union code in the estado text; if that fails or the batch differs, the batch index is
        ' used, and a carrier whose batch does not match is dropped.
        If rol = "cubierto" OrElse rol = "consolidado" Then
            Dim codUnionPortador As String = ExtraerCodUnionPortador(row, pref)
            Dim portador As DataRow = ResolverFilaPortadorMuestreo(codUnionPortador, porCodUnion)
            If portador Is Nothing OrElse Not PortadorCoincideBatchFila(row, portador, pref) Then
                Dim portadorBatch As DataRow = BuscarPortadorBatchMismoSegmento(row, pref, idxPortadoresBatch, agruparPorIsometrico)
                If portadorBatch IsNot Nothing Then
                    portador = portadorBatch
                ElseIf portador IsNot Nothing AndAlso Not PortadorCoincideBatchFila(row, portador, pref) Then
                    portador = Nothing
                End If
            End If

            ' With no carrier left, both checks are False and only the database fallback below can
            ' satisfy them.
            Dim remesaGrupoOk As Boolean = FilaPivotRemesaGrupoSatisfecho(portador, pref, row)
            Dim ensayoGrupoOk As Boolean = FilaPivotEnsayoGrupoSatisfecho(portador, pref, row)

            ' The database record can only upgrade the flags and is ignored when its report was
            ' rejected. A record that only has a remittance satisfies the remittance but not the
            ' test.
            If Not remesaGrupoOk OrElse Not ensayoGrupoOk Then
                If mapaPortadorBd IsNot Nothing Then
                    Dim infoBd = BuscarPortadorBatchBd(mapaPortadorBd, row, pref)
                    If infoBd IsNot Nothing AndAlso Not infoBd.InformeRechazado Then
                        If Not remesaGrupoOk AndAlso (infoBd.TieneRemesa OrElse infoBd.TieneInforme OrElse infoBd.Liberado OrElse infoBd.OkSinInforme) Then
                            remesaGrupoOk = True
                        End If
                        If Not ensayoGrupoOk AndAlso (infoBd.TieneInforme OrElse infoBd.Liberado OrElse infoBd.OkSinInforme) Then
                            ensayoGrupoOk = True
                        End If
                    End If
                End If
            End If
            ' Covered and consolidated rows always count, whether or not a carrier was found.
            Return New EvalObligacion() With {
                .CuentaEnTotal = True,
                .RemesaSatisfecha = remesaGrupoOk,
                .EnsayoSatisfecho = ensayoGrupoOk
            }
        End If

        ' Rows that are not "activo" count only with a positive _req value; "activo" rows count
        ' without checking _req.
        If rol <> "activo" Then
            Dim reqExp As Integer = 0
            If dtTabla.Columns.Contains(pref & "_req") AndAlso Not row.IsNull(pref & "_req") Then
                reqExp = Convert.ToInt32(row(pref & "_req"), Globalization.CultureInfo.InvariantCulture)
            End If
            If reqExp <= 0 Then Return n
        End If

        ' A rejected state still counts toward the totals but satisfies neither part, which keeps
        ' the segment from being released.
        Dim estadoCodUnion As String = LeerTextoFila(rowParaEvaluar, pref & "_estado_cod").ToLowerInvariant()
        If EstadoBloqueaLiberacionSpool(estadoCodUnion) Then
            Return New EvalObligacion() With {
                .CuentaEnTotal = True,
                .RemesaSatisfecha = False,
                .EnsayoSatisfecho = False
            }
        End If

        ' Otherwise the remittance comes from the row's remittance column or state, and the test
        ' comes from the state alone.
        Return New EvalObligacion() With {
            .CuentaEnTotal = True,
            .RemesaSatisfecha = FilaPivotSatisfaceRemesaSpool(rowParaEvaluar, pref),
            .EnsayoSatisfecho = EstadoSatisfaceEnsayoSpool(estadoCodUnion)
        }
    End Function

    ''' <summary>
    ''' With a blank batch on the origin row, any carrier is accepted. Otherwise the carrier must
    ''' hold the same batch with role "activo" or "cumplido" under this END column or, for exclusive
    ''' UT/Rx ENDs, under another of UT, Rx, RxATT and RxDTT.
    ''' </summary>
    Private Function PortadorCoincideBatchFila(rowOrigen As DataRow, rowPortador As DataRow, pref As String) As Boolean
        If rowPortador Is Nothing Then Return False
        Dim batch As String = LeerTextoFila(rowOrigen, pref & "_batch")
        If batch = "" Then Return True
        If FilaEsPortadorBatchPref(rowPortador, pref, batch) Then Return True
        If PorcentajeEndLiberacionConsultas.EndUsaExclusionMutuaUtRx(pref) Then
            For Each alt In New String() {"UT", "Rx", "RxATT", "RxDTT"}
                Dim p As String = PorcentajeEndLiberacionConsultas.SafeCodEndCol(alt)
                If String.Equals(p, pref, StringComparison.OrdinalIgnoreCase) Then Continue For
                If FilaEsPortadorBatchPref(rowPortador, p, batch) Then Return True
            Next
        End If
        Return False
    End Function

    Private Function FilaEsPortadorBatchPref(row As DataRow, pref As String, batch As String) As Boolean
        ' The batch is compared ignoring case and the role is lowercased before it is checked.
        If Not String.Equals(LeerTextoFila(row, pref & "_batch"), batch, StringComparison.OrdinalIgnoreCase) Then Return False
        Dim rol As String = LeerTextoFila(row, pref & "_rol_muestreo").ToLowerInvariant()
        Return rol = "activo" OrElse rol = "cumplido"
    End Function

    Private Function BuscarPortadorBatchMismoSegmento(row As DataRow, pref As String,
                                                      idxPortadoresBatch As Dictionary(Of String, DataRow),
                                                      ByVal agruparPorIsometrico As Boolean) As DataRow
        ' Lookup order: segment UT/Rx group, segment plus END, global UT/Rx group, global END,
        ' then the segment with the other UT/Rx columns. Each key holds one row, so a hit that is
        ' the row itself falls through to the next key.
        If row Is Nothing OrElse idxPortadoresBatch Is Nothing OrElse idxPortadoresBatch.Count = 0 Then Return Nothing

        Dim batch As String = LeerTextoFila(row, pref & "_batch")
        If batch = "" Then Return Nothing

        Dim cs As String = LeerTextoFila(row, "cod_spool")
        Dim ct As String = NormalizarCampoTaller(LeerTextoFila(row, "campo_taller"))
        Dim seg As String = IsoSegmentoFila(row, agruparPorIsometrico)

        Dim portadorUtRx As DataRow = Nothing
        If idxPortadoresBatch.TryGetValue(ClavePortadorBatchGrupoUtRx(cs, ct, batch, seg), portadorUtRx) AndAlso Not ReferenceEquals(portadorUtRx, row) Then
            Return portadorUtRx
        End If

        Dim clave As String = ClavePortadorBatchSegmento(cs, ct, pref, batch, seg)
        Dim portador As DataRow = Nothing
        If idxPortadoresBatch.TryGetValue(clave, portador) AndAlso Not ReferenceEquals(portador, row) Then
            Return portador
        End If

        If idxPortadoresBatch.TryGetValue(ClavePortadorBatchGlobalUtRx(batch), portador) AndAlso Not ReferenceEquals(portador, row) Then
            Return portador
        End If

        If idxPortadoresBatch.TryGetValue(ClavePortadorBatchGlobal(pref, batch), portador) AndAlso Not ReferenceEquals(portador, row) Then
            Return portador
        End If

        If PorcentajeEndLiberacionConsultas.EndUsaExclusionMutuaUtRx(pref) Then
            For Each alt In New String() {"UT", "Rx", "RxATT", "RxDTT"}
                Dim p As String = PorcentajeEndLiberacionConsultas.SafeCodEndCol(alt)
                If String.Equals(p, pref, StringComparison.OrdinalIgnoreCase) Then Continue For
                clave = ClavePortadorBatchSegmento(cs, ct, p, batch, seg)
                If idxPortadoresBatch.TryGetValue(clave, portador) AndAlso Not ReferenceEquals(portador, row) Then
                    Return portador
                End If
            Next
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Resuelve el histórico END en BD para la fila swap UT/Rx.
    ''' El portador puede estar en otro isométrico o batch dentro del mismo asunto.
    ''' </summary>
    Private Function BuscarPortadorBatchBd(mapaPortadorBd As Dictionary(Of String, PorcentajeEndLiberacionConsultas.PortadorBatchAsuntoInfo),
                                           row As DataRow, pref As String) _
        As PorcentajeEndLiberacionConsultas.PortadorBatchAsuntoInfo
        ' First tries "batch|pref", then, for complementary UT/Rx ENDs only, "batch|UTRX". Without
        ' a batch on the row there is no lookup.
        If mapaPortadorBd Is Nothing OrElse mapaPortadorBd.Count = 0 OrElse row Is Nothing Then Return Nothing

        Dim batch As String = LeerTextoFila(row, pref & "_batch")
        If batch = "" Then Return Nothing

        Dim info As PorcentajeEndLiberacionConsultas.PortadorBatchAsuntoInfo = Nothing

        ' Primera búsqueda: mismo pref exacto en el batch.
        ' Esto resuelve el caso en que el portador está en otro isométrico dentro del mismo asunto
        ' pero comparte el mismo batch.
        Dim claveExacta As String = batch & "|" & pref
        If mapaPortadorBd.TryGetValue(claveExacta, info) Then Return info

        ' Segunda búsqueda (UT/Rx): clave genérica batch|UTRX para todos los swaps UT/Rx,
        ' cuando el portador tiene otra nomenclatura END en el mismo batch.
        If PorcentajeEndLiberacionConsultas.EsEndUtRxComplementario(pref) Then
            Dim claveGenerica As String = batch & "|UTRX"
            If mapaPortadorBd.TryGetValue(claveGenerica, info) Then Return info
        End If

        Return Nothing
    End Function

    Private Function ResolverFilaPortadorMuestreo(portadorCod As String,
                                                  porCodUnion As Dictionary(Of String, DataRow)) As DataRow
        Dim cod As String = If(portadorCod, "").Trim()
        ' Resolves the carrier code written in a row's estado text to a row of the same table.
        If cod = "" OrElse porCodUnion Is Nothing OrElse porCodUnion.Count = 0 Then Return Nothing

        Dim portador As DataRow = Nothing
        If porCodUnion.TryGetValue(cod, portador) Then Return portador

        ' Fallback suffix match, taking the first match in enumeration order. Example: code "12"
        ' matches key "SP1-12" or "SP1_12" but not "SP1-112".
        For Each kv As KeyValuePair(Of String, DataRow) In porCodUnion
            If String.Equals(kv.Key, cod, StringComparison.OrdinalIgnoreCase) Then Return kv.Value
            If kv.Key.EndsWith("-" & cod, StringComparison.OrdinalIgnoreCase) OrElse
               kv.Key.EndsWith("_" & cod, StringComparison.OrdinalIgnoreCase) Then
                Return kv.Value
            End If
        Next

        Return Nothing
    End Function

    Private Function ResolverEstadoCodPortadorMuestreo(portador As DataRow, prefSolicitado As String,
                                                       rowOrigen As DataRow) As String
        ' Fallback chain: the requested column's state, then (for complementary UT/Rx only) Rx,
        ' UT, RxATT and RxDTT in that order, then the column named in end_ut_rx_efectivo on the
        ' carrier or the origin row, with Rx as the default.
        If portador Is Nothing Then Return ""
        Dim ec As String = LeerTextoFila(portador, prefSolicitado & "_estado_cod")
        If ec <> "" Then Return ec
        If Not PorcentajeEndLiberacionConsultas.EsEndUtRxComplementario(prefSolicitado) Then
            Return ""
        End If
        For Each alt In New String() {"Rx", "UT", "RxATT", "RxDTT"}
            Dim p As String = PorcentajeEndLiberacionConsultas.SafeCodEndCol(alt)
            If String.Equals(p, prefSolicitado, StringComparison.OrdinalIgnoreCase) Then Continue For
            ec = LeerTextoFila(portador, p & "_estado_cod")
            If ec <> "" Then Return ec
        Next
        Dim prefEfec As String = LeerTextoFila(portador, "end_ut_rx_efectivo")
        If prefEfec = "" AndAlso rowOrigen IsNot Nothing Then prefEfec = LeerTextoFila(rowOrigen, "end_ut_rx_efectivo")
        Dim pc As String = PorcentajeEndLiberacionConsultas.SafeCodEndCol(If(prefEfec = "", "Rx", prefEfec))
        Return LeerTextoFila(portador, pc & "_estado_cod")
    End Function

    Private Function ExtraerCodUnionPortador(row As DataRow, pref As String) As String
        ' The carrier's union code is taken out of this END's estado text by the consultas helper.
        Return PorcentajeEndLiberacionConsultas.ExtraerUnionPortadorDesdeEstadoMuestreo(
            LeerTextoFila(row, pref & "_estado"))
    End Function

    Private Sub RegistrarPortadorBatchIndice(indice As Dictionary(Of String, DataRow),
                                             clave As String, row As DataRow,
                                             pref As String, rolNuevo As String)
        ' The last writer wins, except that a new "activo" row never replaces an existing row
        ' whose role is "cumplido". That role is read under the END column being registered now.
        If indice Is Nothing OrElse clave = "" OrElse row Is Nothing Then Return
        Dim existente As DataRow = Nothing
        If Not indice.TryGetValue(clave, existente) OrElse existente Is Nothing OrElse
           LeerTextoFila(existente, pref & "_rol_muestreo") <> "cumplido" OrElse rolNuevo <> "activo" Then
            indice(clave) = row
        End If
    End Sub

    Private Function FilaPivotRemesaGrupoSatisfecho(row As DataRow, pref As String,
                                                    Optional ByVal rowOrigen As DataRow = Nothing) As Boolean
        ' A "cumplido" carrier satisfies the whole group, so its own remittance columns are not
        ' checked.
        If FilaPivotGrupoPortadorCumplido(row, pref) Then Return True
        Return FilaPivotSatisfaceRemesaSpool(row, pref, rowOrigen)
    End Function

    Private Function FilaPivotEnsayoGrupoSatisfecho(row As DataRow, pref As String,
                                                    Optional ByVal rowOrigen As DataRow = Nothing) As Boolean
        ' For the test, only the state code matters, resolved through the carrier fallback chain.
        If FilaPivotGrupoPortadorCumplido(row, pref) Then Return True
        Return EstadoSatisfaceEnsayoSpool(ResolverEstadoCodPortadorMuestreo(row, pref, rowOrigen))
    End Function

    Private Function FilaPivotGrupoPortadorCumplido(row As DataRow, pref As String) As Boolean
        If row Is Nothing Then Return False
        Return String.Equals(LeerTextoFila(row, pref & "_rol_muestreo"), "cumplido", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function FilaPivotSatisfaceRemesaSpool(row As DataRow, pref As String,
                                                   Optional ByVal rowOrigen As DataRow = Nothing) As Boolean
        ' A rejected state (own, or the origin's when own is blank) blocks first. Next, a visible
        ' remittance in this column or, for exclusive UT/Rx ENDs, in the other UT/Rx columns is
        ' enough. Finally the state is checked against the accepted remittance states.
        If row Is Nothing Then Return False
        Dim estadoCodEfec As String = LeerTextoFila(row, pref & "_estado_cod")
        If estadoCodEfec = "" AndAlso rowOrigen IsNot Nothing Then
            estadoCodEfec = LeerTextoFila(rowOrigen, pref & "_estado_cod")
        End If
        If EstadoBloqueaLiberacionSpool(estadoCodEfec) Then Return False
        If FilaPivotTieneRemesaVisible(row, pref) Then Return True
        If PorcentajeEndLiberacionConsultas.EndUsaExclusionMutuaUtRx(pref) Then
            For Each alt In New String() {"Rx", "UT", "RxATT", "RxDTT"}
                Dim p As String = PorcentajeEndLiberacionConsultas.SafeCodEndCol(alt)
                If String.Equals(p, pref, StringComparison.OrdinalIgnoreCase) Then Continue For
                If FilaPivotTieneRemesaVisible(row, p) Then Return True
            Next
        End If
        Dim estadoCodRemesa As String = LeerTextoFila(row, pref & "_estado_cod")
        If estadoCodRemesa = "" AndAlso rowOrigen IsNot Nothing Then
            estadoCodRemesa = ResolverEstadoCodPortadorMuestreo(row, pref, rowOrigen)
        End If
        Return EstadoSatisfaceRemesaSpool(estadoCodRemesa)
    End Function

    Private Function FilaPivotTieneRemesaVisible(row As DataRow, pref As String) As Boolean
        ' A blank value or "0" in the _remesa column means no visible remittance.
        If row Is Nothing OrElse String.IsNullOrWhiteSpace(pref) Then Return False
        Dim colR As String = pref & "_remesa"
        If Not row.Table.Columns.Contains(colR) OrElse row.IsNull(colR) Then Return False
        Dim [rem] As String = Convert.ToString(row(colR), Globalization.CultureInfo.InvariantCulture).Trim()
        Return [rem] <> "" AndAlso [rem] <> "0"
    End Function

    Private Function EstadoBloqueaLiberacionSpool(estadoCod As String) As Boolean
        Dim ec As String = If(estadoCod, "").Trim().ToLowerInvariant()
        ' These two states block release; callers lowercase and trim before comparing.
        Return ec = "informe_rechazado" OrElse ec = "rechazado"
    End Function

    Private Function EstadoSatisfaceRemesaSpool(estadoCod As String) As Boolean
        ' The accepted remittance states include "remesa" itself, while EstadoSatisfaceEnsayoSpool
        ' does not. A union in "remesa" state therefore counts for remittance but not for the
        ' test.
        If EstadoBloqueaLiberacionSpool(estadoCod) Then
            Return False
        End If
        Dim ec As String = If(estadoCod, "").Trim().ToLowerInvariant()
        Return ec = "remesa" OrElse ec = "informe" OrElse
               ec = "liberado" OrElse ec = "ok_sin_informe"
    End Function

    Private Function EstadoSatisfaceEnsayoSpool(estadoCod As String) As Boolean
        If EstadoBloqueaLiberacionSpool(estadoCod) Then
            Return False
        End If
        Dim ec As String = If(estadoCod, "").Trim().ToLowerInvariant()
        Return ec = "ok_sin_informe" OrElse ec = "informe" OrElse ec = "liberado"
    End Function

    Private Function BuscarResumenSegmentoSpool(codSpool As String, campoTaller As String,
                                                Optional codIsometrico As String = Nothing,
                                                Optional ByVal idUnion As Integer = 0) As ResumenSegmentoSpool
        ' Lookup order: the union-id map, then the exact key with the isometric, then any key with
        ' that isometric prefix and the spool and field suffix, or the "(sin iso)" key when no
        ' isometric is given. After that it tries the two-part key and finally a unique match
        ' across isometrics.
        If _indiceSegmentos Is Nothing Then Return Nothing
        Dim cod As String = If(codSpool, "").Trim()
        If cod = "" Then Return Nothing
        Dim ct As String = NormalizarCampoTaller(campoTaller)
        Dim iso As String = If(codIsometrico, "").Trim()

        ' Preferir clave del asunto enumerado (incluye isometrico).
        If idUnion > 0 AndAlso _indiceUnionSegmento IsNot Nothing Then
            Dim claveDesdeUnion As String = Nothing
            ' A mapped key that is not in the index falls through to the key-based lookups.
            If _indiceUnionSegmento.TryGetValue(idUnion, claveDesdeUnion) Then
                If claveDesdeUnion <> "" Then
                    Dim segmentoDesdeUnion As ResumenSegmentoSpool = Nothing
                    If _indiceSegmentos.TryGetValue(claveDesdeUnion, segmentoDesdeUnion) Then Return segmentoDesdeUnion
                End If
            End If
        End If

        If iso <> "" Then
            Dim clave As String = ClaveSegmentoSpool(cod, ct, iso)
            Dim s As ResumenSegmentoSpool = Nothing
            If _indiceSegmentos.TryGetValue(clave, s) Then Return s
            Dim prefIso As String = iso & "|"
            Dim sufijo As String = "|" & cod & "|" & ct
            ' Preferir una coincidencia (modo "agrupar por isométrico"): varios isométricos comparten el mismo código de spool.
            Dim sExacto As ResumenSegmentoSpool = Nothing
            For Each kv As KeyValuePair(Of String, ResumenSegmentoSpool) In _indiceSegmentos
                ' The first matching key in enumeration order is taken.
                If kv.Key.StartsWith(prefIso, StringComparison.OrdinalIgnoreCase) AndAlso
                        kv.Key.EndsWith(sufijo, StringComparison.OrdinalIgnoreCase) Then
                    sExacto = kv.Value
                    Exit For
                End If
            Next
            If sExacto IsNot Nothing Then Return sExacto
        Else
            ' Unión sin isométrico cargado: clave placeholder.
            Dim claveSinIso As String = ClaveSegmentoSpool(cod, ct, "(sin iso)")
            Dim sin As ResumenSegmentoSpool = Nothing
            If _indiceSegmentos.TryGetValue(claveSinIso, sin) Then Return sin
        End If
        Dim claveSolo As String = ClaveSegmentoSpool(cod, ct, Nothing)
        Dim solo As ResumenSegmentoSpool = Nothing
        If _indiceSegmentos.TryGetValue(claveSolo, solo) Then Return solo
        Dim sufijoSolo As String = "|" & cod & "|" & ct
        Dim coincidencia As ResumenSegmentoSpool = Nothing
        ' Example: keys "ISO-1|S1|Taller" and "ISO-2|S1|Taller" for S1 and Taller are ambiguous,
        ' so the result is Nothing; with only one of them, that summary is returned.
        For Each kv As KeyValuePair(Of String, ResumenSegmentoSpool) In _indiceSegmentos
            If kv.Key.EndsWith(sufijoSolo, StringComparison.OrdinalIgnoreCase) Then
                If coincidencia IsNot Nothing Then
                    ' Ambiguo por isometrico: no elegir al azar.
                    Return Nothing
                End If
                coincidencia = kv.Value
            End If
        Next
        Return coincidencia
    End Function

    Public Function ResolverColorFondoSpool(codSpool As String, campoTaller As String, tieneProduccion As Boolean,
                                            Optional codIsometrico As String = Nothing,
                                            Optional ByVal idUnion As Integer = 0) As Integer
        ' Returns 0 when the caller reports no production, no index is installed, no segment is
        ' found or unions are still pending. Full END wins over remittance only. Example:
        ' LibEndCompleto False with LibRemesaCompleto True returns 1.
        If Not tieneProduccion Then Return 0
        If _indiceSegmentos Is Nothing OrElse _indiceSegmentos.Count = 0 Then Return 0
        Dim segmento = BuscarResumenSegmentoSpool(codSpool, campoTaller, codIsometrico, idUnion)
        If segmento Is Nothing Then Return 0
        If segmento.UnionesSinProduccion > 0 Then Return 0
        If segmento.LibEndCompleto Then Return ColorFondoSpoolEnd
        If segmento.LibRemesaCompleto Then Return ColorFondoSpoolRemesa
        Return 0
    End Function

    ''' <summary>Obtiene el resumen del segmento para consultar propiedades (isométrico, spool, totales).</summary>
    Public Function TryObtenerResumenSegmentoSpool(codSpool As String, campoTaller As String,
                                                   Optional codIsometrico As String = Nothing,
                                                   Optional ByVal idUnion As Integer = 0) As ResumenSegmentoSpool
        Return BuscarResumenSegmentoSpool(codSpool, campoTaller, codIsometrico, idUnion)
    End Function

    Public Function ConstruirTooltipSpool(codSpool As String, campoTaller As String,
                                          Optional codIsometrico As String = Nothing,
                                          Optional ByVal idUnion As Integer = 0) As String
        ' Output is a header line, an optional pending line, and then either a released message or
        ' a fixed-width table with Remesas and Ensayos rows shown as hechas/total.
        If _indiceSegmentos Is Nothing Then Return ""
        Dim segmento = BuscarResumenSegmentoSpool(codSpool, campoTaller, codIsometrico, idUnion)
        If segmento Is Nothing Then Return ""

        Dim sb As New StringBuilder()
        sb.AppendLine("Spool " & segmento.CodSpool & " · " & segmento.CampoTaller)
        If segmento.UnionesSinProduccion > 0 Then
            sb.AppendLine("Pendiente: uniones sin producción (" & segmento.UnionesSinProduccion.ToString(Globalization.CultureInfo.InvariantCulture) & ").")
        End If
        ' Pending unions suppress the "liberado" message, because such a segment is not released.
        If segmento.Metricas Is Nothing OrElse segmento.Metricas.Count = 0 Then
            If segmento.UnionesSinProduccion > 0 Then
                Return sb.ToString().TrimEnd()
            End If
            Return sb.ToString().TrimEnd() & vbCrLf & "Sin obligaciones END (liberado)."
        End If

        Dim conTotales = segmento.Metricas.Where(Function(m) m.RemesaTotal > 0 OrElse m.EnsayoTotal > 0).ToList()
        If conTotales.Count = 0 Then
            If segmento.UnionesSinProduccion > 0 Then
                Return sb.ToString().TrimEnd()
            End If
            Return sb.ToString().TrimEnd() & vbCrLf & "Sin obligaciones END (liberado)."
        End If
        sb.AppendLine()

        ' Each column is max(4, code length) wide plus one space. Example: "RT" takes 5 characters
        ' and "UT/Rx" takes 6, after a 10-character row label.
        Dim anchos As List(Of Integer) = conTotales.Select(Function(m) Math.Max(4, If(m.CodEnd, "").Trim().Length)).ToList()
        sb.Append(("").PadRight(10))
        For i As Integer = 0 To conTotales.Count - 1
            sb.Append(conTotales(i).CodEnd.PadLeft(anchos(i) + 1))
        Next
        sb.AppendLine()

        sb.Append(("Remesas").PadRight(10))
        For i As Integer = 0 To conTotales.Count - 1
            Dim m = conTotales(i)
            Dim remTxt As String = m.RemesaHechas.ToString(Globalization.CultureInfo.InvariantCulture) & "/" & m.RemesaTotal.ToString(Globalization.CultureInfo.InvariantCulture)
            sb.Append(remTxt.PadLeft(anchos(i) + 1))
        Next
        If segmento.LibRemesaCompleto Then sb.Append("  [pintura/remesas OK]")
        sb.AppendLine()

        sb.Append(("Ensayos").PadRight(10))
        For i As Integer = 0 To conTotales.Count - 1
            Dim m = conTotales(i)
            Dim ensTxt As String = m.EnsayoHechos.ToString(Globalization.CultureInfo.InvariantCulture) & "/" & m.EnsayoTotal.ToString(Globalization.CultureInfo.InvariantCulture)
            sb.Append(ensTxt.PadLeft(anchos(i) + 1))
        Next
        If segmento.LibEndCompleto Then
            sb.Append("  [END OK]")
        End If

        ' TrimEnd drops the trailing line break, so callers get no empty last line.
        Return sb.ToString().TrimEnd()
    End Function

    Private Function LeerTextoFila(row As DataRow, col As String) As String
        ' Returns "" for a missing row, table or column and for DBNull; other values become
        ' trimmed invariant text with their case unchanged.
        If row Is Nothing OrElse row.Table Is Nothing OrElse Not row.Table.Columns.Contains(col) Then Return ""
        If row.IsNull(col) Then Return ""
        Return Convert.ToString(row(col), Globalization.CultureInfo.InvariantCulture).Trim()
    End Function

    Private Function LeerIdUnionFila(row As DataRow) As Integer
        ' Returns 0 for a missing column, null or unconvertible value; callers treat 0 or less as
        ' a row without a usable union.
        If row Is Nothing OrElse row.Table Is Nothing OrElse Not row.Table.Columns.Contains("id_union") Then Return 0
        If row.IsNull("id_union") Then Return 0
        Try
            Return Convert.ToInt32(row("id_union"), Globalization.CultureInfo.InvariantCulture)
        Catch
            Return 0
        End Try
    End Function
End Module
