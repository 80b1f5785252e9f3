' Post-processes a DataTable of per-union analysis rows. It forces porcentaje to 100 on rows whose
' cod_end is in the union's complement list from the subject's rule cache. For TT unions with PWHT
' it appends synthetic rows cloned from a representative row, with their marking cleared. It also
' recomputes es_req and backfills optional columns with defaults. Public helpers turn estado_end,
' report and batch values into the text shown in the Informe column, and a few queries count
' requirements and linked unions or pick a sibling report by code suffix. The table must carry
' id_union, cod_end and porcentaje, while aplica_ut_rx, es_req and the marking columns are handled
' only when present.
Imports System.Globalization

Partial Public Module PorcentajeEndLiberacionConsultas

    ''' <summary>
    ''' Walks every detail row, resolves for its union whether it is TT and its eff value, and asks
    ''' the subject's rule cache which codes must be forced to 100% on that union. A row whose
    ''' trimmed cod_end is in that list gets porcentaje 100 and aplica_ut_rx 1. Rows already priced
    ''' from the catalogue are skipped, and so are PM/Rx ATT/DTT codes when PWHT does not apply.
    ''' Returns the unions with PWHT applicable whose list holds a PM ATT/DTT code.
    ''' </summary>
    Private Function AplicarComplementosCienEnFilasTtDetalle(
        idAsunto As Integer,
        dt As DataTable,
        infoPorUnion As Dictionary(Of Integer, InfoUtRxUnion),
        isTTPorUnion As Dictionary(Of Integer, Boolean),
        effPorUnion As Dictionary(Of Integer, String),
        pwhtAplicablePorUnion As Dictionary(Of Integer, Boolean)) As HashSet(Of Integer)

        Dim uniTtRxPwhtRestringido As New HashSet(Of Integer)
        If idAsunto <= 0 OrElse dt Is Nothing OrElse dt.Rows.Count = 0 Then Return uniTtRxPwhtRestringido

        ' Without cached complements for the subject nothing can be forced, so the table is left
        ' untouched and the empty set is returned.
        Dim cacheAsunto = PorcentajeEndEndUnionReglas.TryObtenerCacheAsunto(idAsunto)
        If cacheAsunto Is Nothing OrElse cacheAsunto.Complementos Is Nothing OrElse cacheAsunto.Complementos.Count = 0 Then
            Return uniTtRxPwhtRestringido
        End If

        ' Complement lists are computed once per union, from the first row of that union met in
        ' the loop; later rows of the same union reuse that list, so their own values do not
        ' change it.
        Dim cacheEndsPorUnion As New Dictionary(Of Integer, List(Of String))

        For Each r As DataRow In dt.Rows
            Dim glw As String

            If r.IsNull("id_union") Then Continue For
            Dim idUnion As Integer = Convert.ToInt32(r("id_union"), CultureInfo.InvariantCulture)
            Dim isTT As Boolean
            Dim effUn As String
            ' When infoPorUnion is supplied it takes precedence over isTTPorUnion and effPorUnion;
            ' a union missing from it is treated as non-TT with eff "Rx".
            If infoPorUnion IsNot Nothing Then
                Dim info As New InfoUtRxUnion()
                If infoPorUnion.TryGetValue(idUnion, info) Then
                    isTT = info.IsTT
                    effUn = info.Eff
                Else
                    isTT = False
                    effUn = "Rx"
                End If
            Else
                ' Without infoPorUnion, the union is TT only when isTTPorUnion holds True
                ' for it.
                isTT = isTTPorUnion IsNot Nothing AndAlso isTTPorUnion.ContainsKey(idUnion) AndAlso isTTPorUnion(idUnion)
                ' A union absent from effPorUnion also falls back to eff "Rx".
                effUn = If(effPorUnion IsNot Nothing AndAlso effPorUnion.ContainsKey(idUnion),
                           effPorUnion(idUnion),
                           "Rx")
            End If
            ' PWHT counts as applicable only when the map explicitly holds True; a missing map or
            ' key means not applicable, which later blocks the ATT/DTT codes for this union.
            Dim pwhtAplicable As Boolean =
                pwhtAplicablePorUnion IsNot Nothing AndAlso
                pwhtAplicablePorUnion.ContainsKey(idUnion) AndAlso
                pwhtAplicablePorUnion(idUnion)
            ' A TT union is always treated as having radiography; otherwise this depends on the
            ' eff value.
            Dim uTieneRadio As Boolean = isTT OrElse UnionTieneRadiografiaActiva(effUn)

            Dim endsUnion As List(Of String) = Nothing
            If Not cacheEndsPorUnion.TryGetValue(idUnion, endsUnion) Then
                endsUnion = PorcentajeEndEndUnionReglas.EndsComplementoCienEnUnionConCache(
                    cacheAsunto,
                    r,
                    isTT,
                    effUn,
                    uTieneRadio,
                    Nothing)
                cacheEndsPorUnion(idUnion) = endsUnion
                ' The restricted set is filled only while a union's list is first computed, so
                ' each union is tested once; a union with ten rows, PWHT applicable and a PM
                ' ATT/DTT code in its list is added a single time.
                If pwhtAplicable Then
                    For Each cod In endsUnion
                        If EsEndPmAttDtt(cod) Then
                            uniTtRxPwhtRestringido.Add(idUnion)
                            Exit For
                        End If
                    Next
                End If
            End If
            ' An empty list means nothing to force for this union, so its rows are skipped before
            ' cod_end is even read.
            If endsUnion.Count = 0 Then Continue For
            If r.IsNull("cod_end") Then Continue For

            glw = Convert.ToString(r("cod_end"), CultureInfo.InvariantCulture).Trim()
            If glw = "" Then Continue For
            If FilaTienePctCatalogoEnd(r) Then
                ' La fila ya trae porcentaje desde catalogo; no se reasigna aqui.
                Continue For
            End If
            ' Worked case: list {A, B} and a row cod_end " B " trim to B and match; if B is a PM
            ' or Rx ATT/DTT code and PWHT does not apply, the row keeps its existing porcentaje.
            If endsUnion.Any(Function(c) c = glw) Then
                If EsEndPmAttDtt(glw) OrElse EsEndRxAttDtt(glw) Then
                    If Not pwhtAplicable Then Continue For
                End If
                ' Setting aplica_ut_rx to 1 makes the row count in the union/UT grouped view, as
                ' FilaAnalisisUnionCuentaEnd reads that column.
                r("porcentaje") = 100D
                If dt.Columns.Contains("aplica_ut_rx") Then r("aplica_ut_rx") = 1
            End If
        Next

        Return uniTtRxPwhtRestringido
    End Function

    ''' <summary>
    ''' Each TT union in infoPorUnion that has a representative row and a PWHT flag gets synthetic
    ''' rows. RxATT is added, plus RxDTT when eff is "Rx", at the union's radiography percentage
    ''' unless the flags already report them. Then each PM ATT/DTT complement code not yet in the
    ''' table is added at 100%. Non-TT unions, and unions without a representative row or PWHT, get
    ''' nothing.
    ''' </summary>
    Private Sub SintetizarFilasTtEspecificacionAnalisis(
        idAsunto As Integer,
        dt As DataTable,
        repPorUnion As Dictionary(Of Integer, DataRow),
        infoPorUnion As Dictionary(Of Integer, InfoUtRxUnion),
        pctRadPorUnion As Dictionary(Of Integer, Decimal),
        flagsTtPorUnion As Dictionary(Of Integer, FlagsEndTtUnion))

        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Exit Sub
        If repPorUnion Is Nothing OrElse infoPorUnion Is Nothing Then Exit Sub

        ' The end ids are looked up once; a non-positive id means the code could not be resolved,
        ' and that synthetic row is not added.
        Dim idEndRxAtt As Integer = ResolverIdEndPorCodEnd("RxATT")
        Dim idEndRxDtt As Integer = ResolverIdEndPorCodEnd("RxDTT")
        Dim cacheAsunto = PorcentajeEndEndUnionReglas.TryObtenerCacheAsunto(idAsunto)
        ' Snapshot of the codes already present per union, built before any row is appended and
        ' kept current below so the same code is never added twice for one union.
        Dim mapaEndsDetalle = ConstruirMapaEndsPorUnionDetalle(dt)

        ' BeginLoadData suspends notifications, index upkeep and constraints while rows are
        ' appended; the Finally block ensures EndLoadData runs even when a step throws.
        dt.BeginLoadData()
        Try
            For Each kv In infoPorUnion
                If Not kv.Value.IsTT Then Continue For

                Dim idUnion As Integer = kv.Key
                Dim repUnion As DataRow = Nothing
                If Not repPorUnion.TryGetValue(idUnion, repUnion) OrElse repUnion Is Nothing Then
                    Continue For
                End If

                ' When the union has no flags entry, a freshly constructed FlagsEndTtUnion is
                ' used, so the PWHT test below decides from its defaults.
                Dim flags As New FlagsEndTtUnion()
                If flagsTtPorUnion IsNot Nothing AndAlso flagsTtPorUnion.ContainsKey(idUnion) Then
                    flags = flagsTtPorUnion(idUnion)
                End If

                If Not flags.TienePwht Then
                    Continue For
                End If

                ' When no percentage can be resolved from the rows or the map, 100 is used, so the
                ' Rx rows are always created with some percentage.
                Dim pctRadUnion As Decimal? = ResolverPctRadiografiaUnionDesdeFilas(dt, idUnion, repUnion, pctRadPorUnion)
                If Not pctRadUnion.HasValue Then
                    pctRadUnion = 100D
                End If
                If pctRadUnion.HasValue Then
                    If Not flags.TieneRxAtt AndAlso idEndRxAtt > 0 Then
                        AgregarFilaTtSinteticaAnalisis(dt, repUnion, idUnion, idEndRxAtt, "RxATT", pctRadUnion.Value)
                    End If

                    ' RxDTT is added only for eff "Rx", compared without case; RxATT does not
                    ' depend on eff.
                    If String.Equals(kv.Value.Eff, "Rx", StringComparison.OrdinalIgnoreCase) AndAlso
                       Not flags.TieneRxDtt AndAlso idEndRxDtt > 0 Then
                        AgregarFilaTtSinteticaAnalisis(dt, repUnion, idUnion, idEndRxDtt, "RxDTT", pctRadUnion.Value)
                    End If
                End If

                If cacheAsunto IsNot Nothing Then
                    ' Only TT unions reach this point, so uTieneRadio is always True here; unlike
                    ' the 100% pass over existing rows, this call passes the piece type to the
                    ' rule lookup.
                    Dim uTieneRadio As Boolean = kv.Value.IsTT OrElse UnionTieneRadiografiaActiva(kv.Value.Eff)

                    Dim endsRest = PorcentajeEndEndUnionReglas.EndsComplementoCienEnUnionConCache(
                        cacheAsunto,
                        repUnion,
                        kv.Value.IsTT,
                        kv.Value.Eff,
                        uTieneRadio,
                        kv.Value.TipoPieza)

                    ' Only PM ATT/DTT codes are synthesized here; other complement codes are left
                    ' to the 100% pass over existing rows.
                    For Each codEndRest In endsRest
                        If Not EsEndPmAttDtt(codEndRest) Then Continue For

                        Dim endsUnionDetalle As HashSet(Of String) = Nothing
                        ' The lookup is case-insensitive because every set in mapaEndsDetalle uses
                        ' OrdinalIgnoreCase.
                        Dim yaExisteEnDetalle As Boolean =
                            mapaEndsDetalle.TryGetValue(idUnion, endsUnionDetalle) AndAlso
                            endsUnionDetalle.Contains(codEndRest)

                        If yaExisteEnDetalle Then Continue For

                        Dim idEndRest As Integer = ResolverIdEndPorCodEnd(codEndRest)
                        If idEndRest <= 0 Then Continue For

                        AgregarFilaTtSinteticaAnalisis(dt, repUnion, idUnion, idEndRest, codEndRest, 100D)

                        ' A union with no detail codes yet gets a new set, registered in the map
                        ' so later codes in this same loop see it.
                        If endsUnionDetalle Is Nothing Then
                            endsUnionDetalle = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                            mapaEndsDetalle(idUnion) = endsUnionDetalle
                        End If
                        endsUnionDetalle.Add(codEndRest)
                    Next
                End If
            Next
        Finally
            dt.EndLoadData()
        End Try
    End Sub

    ''' <summary>
    ''' Groups the trimmed, non-empty cod_end values by id_union into case-insensitive sets; rows
    ''' with a null union or code are ignored, and a null table gives an empty map.
    ''' </summary>
    Private Function ConstruirMapaEndsPorUnionDetalle(dt As DataTable) As Dictionary(Of Integer, HashSet(Of String))
        Dim mapa As New Dictionary(Of Integer, HashSet(Of String))
        If dt Is Nothing Then Return mapa

        For Each r As DataRow In dt.Rows
            If r.IsNull("id_union") OrElse r.IsNull("cod_end") Then Continue For

            Dim idUnion As Integer = Convert.ToInt32(r("id_union"), CultureInfo.InvariantCulture)
            Dim codEnd As String = Convert.ToString(r("cod_end"), CultureInfo.InvariantCulture).Trim()
            If codEnd = "" Then Continue For

            Dim eps As HashSet(Of String) = Nothing
            If Not mapa.TryGetValue(idUnion, eps) Then
                eps = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                mapa(idUnion) = eps
            End If
            eps.Add(codEnd)
        Next

        Return mapa
    End Function

    ''' <summary>
    ''' Clones the representative row column by column, then overrides union, code, end id and
    ''' percentage, marks the row for the UT/RX view when that column exists, clears its marking
    ''' state and appends it to the same table.
    ''' </summary>
    Private Sub AgregarFilaTtSinteticaAnalisis(
        dt As DataTable,
        plantilla As DataRow,
        idUnion As Integer,
        idEnd As Integer,
        codEnd As String,
        porcentaje As Decimal)

        Dim nr As DataRow = dt.NewRow()
        For Each col As DataColumn In dt.Columns
            nr(col) = plantilla(col)
        Next
        nr("id_union") = idUnion
        nr("cod_end") = codEnd
        nr("id_end") = idEnd
        nr("porcentaje") = porcentaje
        If dt.Columns.Contains("aplica_ut_rx") Then nr("aplica_ut_rx") = 1
        ' Clearing has to follow the copy loop, otherwise the synthetic row would carry the
        ' template's report, batch and approval values.
        LimpiarMarcajeInformeEnFilaSintetica(nr)
        dt.Rows.Add(nr)
    End Sub

    ''' <summary>
    ''' Resets each marking column present in the table to null, with liberado 0 and estado_end
    ''' "sin_marcar"; absent columns are skipped, so narrower tables work too.
    ''' </summary>
    Private Sub LimpiarMarcajeInformeEnFilaSintetica(nr As DataRow)
        If nr Is Nothing OrElse nr.Table Is Nothing Then Exit Sub

        Dim dt As DataTable = nr.Table
        If dt.Columns.Contains("id_end_requerido") Then nr("id_end_requerido") = DBNull.Value
        If dt.Columns.Contains("id_end_remesa") Then nr("id_end_remesa") = DBNull.Value
        If dt.Columns.Contains("id_end_informe") Then nr("id_end_informe") = DBNull.Value
        If dt.Columns.Contains("liberado") Then nr("liberado") = 0
        If dt.Columns.Contains("v_b_ok") Then nr("v_b_ok") = DBNull.Value
        If dt.Columns.Contains("n_a") Then nr("n_a") = DBNull.Value
        If dt.Columns.Contains("informe") Then nr("informe") = DBNull.Value
        If dt.Columns.Contains("remesa") Then nr("remesa") = DBNull.Value
        If dt.Columns.Contains("estado_end") Then nr("estado_end") = "sin_marcar"
        If dt.Columns.Contains("qa_interno") Then nr("qa_interno") = DBNull.Value
    End Sub

    ''' <summary>
    ''' Recomputes es_req only for rows whose trimmed code is PWHT, Rx ATT/DTT or PM ATT/DTT, and
    ''' when aplica_ut_rx exists only where it equals 1; every other row keeps its value. A
    ''' qualifying row gets 1 only when both the detail check and the union check pass, else 0.
    ''' </summary>
    Private Sub ActualizarEsReqFilasTtSintetizadasMarcaje(dt As DataTable)
        If dt Is Nothing OrElse Not dt.Columns.Contains("es_req") Then Exit Sub

        For Each r As DataRow In dt.Rows
            If r.IsNull("cod_end") Then Continue For

            Dim codEnd As String = Convert.ToString(r("cod_end"), CultureInfo.InvariantCulture).Trim()
            If Not EsEndPwht(codEnd) AndAlso
               Not EsEndRxAttDtt(codEnd) AndAlso
               Not EsEndPmAttDtt(codEnd) Then Continue For

            If dt.Columns.Contains("aplica_ut_rx") Then
                If r.IsNull("aplica_ut_rx") OrElse
                   Convert.ToInt32(r("aplica_ut_rx"), CultureInfo.InvariantCulture) <> 1 Then
                    Continue For
                End If
            End If

            Dim elegibleETD As Boolean = EsReqDetalleMarcaje(r, codEnd)
            r("es_req") = If(elegibleETD AndAlso UnionElegibleReqMarcaje(r), 1, 0)
        Next
    End Sub

    ''' <summary>
    ''' Copies porcentaje from the Rx marking row of the same union onto dest; nothing changes when
    ''' the id is not positive, the union has no Rx row or its percentage is null.
    ''' </summary>
    Private Sub HeredarMarcajeAnalisisUtDesdeRx(
        dest As DataRow,
        marcajeRxPorUnion As Dictionary(Of Integer, DataRow),
        idUnion As Integer)
        If dest Is Nothing OrElse marcajeRxPorUnion Is Nothing OrElse idUnion <= 0 Then Exit Sub
        Dim srcRx As DataRow = Nothing
        If Not marcajeRxPorUnion.TryGetValue(idUnion, srcRx) OrElse srcRx Is Nothing Then Exit Sub
        If dest.Table.Columns.Contains("porcentaje") AndAlso Not srcRx.IsNull("porcentaje") Then
            dest("porcentaje") = srcRx("porcentaje")
        End If
    End Sub

    ''' <summary>
    ''' Copies one column only when both rows' tables have it, writing DBNull explicitly so a null
    ''' source clears the destination.
    ''' </summary>
    Private Sub CopiarCampoOpcionalFila(dest As DataRow, src As DataRow, col As String)
        If dest Is Nothing OrElse src Is Nothing Then Exit Sub
        If Not dest.Table.Columns.Contains(col) OrElse Not src.Table.Columns.Contains(col) Then Exit Sub
        If src.IsNull(col) Then
            dest(col) = DBNull.Value
        Else
            dest(col) = src(col)
        End If
    End Sub

    ''' <summary>
    ''' Ensures each optional analysis column exists and fills its null cells with a default, so
    ''' later code can read them without checking; columns whose default is DBNull stay null.
    ''' </summary>
    Private Sub PrepararColumnasOpcionalesAnalisisUnion(dt As DataTable)
        If dt Is Nothing Then Exit Sub
        AgregarColumnaOpcionalAnalisis(dt, "sugerida", GetType(Integer), 0)
        AgregarColumnaOpcionalAnalisis(dt, "es_req", GetType(Integer), 0)
        AgregarColumnaOpcionalAnalisis(dt, "batch_no_ep", GetType(String), "")
        AgregarColumnaOpcionalAnalisis(dt, "posicion_en_batch", GetType(Integer), DBNull.Value)
        AgregarColumnaOpcionalAnalisis(dt, "batch_id_soldador", GetType(Integer), 0)
        AgregarColumnaOpcionalAnalisis(dt, "batch_id_wps", GetType(Integer), 0)
        AgregarColumnaOpcionalAnalisis(dt, "batch_ensayado", GetType(Integer), 0)
        AgregarColumnaOpcionalAnalisis(dt, "batch_porcentaje_ep", GetType(Decimal), DBNull.Value)
        AgregarColumnaOpcionalAnalisis(dt, "batch_tooltip", GetType(String), "")
        AgregarColumnaOpcionalAnalisis(dt, "fecha_soldado", GetType(Date), DBNull.Value)
        AgregarColumnaOpcionalAnalisis(dt, "n_soldador_prod", GetType(Integer), 0)
        AgregarColumnaOpcionalAnalisis(dt, "id_wps_prod", GetType(Integer), 0)
        AgregarColumnaOpcionalAnalisis(dt, "elem1_nombre_wm", GetType(String), "")
        AgregarColumnaOpcionalAnalisis(dt, "elem2_nombre_wm", GetType(String), "")
        AgregarColumnaOpcionalAnalisis(dt, "group_1_ep", GetType(String), "")
        AgregarColumnaOpcionalAnalisis(dt, "group_2_ep", GetType(String), "")
        AgregarColumnaOpcionalAnalisis(dt, "rn_muestreo_unidad", GetType(Integer), DBNull.Value)
        AgregarColumnaOpcionalAnalisis(dt, "cuenta_soldadas", GetType(Integer), 1)
        AgregarColumnaOpcionalAnalisis(dt, "cuenta_soportes", GetType(Integer), 0)
    End Sub

    ''' <summary>
    ''' A newly added column is null on every existing row, so every row gets the default; for an
    ''' existing column only null cells are filled and other values are kept.
    ''' </summary>
    Private Sub AgregarColumnaOpcionalAnalisis(dt As DataTable, nombre As String, tipo As Type, valorDefecto As Object)
        If Not dt.Columns.Contains(nombre) Then dt.Columns.Add(nombre, tipo)
        For Each r As DataRow In dt.Rows
            If r.IsNull(nombre) Then r(nombre) = valorDefecto
        Next
    End Sub

    ''' <summary>
    ''' True si la fila aplica en la vista agrupada por Union/UT
    ''' (aplica_ut_rx = 1, o columna ausente o nula).
    ''' </summary>
    Public Function FilaAnalisisUnionCuentaEnd(row As DataRow) As Boolean
        If row Is Nothing Then Return False
        If row.Table.Columns.Contains("aplica_ut_rx") AndAlso Not row.IsNull("aplica_ut_rx") Then
            Return Convert.ToInt32(row("aplica_ut_rx"), CultureInfo.InvariantCulture) = 1
        End If
        Return True
    End Function

    ''' <summary>
    ''' Runs the shared UT/RX enrichment over the table in the detail-marking context.
    ''' </summary>
    Private Sub AplicarReglaUtRxComplementariaDetalleMarcaje(dt As DataTable, idAsunto As Integer)
        EnriquecerUnionEndUtRx(idAsunto, dt, UnionEndUtRxContexto.DetalleMarcaje, Nothing, True)
    End Sub

    Private Sub PersistirTecnicasUnionesDesdeInfo(
        idAsunto As Integer,
        infoPorUnion As Dictionary(Of Integer, InfoUtRxUnion))
    End Sub

    ''' <summary>
    ''' Texto visible en detalle de marcaje (columna Informe).
    ''' </summary>
    Public Function TextoEstadoVisibleDetalleMarcaje(
        estadoEnd As String,
        remesa As String,
        informe As String,
        Optional batchNo As String = "",
        Optional vBOk As Object = Nothing,
        Optional nA As Object = Nothing,
        Optional sectores As String = "") As String
        ' Inputs are null-safe and trimmed, the state is compared in lower case, and a report or
        ' batch value of "0" is treated as empty.
        Dim est As String = If(estadoEnd, "").Trim().ToLowerInvariant()
        Dim inf As String = If(informe, "").Trim()
        Dim rms As String = If(remesa, "").Trim()
        If inf = "0" Then inf = ""
        If rms = "0" Then rms = ""

        ' Precedence is rejection, release, report, then batch; for example estado "rechazado",
        ' informe "0" and sectores "S2" give "Informe · S2".
        If est = "informe_rechazado" OrElse est = "rechazado" Then
            Dim sec As String = If(sectores, "").Trim()
            Dim refRechazo As String = If(inf.Length > 0, inf, "Informe")
            Return If(sec.Length > 0, refRechazo & " · " & sec, refRechazo)
        End If

        If est = "liberado" Then
            Return If(inf.Length > 0, inf, "Liberado")
        End If

        ' Any report code wins over a batch code even when the state is not "informe".
        If est = "informe" OrElse inf.Length > 0 Then
            Return If(inf.Length > 0, inf, "Informe")
        End If

        If rms.Length > 0 OrElse est = "remesa" Then
            Return If(rms.Length > 0, rms, "Remesa")
        End If

        ' Confirmed rows without a report show nothing here; TextoConfirmadoDetalleMarcaje
        ' produces their letter.
        If FechaCampoValida(vBOk) OrElse est = "ok_sin_informe" Then
            Return ""
        End If
        If FechaCampoValida(nA) OrElse est = "n_a_sin_informe" Then
            Return ""
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Counts active requirement rows whose union is not deleted and whose isometric belongs to the
    ''' subject; returns 0 for a non-positive id or an empty result.
    ''' </summary>
    Public Function ContarRequeridosMarcajeAsunto(idAsunto As Integer) As Integer
        If idAsunto <= 0 Then Return 0
        Dim dt = EjecutarConsulta(
            "SELECT COUNT(*) AS n FROM gstpr_wm_end_requeridos rq " &
            "INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL " &
            "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.id_asunto = @a " &
            "WHERE rq.f_eliminar IS NULL",
            Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto),
            0)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return 0
        Return Convert.ToInt32(dt.Rows(0)("n"), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Uniones UT distintas vinculadas al informe (al menos un requerido activo).
    ''' </summary>
    Public Function ContarUnionesVinculadasInforme(idInforme As Integer,
                                                   Optional idAsunto As Integer = 0) As Integer
        If idInforme <= 0 Then Return 0
        Dim filtroAsunto As String = ""
        Dim sqlJoinRq As String = ""
        ' The union and isometric joins and the @a parameter are added only when a subject is
        ' given; otherwise every active requirement linked to the report is counted, whatever its
        ' subject.
        If idAsunto > 0 Then
            sqlJoinRq = " INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL" &
                        " INNER JOIN gstpr_wm_isometricos iso ON iso.id_isometrico = u.id_isometrico" &
                        " AND iso.f_eliminar IS NULL AND iso.id_asunto = @a "
        End If
        Dim dt = EjecutarConsulta(
            "SELECT COUNT(DISTINCT rq.id_union) AS n FROM gstpr_wm_end_requeridos rq " &
            sqlJoinRq &
            "INNER JOIN gstpr_wm_end_requeridos_r_i ri " &
            "ON ri.id_end_requerido = rq.id_end_requerido AND ri.f_eliminar IS NULL " &
            "WHERE rq.f_eliminar IS NULL AND ri.id_end_informe = @i" & filtroAsunto,
            Sub(cmd)
                cmd.Parameters.AddWithValue("@i", idInforme)
                If idAsunto > 0 Then cmd.Parameters.AddWithValue("@a", idAsunto)
            End Sub,
            0)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return 0
        Return Convert.ToInt32(dt.Rows(0)("n"), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Otro informe del mismo asunto cuyo codigo acaba en el mismo numero que el de origen,
    ''' con uniones vinculadas; se elige el de mas uniones.
    ''' </summary>
    Public Function BuscarInformeHomologoConVinculos(idAsunto As Integer, idInforme As Integer) As InformeHomologoMarcaje
        ' An empty InformeHomologoMarcaje is returned for non-positive ids or when no candidate
        ' report exists.
        Dim vacio As New InformeHomologoMarcaje()
        If idAsunto <= 0 OrElse idInforme <= 0 Then Return vacio
        ' The MySQL query takes the last space-separated token of the origin report code and
        ' matches other active reports of the same subject whose code ends with it, compared in
        ' latin1, counting distinct active unions linked through requirements. Origin "RX 0042"
        ' gives the pattern '%0042'. Ties on union count go to the higher report id.
        Dim dt = EjecutarConsulta(
            "SELECT i2.id_end_informe, i2.cod_end_informe, COUNT(DISTINCT rq.id_union) AS n " &
            "FROM gstpr_wm_end_informes i0 " &
            "INNER JOIN gstpr_wm_end_informes i2 ON i2.id_asunto = i0.id_asunto AND i2.f_eliminar IS NULL" &
            " AND i2.id_end_informe <> i0.id_end_informe " &
            "INNER JOIN gstpr_wm_end_requeridos_r_i ri ON ri.id_end_informe = i2.id_end_informe AND ri.f_eliminar IS NULL " &
            "INNER JOIN gstpr_wm_end_requeridos rq ON rq.id_end_requerido = ri.id_end_requerido AND rq.f_eliminar IS NULL " &
            "INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL " &
            "INNER JOIN gstpr_wm_isometricos iso ON iso.id_isometrico = u.id_isometrico AND iso.f_eliminar IS NULL AND iso.id_asunto = @a " &
            "WHERE i0.id_end_informe = @i AND i0.f_eliminar IS NULL " &
            "AND CONVERT(i2.cod_end_informe USING latin1) LIKE " &
            "CONVERT(CONCAT('%', TRIM(SUBSTRING_INDEX(i0.cod_end_informe, ' ', -1))) USING latin1) " &
            "GROUP BY i2.id_end_informe, i2.cod_end_informe HAVING n > 0 " &
            "ORDER BY n DESC, i2.id_end_informe DESC LIMIT 1",
            Sub(cmd)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                cmd.Parameters.AddWithValue("@i", idInforme)
            End Sub,
            0)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return vacio
        Dim r = dt.Rows(0)
        Return New InformeHomologoMarcaje() With {
            .IdInforme = Convert.ToInt32(r("id_end_informe"), CultureInfo.InvariantCulture),
            .CodInforme = Convert.ToString(r("cod_end_informe"), CultureInfo.InvariantCulture).Trim(),
            .NUniones = Convert.ToInt32(r("n"), CultureInfo.InvariantCulture)
        }
    End Function

    ''' <summary>
    ''' Letra "A" / "N/A" para la columna Informe en filas confirmadas sin informe
    ''' (estado_end = ok_sin_informe o n_a_sin_informe, o fecha v_b_ok / n_a valida).
    ''' NUNCA muestra "Liberado".
    ''' </summary>
    Public Function TextoConfirmadoDetalleMarcaje(
        estadoEnd As String,
        informe As String,
        vBOk As Object,
        nA As Object) As String
        Dim est As String = If(estadoEnd, "").Trim().ToLowerInvariant()
        Dim inf As String = If(informe, "").Trim()
        If inf = "0" Then inf = ""

        ' Accepted or rejected states, or any report code other than "0", suppress the letter
        ' entirely.
        If est = "liberado" OrElse est = "informe" Then Return ""
        If est = "informe_rechazado" OrElse est = "rechazado" Then Return ""
        If inf.Length > 0 Then Return ""

        ' N/A is checked before A, so a row with both a valid n_a date and a valid v_b_ok date
        ' shows "N/A".
        If FechaCampoValida(nA) OrElse est = "n_a_sin_informe" Then Return "N/A"
        If FechaCampoValida(vBOk) OrElse est = "ok_sin_informe" Then Return "A"

        Return ""
    End Function

    Public Function InformeAceptadoDetalleMarcaje(estadoEnd As String) As Boolean
        ' Both state checks trim and lower-case the input, so " Liberado " counts as accepted and
        ' a null state counts as neither.
        Dim est As String = If(estadoEnd, "").Trim().ToLowerInvariant()
        Return est = "informe" OrElse est = "liberado"
    End Function

    Public Function InformeRechazadoDetalleMarcaje(estadoEnd As String) As Boolean
        Dim est As String = If(estadoEnd, "").Trim().ToLowerInvariant()
        Return est = "informe_rechazado" OrElse est = "rechazado"
    End Function

    ''' <summary>
    ''' A value counts as a date only when it converts to a DateTime with a year above 1, which
    ''' rejects DateTime.MinValue; null, DBNull and values that fail to convert give False.
    ''' </summary>
    Private Function FechaCampoValida(valor As Object) As Boolean
        If valor Is Nothing OrElse IsDBNull(valor) Then Return False
        Try
            Return Convert.ToDateTime(valor, CultureInfo.InvariantCulture).Year > 1
        Catch
            Return False
        End Try
    End Function

End Module
