' Groups DataTable rows into sampling groups through string keys and picks, for each group, the
' row whose state the group shows. ClaveGrupoMuestreoRow builds "B|…" keys for rows with a batch
' and "M|…" block keys from rn_muestreo_unidad when a row has none. For simple RX ENDs, it swaps
' in the rule percentage resolved over the whole table. The status predicates read estado_end plus
' optional columns, and EnsayoCumplidoMarcaje is evaluated first inside
' TieneMarcaEnsayoPendienteMarcaje, so a completed test never also counts as pending.
' ConstruirMapaPortadorActivoGrupoMuestreo runs these keys and predicates in two passes over the
' table, then can enrich the resulting map from the database.
Imports System.Globalization
Imports MySqlConnector

Partial Public Module PorcentajeEndLiberacionConsultas

    ''' <summary>
    ''' Collects the distinct porcentaje values strictly between 0 and 100 from rows matching idEnd
    ''' and the batch, compared trimmed and case-insensitively. It returns 0 when none exist. If the
    ''' batch's own percentage equals one of them, that value is returned; otherwise the largest is.
    ''' Example: rule values {20, 30.5} with batch percentage 20 returns 20; with batch percentage
    ''' 25 or unknown it returns 30.5.
    ''' </summary>
    Private Function ResolverPctReglaVigenteBatchEndEnDt(dt As DataTable,
                                                         batchNo As String,
                                                         idEnd As Integer,
                                                         Optional pctBatchEpHint As Decimal = 0D) As Decimal
        Dim bn = (If(batchNo, "")).Trim()
        ' A zero result is what callers read as "no rule found", so invalid input yields the same
        ' value as an empty match.
        If bn = "" OrElse dt Is Nothing OrElse idEnd <= 0 Then Return 0D
        Dim pctBatchEp As Decimal = pctBatchEpHint
        Dim pctsRegla As New HashSet(Of Decimal)()
        For Each r As DataRow In dt.Rows
            ' Rows with a null id_end or porcentaje are skipped entirely, so they cannot supply
            ' the batch percentage either.
            If Not r.IsNull("id_end") AndAlso Not r.IsNull("porcentaje") Then
                Dim ie As Integer = Convert.ToInt32(r("id_end"), CultureInfo.InvariantCulture)
                If ie <> idEnd Then Continue For
                Dim bnFila As String = ""
                If r.Table.Columns.Contains("batch_no_ep") AndAlso Not r.IsNull("batch_no_ep") Then
                    bnFila = Convert.ToString(r("batch_no_ep"), CultureInfo.InvariantCulture).Trim()
                End If
                ' Rows without batch_no_ep never match here; unlike
                ' ReplicarPortadorEnClavesGrupoVisibles, no UT_RX batch fallback is tried.
                If bnFila = "" OrElse Not String.Equals(bnFila, bn, StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim pctFila As Decimal = Convert.ToDecimal(r("porcentaje"), CultureInfo.InvariantCulture)
                ' This is the same open range ClaveGrupoMuestreoRow accepts, so 0 and 100 can
                ' never be chosen as a rule percentage.
                If pctFila > 0D AndAlso pctFila < 100D Then
                    pctsRegla.Add(pctFila)
                End If
                ' Without a usable hint, the first matching row with a valid batch percentage
                ' fixes it; later rows do not replace it.
                If pctBatchEp <= 0D Then
                    Dim pctBe As Decimal = LeerBatchPorcentajeEpRow(r)
                    If pctBe > 0D AndAlso pctBe < 100D Then
                        pctBatchEp = pctBe
                    End If
                End If
            End If
        Next
        If pctsRegla.Count = 0 Then Return 0D
        If pctBatchEp > 0D AndAlso pctBatchEp < 100D Then
            ' The set holds distinct values, so at most one entry can match and the result is
            ' exactly the batch percentage.
            Dim coincide = pctsRegla.Where(Function(x) x = pctBatchEp).ToList()
            If coincide.Count > 0 Then
                Dim pv = coincide.OrderByDescending(Function(x) x).FirstOrDefault()
                If pv > 0D Then Return pv
            End If
        End If
        ' Sin coincidencia exacta con batch.porcentaje: preferir el porcentaje mayor de la regla
        ' (ej. W5 E7 → 30.5; E8 puede traer 20 pero no debe gobernar el colgante).
        Return pctsRegla.Max()
    End Function

    ''' <summary>
    ''' Stores info under clave, overwriting any earlier carrier unless soloSiClaveLibre is set, in
    ''' which case the first registration for a key is kept. A null map or empty key is ignored.
    ''' </summary>
    Private Sub RegistrarPortadorEnMapaClave(map As Dictionary(Of String, PortadorGrupoMuestreoInfo),
                                             clave As String,
                                             info As PortadorGrupoMuestreoInfo,
                                             Optional soloSiClaveLibre As Boolean = False)
        If map Is Nothing OrElse clave = "" Then Exit Sub
        If soloSiClaveLibre AndAlso map.ContainsKey(clave) Then Exit Sub
        map(clave) = info
    End Sub

    ''' <summary>
    ''' Points every group key of the given END and batch at the same carrier. For each matching row
    ''' it computes that row's own group key, which may differ per row (block keys, UT_RX keys), and
    ''' registers info under it.
    ''' </summary>
    Private Sub ReplicarPortadorEnClavesGrupoVisibles(dt As DataTable,
                                                      ctx As ContextoMuestreoMarcaje,
                                                      batchNo As String,
                                                      idEnd As Integer,
                                                      info As PortadorGrupoMuestreoInfo,
                                                      map As Dictionary(Of String, PortadorGrupoMuestreoInfo),
                                                      Optional soloSiClaveLibre As Boolean = False)
        Dim bn = (If(batchNo, "")).Trim()
        If bn = "" OrElse dt Is Nothing OrElse map Is Nothing OrElse idEnd <= 0 Then Exit Sub
        For Each r As DataRow In dt.Rows
            ' Rows with a null id_end cannot belong to any END group and are skipped.
            If r.IsNull("id_end") Then Continue For
            If Convert.ToInt32(r("id_end"), CultureInfo.InvariantCulture) <> idEnd Then Continue For
            Dim bnFila As String = ""
            If r.Table.Columns.Contains("batch_no_ep") AndAlso Not r.IsNull("batch_no_ep") Then
                bnFila = Convert.ToString(r("batch_no_ep"), CultureInfo.InvariantCulture).Trim()
            End If
            ' Rows lacking batch_no_ep may still join through the batch returned by
            ' ResolverBatchGrupoUtRx; if that is also empty they cannot equal the non-empty bn and
            ' are skipped.
            If bnFila = "" Then bnFila = ResolverBatchGrupoUtRx(r, ctx)
            If Not String.Equals(bnFila, bn, StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim clave = ClaveGrupoMuestreoRow(r, ctx)
            If clave = "" Then Continue For
            RegistrarPortadorEnMapaClave(map, clave, info, soloSiClaveLibre)
        Next
    End Sub

    ''' <summary>
    ''' Returns "batch|idEnd" (e.g. "B12|7"), or "batch|UT_RX" for complementary UT_RX ENDs when the
    ''' context carries PctRxPorUnion and a UT_RX batch resolves. An empty string means the row has
    ''' no batch key.
    ''' </summary>
    Private Function ClaveBatchEpMuestreoRow(row As DataRow,
                                             Optional ctx As ContextoMuestreoMarcaje? = Nothing) As String
        If row Is Nothing OrElse row.IsNull("id_end") Then Return ""
        Dim cod = If(row.IsNull("cod_end"), "", Convert.ToString(row("cod_end"), CultureInfo.InvariantCulture))
        If ctx IsNot Nothing AndAlso ctx.Value.PctRxPorUnion IsNot Nothing AndAlso EsEndUtRxComplementario(cod) Then
            Dim bnUt = ResolverBatchGrupoUtRx(row, ctx.Value)
            If bnUt <> "" Then Return bnUt & "|UT_RX"
        End If
        If Not row.Table.Columns.Contains("batch_no_ep") OrElse row.IsNull("batch_no_ep") Then Return ""
        Dim bn As String = Convert.ToString(row("batch_no_ep"), CultureInfo.InvariantCulture).Trim()
        If bn = "" Then Return ""
        Dim ie As Integer = Convert.ToInt32(row("id_end"), CultureInfo.InvariantCulture)
        Return bn & "|" & ie.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Builds the canonical sampling-group key. With a batch it is "B|idEnd|pct|batch". Without one
    ''' it is a block key "M|unidad|idEnd|pct|block" from rn_muestreo_unidad and the block size for
    ''' pct. Example: rn 7 with block size 4 gives block (7-1)\4 = 1, so rows 5–8 share one key. An
    ''' empty string means the row belongs to no group.
    ''' </summary>
    Private Function ClaveGrupoMuestreoRow(row As DataRow,
                                           Optional ctx As ContextoMuestreoMarcaje? = Nothing) As String
        If row Is Nothing OrElse row.IsNull("id_end") Then Return ""
        Dim codEnd = If(row.IsNull("cod_end"), "", Convert.ToString(row("cod_end"), CultureInfo.InvariantCulture))
        Dim idEnd As Integer = Convert.ToInt32(row("id_end"), CultureInfo.InvariantCulture)
        Dim idUnidad As Integer = If(row.IsNull("id_contrato_unidad"), 0, Convert.ToInt32(row("id_contrato_unidad"), CultureInfo.InvariantCulture))
        ' A missing context is replaced by a default value, so the helpers below always receive a
        ' struct.
        Dim c As ContextoMuestreoMarcaje = If(ctx, New ContextoMuestreoMarcaje())
        ' UT_RX keys carry no idEnd, so UT_RX rows of different END ids with the same percentage
        ' and batch fall into one group.
        If EsEndUtRxComplementario(codEnd) Then
            Dim pctUtRx As Decimal = ResolverPctGrupoMuestreoRow(row, c)
            If pctUtRx > 0D AndAlso pctUtRx < 100D Then
                Dim bnUtRx As String = ResolverBatchGrupoUtRx(row, c)
                If bnUtRx <> "" Then
                    Return "B|UT_RX|" & pctUtRx.ToString(CultureInfo.InvariantCulture) & "|" & bnUtRx
                End If
                ' Without a UT_RX batch, the row needs a positive rn_muestreo_unidad and a
                ' positive block size to get a block key.
                If Not row.Table.Columns.Contains("rn_muestreo_unidad") OrElse row.IsNull("rn_muestreo_unidad") Then Return ""
                Dim rnUtRx As Integer = Convert.ToInt32(row("rn_muestreo_unidad"), CultureInfo.InvariantCulture)
                If rnUtRx <= 0 Then Return ""
                Dim tamUtRx As Integer = TamanoBloqueEndPct(pctUtRx)
                If tamUtRx <= 0 Then Return ""
                Dim bloqueUtRx As Integer = (rnUtRx - 1) \ tamUtRx
                Return "M|UT_RX|" & idUnidad.ToString(CultureInfo.InvariantCulture) & "|" &
                       pctUtRx.ToString(CultureInfo.InvariantCulture) & "|" &
                       bloqueUtRx.ToString(CultureInfo.InvariantCulture)
            End If
        End If
        If row.IsNull("porcentaje") Then Return ""
        Dim pct As Decimal = Convert.ToDecimal(row("porcentaje"), CultureInfo.InvariantCulture)
        ' Percentages of 0, 100 or outside that range produce no key, so such rows are never
        ' grouped.
        If pct <= 0D OrElse pct >= 100D Then Return ""

        Dim bn As String = ""
        If row.Table.Columns.Contains("batch_no_ep") AndAlso Not row.IsNull("batch_no_ep") Then
            bn = Convert.ToString(row("batch_no_ep"), CultureInfo.InvariantCulture).Trim()
        End If

        If bn <> "" Then
            If EsEndRxSimple(codEnd) Then
                ' A consolidated key, when resolved, is returned as-is and bypasses the "B|"
                ' format below.
                Dim bnConsolidado As String = ResolverClaveGrupoConsolidadoBatchRx(row, c)
                If bnConsolidado <> "" Then
                    Return bnConsolidado
                End If
                ' Replacing the row's percentage with the rule percentage makes rows of one batch
                ' with different porcentaje values share one key. Example: rows at 20 and 30.5
                ' with no matching batch percentage both key with 30.5.
                Dim pctRegla As Decimal = ResolverPctReglaVigenteBatchEndEnDt(row.Table, bn, idEnd, LeerBatchPorcentajeEpRow(row))
                If pctRegla > 0D AndAlso pctRegla < 100D Then
                    pct = pctRegla
                End If
            End If
            Return "B|" & idEnd.ToString(CultureInfo.InvariantCulture) & "|" &
                   pct.ToString(CultureInfo.InvariantCulture) & "|" & bn
        End If

        ' Rows without a batch fall back to block grouping by their position within the contract
        ' unit.
        If Not row.Table.Columns.Contains("rn_muestreo_unidad") OrElse row.IsNull("rn_muestreo_unidad") Then Return ""
        Dim rn As Integer = Convert.ToInt32(row("rn_muestreo_unidad"), CultureInfo.InvariantCulture)
        If rn <= 0 Then Return ""
        Dim tam As Integer = TamanoBloqueEndPct(pct)
        If tam <= 0 Then Return ""
        Dim bloque As Integer = (rn - 1) \ tam
        ' A null id_contrato_unidad becomes 0 in the key, so such rows share blocks across units.
        Return "M|" & idUnidad.ToString(CultureInfo.InvariantCulture) & "|" &
               idEnd.ToString(CultureInfo.InvariantCulture) & "|" &
               pct.ToString(CultureInfo.InvariantCulture) & "|" &
               bloque.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Decides whether a row counts in the visual sampling. Normally this is just UnionCuentaEnd.
    ''' Only for ENDs under UT_RX mutual exclusion with aplica_ut_rx = 0 and no own test state are
    ''' the extra UT_RX checks applied.
    ''' </summary>
    Private Function FilaParticipaMuestreoVisual(row As DataRow,
                                                 Optional ctx As ContextoMuestreoMarcaje? = Nothing) As Boolean
        If row Is Nothing Then Return False
        Dim codEnd = If(row.IsNull("cod_end"), "", Convert.ToString(row("cod_end"), CultureInfo.InvariantCulture))

        If EndUsaExclusionMutuaUtRx(codEnd) AndAlso row.Table.Columns.Contains("aplica_ut_rx") AndAlso
           Not row.IsNull("aplica_ut_rx") AndAlso
           Convert.ToInt32(row("aplica_ut_rx"), CultureInfo.InvariantCulture) = 0 Then
            ' Rows with their own pending mark or completed test skip the special case and use the
            ' plain union rule below.
            If Not TieneMarcaEnsayoPendienteMarcaje(row) AndAlso Not EnsayoCumplidoMarcaje(row) Then
                If EndUtRxAplicaMuestreoEnFilaMarcaje(row, codEnd) AndAlso UnionCuentaEnd(row) Then
                    Return True
                End If
                ' UT_RX manual con END RX (no cambiado por US): usa el grupo UT_RX con el porcentaje
                ' del batch, no el convencional cuyo porcentaje está en proceso.
                If EsEndUtRxComplementario(codEnd) Then
                    Dim pctUtRx As Decimal = 0D
                    If Not row.IsNull("porcentaje") Then
                        pctUtRx = Convert.ToDecimal(row("porcentaje"), CultureInfo.InvariantCulture)
                    End If
                    ' The UT_RX path needs a usable percentage, a counted union and a resolvable
                    ' UT_RX batch; otherwise the row is excluded.
                    If pctUtRx > 0D AndAlso pctUtRx < 100D AndAlso UnionCuentaEnd(row) Then
                        Dim c As ContextoMuestreoMarcaje = If(ctx, New ContextoMuestreoMarcaje())
                        If ResolverBatchGrupoUtRx(row, c) <> "" Then Return True
                    End If
                End If
                Return False
            End If
        End If

        Return UnionCuentaEnd(row)
    End Function

    Private Function UnionTieneEnsayoPropioMarcaje(row As DataRow) As Boolean
        Return EnsayoCumplidoMarcaje(row) OrElse TieneMarcaEnsayoPendienteMarcaje(row)
    End Function

    Private Function FilaLongDebeMostrarEstadoPropioEnPivot(src As DataRow) As Boolean
        Return UnionTieneEnsayoPropioMarcaje(src)
    End Function

    ''' <summary>
    ''' Returns estado_end trimmed and lowercased, or "" when the column is missing or null, so
    ''' callers compare against lowercase literals.
    ''' </summary>
    Private Function LeerEstadoEndMarcaje(row As DataRow) As String
        If row Is Nothing OrElse Not row.Table.Columns.Contains("estado_end") OrElse row.IsNull("estado_end") Then Return ""
        Return Convert.ToString(row("estado_end"), CultureInfo.InvariantCulture).Trim().ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Any non-blank text in sectores_end or in any column whose name ends in "_sectores" counts;
    ''' the text itself is not parsed.
    ''' </summary>
    Private Function TieneSectoresInformeSinAceptarMarcaje(row As DataRow) As Boolean
        If row Is Nothing Then Return False
        If row.Table.Columns.Contains("sectores_end") AndAlso Not row.IsNull("sectores_end") Then
            If Convert.ToString(row("sectores_end"), CultureInfo.InvariantCulture).Trim() <> "" Then Return True
        End If

        For Each c As DataColumn In row.Table.Columns
            If c Is Nothing OrElse c.ColumnName Is Nothing Then Continue For
            If c.ColumnName.EndsWith("_sectores", StringComparison.OrdinalIgnoreCase) Then
                If Not row.IsNull(c.ColumnName) AndAlso
                   Convert.ToString(row(c.ColumnName), CultureInfo.InvariantCulture).Trim() <> "" Then
                    Return True
                End If
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' The order of checks matters. A rejected report and pending sectors veto completion before
    ''' liberado = 1 is even read.
    ''' </summary>
    Private Function EnsayoCumplidoMarcaje(row As DataRow) As Boolean
        If row Is Nothing Then Return False
        Dim estado As String = LeerEstadoEndMarcaje(row)

        If InformeRechazadoDetalleMarcaje(estado) Then Return False

        ' Pestana END: "aceptado con desviación", "aceptado sin desviación", "aceptado sin informe",
        ' "N/A sin informe", "aceptado con remesa" y "aceptado con remesa por US" arrancan en verde.
        ' Si el detalle todavia tiene sectores en estado "aceptado sin informe" o "no liberado",
        ' manda la regla granular de informe y el color visual queda en pendiente/acopiado#.
        If TieneSectoresInformeSinAceptarMarcaje(row) Then Return False

        If row.Table.Columns.Contains("liberado") AndAlso Not row.IsNull("liberado") Then
            If Convert.ToInt32(row("liberado"), CultureInfo.InvariantCulture) = 1 Then Return True
        End If

        If InformeAceptadoDetalleMarcaje(estado) Then Return True

        ' With no estado, a non-null id_end_informe or an informe other than blank or "0" marks
        ' the test as done.
        If estado = "" Then
            If row.Table.Columns.Contains("id_end_informe") AndAlso Not row.IsNull("id_end_informe") Then
                Return Not TieneSectoresInformeSinAceptarMarcaje(row)
            End If
            If row.Table.Columns.Contains("informe") AndAlso Not row.IsNull("informe") Then
                Dim informe As String = Convert.ToString(row("informe"), CultureInfo.InvariantCulture).Trim()
                If informe <> "" AndAlso informe <> "0" Then Return Not TieneSectoresInformeSinAceptarMarcaje(row)
            End If
        End If

        ' A valid v_b_ok date counts only when there is no report id, no remesa id and liberado is
        ' not 1. Liberado = 1 would already have returned True above.
        If row.Table.Columns.Contains("v_b_ok") AndAlso FechaCampoValida(row("v_b_ok")) Then
            If (Not row.Table.Columns.Contains("id_end_informe") OrElse row.IsNull("id_end_informe")) Then
                If (Not row.Table.Columns.Contains("id_end_remesa") OrElse row.IsNull("id_end_remesa")) Then
                    If Not row.Table.Columns.Contains("liberado") OrElse row.IsNull("liberado") OrElse
                       Convert.ToInt32(row("liberado"), CultureInfo.InvariantCulture) = 0 Then
                        Return True
                    End If
                End If
            End If
        End If

        ' Same rule as v_b_ok, applied to the n_a date.
        If row.Table.Columns.Contains("n_a") AndAlso FechaCampoValida(row("n_a")) Then
            If (Not row.Table.Columns.Contains("id_end_informe") OrElse row.IsNull("id_end_informe")) Then
                If (Not row.Table.Columns.Contains("id_end_remesa") OrElse row.IsNull("id_end_remesa")) Then
                    If Not row.Table.Columns.Contains("liberado") OrElse row.IsNull("liberado") OrElse
                       Convert.ToInt32(row("liberado"), CultureInfo.InvariantCulture) = 0 Then
                        Return True
                    End If
                End If
            End If
        End If

        If estado = "" Then Return False
        ' These two states count as done only while no remesa is pending for the row.
        If estado = "ok_sin_informe" OrElse estado = "n_a_sin_informe" Then
            Return Not TieneRemesaPendienteDetalleMarcaje(row)
        End If
        Return False
    End Function

    ''' <summary>
    ''' A remesa is pending on any of three signals: estado "remesa", a remesa value other than
    ''' blank or "0", or a non-null id_end_remesa.
    ''' </summary>
    Private Function TieneRemesaPendienteDetalleMarcaje(row As DataRow) As Boolean
        If row Is Nothing Then Return False
        If LeerEstadoEndMarcaje(row) = "remesa" Then Return True
        If row.Table.Columns.Contains("remesa") AndAlso Not row.IsNull("remesa") Then
            Dim remesa As String = Convert.ToString(row("remesa"), CultureInfo.InvariantCulture).Trim()
            If remesa <> "" AndAlso remesa <> "0" Then Return True
        End If
        If row.Table.Columns.Contains("id_end_remesa") AndAlso Not row.IsNull("id_end_remesa") Then Return True
        Return False
    End Function

    Private Function TieneMarcaEnsayoPendienteMarcaje(row As DataRow) As Boolean
        ' A completed test always wins, so a row is never both completed and pending.
        If EnsayoCumplidoMarcaje(row) Then Return False
        ' A non-null id_end_requerido marks the row pending regardless of estado_end.
        If row.Table.Columns.Contains("id_end_requerido") AndAlso Not row.IsNull("id_end_requerido") Then Return True

        Dim estado As String = LeerEstadoEndMarcaje(row)
        Return estado = "marcado" OrElse estado = "remesa" OrElse
               estado = "informe_rechazado" OrElse estado = "rechazado"
    End Function

    ''' <summary>Filas candidatas a ancla de grupo (excluye lilas/vacías del ancla estadística).</summary>
    Private Function FilaElegibleSlotMuestreo(row As DataRow) As Boolean
        ' The checks are a plain OR, so their order does not change the result.
        If EnsayoCumplidoMarcaje(row) Then Return True
        If TieneMarcaEnsayoPendienteMarcaje(row) Then Return True
        Return UnionElegibleReqMarcaje(row)
    End Function

    ''' <summary>Prioridad: quien tiene marca propia gana el bloque; luego sugerida; luego soldados; al final vacío.</summary>
    Private Function PesoCandidatoSlotMuestreo(row As DataRow) As Integer
        ' Lower weight means higher priority; the jump to 50 keeps rows with no signal behind
        ' every weighted one.
        If TieneMarcaEnsayoPendienteMarcaje(row) Then Return 0
        If row.Table.Columns.Contains("sugerida") AndAlso Not row.IsNull("sugerida") AndAlso
           Convert.ToInt32(row("sugerida"), CultureInfo.InvariantCulture) = 1 Then Return 1
        If TieneSoldadoValido(row) Then Return 2
        Return 50
    End Function

    ''' <summary>
    ''' Falls back to posicion_en_batch (which must exist as a column), then to 999999 so rows
    ''' without a position sort last.
    ''' </summary>
    Private Function RnOrPosicionMuestreo(row As DataRow) As Integer
        If row.Table.Columns.Contains("rn_muestreo_unidad") AndAlso Not row.IsNull("rn_muestreo_unidad") Then
            Return Convert.ToInt32(row("rn_muestreo_unidad"), CultureInfo.InvariantCulture)
        End If
        If Not row.IsNull("posicion_en_batch") Then
            Return Convert.ToInt32(row("posicion_en_batch"), CultureInfo.InvariantCulture)
        End If
        Return 999999
    End Function

    ''' <summary>
    ''' Registra en el mapa la fila con remesa pendiente del grupo (con clave canónica).
    ''' El portador activo — el que ocupa la celda naranja en el END ENSAYO — debe ser quien tiene
    ''' la remesa pendiente, aunque sea una sugerida. Es la regla única: si hay remesa pendiente
    ''' en el grupo, esa marca manda; los demás (soldado / sugerida / vacío) replican el mismo
    ''' estado y resumen, sin tener su propia marca.
    ''' </summary>
    Private Sub RegistrarPortadorActivoEnMapa(row As DataRow,
                                              ctx As ContextoMuestreoMarcaje,
                                              map As Dictionary(Of String, PortadorGrupoMuestreoInfo))
        If row Is Nothing OrElse map Is Nothing Then Exit Sub
        Dim k = ClaveGrupoMuestreoRow(row, ctx)
        If k = "" Then Exit Sub

        ' A null id_union becomes 0; the carrier is identified by CodUnion, checked next.
        Dim info As New PortadorGrupoMuestreoInfo With {
            .IdUnion = If(row.IsNull("id_union"), 0, Convert.ToInt32(row("id_union"), CultureInfo.InvariantCulture)),
            .CodUnion = CodUnionFilaMarcaje(row),
            .CodEnd = CodEndFilaMarcaje(row)
        }
        ' Rows without a union code are never registered as carriers.
        If info.CodUnion = "" Then Exit Sub
        ' Portador del grupo fisico muestreado/pool.
        map(k) = info

        ' Si el grupo es un ensayo complementario, el END ENSAYO ve dos marcas: convencional y
        ' la alicuota muestreada TR_RX. La celda naranja del RX debe ubicar a este portador.
        If Not EsGrupoMuestreoUtRx(k) AndAlso EsEndUtRxComplementario(CodEndFilaMarcaje(row)) Then
            Dim pctUtRx As Decimal = ResolverPctGrupoMuestreoRow(row, ctx)
            If pctUtRx > 0D AndAlso pctUtRx < 100D Then
                Dim bnUtRx As String = ResolverBatchGrupoUtRx(row, ctx)
                If bnUtRx <> "" Then
                    Dim kUtRx = "B|UT_RX|" & pctUtRx.ToString(CultureInfo.InvariantCulture) & "|" & bnUtRx
                    map(kUtRx) = info
                End If
            End If
        End If
    End Sub

    Private Function ConstruirMapaPortadorActivoGrupoMuestreo(
            idAsunto As Integer,
            dt As DataTable,
            ctx As ContextoMuestreoMarcaje,
            Optional enriquecerPortadorDesdeBd As Boolean = True) As Dictionary(Of String, PortadorGrupoMuestreoInfo)
        ' El portador se acopla por compatibilidad con la grilla, aunque la celda naranja ahora nace de gid_tabla.
        ' Gobernancia: quien tiene la remesa pendiente manda sobre el grupo.
        ' Pase 1: todas las filas con remesa pendiente se registran como portador activo con
        ' la clave canónica (independiente de qué tipo de ancla, soldado, manual, sugerida sea).
        ' Esto garantiza que sugeridas no dejen huérfanos los soldados del mismo grupo.
        Dim map As New Dictionary(Of String, PortadorGrupoMuestreoInfo)(StringComparer.Ordinal)
        ' A null table yields an empty map rather than Nothing, so callers can look up keys
        ' without a null check.
        If dt Is Nothing Then Return map

        ' In this pass every row with a pending remesa overwrites the carrier for its key, so the
        ' last such row in table order governs the group.
        For Each r As DataRow In dt.Rows
            If TieneRemesaPendienteDetalleMarcaje(r) Then
                RegistrarPortadorActivoEnMapa(r, ctx, map)
            End If
        Next

        ' Pase 2: grupos sin remesa pendiente (usados en reqs / marcados) caen al
        ' comportamiento de fallback: primera fila elegible si aún no hay portador.
        For Each r As DataRow In dt.Rows
            ' Rows with a pending mark but no remesa only fill groups that have no carrier yet, so
            ' pass-one carriers keep their key.
            If TieneMarcaEnsayoPendienteMarcaje(r) AndAlso Not TieneRemesaPendienteDetalleMarcaje(r) Then
                Dim k = ClaveGrupoMuestreoRow(r, ctx)
                If k = "" OrElse Not map.ContainsKey(k) Then
                    RegistrarPortadorActivoEnMapa(r, ctx, map)
                End If
            End If
        Next

        ' Database enrichment runs only when requested and with a positive idAsunto.
        If enriquecerPortadorDesdeBd AndAlso idAsunto > 0 Then
            EnriquecerMapaPortadorActivoDesdeBd(idAsunto, dt, ctx, map)
        End If

        Return map
    End Function

End Module
