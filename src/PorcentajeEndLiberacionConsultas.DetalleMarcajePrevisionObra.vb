' Loads the END marking detail and the site forecast for an asunto, plus small lookups: a batch
' release summary, the END types in use, isometric codes and union ids by isometric. The main
' loaders resolve a FiltroMarcajeEnd and prepare the session union rules. They then load a long
' table and run it through EnriquecerDetalleLongMarcaje, whose mode decides which phases run.
' Finally they pivot it with PivotDetalleMarcajeEnd and apply the view filters. Module-level state
' is shared between calls: perf counters, the cached enriched base long with its key, and a Ut Rx
' info map that enrichment reads once and clears. The forecast long is fetched in lots over one
' connection kept open for all of them.
Imports System.Globalization
Imports MySqlConnector

Partial Public Module PorcentajeEndLiberacionConsultas

    ''' <summary>Timeout sin límite (compat.); solo se usa en ramas puntuales.</summary>
    Private Const TimeoutConsultaPeSinLimiteSeg As Integer = 600

    ''' <summary>
    ''' Resumen por batch de todas las uniones dentro de un batch liberado (END LIBERADO).
    ''' La liberación es masiva por isometrico y arrastra todas las uniones del batch, tengan o no END.
    ''' Retorna batch_no_ep, cod_end, soldador, batch_liberado (0/1), uniones_en_batch, n_isometricos.
    ''' </summary>
    Public Function CargarResumenLiberacionBatch(ByVal idAsunto As Integer,
                                                    ByVal batchNo As String,
                                                    Optional ByVal codEnd As String = "",
                                                    Optional ByVal idBatch As Integer = 0) As DataTable
        ' The anonymous object holds the values the parameter lambda captures. Both @a and @b are
        ' always bound, but the SQL only refers to @b when idBatch is zero or negative.
        Dim p As New With {.a = idAsunto, .b = batchNo, .idBatch = idBatch}
        Dim extraEnd As String = ""
        ' A blank or whitespace-only codEnd adds no END filter. Otherwise the trimmed code is
        ' inlined as a literal through SqlLit rather than bound as a parameter.
        If Not String.IsNullOrWhiteSpace(codEnd) Then
            extraEnd = " AND en.cod_end = " & SqlLit(codEnd.Trim())
        End If
        Dim extraBatch As String = ""
        ' A positive idBatch takes precedence over batchNo. For example, idBatch = 0 with batchNo
        ' "B-12" filters on bh.batch_no_ep = @b, while idBatch = 37 ignores batchNo and filters on
        ' bh.id_batch = 37.
        If p.idBatch > 0 Then
            extraBatch = " AND bh.id_batch = " & p.idBatch.ToString(CultureInfo.InvariantCulture)
        Else
            extraBatch = " AND bh.batch_no_ep = @b"
        End If
        ' Every join is a LEFT JOIN, so a batch header still yields a row with zero counts when it
        ' has no unions. COUNT(DISTINCT) keeps the counts exact even when the joins repeat a
        ' union. batch_liberado is 1 when the liberated-batches join (alias bl) matches or
        ' ensayo_realizado is 1. Grouping starts with bh.id_batch, so the result has one row per
        ' batch.
        Return EjecutarConsulta(
            "SELECT bh.batch_no_ep, en.cod_end, " &
            "bh.id_soldador, bh.id_wps, bh.porcentaje, bh.tamano_bloque, " &
            "bh.uniones_asignadas, " &
            "bh.ensayo_realizado, bh.f_cierre, " &
            "IF(bl.id_batch IS NOT NULL OR IFNULL(bh.ensayo_realizado, 0) = 1, 1, 0) AS batch_liberado, " &
            "TRIM(CONCAT(IFNULL(e.apellidos,''), ', ', IFNULL(e.nombre,''))) AS soldador, " &
            "IFNULL(w.procedimiento, '') AS wps, " &
            "COUNT(DISTINCT bu.id_union) AS uniones_en_batch, " &
            "COUNT(DISTINCT i.id_isometrico) AS n_isometricos " &
            "FROM DodoM_porcentaje_end_batch bh " &
            "LEFT JOIN gstpr_wm_end en ON en.id_end = bh.id_end " &
            "LEFT JOIN empleados e ON e.cod_empleado = bh.id_soldador " &
            "LEFT JOIN gstpr_calidad_wps w ON w.id_wps = bh.id_wps AND w.f_eliminar IS NULL " &
            "LEFT JOIN DodoM_porcentaje_end_batch_union bu ON bu.id_batch = bh.id_batch " &
            "LEFT JOIN gstpr_wm_uniones u ON u.id_union = bu.id_union AND u.f_eliminar IS NULL " &
            "LEFT JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL " &
            SqlJoinBatchesLiberados(p.a, "bl", "bh") & " " &
            "WHERE bh.id_asunto = @a AND bh.f_eliminar IS NULL" & extraBatch & extraEnd & " " &
            "GROUP BY bh.id_batch, bh.batch_no_ep, en.cod_end, bh.id_soldador, bh.id_wps, " &
            "bh.porcentaje, bh.tamano_bloque, bh.uniones_asignadas, " &
            "bh.ensayo_realizado, bh.f_cierre, batch_liberado, soldador, wps",
            Sub(cmd)
                cmd.Parameters.AddWithValue("@a", p.a)
                cmd.Parameters.AddWithValue("@b", p.b)
            End Sub, 0)
    End Function

    ''' <summary>
    ''' Returns the END types that either have a live percentage specification for the asunto or are
    ''' required by a live union on a live isometric of the asunto. An END that meets both
    ''' conditions appears once because both tests are EXISTS clauses. The ordering comes from
    ''' SqlOrderByGstprWmEnd.
    ''' </summary>
    Public Function CargarEndsMarcajeAsunto(ByVal idAsunto As Integer) As DataTable
        Dim p As New With {.a = idAsunto}
        Return EjecutarConsulta(
            "SELECT en.id_end, en.cod_end, en.orden " &
            "FROM gstpr_wm_end en " &
            "WHERE EXISTS (" &
            "  SELECT 1 FROM dodom_especificacion_porcentaje_end r " &
            "  WHERE r.id_end = en.id_end AND r.id_asunto = @a AND r.f_eliminar IS NULL" &
            ") " &
            "OR EXISTS (" &
            "  SELECT 1 FROM gstpr_wm_end_requeridos rq " &
            "  INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL " &
            "  INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico " &
            "   AND i.f_eliminar IS NULL AND i.id_asunto = @a " &
            "  WHERE rq.id_end = en.id_end AND rq.f_eliminar IS NULL" &
            ") " &
            SqlOrderByGstprWmEnd("en"),
            Sub(cmd) cmd.Parameters.AddWithValue("@a", p.a), 0)
    End Function

#Region "Filtros marcaje END"

    ''' <summary>
    ''' Enriquece el detalle long que retorna SqlDetalleMarcajeUnificado. Usa las mismas fases y funciones
    ''' que el proceso END de marcaje: regla Ut Rx complementaria + RN por soldador + RN por muestreo
    ''' + aviso productivo + Ut Rx por tipo de unión + señales TT.
    ''' </summary>
    Private Sub EnriquecerDetalleLongMarcaje(ByVal idAsunto As Integer,
                                             ByVal dtLong As DataTable,
                                             ByVal modo As ModoEnriquecimientoDetalleLong,
                                             Optional ByVal f As FiltroMarcajeEnd = Nothing,
                                             Optional ByVal idsUniversoRn As ICollection(Of Integer) = Nothing,
                                             Optional ByVal deferirRolesMuestreo As Boolean = False,
                                             Optional ByVal modoLigeroPostAccion As Boolean = False)
        ' A missing or empty long table leaves nothing to enrich, and no phase runs.
        If dtLong Is Nothing OrElse dtLong.Rows.Count = 0 Then Exit Sub

        ' Deduplication runs before every other phase, so all later phases, in both modes, work on
        ' the deduplicated rows. Each phase runs through MedirFase under a label.
        MedirFase("dedup", Sub() DedupDetalleMarcajeLongBatch(dtLong))

        ' Completar uniones REQ del asunto (no en informes filtrados por remesa).
        If modo = ModoEnriquecimientoDetalleLong.MarcajeVista AndAlso Not DetalleMarcajeFiltradoPorRemesaInforme(f) Then
            ' Missing REQ rows are added only in the marking view mode and only when the report is
            ' not filtered by remesa.
            MedirFase("completar_req", Sub() CompletarFilasRequeridoSinReglaMarcaje(idAsunto, dtLong))
        End If

        ' The wdump grouping phase runs only when one of the two checks reports that rows need
        ' wdump or Ut Rx groups.
        If NecesitaGruposWdumpDetalleMarcaje(dtLong) OrElse NecesitaGruposUtRxDetalleMarcaje(dtLong) Then
            MedirFase("grupos_wdump", Sub() EnriquecerGruposWdumpDetalleMarcaje(idAsunto, dtLong))
        End If

        ' Forecast mode stops after this block. It adds es_req and sugerida, sets both to 0 on
        ' every row, applies the complementary Ut Rx rule and returns. None of the RN, production
        ' notice, QA, TT synthesis, batch carrier or sampling role phases run.
        If modo = ModoEnriquecimientoDetalleLong.PrevisionObra Then
            If Not dtLong.Columns.Contains("es_req") Then dtLong.Columns.Add("es_req", GetType(Integer))
            If Not dtLong.Columns.Contains("sugerida") Then dtLong.Columns.Add("sugerida", GetType(Integer))
            ' Every row is set explicitly, so the added columns never hold DBNull for the later
            ' pivot.
            For Each r As DataRow In dtLong.Rows
                r("es_req") = 0 : r("sugerida") = 0
            Next
            AplicarReglaUtRxComplementariaDetalleMarcaje(dtLong, idAsunto)
            Return
        End If

        ' An explicit idsUniversoRn always wins. Without one, the RN universe becomes the distinct
        ' union ids in the long, but only when a filter exists and
        ' DebeAcotarRnAlcanceDetalleMarcaje asks for it. Otherwise it stays Nothing.
        Dim idsRn As ICollection(Of Integer) = idsUniversoRn
        If idsRn Is Nothing AndAlso f IsNot Nothing AndAlso DebeAcotarRnAlcanceDetalleMarcaje(f) Then
            idsRn = ExtraerIdsUnionDistintosDetalleMarcaje(dtLong)
        End If

        ' En informes filtrados por remesa no se calcula la RN por muestreo.
        Dim informePorRemesa As Boolean = DetalleMarcajeFiltradoPorRemesaInforme(f)

        ' Perfil breve de los bloques de RN por soldador / muestreo.
        Dim swRn As Stopwatch = Stopwatch.StartNew()
        ' The RN-per-welder phase always runs in marking mode and receives the universe resolved
        ' above.
        MedirFase("rn_soldador", Sub() EnriquecerRnSoldadorDetalleMarcaje(idAsunto, dtLong, f, idsRn))
        ' Sampling RN is skipped both for remesa-filtered reports and in light post-action mode.
        If Not informePorRemesa AndAlso Not modoLigeroPostAccion Then
            MedirFase("rn_muestreo", Sub() EnriquecerRnMuestreoUnidadDetalleMarcaje(idAsunto, dtLong))
        End If
        ' The recorded RN time covers both RN phases, or only the welder phase when sampling was
        ' skipped.
        swRn.Stop()
        UltimoPerfDetalleMarcajeRnMs = swRn.ElapsedMilliseconds
        MedirFase("aviso_prod", Sub() EnriquecerAvisoProduccionDetalleMarcaje(dtLong))
        MedirFase("qa_interno", Sub() EnriquecerQaInternoDetalleMarcaje(idAsunto, dtLong))
        ' Exactly one REQ calculation runs. Remesa reports use the remesa variant, and every other
        ' report computes REQ together with suggestions.
        If informePorRemesa Then
            MedirFase("req_remesa", Sub() CalcularReqRemesaInformeDetalleMarcaje(dtLong))
        Else
            MedirFase("req_sugerencias", Sub() CalcularReqYSugerenciasDetalleMarcaje(dtLong, idAsunto))
        End If
        ' Complementary Ut Rx runs after REQ and suggestions, and before the TT synthesis that
        ' needs its per-union info.
        MedirFase("utrx_compl", Sub() EnriquecerUnionEndUtRx(idAsunto, dtLong, UnionEndUtRxContexto.DetalleMarcaje, Nothing, True))
        ' Mapa info Ut Rx por unión, si AgregarUtRxComplementarioDetalleLongMarcaje lo dejó poblado
        ' (la adenda). Si no, se construye aquí desde el long: lo necesita la síntesis de TTs.
        Dim infoUtRxPorUnion As Dictionary(Of Integer, InfoUtRxUnion) = _ultimoInfoUtRxPorUnionMarcaje
        ' The shared map is cleared right after it is read, so a later enrichment never reuses a
        ' map left over from an earlier run.
        _ultimoInfoUtRxPorUnionMarcaje = Nothing
        ' An empty map is treated the same as a missing one. Either way it is rebuilt from the
        ' long's per-union representative rows and the session Ut Rx rules.
        If infoUtRxPorUnion Is Nothing OrElse infoUtRxPorUnion.Count = 0 Then
            Dim repInfoUt As Dictionary(Of Integer, DataRow) = ConstruirRepPorUnionDetalleMarcaje(dtLong)
            Dim reglasUt As List(Of PorcentajeEndUtRxReglas.ReglaUtRxAsunto) = Nothing
            Dim gruposUt As HashSet(Of String) = Nothing
            ' The rules come back through ByRef arguments, and the method's return value is not
            ' checked, so reglasUt may still be Nothing when it is passed on.
            PorcentajeEndUtRxReglas.TryObtenerSesionUtRx(idAsunto, reglasUt, gruposUt)
            infoUtRxPorUnion = ConstruirInfoUtRxPorUnion(repInfoUt, idAsunto, reglasUt, Nothing)
        End If
        ' The representative rows are built again here because the earlier build happens only in
        ' the fallback branch. The TT synthesis needs them in every case.
        Dim repPorUnion As Dictionary(Of Integer, DataRow) = ConstruirRepPorUnionDetalleMarcaje(dtLong)
        Dim pctRadPorUnion As Dictionary(Of Integer, Decimal) = ConstruirMapaPctRadiografiaPorUnion(dtLong)
        Dim endTtPorUnion As Dictionary(Of Integer, FlagsEndTtUnion) = ConstruirMapaFlagsEndTtPorUnion(dtLong)

        ' Señal virtual TT (declarada o complementaria) que se añade a la info de la unión.
        MedirFase("sintetizar_tt", Sub() SintetizarFilasTtEspecificacionAnalisis(idAsunto, dtLong, repPorUnion, infoUtRxPorUnion, pctRadPorUnion, endTtPorUnion))
        ' es_req for synthesized TT rows can only be updated after the synthesis has added those
        ' rows.
        MedirFase("es_req_tt", Sub() ActualizarEsReqFilasTtSintetizadasMarcaje(dtLong))

        ' Portadores TT del batch.
        If Not modoLigeroPostAccion Then
            ' The flag is set inside the lambda and read on the next line. This relies on
            ' MedirFase running the action before it returns.
            Dim incluidoTtExtra As Boolean = False
            MedirFase("portadores_batch", Sub() incluidoTtExtra = ExpandirDetalleLongConPortadoresBatchExternos(idAsunto, dtLong, f))
            ' Si se suman uniones portadoras nuevas, la adenda Ut Rx se recalcula.
            If incluidoTtExtra Then MedirFase("utrx_compl", Sub() EnriquecerUnionEndUtRx(idAsunto, dtLong, UnionEndUtRxContexto.DetalleMarcaje, Nothing, True))
        End If

        ' CargarDetalleMarcajeEnd defers this phase and assigns roles itself after the user
        ' filters. CargarDetalleMarcajeEndPorUniones lets it run here.
        If Not deferirRolesMuestreo Then
            MedirFase("roles_muestreo", Sub() AsignarRolesMuestreoDetalleMarcaje(dtLong, idAsunto))
        End If

    End Sub

    ''' <summary>
    ''' Produces the pivoted marking view in four steps. It loads the long with only the upper scope
    ''' of the filter and enriches it with roles deferred. It caches a copy of that base, then
    ''' applies the user filters to the long. Finally it assigns roles on the filtered rows, pivots,
    ''' and filters the pivot.
    ''' </summary>
    Public Function CargarDetalleMarcajeEnd(ByVal idAsunto As Integer,
                                            Optional ByVal codEnd As String = "",
                                            Optional ByVal codIsometrico As String = "",
                                            Optional ByVal batchNo As String = "",
                                            Optional ByVal idContratoUnidad As Integer = 0,
                                            Optional ByVal soloSugeridas As Boolean = False,
                                            Optional ByVal soloBatchPend As Boolean = False,
                                            Optional ByVal idBatch As Integer = 0,
                                            Optional ByVal limiteFilas As Integer = 0,
                                            Optional ByVal fm As FiltroMarcajeEnd = Nothing,
                                           Optional ByVal progresoLotes As Action(Of Integer, Integer) = Nothing) As DataTable
        ' ftAmbito merges the explicit filter with the loose parameters. The SQL load itself uses
        ' only its upper-scope copy, ftLong.
        Dim ftAmbito As FiltroMarcajeEnd = ResolverFiltroMarcaje(idAsunto, fm, idContratoUnidad, codIsometrico, batchNo, codEnd)
        ' El long se carga y enriquece solo con el ámbito superior; las palancas de usuario se
        ' aplican después sobre el long ya cargado.
        Dim ftLong As FiltroMarcajeEnd = If(ftAmbito IsNot Nothing, ftAmbito.CopiaAmbitoSuperiorMarcaje(), Nothing)
        ' Clave del long sin campo_taller.
        Dim sinTaller As String = ClaveDetalleMarcajeSinCampoTaller(idAsunto, ftAmbito, codEnd, codIsometrico, batchNo, idContratoUnidad, soloSugeridas, soloBatchPend, limiteFilas)
        ' The perf fields are reset to -1 first, so any phase not reached because of an exception
        ' still reads as unmeasured.
        Try
            UltimoPerfDetalleMarcajeSqlMs = -1
            UltimoPerfDetalleMarcajeEnriquecimientoMs = -1
            UltimoPerfDetalleMarcajeFilasLong = -1
            UltimoPerfDetalleMarcajeRnMs = -1
            ReiniciarPerfFasesEnriquecimiento()

            ' The END codes and the session union rules are prepared before the long load, and
            ' both pivot paths below use those codes.
            Dim endsAsunto As List(Of String) = CargarCodEndsMarcajeAsunto(idAsunto)
            PorcentajeEndEndUnionReglas.PrepararReglasUnionSesion(idAsunto)

            Dim swSql As Stopwatch = Stopwatch.StartNew()
            ' No id list is passed, so the load covers the whole scope of ftLong, limited by
            ' limiteFilas and reporting lot progress.
            Dim dtLong As DataTable = CargarDetalleMarcajeLong(idAsunto, ftLong, limiteFilas, progresoLotes, Nothing)
            swSql.Stop()
            UltimoPerfDetalleMarcajeSqlMs = swSql.ElapsedMilliseconds
            UltimoPerfDetalleMarcajeFilasLong = dtLong.Rows.Count

            ' With no rows, the cache is cleared along with its key, and the empty long is still
            ' pivoted so the caller gets END columns.
            If dtLong.Rows.Count = 0 Then
                UltimoDetalleLongBaseMarcaje = Nothing
                UltimoDetalleLongClaveSinCampoTaller = ""
                Return PivotDetalleMarcajeEnd(idAsunto, dtLong, endsAsunto)
            End If

            Dim swEnr As Stopwatch = Stopwatch.StartNew()
            ' Arguments: no explicit RN universe, roles deferred (True), and the full rather than
            ' light mode (False).
            EnriquecerDetalleLongMarcaje(idAsunto, dtLong, ModoEnriquecimientoDetalleLong.MarcajeVista, ftLong, Nothing, True, False)

            ' Se cachea el long base ya enriquecido (sin palancas de usuario); luego se aplican las
            ' palancas sobre una copia filtrada (la base queda intacta para refiltrar sin recargar).
            UltimoDetalleLongBaseMarcaje = dtLong.Copy()
            ' The key is stored together with the cached base so that a later call can tell
            ' whether the cache matches the current request.
            UltimoDetalleLongClaveSinCampoTaller = sinTaller
            ' The full filter, including user levers, is applied to the working long. The cached
            ' copy taken just above stays unfiltered.
            dtLong = FiltrarLongDetalleVistaMarcaje(dtLong, ftAmbito)
            If dtLong.Rows.Count = 0 Then
                Return PivotDetalleMarcajeEnd(idAsunto, dtLong, endsAsunto)
            End If
            ' Sampling roles are assigned only on the rows that survived the user filters.
            AsignarRolesMuestreoDetalleMarcaje(dtLong, idAsunto, True)
            Dim dtBaseMarcaje As DataTable = PivotDetalleMarcajeEnd(idAsunto, dtLong, endsAsunto)
            swEnr.Stop()
            UltimoPerfDetalleMarcajeEnriquecimientoMs = swEnr.ElapsedMilliseconds
            ' The row limit and the suggested-only and pending-batch options are applied to the
            ' pivot, not to the SQL.
            Return FiltrarPivotDetalleVistaMarcaje(dtBaseMarcaje, idAsunto, ftAmbito, batchNo, soloSugeridas, soloBatchPend, limiteFilas, endsAsunto)
        Catch ex As InvalidOperationException
            ' A message that already carries the marking prefix is rethrown unchanged, so nested
            ' loaders never stack the prefix twice.
            If ex.Message.IndexOf("Error detalle marcaje END", StringComparison.OrdinalIgnoreCase) >= 0 Then Throw
            Throw New InvalidOperationException("Error detalle marcaje END: " & ex.Message, ex)
        Catch ex As Exception
            ' Any other exception is wrapped with the same prefix, and the original is kept as the
            ' inner exception.
            Throw New InvalidOperationException("Error detalle marcaje END: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Loads the whole asunto with a filter that sets only IdAsunto and leaves every other option
    ''' at its default.
    ''' </summary>
    Public Function CargarDetalleMarcajeEndAsuntoCompleto(ByVal idAsunto As Integer,
                                                          Optional ByVal progresoLotes As Action(Of Integer, Integer) = Nothing) As DataTable
        ' A zero or negative asunto returns a table with no columns, without touching the
        ' database.
        If idAsunto <= 0 Then Return New DataTable()
        Dim ft As New FiltroMarcajeEnd() With {.IdAsunto = idAsunto}
        Return CargarDetalleMarcajeEnd(idAsunto, "", "", "", 0, False, False, 0, 0, ft, progresoLotes)
    End Function

    ''' <summary>
    ''' Returns the distinct, trimmed, non-blank isometric codes of the live isometrics of the
    ''' asunto, in the order of the SQL ORDER BY.
    ''' </summary>
    Public Function ListarCodIsometricosMarcajeAsunto(ByVal idAsunto As Integer) As List(Of String)
        Dim resultado As New List(Of String)()
        If idAsunto <= 0 Then Return resultado
        Dim p As New With {.idAsunto = idAsunto}
        Dim dt As DataTable = EjecutarConsulta(
            "SELECT DISTINCT TRIM(i.cod_isometrico) AS cod_isometrico " &
            "FROM gstpr_wm_isometricos i " &
            "WHERE i.f_eliminar IS NULL AND i.id_asunto = @a " &
            "  AND i.cod_isometrico IS NOT NULL AND TRIM(i.cod_isometrico) <> '' " &
            "ORDER BY i.cod_isometrico",
            Sub(cmd) cmd.Parameters.AddWithValue("@a", p.idAsunto), 0)
        ' A Nothing result yields an empty list instead of an error.
        If dt Is Nothing Then Return resultado
        For Each r As DataRow In dt.Rows
            If Not r.IsNull("cod_isometrico") Then
                ' Trimming again and skipping blanks also guards against values the SQL trim did
                ' not catch.
                Dim v As String = Convert.ToString(r("cod_isometrico"), CultureInfo.InvariantCulture).Trim()
                If v <> "" Then resultado.Add(v)
            End If
        Next
        Return resultado
    End Function

    ''' <summary>
    ''' Resuelve ids de unión desde códigos isométrico del informe (cod_isometrico).
    ''' </summary>
    Public Function ListarIdsUnionPorCodIsometricos(ByVal idAsunto As Integer,
                                                    ByVal codIsometricos As IEnumerable(Of String)) As List(Of Integer)
        ' Returns an empty list for a non-positive asunto or a Nothing sequence.
        Dim resultado As New List(Of Integer)()
        If idAsunto <= 0 OrElse codIsometricos Is Nothing Then Return resultado
        ' Blank entries are dropped, the rest are trimmed, and duplicates are removed ignoring
        ' case. For example, {" A1", "a1", ""} becomes {"A1"}, because Distinct keeps the first
        ' occurrence.
        Dim codigos As List(Of String) = codIsometricos.
            Where(Function(s) Not String.IsNullOrWhiteSpace(s)).
            Select(Function(s) s.Trim()).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
        ' Without this check an empty list would produce "IN ()", so the method returns before
        ' building the query.
        If codigos.Count = 0 Then Return resultado
        ' The codes are inlined as SqlLit literals, while the asunto is bound as @a.
        Dim inIso As String = String.Join(",", codigos.Select(Function(s) SqlLit(s)))
        ' Only live, non-annulled unions on live isometrics of the asunto are returned. The codes
        ' are compared against the trimmed database value.
        Dim dt As DataTable = EjecutarConsulta(
            "SELECT u.id_union " &
            "FROM gstpr_wm_uniones u " &
            "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = @a " &
            "WHERE u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0 " &
            "  AND TRIM(i.cod_isometrico) IN (" & inIso & ")",
            Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto), 0)
        If dt Is Nothing Then Return resultado
        For Each r As DataRow In dt.Rows
            ' Null and non-positive ids are skipped.
            If Not r.IsNull("id_union") Then
                Dim id As Integer = Convert.ToInt32(r("id_union"), CultureInfo.InvariantCulture)
                If id > 0 Then resultado.Add(id)
            End If
        Next
        Return resultado
    End Function

    ''' <summary>
    ''' Variante que carga el long SOLO para un subconjunto de ids de unión: evita recorrer todas
    ''' las uniones del asunto para enriquecer las seleccionadas. Tras una acción de marcaje
    ''' (postAccionMarcaje) solo se acota por asunto.
    ''' </summary>
    Public Function CargarDetalleMarcajeEndPorUniones(ByVal idAsunto As Integer,
                                                      ByVal idsUniones As IList(Of Integer),
                                                      Optional ByVal codEnd As String = "",
                                                      Optional ByVal codIsometrico As String = "",
                                                      Optional ByVal batchNo As String = "",
                                                      Optional ByVal idContratoUnidad As Integer = 0,
                                                      Optional ByVal soloSugeridas As Boolean = False,
                                                      Optional ByVal soloBatchPend As Boolean = False,
                                                      Optional ByVal fm As FiltroMarcajeEnd = Nothing,
                                                      Optional ByVal postAccionMarcaje As Boolean = False) As DataTable
        ' Without union ids the method returns an empty, column-less table before resolving any
        ' filter.
        If idsUniones Is Nothing OrElse idsUniones.Count = 0 Then Return New DataTable()
        ' postAccionMarcaje: la vista recargada debe contener todas las uniones afectadas, sin las
        ' palancas del filtro activo; solo se conserva el ámbito del asunto.
        Dim ftVista As FiltroMarcajeEnd
        ' After a marking action the view filter keeps only the asunto scope, as the comment above
        ' describes.
        If postAccionMarcaje Then
            ftVista = New FiltroMarcajeEnd() With {.IdAsunto = idAsunto}
        Else
            ftVista = ResolverFiltroMarcaje(idAsunto, fm, idContratoUnidad, codIsometrico, batchNo, codEnd)
        End If
        Try
            Dim endsAsunto As List(Of String) = CargarCodEndsMarcajeAsunto(idAsunto)
            PorcentajeEndEndUnionReglas.PrepararReglasUnionSesion(idAsunto)
            ' Duplicate ids are removed before the optional block expansion and the SQL.
            Dim idsLigeros As List(Of Integer) = idsUniones.Distinct().ToList()
            ' Antes del SQL long: ampliar a las uniones del mismo bloque. Tras una acción de
            ' marcaje no se reexpande.
            Dim ids As List(Of Integer) = If(postAccionMarcaje, idsLigeros, ExpandirUnionesMismoBloqueMarcaje(idAsunto, idsLigeros))
            ' The long is limited to the chosen ids, with no row limit and no progress callback.
            Dim dtLong As DataTable = CargarDetalleMarcajeLong(idAsunto, ftVista, 0, Nothing, ids)
            ' Unlike the full loader, an empty load returns a table with no columns instead of an
            ' empty pivot.
            If dtLong.Rows.Count = 0 Then Return New DataTable()
            ' The ids become the RN universe, and roles are assigned during enrichment. In
            ' post-action mode the light flag skips sampling RN and the external batch carriers.
            EnriquecerDetalleLongMarcaje(idAsunto, dtLong, ModoEnriquecimientoDetalleLong.MarcajeVista, ftVista, ids, False, postAccionMarcaje)
            ' Neither the long nor the pivot filtering step is applied here, so every loaded union
            ' appears in the result.
            Return PivotDetalleMarcajeEnd(idAsunto, dtLong, endsAsunto)
        Catch ex As InvalidOperationException
            If ex.Message.IndexOf("Error detalle marcaje END", StringComparison.OrdinalIgnoreCase) >= 0 Then Throw
            Throw New InvalidOperationException("Error detalle marcaje END: " & ex.Message, ex)
        Catch ex As Exception
            Throw New InvalidOperationException("Error detalle marcaje END: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the forecast view. It resolves the filter with no loose parameters, loads the long in
    ''' lots, enriches it in forecast mode, filters it, and returns the pivot after the view filter.
    ''' </summary>
    Public Function CargarDetallePrevisionObra(ByVal idAsunto As Integer,
                                               Optional ByVal fm As FiltroMarcajeEnd = Nothing,
                                               Optional ByVal progresoLotes As Action(Of Integer, Integer) = Nothing) As DataTable
        Dim ft As FiltroMarcajeEnd = ResolverFiltroMarcaje(idAsunto, fm, 0, "", "", "")
        ' Both production switches are turned off so unions without production still reach the
        ' forecast. This changes the filter object that ResolverFiltroMarcaje returned.
        ft.SoloConProduccion = False
        ft.FiltrarFechaProduccion = False
        Try
            Dim endsAsunto As List(Of String) = CargarCodEndsMarcajeAsunto(idAsunto)
            PorcentajeEndEndUnionReglas.PrepararReglasUnionSesion(idAsunto)
            Dim dtLong As DataTable = CargarDetallePrevisionObraLong(idAsunto, ft, progresoLotes)
            If dtLong.Rows.Count = 0 Then Return New DataTable()
            ' In forecast mode no filter or RN universe is needed, since the enrichment returns
            ' before using them.
            EnriquecerDetalleLongMarcaje(idAsunto, dtLong, ModoEnriquecimientoDetalleLong.PrevisionObra, Nothing, Nothing, False, False)
            ' Si la previsión se acota por unión concreta, no se re-filtra el long.
            If Not TieneFiltroUnionMarcajeSql(ft) Then
                ' The long is filtered only when the SQL did not already limit the forecast to
                ' specific unions.
                dtLong = FiltrarLongDetalleVistaMarcaje(dtLong, ft)
                If dtLong.Rows.Count = 0 Then Return New DataTable()
            End If
            ' The pivot filter runs with no batch number, no suggested-only or pending-batch
            ' restriction and no row limit.
            Return FiltrarPivotDetalleVistaMarcaje(PivotDetalleMarcajeEnd(idAsunto, dtLong, endsAsunto), idAsunto, ft, "", False, False, 0, endsAsunto)
        Catch ex As InvalidOperationException
            ' A marking-prefixed message passes through unchanged, and any other error gets the
            ' forecast prefix.
            If ex.Message.IndexOf("Error detalle marcaje END", StringComparison.OrdinalIgnoreCase) >= 0 Then Throw
            Throw New InvalidOperationException("Error prevision obra END: " & ex.Message, ex)
        Catch ex As Exception
            Throw New InvalidOperationException("Error prevision obra END: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Long de la previsión de obra: se carga por lotes de uniones.
    ''' </summary>
    Private Function CargarDetallePrevisionObraLong(ByVal idAsunto As Integer,
                                                    ByVal f As FiltroMarcajeEnd,
                                                    Optional ByVal progresoLotes As Action(Of Integer, Integer) = Nothing) As DataTable
        ' Ruta común unificada con el marcaje (lotes de 400).
        Return CargarDetallePrevisionObraLongPorLotes(idAsunto, f, progresoLotes)
    End Function

    ''' <summary>
    ''' Motor de la previsión de obra: recupera el long en lotes de 400 uniones y los une
    ''' (cada lote va acotado por ids_union a SqlDetalleMarcajeUnificado). Un solo lote si el
    ''' universo cabe.
    ''' </summary>
    Private Function CargarDetallePrevisionObraLongPorLotes(ByVal idAsunto As Integer,
                                                            ByVal f As FiltroMarcajeEnd,
                                                            Optional ByVal progresoLotes As Action(Of Integer, Integer) = Nothing) As DataTable
        ' The universe is listed first. With no unions, no connection is opened and an empty table
        ' is returned.
        Dim ids As List(Of Integer) = ListarUnionesPrevisionObra(idAsunto, f)
        If ids.Count = 0 Then Return New DataTable()
        ' VB's / on integers gives a Double, so Ceiling rounds up partial lots. For example, 1000
        ' ids with a lot size of 400 give 1000/400 = 2.5, which becomes 3 lots.
        Dim nLotes As Integer = CInt(Math.Ceiling(ids.Count / TamanoLoteUnionesDetalleMarcaje))
        Dim timeout As Integer = TimeoutConsultaPeSinLimiteSeg
        ' One callback binds @a for every lot query.
        Dim cb As Action(Of MySqlCommand) = Sub(c) c.Parameters.AddWithValue("@a", idAsunto)
        ' Auto-close is suspended so that every lot runs on this same open connection. The Finally
        ' block restores auto-close and closes the connection.
        Dim cn As New Conexion(Nothing)
        Try
            cn.SuspenderAutoCierreConexion()
            If Not cn.IsOpen() Then cn.AbrirConexion(False)
            If Not cn.IsOpen() Then Throw New InvalidOperationException("No se pudo abrir la conexión MySQL para previsión obra END.")
            ' When the whole universe fits in one lot, progress is reported as (1, 1) and the
            ' query runs with the full id list.
            If ids.Count <= TamanoLoteUnionesDetalleMarcaje Then
                If progresoLotes IsNot Nothing Then progresoLotes(1, 1)
                Return EjecutarConsultaEnConexion(cn,
                    SqlDetalleMarcajeUnificado(idAsunto, f, 0, ids, True),
                    cb, timeout)
            End If
            Dim resultado As DataTable = Nothing
            Dim loteActual As Integer = 0
            ' Each pass takes the next slice of ids. With 1000 ids and lots of 400, the starts are
            ' 0, 400 and 800, and the last slice has Math.Min(400, 200) = 200 ids.
            For i As Integer = 0 To ids.Count - 1 Step TamanoLoteUnionesDetalleMarcaje
                loteActual += 1
                If progresoLotes IsNot Nothing Then progresoLotes(loteActual, nLotes)
                Dim cnt As Integer = Math.Min(TamanoLoteUnionesDetalleMarcaje, ids.Count - i)
                Dim loteIds As New List(Of Integer)(cnt)
                For k As Integer = 0 To cnt - 1
                    loteIds.Add(ids(i + k))
                Next
                Dim dtLote As DataTable = EjecutarConsultaEnConexion(cn,
                    SqlDetalleMarcajeUnificado(idAsunto, f, 0, loteIds, True),
                    cb, timeout)
                ' The result takes its schema from the first lot, and later lots are imported into
                ' it row by row.
                If resultado Is Nothing Then resultado = dtLote.Clone()
                For Each r As DataRow In dtLote.Rows : resultado.ImportRow(r) : Next
            Next
            Return If(resultado, New DataTable())
        Finally
            ' Auto-close is resumed before the close, and both run even when a lot query throws.
            cn.ReanudarAutoCierreConexion()
            cn.CerrarConexion()
        End Try
    End Function

    ''' <summary>
    ''' Universo de uniones de la previsión de obra: uniones no anuladas del asunto cuyo tipo
    ''' cuenta soldadas o soportes, con los filtros de marcaje aplicados.
    ''' </summary>
    Private Function ListarUnionesPrevisionObra(ByVal idAsunto As Integer,
                                                ByVal f As FiltroMarcajeEnd) As List(Of Integer)
        ' The rows are read in the SQL order, by isometric code and then union code, so the lots
        ' follow that order. Every row is expected to carry an id_union.
        Dim p As New With {.a = idAsunto}
        Dim dt As DataTable = EjecutarConsulta(SqlListarUnionesPrevisionObra(idAsunto, f), _
            Sub(c) c.Parameters.AddWithValue("@a", p.a), _
            TimeoutConsultaPeSinLimiteSeg)
        Dim res As New List(Of Integer)(dt.Rows.Count)
        For Each r As DataRow In dt.Rows
            res.Add(Convert.ToInt32(r("id_union"), CultureInfo.InvariantCulture))
        Next
        Return res
    End Function

    Private Function SqlListarUnionesPrevisionObra(idAsunto As Integer, f As FiltroMarcajeEnd) As String
        ' The asunto id is inlined into the isometric join in invariant culture. @a is still bound
        ' by the caller.
        Dim idStr As String = idAsunto.ToString(CultureInfo.InvariantCulture)
        ' With a filter on specific unions, the universe comes from the scoped_uniones CTE. The
        ' other marking filters and the remesa filter are not appended in this branch.
        If TieneFiltroUnionMarcajeSql(f) Then
            ' Con filtro de unión concreta el universo sale de scoped_uniones.
            Dim cteScoped As String = SqlScopedUnionesCteMarcaje(idAsunto, f, True, 0)
            ' Both branches keep only live, non-annulled unions that have live general
            ' characteristics whose union type counts welds or supports.
            Return "WITH " & cteScoped & vbCrLf &
                   "SELECT sc.id_union" & vbCrLf &
                   "FROM scoped_uniones sc" & vbCrLf &
                   "INNER JOIN gstpr_wm_uniones u ON u.id_union = sc.id_union AND u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0" & vbCrLf &
                   "INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g" & vbCrLf &
                   "  ON g.id_union = u.id_union AND g.f_eliminar IS NULL" & vbCrLf &
                   "INNER JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union AND (IFNULL(tu.cuenta_soldadas, 0) = 1 OR IFNULL(tu.cuenta_soportes, 0) = 1)" & vbCrLf &
                   "ORDER BY sc.cod_isometrico, sc.cod_union"
        End If
        ' The marking filters and the remesa union filter are appended after the base WHERE
        ' conditions, against the u alias.
        Dim filtros As String = FiltrosMarcajeSql(f) & SqlFiltroUnionRemesaInformeDetalle(f, "u")
        ' The LEFT JOIN to production keeps unions with no production row while exposing alias p
        ' to the appended filters. DISTINCT collapses any rows repeated by the joins.
        Return vbCrLf &
               "SELECT DISTINCT u.id_union" & vbCrLf &
               "FROM gstpr_wm_uniones u" & vbCrLf &
               "INNER JOIN gstpr_wm_isometricos i" & vbCrLf &
               "  ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & idStr & vbCrLf &
               "INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g" & vbCrLf &
               "  ON g.id_union = u.id_union AND g.f_eliminar IS NULL" & vbCrLf &
               "INNER JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union AND (IFNULL(tu.cuenta_soldadas, 0) = 1 OR IFNULL(tu.cuenta_soportes, 0) = 1)" & vbCrLf &
               "LEFT JOIN gstpr_wm_datos_produccion_union p" & vbCrLf &
               "  ON p.id_union = u.id_union AND p.f_eliminar IS NULL" & vbCrLf &
               "WHERE u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0" &
               filtros & vbCrLf &
               "ORDER BY i.cod_isometrico, u.cod_union"
    End Function

#End Region

End Module
