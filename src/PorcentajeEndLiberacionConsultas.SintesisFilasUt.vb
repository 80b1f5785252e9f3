' Decides for each row of an END detail table whether its END applies to the row's union,
' recording the result in aplica_ut_rx, and in marking or analysis context also writes the union's
' automatic and effective UT/Rx values. AplicarUtRxUnionEndCore drives the sequence. It loads the
' session UT/Rx rules and the union rule cache, builds one representative row and one UT/Rx info
' record per union, and evaluates every row against them. It then runs
' AplicarEndsEspecificacionTratamientoTermicoDetalle, which can override the result for
' heat-treatment and PWHT-related ENDs. In analysis context it then synthesizes UT and TT rows,
' runs batch sampling and stops. In other contexts it finishes by deriving es_req.
' CargarMarcajeUtRealPorUniones and AplicarMarcajeUtRealEnFilaSintetica read persisted UT
' requirement state and copy it onto a synthetic row, and ResolverPctUtSinteticoUnion picks such a
' row's percentage.
Imports MySqlConnector
Imports System.Globalization
Partial Public Module PorcentajeEndLiberacionConsultas

    ''' <summary>
    ''' Works in place on dt and returns at once for a null or empty table. DetalleMarcaje writes
    ''' the auto and effective columns, applies UT/Rx mutual exclusion, persists techniques and
    ''' computes es_req. AnalisisSnapshot writes only the effective column, synthesizes rows and
    ''' returns before es_req. Any other context writes neither column, takes the permissive
    ''' fallback when no rules exist, and still runs the TT step and the es_req pass.
    ''' </summary>
    Private Sub AplicarUtRxUnionEndCore(dt As DataTable,
                                         idAsunto As Integer,
                                         contexto As UnionEndUtRxContexto,
                                         Optional progreso As Action(Of String) = Nothing)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return

        Dim esMarcaje = (contexto = UnionEndUtRxContexto.DetalleMarcaje)
        Dim esAnalisis = (contexto = UnionEndUtRxContexto.AnalisisSnapshot)

        ' ── 0. Reglas de sesión UT/Rx ──
        Dim reglasUtRx As List(Of PorcentajeEndUtRxReglas.ReglaUtRxAsunto) = Nothing
        Dim endsAccesorio As HashSet(Of String) = Nothing
        ' When the asunto has no session rules yet, the union session rules are prepared and the
        ' lookup is retried. The retry's return value is ignored, so later calls get whatever the
        ' retry left in reglasUtRx and endsAccesorio.
        If Not PorcentajeEndUtRxReglas.TryObtenerSesionUtRx(idAsunto, reglasUtRx, endsAccesorio) Then
            PorcentajeEndEndUnionReglas.PrepararReglasUnionSesion(idAsunto)
            PorcentajeEndUtRxReglas.TryObtenerSesionUtRx(idAsunto, reglasUtRx, endsAccesorio)
        End If
        Dim cacheEndUnion = PorcentajeEndEndUnionReglas.TryObtenerCacheAsunto(idAsunto)
        ' The return value is discarded. The call is made before any per-union info is built.
        PorcentajeEndUtRxReglas.ResolverIdMaterialHastelloyPublico()

        ' Takes one representative row per union. It feeds the per-union info (Auto, Eff, IsTT,
        ' TipoPieza, EndAccesorio) and, in analysis, the synthetic-row steps.
        Dim repPorUnion = ConstruirRepPorUnionDesdeFilas(dt)
        Dim infoPorUnionUtRx = ConstruirInfoUtRxPorUnion(repPorUnion, idAsunto, reglasUtRx, progreso)
        ' Caché UT/Rx efectivo por unión (usado por el motor de cascada de marcaje)
        If esMarcaje Then
            ' Stored in a module-level field, so the last marking run's per-union info stays
            ' visible to other code in the module after this method returns.
            _ultimoInfoUtRxPorUnionMarcaje = infoPorUnionUtRx
        End If
        Dim pctRadPorUnion As Dictionary(Of Integer, Decimal) = Nothing
        ' Built only for analysis. In other contexts it stays Nothing and is passed as Nothing to
        ' the TT specification step.
        If esAnalisis Then pctRadPorUnion = ConstruirMapaPctRadiografiaPorUnion(dt)

        ' ── 1. aplica_ut_rx por fila ──
        Dim tieneIdEndReq = dt.Columns.Contains("id_end_requerido")
        Dim colAplica = dt.Columns("aplica_ut_rx")
        Dim nFilas = dt.Rows.Count
        Dim fila As Integer = 0
        ' BeginLoadData suspends notifications, index maintenance and constraints while rows are
        ' rewritten. The Finally runs EndLoadData even if a row throws, which turns them back on.
        dt.BeginLoadData()
        Try
            For Each dr As DataRow In dt.Rows
                fila += 1
                ' Reports progress every 25,000 rows. With 60,000 rows the callback fires at
                ' 25,000 and 50,000 only.
                If progreso IsNot Nothing AndAlso fila Mod 25000 = 0 Then
                    progreso.Invoke($"UT/Rx: filas {fila:N0}/{nFilas:N0}...")
                End If
                ' Rows without a union are skipped and keep whatever aplica_ut_rx they already
                ' had.
                If dr.IsNull("id_union") Then Continue For

                Dim idUnion As Integer = Convert.ToInt32(dr("id_union"), CultureInfo.InvariantCulture)
                Dim endCod As String = Convert.ToString(dr("cod_end"), CultureInfo.InvariantCulture)
                Dim estaEnFichaEndReq = tieneIdEndReq AndAlso Not dr.IsNull("id_end_requerido")

                Dim info As New InfoUtRxUnion()
                ' With no info for the union, auto and effective are empty, TT is false and the
                ' piece type is empty. Active radiography is then false whatever utRxEff holds.
                Dim tieneInfoUnion = infoPorUnionUtRx.TryGetValue(idUnion, info)
                Dim utRxAuto = If(tieneInfoUnion, info.Auto, "")
                Dim utRxEff = If(tieneInfoUnion, info.Eff, utRxAuto)
                Dim unionEsTt = tieneInfoUnion AndAlso info.IsTT
                Dim tipoPiezaUnion As String = If(tieneInfoUnion, info.TipoPieza, "")
                ' A TT union counts as having active radiography even when its effective UT/Rx
                ' value does not show it.
                Dim unionTieneRadActiva = tieneInfoUnion AndAlso (unionEsTt OrElse UnionTieneRadiografiaActiva(utRxEff))

                If esMarcaje OrElse esAnalisis Then
                    If esMarcaje Then
                        dr("end_ut_rx_auto") = utRxAuto
                    End If
                    dr("end_ut_rx_efectivo") = utRxEff
                End If

                Dim esAplicable As Boolean
                ' The first branch that matches decides. An accessory-governed END applies when it
                ' is in the requirement sheet, has a catalogue percentage, or matches the union's
                ' accessory END. That match ignores case, so "ab" equals "AB".
                If PorcentajeEndUtRxReglas.EndGobernadoPorAccesorioEnSet(endsAccesorio, endCod) Then
                    Dim endAccEncontrado = If(tieneInfoUnion, info.EndAccesorio, "")
                    esAplicable = estaEnFichaEndReq OrElse FilaTienePctCatalogoEnd(dr) _
                        OrElse String.Equals(endAccEncontrado, endCod, StringComparison.OrdinalIgnoreCase)
                ElseIf PorcentajeEndEndUnionReglas.CodEndTieneReglasAplicaEnCache(cacheEndUnion, endCod) Then
                    ' Aplica rules in the cache take precedence over complement rules for the same
                    ' END code. The complement check receives the whole row instead of the sheet
                    ' flag.
                    esAplicable = PorcentajeEndEndUnionReglas.EndAplicaEnUnionConCache(cacheEndUnion, endCod, utRxEff, unionEsTt, unionTieneRadActiva, estaEnFichaEndReq, tipoPiezaUnion)
                ElseIf PorcentajeEndEndUnionReglas.CodEndTieneReglasComplementoEnCache(cacheEndUnion, endCod) Then
                    esAplicable = PorcentajeEndEndUnionReglas.ComplementoAplicaEnUnionConCache(cacheEndUnion, endCod, dr, unionEsTt, utRxEff, unionTieneRadActiva, tipoPiezaUnion)
                ElseIf UsaReglaAplicaConfigurable(endCod) Then
                    ' END con base_reglas configuradas pero no encontrado/sin regla para sesión UT/Rx:
                    ' comportamiento conservador (no aplica).
                    esAplicable = PorcentajeEndEndUnionReglas.EndAplicaEnUnionConCache(cacheEndUnion, endCod, utRxEff, unionEsTt, unionTieneRadActiva, estaEnFichaEndReq, tipoPiezaUnion)
                ElseIf esAnalisis Then
                    ' Sin reglas propias cargadas: mantener política legacy "sin automático RX/UT en unión".
                    esAplicable = EndRadUtAplicaEnUnionLegacy(utRxEff, endCod, unionEsTt)
                Else
                    ' Marcaje sin reglas propias cargadas (contexto detalle no snapshot):
                    ' no ocultar END soltado manualmente a no-TT hasta existir reglas evaluables.
                    esAplicable = True
                End If

                ' END querido en ficha: siempre visible como prefilter.
                ' Calculamos esAplicable arriba con normalidad (puede ser False si la
                ' política legacy marca el END como inaplicable); el flag queda anotado pero
                ' la visibilidad se controla con es_req derivado más abajo, no aquí.
                dr(colAplica) = If(esAplicable, 1, 0)

                ' END premarcado que deja de aplicar tras rebuild del detalle:
                ' limpiar `sugerida=1` para que la fila deje de pintarse en negrita en las
                ' consultas que la muestran siempre (END querido en ficha). Evita el bug en
                ' el que el END aparecía "marcado" pero por defecto a 50% por fallback PE.
                If esMarcaje AndAlso Not esAplicable AndAlso Not estaEnFichaEndReq Then
                    ' sugerida is reset only for ENDs driven by the aplica column or the accessory
                    ' set. Rows in the sheet, and tables without a sugerida column, are left
                    ' alone.
                    If UsaColumnaAplicaReglaEnd(endCod) OrElse PorcentajeEndUtRxReglas.EndGobernadoPorAccesorioEnSet(endsAccesorio, endCod) Then
                        If dt.Columns.Contains("sugerida") Then dr("sugerida") = 0
                    End If
                End If
            Next
        Finally
            dt.EndLoadData()
        End Try

        ' ── 1a-bis. Exclusión mutua UT ↔ Rx sobre marcado (solo marcaje) ──
        ' El tope de "como mucho uno" se aplica AQUÍ, sobre el marcado real (snapshot TABLA),
        ' en vez de bloquear la BATCH previa. Así la BATCH es determinista y no pierde un END
        ' marcado por cualquier combinación (sugerida vs. no-sugerida) de la union.
        ' Prioridad: UT/RMNT manda; si la union no admite UT (anexo) manda Rx.
        ' Se limpian, si los hubiera, los excedentes del otro material (sugerida=1 soltado).
        If esMarcaje Then
            ' Runs after every row's aplica_ut_rx has been set and before the TT specification
            ' step, so that step sees its result.
            AplicarExclusionMutuaMarcajeUtRxEnDetalle(dt)
        End If

        ' ── 1b. Fase PWHT/SR (T90) ──
        ' Solo detalle de marcaje; analisis/estado usan es_req del snapshot.
        If esMarcaje AndAlso infoPorUnionUtRx IsNot Nothing AndAlso infoPorUnionUtRx.Count > 0 Then
            ' Any exception while persisting techniques is caught and discarded, and the rest of
            ' the marking pipeline continues.
            Try
                PersistirTecnicasUnionesDesdeInfo(idAsunto, infoPorUnionUtRx)
            Catch
            End Try
        End If

        If progreso IsNot Nothing Then progreso.Invoke("UT/Rx: TT especificación...")
        ' Runs in every context after the per-row pass. It can overwrite aplica_ut_rx and
        ' porcentaje for TT and PWHT-related ENDs, so in analysis the synthetic rows are built
        ' from already adjusted rows.
        AplicarEndsEspecificacionTratamientoTermicoDetalle(idAsunto, dt, infoPorUnionUtRx, pctRadPorUnion)

        ' ── Filas UT/Rx sintéticas: UNA SOLA FASE para análisis y marcaje ──
        ' El Marcaje del detalle es historial de primera selección (distinto eje temporal);
        ' en contexto DetalleMarcaje NO se sintetizan filas UT/Rx posmuestreo (quedarían
        ' huérfanas y ensuciarían el detalle). Solo AnalisisSnapshot las persiste.
        If esAnalisis Then
            ' Both maps are built before any synthetic row is added, so they reflect only the rows
            ' loaded originally.
            Dim flagsTtPorUnion = ConstruirMapaFlagsEndTtPorUnion(dt)
            Dim marcajeRxPorUnion = ConstruirMarcajeRxPorUnion(dt)
            If progreso IsNot Nothing Then progreso.Invoke("UT/Rx: filas UT sintéticas...")
            SintetizarFilasUtAnalisisUnion(dt, infoPorUnionUtRx, repPorUnion, pctRadPorUnion, marcajeRxPorUnion)
            If progreso IsNot Nothing Then progreso.Invoke("UT/Rx: filas TT sintéticas...")
            SintetizarFilasTtEspecificacionAnalisis(idAsunto, dt, repPorUnion, infoPorUnionUtRx, pctRadPorUnion, flagsTtPorUnion)
            If progreso IsNot Nothing Then progreso.Invoke("UT/Rx: muestreo batch...")
            ' UNA sola fase de muestreo: pool unificado marcado+BATCH por unión
            ' (el snapshot persistido es la fuente de verdad del marcado).
            AplicarMuestreoAnalisisUnionEnd(idAsunto, dt)
            ' Analysis leaves here, so es_req is never recomputed in that context.
            Return
        End If

        ' ── 2. es_req ──
        ' END marcado en el snapshot (aplica_ut_rx=1): es_req=1 aunque no pase filtros base.
        ' Sin marcar: es_req sólo por reglas de visibilidad / base marcaje (sin BATCH).
        For Each dr As DataRow In dt.Rows
            ' This pass reads aplica_ut_rx as left by the row loop, the mutual exclusion and the
            ' TT specification step.
            Dim endCod As String = Convert.ToString(dr("cod_end"), CultureInfo.InvariantCulture)
            ' The column check is repeated for each row. Tables without id_end_requerido treat
            ' every row as outside the sheet.
            Dim estaEnFichaEndReq = dt.Columns.Contains("id_end_requerido") AndAlso Not dr.IsNull("id_end_requerido")
            Dim filaTienePct = FilaLongTienePorcentajeEndAplicable(dr)
            Dim yaMarcado = If(dr.IsNull("aplica_ut_rx"), 0, Convert.ToInt32(dr("aplica_ut_rx"), CultureInfo.InvariantCulture))
            Dim esSugerida As Integer = 0
            If dt.Columns.Contains("sugerida") Then
                esSugerida = If(dr.IsNull("sugerida"), 0, Convert.ToInt32(dr("sugerida"), CultureInfo.InvariantCulture))
            End If

            ' An unmarked row outside the sheet whose END is aplica-governed or accessory-governed
            ' is hidden before its percentage is looked at.
            If UsaColumnaAplicaReglaEnd(endCod) OrElse PorcentajeEndUtRxReglas.EndGobernadoPorAccesorioEnSet(endsAccesorio, endCod) Then
                If yaMarcado = 0 AndAlso Not estaEnFichaEndReq Then
                    dr("es_req") = 0
                    Continue For
                End If
            End If

            ' Any remaining row with neither an applicable percentage nor a sheet entry is hidden.
            ' A sheet row is always considered, even with no percentage.
            If Not filaTienePct AndAlso Not estaEnFichaEndReq Then
                dr("es_req") = 0
            Else
                Dim esReq As Boolean
                If estaEnFichaEndReq Then
                    ' END ya en ficha: siempre visible.
                    esReq = True
                Else
                    ' es_req: marcado en el snapshot O prefilter de visibilidad
                    ' (END fijo configurado en BBDD, o sugerida sembrada al alta).
                    '
                    ' PROPIO END de la union: si es la variante propia de la pieza
                    ' (UT general en no-TT, UT rafa en TT) la BATCH es visible siempre;
                    ' si es el transversal de otra union, visible solo si esta union
                    ' arrastra RX/UT RAFA o ES TT.
                    esReq = EsReqDetalleMarcaje(dr, endCod) OrElse esSugerida = 1
                End If

                ' Union eligibility is required too, so a sheet row in an ineligible union still
                ' gets es_req 0. For example, esReq True with UnionElegibleReqMarcaje False gives
                ' 0.
                dr("es_req") = If(esReq AndAlso UnionElegibleReqMarcaje(dr), 1, 0)
            End If
        Next
    End Sub

    Private Sub SintetizarFilasUtMarcajeDetalle(dt As DataTable,
                                                 infoPorUnion As Dictionary(Of Integer, InfoUtRxUnion),
                                                 repPorUnion As Dictionary(Of Integer, DataRow),
                                                 pctRadPorUnion As Dictionary(Of Integer, Decimal),
                                                 marcajeRxPorUnion As Dictionary(Of Integer, DataRow))
        ' Same synthesis as analysis but with usarPctBatchEp set to True. The analysis path calls
        ' it with the default False.
        SintetizarFilasUtAnalisisUnion(dt, infoPorUnion, repPorUnion, pctRadPorUnion, marcajeRxPorUnion, usarPctBatchEp:=True)
    End Sub

    Private Sub SintetizarFilasUtAnalisisUnion(dt As DataTable,
                                               infoPorUnion As Dictionary(Of Integer, InfoUtRxUnion),
                                               repPorUnion As Dictionary(Of Integer, DataRow),
                                               pctRadPorUnion As Dictionary(Of Integer, Decimal),
                                               marcajeRxPorUnion As Dictionary(Of Integer, DataRow),
                                               Optional usarPctBatchEp As Boolean = False)
    End Sub

    ''' <summary>
    ''' Promueve a fila real el END UT automático marcado para union cuando el contexto esta en snapshot persistido.
    ''' Usa gstpr_wm_end_requeridos (vigente).
    ''' </summary>
    Private Function CargarMarcajeUtRealPorUniones(idsUniones As IList(Of Integer),
                                                   idEndUt As Integer) As Dictionary(Of Integer, DataRow)
        ' Returns an empty map for null or empty ids or a non-positive END id. Ids are reduced to
        ' distinct positive values, so {5, 0, 5, 7} becomes "5,7" in the IN list.
        Dim mapa As New Dictionary(Of Integer, DataRow)
        If idsUniones Is Nothing OrElse idsUniones.Count = 0 OrElse idEndUt <= 0 Then Return mapa

        Dim idsList = idsUniones.Where(Function(id) id > 0).Distinct().ToList()
        If idsList.Count = 0 Then Return mapa

        Dim inIds = String.Join(",", idsList.Select(Function(id) id.ToString(CultureInfo.InvariantCulture)))
        Dim endUtStr = idEndUt.ToString(CultureInfo.InvariantCulture)
        ' Reads each live requirement of the given END for these unions. estado_end takes the
        ' first matching case in this order: rejected report (a live sector with resultado other
        ' than 1), liberado, report, remittance, n_a date, v_b_ok date, otherwise 'marcado'.
        ' YEAR(...) > 1 excludes zero dates. The subquery ranks each requirement's live links: a
        ' link with a report first, then one with a remittance, then the highest link id. Only
        ' rank 1 is kept, so each requirement joins at most one remittance and one report.
        Dim sql =
            "SELECT rq.id_union, rq.id_end_requerido, rq.liberado, rq.v_b_ok, rq.n_a, " &
            "rem.cod_end_remesa AS remesa, inf.cod_end_informe AS informe, " &
            "CASE WHEN ri.id_end_informe IS NOT NULL AND EXISTS (" &
            "  SELECT 1 FROM gstpr_wm_end_sectores sc_ut " &
            "  WHERE sc_ut.id_end_requerido = rq.id_end_requerido AND sc_ut.f_eliminar IS NULL " &
            "    AND sc_ut.id_end_requerido_r_i IS NOT NULL AND sc_ut.resultado <> 1" &
            ") THEN 'informe_rechazado' " &
            "WHEN IFNULL(rq.liberado, 0) = 1 THEN 'liberado' " &
            "WHEN ri.id_end_informe IS NOT NULL THEN 'informe' " &
            "WHEN ri.id_end_remesa IS NOT NULL THEN 'remesa' " &
            "WHEN rq.n_a IS NOT NULL AND YEAR(IFNULL(rq.n_a, '1900-01-01')) > 1 THEN 'n_a_sin_informe' " &
            "WHEN rq.v_b_ok IS NOT NULL AND YEAR(IFNULL(rq.v_b_ok, '1900-01-01')) > 1 THEN 'ok_sin_informe' " &
            "ELSE 'marcado' END AS estado_end " &
            "FROM gstpr_wm_end_requeridos rq " &
            "LEFT JOIN ( " &
            "  SELECT ri0.id_end_requerido, ri0.id_end_remesa, ri0.id_end_informe, " &
            "    ROW_NUMBER() OVER (PARTITION BY ri0.id_end_requerido ORDER BY " &
            "      CASE WHEN ri0.id_end_informe IS NOT NULL THEN 0 " &
            "WHEN ri0.id_end_remesa IS NOT NULL THEN 1 ELSE 2 END, " &
            "      ri0.id_end_requerido_r_i DESC) AS rn " &
            "  FROM gstpr_wm_end_requeridos_r_i ri0 " &
            "  WHERE ri0.f_eliminar IS NULL " &
            ") ri ON ri.id_end_requerido = rq.id_end_requerido AND ri.rn = 1 " &
            "LEFT JOIN gstpr_wm_end_remesas rem ON rem.id_end_remesa = ri.id_end_remesa AND rem.f_eliminar IS NULL " &
            "LEFT JOIN gstpr_wm_end_informes inf ON inf.id_end_informe = ri.id_end_informe AND inf.f_eliminar IS NULL " &
            "WHERE rq.f_eliminar IS NULL AND rq.id_end = " & endUtStr &
            " AND rq.id_union IN (" & inIds & ")"

        Dim dtMk = EjecutarConsulta(sql, Sub(cmd) Return, 0)
        ' A null query result gives an empty map, exactly as if no union had a requirement.
        If dtMk Is Nothing Then Return mapa

        For Each dr As DataRow In dtMk.Rows
            If dr.IsNull("id_union") Then Continue For
            Dim idUnion As Integer = Convert.ToInt32(dr("id_union"), CultureInfo.InvariantCulture)
            ' If a union has several requirements for this END, the first row returned wins. The
            ' query has no ORDER BY, so which row that is depends on the database.
            If idUnion <= 0 OrElse mapa.ContainsKey(idUnion) Then Continue For
            mapa(idUnion) = dr
        Next

        Return mapa
    End Function

    Private Sub AplicarMarcajeUtRealEnFilaSintetica(nr As DataRow,
                                                    marcajeUtReal As Dictionary(Of Integer, DataRow),
                                                    idUnion As Integer)
        ' Does nothing when any input is missing or the union has no persisted requirement.
        If nr Is Nothing OrElse marcajeUtReal Is Nothing OrElse idUnion <= 0 Then Return
        Dim marcaje As DataRow = Nothing
        If Not marcajeUtReal.TryGetValue(idUnion, marcaje) OrElse marcaje Is Nothing Then Return

        Dim dtTarget = nr.Table
        ' Only columns present in the target are written. id_end_requerido, liberado and
        ' estado_end are copied only when the source is non-null, so existing values survive.
        ' v_b_ok and n_a are overwritten, with DBNull when the source is null.
        If dtTarget.Columns.Contains("id_end_requerido") AndAlso Not marcaje.IsNull("id_end_requerido") Then
            nr("id_end_requerido") = marcaje("id_end_requerido")
        End If
        If dtTarget.Columns.Contains("liberado") AndAlso Not marcaje.IsNull("liberado") Then
            nr("liberado") = marcaje("liberado")
        End If
        If dtTarget.Columns.Contains("v_b_ok") Then
            nr("v_b_ok") = If(marcaje.IsNull("v_b_ok"), DBNull.Value, marcaje("v_b_ok"))
        End If
        If dtTarget.Columns.Contains("n_a") Then
            nr("n_a") = If(marcaje.IsNull("n_a"), DBNull.Value, marcaje("n_a"))
        End If
        If dtTarget.Columns.Contains("remesa") Then
            ' Remittance and report codes are trimmed. Blank or whitespace-only values become
            ' DBNull rather than an empty string.
            Dim remStr = If(marcaje.IsNull("remesa"), "",
                            Convert.ToString(marcaje("remesa"), CultureInfo.InvariantCulture).Trim())
            nr("remesa") = If(remStr <> "", CObj(remStr), DBNull.Value)
        End If
        If dtTarget.Columns.Contains("informe") Then
            Dim infStr = If(marcaje.IsNull("informe"), "",
                            Convert.ToString(marcaje("informe"), CultureInfo.InvariantCulture).Trim())
            nr("informe") = If(infStr <> "", CObj(infStr), DBNull.Value)
        End If
        If dtTarget.Columns.Contains("estado_end") AndAlso Not marcaje.IsNull("estado_end") Then
            nr("estado_end") = Convert.ToString(marcaje("estado_end"), CultureInfo.InvariantCulture)
        End If
    End Sub

    Private Function ResolverPctUtSinteticoUnion(dt As DataTable,
                                                 idUnion As Integer,
                                                 plantilla As DataRow,
                                                 pctRadPorUnion As Dictionary(Of Integer, Decimal),
                                                 Optional preferirBatchEp As Boolean = False) As Decimal?
        ' Returns Nothing for a non-positive union or a missing template. Resolution order: first
        ' the template's batch EP percentage, when preferred and strictly between 0 and 100. Next,
        ' the first UT-family row of the same union in table order with a percentage in that
        ' range. Last, the radiography fallback.
        If idUnion <= 0 OrElse plantilla Is Nothing Then Return Nothing

        If preferirBatchEp Then
            Dim batchEp = LeerBatchPorcentajeEpRow(plantilla)
            If batchEp > 0D AndAlso batchEp < 100D Then Return batchEp
        End If

        If dt IsNot Nothing Then
            ' Scans every table row on each call. A UT row at 100 is skipped, so with rows at 100
            ' then 25 the result is 25.
            For Each r As DataRow In dt.Rows
                If r.IsNull("id_union") Then Continue For
                If Convert.ToInt32(r("id_union"), CultureInfo.InvariantCulture) <> idUnion Then Continue For
                Dim codEnd = Convert.ToString(r("cod_end"), CultureInfo.InvariantCulture)
                If Not EsEndFamiliaUt(codEnd) Then Continue For
                If r.IsNull("porcentaje") Then Continue For
                Dim pctExistente = Convert.ToDecimal(r("porcentaje"), CultureInfo.InvariantCulture)
                If pctExistente > 0D AndAlso pctExistente < 100D Then
                    Return pctExistente
                End If
            Next
        End If

        Return ResolverPctRadiografiaUnionDesdeFilas(dt, idUnion, plantilla, pctRadPorUnion)
    End Function

    ''' <summary>
    ''' Adjusts aplica_ut_rx and porcentaje for PWHT, Rx ATT/DTT, PM and UT-family ENDs, depending
    ''' on whether the union is under heat treatment. Per-union PWHT and PM ATT/DTT applicability
    ''' are derived first, and the PWHT map is published on the table. With no per-union info, TT
    ''' status and effective UT/Rx are taken from the rows themselves.
    ''' </summary>
    Private Sub AplicarEndsEspecificacionTratamientoTermicoDetalle(idAsunto As Integer,
                                                                   dt As DataTable,
                                                                   Optional infoPorUnion As Dictionary(Of Integer, InfoUtRxUnion) = Nothing,
                                                                   Optional pctRadPorUnion As Dictionary(Of Integer, Decimal) = Nothing)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return

        ' Sin info UT/Rx previa: TT y UT/Rx efectivo se resuelven desde las filas.
        Dim ttPorUnion As Dictionary(Of Integer, Boolean) = Nothing
        Dim utRxEffPorUnion As Dictionary(Of Integer, String) = Nothing
        ' The row maps are built only when no per-union info was passed, and later code reads them
        ' only in that case. A union counts as TT if any of its rows is TT. The effective UT/Rx
        ' value comes from the union's first row.
        If infoPorUnion Is Nothing Then
            ttPorUnion = New Dictionary(Of Integer, Boolean)()
            utRxEffPorUnion = New Dictionary(Of Integer, String)()
            For Each dr As DataRow In dt.Rows
                If dr.IsNull("id_union") Then Continue For
                Dim idUnion As Integer = Convert.ToInt32(dr("id_union"), CultureInfo.InvariantCulture)
                If EsUnionTratamientoTermico(dr) Then
                    ttPorUnion(idUnion) = True
                End If
                If Not utRxEffPorUnion.ContainsKey(idUnion) Then
                    utRxEffPorUnion(idUnion) = ResolverEndUtRxEfectivo(dr, Nothing, 0)
                End If
            Next
        End If

        ' PWHT aplicable por unión (en ficha o con porcentaje aplicable).
        Dim pwhtAplicablePorUnion As New Dictionary(Of Integer, Boolean)()
        For Each dr As DataRow In dt.Rows
            If dr.IsNull("id_union") OrElse dr.IsNull("cod_end") Then Continue For
            If Not EsEndPwht(Convert.ToString(dr("cod_end"), CultureInfo.InvariantCulture)) Then Continue For
            Dim idUnion As Integer = Convert.ToInt32(dr("id_union"), CultureInfo.InvariantCulture)
            ' Applicability is an OR over the union's PWHT rows. Once true, later rows are not
            ' evaluated, so rows giving false then true end true.
            If Not pwhtAplicablePorUnion.ContainsKey(idUnion) OrElse Not pwhtAplicablePorUnion(idUnion) Then
                Dim enFicha = dt.Columns.Contains("id_end_requerido") AndAlso Not dr.IsNull("id_end_requerido")
                pwhtAplicablePorUnion(idUnion) = enFicha OrElse FilaLongTienePorcentajeEndAplicable(dr)
            End If
        Next
        ' Stored in ExtendedProperties under KeyPwhtAplicablePorUnion, so later steps can read it
        ' from the table itself.
        dt.ExtendedProperties(KeyPwhtAplicablePorUnion) = pwhtAplicablePorUnion

        ' Runs after the PWHT map is built. The unions it returns are then forced to PM ATT/DTT
        ' applicable.
        Dim unionesComplementoCien = AplicarComplementosCienEnFilasTtDetalle(idAsunto, dt, infoPorUnion, ttPorUnion, utRxEffPorUnion, pwhtAplicablePorUnion)

        ' PM ATT/DTT aplicable por unión.
        Dim pmAttDttAplicablePorUnion As New Dictionary(Of Integer, Boolean)()
        For Each dr As DataRow In dt.Rows
            If dr.IsNull("id_union") OrElse dr.IsNull("cod_end") Then Continue For
            If Not EsEndPmAttDtt(Convert.ToString(dr("cod_end"), CultureInfo.InvariantCulture)) Then Continue For
            Dim idUnion As Integer = Convert.ToInt32(dr("id_union"), CultureInfo.InvariantCulture)
            ' Same OR pattern as PWHT, computed from PM ATT/DTT rows before the complement unions
            ' are forced to True.
            If Not pmAttDttAplicablePorUnion.ContainsKey(idUnion) OrElse Not pmAttDttAplicablePorUnion(idUnion) Then
                Dim enFicha = dt.Columns.Contains("id_end_requerido") AndAlso Not dr.IsNull("id_end_requerido")
                pmAttDttAplicablePorUnion(idUnion) = enFicha OrElse FilaLongTienePorcentajeEndAplicable(dr)
            End If
        Next
        For Each idUnionCien As Integer In unionesComplementoCien
            pmAttDttAplicablePorUnion(idUnionCien) = True
        Next

        For Each dr As DataRow In dt.Rows
            If dr.IsNull("id_union") Then Continue For
            Dim idUnion As Integer = Convert.ToInt32(dr("id_union"), CultureInfo.InvariantCulture)

            Dim esTt As Boolean
            ' With per-union info, a union missing from the map is treated as not TT.
            If infoPorUnion IsNot Nothing Then
                Dim info As New InfoUtRxUnion()
                If infoPorUnion.TryGetValue(idUnion, info) Then
                    esTt = info.IsTT
                Else
                    esTt = False
                End If
            Else
                esTt = ttPorUnion.ContainsKey(idUnion)
            End If

            ' cod_end is trimmed before classification. This loop does not skip rows whose cod_end
            ' is null.
            Dim codEnd = Convert.ToString(dr("cod_end"), CultureInfo.InvariantCulture).Trim()
            Dim enFicha = dt.Columns.Contains("id_end_requerido") AndAlso Not dr.IsNull("id_end_requerido")
            Dim pwhtAplica = pwhtAplicablePorUnion.ContainsKey(idUnion) AndAlso pwhtAplicablePorUnion(idUnion)

            If esTt Then
                ' A PWHT row on a TT union applies when it is in the sheet or has an applicable
                ' percentage. When it applies, a null or non-positive percentage becomes 100.
                If EsEndPwht(codEnd) Then
                    If enFicha OrElse FilaLongTienePorcentajeEndAplicable(dr) Then
                        dr("aplica_ut_rx") = 1
                        If dr.IsNull("porcentaje") OrElse Convert.ToDecimal(dr("porcentaje"), CultureInfo.InvariantCulture) <= 0D Then
                            dr("porcentaje") = 100D
                        End If
                    Else
                        dr("aplica_ut_rx") = 0
                    End If
                ElseIf EsEndRxAtt(codEnd) Then
                    ' Rx ATT applies when the union's PWHT applies or the row is in the sheet. A
                    ' missing percentage is filled from the union's radiography percentage and
                    ' left unchanged if none resolves.
                    If pwhtAplica OrElse enFicha Then
                        dr("aplica_ut_rx") = 1
                        If dr.IsNull("porcentaje") OrElse Convert.ToDecimal(dr("porcentaje"), CultureInfo.InvariantCulture) <= 0D Then
                            Dim pctRad = ResolverPctRadiografiaUnionDesdeFilas(dt, idUnion, dr, pctRadPorUnion)
                            If pctRad.HasValue Then
                                dr("porcentaje") = pctRad.Value
                            End If
                        End If
                    Else
                        dr("aplica_ut_rx") = 0
                    End If
                ElseIf EsEndRxDtt(codEnd) Then
                    If pwhtAplica OrElse enFicha Then
                        dr("aplica_ut_rx") = 1
                        If dr.IsNull("porcentaje") OrElse Convert.ToDecimal(dr("porcentaje"), CultureInfo.InvariantCulture) <= 0D Then
                            Dim pctRad = ResolverPctRadiografiaUnionDesdeFilas(dt, idUnion, dr, pctRadPorUnion)
                            If pctRad.HasValue Then
                                dr("porcentaje") = pctRad.Value
                            End If
                        End If
                    Else
                        dr("aplica_ut_rx") = 0
                    End If
                ElseIf EsEndPmAttDtt(codEnd) Then
                    ' PM ATT/DTT needs a sheet entry, or union PWHT together with the row's own
                    ' applicable percentage.
                    If enFicha OrElse (pwhtAplica AndAlso FilaLongTienePorcentajeEndAplicable(dr)) Then
                        dr("aplica_ut_rx") = 1
                    Else
                        dr("aplica_ut_rx") = 0
                    End If
                ElseIf EsEndRxSimple(codEnd) AndAlso Not enFicha Then
                    If pwhtAplica Then
                        dr("aplica_ut_rx") = 0
                    End If
                ElseIf EsEndPmSimple(codEnd) AndAlso Not enFicha Then
                    ' A simple PM row outside the sheet is switched off only when both PWHT and PM
                    ' ATT/DTT apply to the union.
                    Dim pmAttDttAplica = pmAttDttAplicablePorUnion.ContainsKey(idUnion) AndAlso pmAttDttAplicablePorUnion(idUnion)
                    If pwhtAplica Then
                        If pmAttDttAplica Then
                            dr("aplica_ut_rx") = 0
                        End If
                    End If
                ElseIf EsEndFamiliaUt(codEnd) AndAlso Not enFicha Then
                    ' A UT-family row outside the sheet on a TT union simply follows whether it
                    ' has an applicable percentage.
                    dr("aplica_ut_rx") = If(FilaLongTienePorcentajeEndAplicable(dr), 1, 0)
                End If
            ElseIf EsEndRxAttDtt(codEnd) OrElse EsEndPmAttDtt(codEnd) OrElse EsEndPwht(codEnd) Then
                If Not enFicha Then
                    dr("aplica_ut_rx") = 0
                End If
            End If
        Next
    End Sub

End Module
