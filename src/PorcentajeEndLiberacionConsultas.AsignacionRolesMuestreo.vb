' Assigns sampling roles to the rows of a marking detail table, writing the rol_muestreo,
' rol_muestreo_tip and cubierto_por_union columns. The public entry point first clears those
' columns and fills the module field _mapEndUtRxAutoMarcaje. It then builds a context and sorts
' the rows. Rows at 100 % get a direct done or required role, while rows passing the participation
' filters are grouped by the key from ClaveGrupoMuestreoRow. Each group resolves one percentage
' from its first row and is passed to AsignarRolesGrupoMuestreo. The field is cleared at the end,
' so helpers reading it only see it during that call.
Partial Public Module PorcentajeEndLiberacionConsultas

    ''' <summary>
    ''' Maps each union to its batch_no_ep. The first pass takes RX-family rows; the second fills
    ''' only unions still missing, using UT-family rows, so an RX batch beats a UT batch for the
    ''' same union. Within one pass a later row overwrites an earlier one. Null or blank batches, or
    ''' a table without batch_no_ep, leave the union out. Example: union 7 with RX batch "B2" and UT
    ''' batch "B5" maps to "B2".
    ''' </summary>
    Private Function ConstruirMapaBatchRadiografiaPorUnion(dt As DataTable) As Dictionary(Of Integer, String)
        Dim mapa As New Dictionary(Of Integer, String)()
        If dt Is Nothing Then Return mapa

        For Each row As DataRow In dt.Rows
            If row.IsNull("id_union") OrElse row.IsNull("cod_end") OrElse Not EsEndFamiliaRx(Convert.ToString(row("cod_end"), Globalization.CultureInfo.InvariantCulture)) Then Continue For
            If Not row.Table.Columns.Contains("batch_no_ep") OrElse row.IsNull("batch_no_ep") Then Continue For
            Dim batchEp As String = Convert.ToString(row("batch_no_ep"), Globalization.CultureInfo.InvariantCulture).Trim()
            If batchEp = "" Then Continue For
            mapa(Convert.ToInt32(row("id_union"), Globalization.CultureInfo.InvariantCulture)) = batchEp
        Next

        For Each row As DataRow In dt.Rows
            If row.IsNull("id_union") OrElse row.IsNull("cod_end") OrElse Not EsEndFamiliaUt(Convert.ToString(row("cod_end"), Globalization.CultureInfo.InvariantCulture)) Then Continue For
            Dim idU As Integer = Convert.ToInt32(row("id_union"), Globalization.CultureInfo.InvariantCulture)
            If mapa.ContainsKey(idU) Then Continue For
            If Not row.Table.Columns.Contains("batch_no_ep") OrElse row.IsNull("batch_no_ep") Then Continue For
            Dim bep As String = Convert.ToString(row("batch_no_ep"), Globalization.CultureInfo.InvariantCulture).Trim()
            If bep = "" Then Continue For
            mapa(idU) = bep
        Next

        Return mapa
    End Function

    ''' <summary>
    ''' Only True is ever stored, so a union missing from the result means no complementary UT/RX
    ''' row of it counted as done by EnsayoCumplidoMarcaje.
    ''' </summary>
    Private Function ConstruirMapaEnsayoUtRxPorUnion(dt As DataTable) As Dictionary(Of Integer, Boolean)
        Dim mapa As New Dictionary(Of Integer, Boolean)()
        If dt Is Nothing Then Return mapa

        For Each row As DataRow In dt.Rows
            If row.IsNull("id_union") OrElse row.IsNull("cod_end") Then Continue For
            If Not EsEndUtRxComplementario(Convert.ToString(row("cod_end"), Globalization.CultureInfo.InvariantCulture)) Then Continue For
            If Not EnsayoCumplidoMarcaje(row) Then Continue For
            mapa(Convert.ToInt32(row("id_union"), Globalization.CultureInfo.InvariantCulture)) = True
        Next

        Return mapa
    End Function

    ''' <summary>Resuelve el porcentaje batch_ep de la union para el grupo Batch|n (fuente unica para guardar % del grupo).</summary>
    Private Function ConstruirMapaPctBatchEpPorUnion(dt As DataTable) As Dictionary(Of Integer, Decimal)
        Dim mapa As New Dictionary(Of Integer, Decimal)()
        If dt Is Nothing Then Return mapa

        For Each row As DataRow In dt.Rows
            If row.IsNull("id_union") Then Continue For

            Dim pctBep As Decimal = LeerBatchPorcentajeEpRow(row)
            ' Only strictly partial values are kept, so 0 and 100 or more leave the union
            ' unmapped. A later row of the same union overwrites an earlier one.
            If pctBep > 0D AndAlso pctBep < 100D Then
                Dim idUnion As Integer = Convert.ToInt32(row("id_union"), Globalization.CultureInfo.InvariantCulture)
                mapa(idUnion) = pctBep
            End If
        Next

        Return mapa
    End Function

    ''' <summary>
    ''' Tries the context map first, but only for a positive union id, and then the row's own batch
    ''' percentage. A source counts only when it is strictly between 0 and 100, and 0 means neither
    ''' qualified. Example: map value 100 and row value 25 gives 25.
    ''' </summary>
    Private Function ResolverPctBatchEpUnion(idUnion As Integer, row As DataRow, ctx As ContextoMuestreoMarcaje) As Decimal
        If idUnion > 0 AndAlso ctx.PctBatchEpPorUnion IsNot Nothing Then
            Dim enMapa As Decimal = 0D
            If ctx.PctBatchEpPorUnion.TryGetValue(idUnion, enMapa) AndAlso enMapa > 0D AndAlso enMapa < 100D Then
                Return enMapa
            End If
        End If

        Dim desdeFila As Decimal = LeerBatchPorcentajeEpRow(row)
        If desdeFila > 0D AndAlso desdeFila < 100D Then Return desdeFila

        Return 0D
    End Function

    ''' <summary>
    ''' The context's RX batch for the union wins over the row's own batch_no_ep, and both are
    ''' trimmed. An empty result means the row resolves no batch group.
    ''' </summary>
    Private Function ResolverBatchGrupoUtRx(row As DataRow, ctx As ContextoMuestreoMarcaje) As String
        If row Is Nothing Then Return ""

        If Not row.IsNull("id_union") AndAlso ctx.BatchRxPorUnion IsNot Nothing Then
            Dim idU As Integer = Convert.ToInt32(row("id_union"), Globalization.CultureInfo.InvariantCulture)
            Dim batchRx As String = Nothing
            If ctx.BatchRxPorUnion.TryGetValue(idU, batchRx) AndAlso Not String.IsNullOrWhiteSpace(batchRx) Then
                Return batchRx.Trim()
            End If
        End If

        If row.Table.Columns.Contains("batch_no_ep") AndAlso Not row.IsNull("batch_no_ep") Then
            Return Convert.ToString(row("batch_no_ep"), Globalization.CultureInfo.InvariantCulture).Trim()
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Precedence is the batch percentage, then the union's RX percentage from the context, then
    ''' the row's porcentaje, then 0. The batch percentage applies only when the row resolves a
    ''' batch and the value is positive, and the RX value only when positive. Example: batch "B2"
    ''' with no partial batch percentage and an RX map value of 10 gives 10.
    ''' </summary>
    Private Function ResolverPctGrupoMuestreoRow(row As DataRow, ctx As ContextoMuestreoMarcaje) As Decimal
        If row Is Nothing Then Return 0D

        If Not row.IsNull("id_union") AndAlso ResolverBatchGrupoUtRx(row, ctx) <> "" Then
            Dim pctBatch As Decimal = ResolverPctBatchEpUnion(Convert.ToInt32(row("id_union"), Globalization.CultureInfo.InvariantCulture), row, ctx)
            If pctBatch > 0D Then Return pctBatch
        End If

        If Not row.IsNull("id_union") AndAlso ctx.PctRxPorUnion IsNot Nothing Then
            Dim idU As Integer = Convert.ToInt32(row("id_union"), Globalization.CultureInfo.InvariantCulture)
            Dim pctRx As Decimal = 0D
            If ctx.PctRxPorUnion.TryGetValue(idU, pctRx) AndAlso pctRx > 0D Then
                Return pctRx
            End If
        End If

        If row.IsNull("porcentaje") Then Return 0D
        Return Convert.ToDecimal(row("porcentaje"), Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' A row whose own test is done counts at once. Otherwise only a complementary UT/RX row can
    ''' borrow its union's flag from the context, and a union missing from that map counts as not
    ''' done.
    ''' </summary>
    Private Function FilaCuentaComoCumplidaGrupoMuestreo(row As DataRow, ctx As ContextoMuestreoMarcaje) As Boolean
        If EnsayoCumplidoMarcaje(row) Then Return True

        If row Is Nothing OrElse row.IsNull("id_union") OrElse row.IsNull("cod_end") Then Return False

        If Not EsEndUtRxComplementario(Convert.ToString(row("cod_end"), Globalization.CultureInfo.InvariantCulture)) Then Return False

        Dim idUnion As Integer = Convert.ToInt32(row("id_union"), Globalization.CultureInfo.InvariantCulture)
        If ctx.EnsayoUtRxPorUnion IsNot Nothing AndAlso ctx.EnsayoUtRxPorUnion.ContainsKey(idUnion) Then
            Return ctx.EnsayoUtRxPorUnion(idUnion)
        End If

        Return False
    End Function

    ''' <summary>
    ''' Ordinal, case-sensitive substring check, so a key holding "ut_rx" in lower case is not a
    ''' UT/RX group.
    ''' </summary>
    Private Function EsGrupoMuestreoUtRx(claveGrupo As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(claveGrupo) AndAlso claveGrupo.IndexOf("UT_RX", StringComparison.Ordinal) >= 0
    End Function

    Public Sub AsignarRolesMuestreoDetalleMarcaje(dt As DataTable, idAsunto As Integer, Optional enriquecerPortadorDesdeBd As Boolean = True)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return

        ' The columns are created when absent so the clearing loop and the role writes below
        ' cannot fail on a table lacking them.
        If Not dt.Columns.Contains("rol_muestreo") Then dt.Columns.Add("rol_muestreo", GetType(String))
        If Not dt.Columns.Contains("rol_muestreo_tip") Then dt.Columns.Add("rol_muestreo_tip", GetType(String))
        If Not dt.Columns.Contains("cubierto_por_union") Then dt.Columns.Add("cubierto_por_union", GetType(String))

        ' Limpiar columnas derivadas que se van a calcular desde cero.
        ' end_ut_rx y porcentaje NO se tocan (vienen de BD, cuadro Liberacion).
        For Each row As DataRow In dt.Rows
            row("rol_muestreo") = ""
            row("rol_muestreo_tip") = ""
            row("cubierto_por_union") = ""
        Next

        ' Construir mapa end_ut_rx_auto antes del bucle (se usa en las helpers).
        _mapEndUtRxAutoMarcaje = ConstruirMapaEndUtRxAutoMarcaje(dt)

        Dim ctx As ContextoMuestreoMarcaje = ConstruirContextoMuestreoMarcaje(dt, idAsunto, enriquecerPortadorDesdeBd)
        ' The ordinal comparer keeps keys differing only in case as separate groups.
        Dim gruposMuestreo As New Dictionary(Of String, List(Of DataRow))(StringComparer.Ordinal)

        For Each row As DataRow In dt.Rows
            If row.IsNull("cod_end") Then Continue For
            Dim codEnd As String = Convert.ToString(row("cod_end"), Globalization.CultureInfo.InvariantCulture)
            Dim porcentaje As Decimal = If(row.IsNull("porcentaje"), 0D, Convert.ToDecimal(row("porcentaje"), Globalization.CultureInfo.InvariantCulture))
            ' Computed once per row because it both keeps the row past the filter and blocks the
            ' 100 % shortcut.
            Dim participaBatchCasado As Boolean = ParticipaGrupoBatchUtRxCasado(row, ctx)

            ' A row is dropped only when none of the four reasons to keep it applies.
            If Not FilaLongTienePorcentajeEndAplicable(row) AndAlso Not participaBatchCasado AndAlso Not EnsayoCumplidoMarcaje(row) AndAlso Not TieneMarcaEnsayoPendienteMarcaje(row) Then Continue For

            ' Rows at 100 % or more outside a matched batch group never reach grouping. They get a
            ' role only when required and eligible, and otherwise stay blank. Example: 100 % with
            ' the test done gives RolMuestreoCumplido.
            If porcentaje >= 100D AndAlso Not participaBatchCasado Then
                If EsReqDetalleMarcaje(row, codEnd) AndAlso UnionElegibleReqMarcaje(row) Then
                    If EnsayoCumplidoMarcaje(row) Then
                        AplicarRolMuestreoFila(row, RolMuestreoCumplido, "Ensayo al 100 % realizado en esta unión.")
                    Else
                        AplicarRolMuestreoFila(row, RolMuestreoActivo, "Ensayo al 100 % requerido en esta unión.")
                    End If
                End If
                Continue For
            End If

            If Not ParticipaMuestreoBatchRow(row, ctx) Then Continue For
            If Not FilaParticipaMuestreoVisual(row, ctx) Then Continue For

            Dim claveGrupo As String = ClaveGrupoMuestreoRow(row, ctx)
            ' An empty key means the row cannot be grouped, so it keeps the blank role set above.
            If claveGrupo = "" Then Continue For

            ' Rows are appended in table order, so filas(0) below is the group's first row in the
            ' table.
            Dim lista As List(Of DataRow) = Nothing
            If Not gruposMuestreo.TryGetValue(claveGrupo, lista) Then
                lista = New List(Of DataRow)()
                gruposMuestreo(claveGrupo) = lista
            End If
            lista.Add(row)
        Next

        For Each kvp As KeyValuePair(Of String, List(Of DataRow)) In gruposMuestreo
            Dim filas As List(Of DataRow) = kvp.Value
            If filas.Count = 0 Then Continue For
            ' UT/RX groups use the resolver's precedence, and other groups take the first row's
            ' porcentaje directly. Either way one percentage is applied to the whole group.
            Dim pctGrupo As Decimal
            If EsGrupoMuestreoUtRx(kvp.Key) Then
                pctGrupo = ResolverPctGrupoMuestreoRow(filas(0), ctx)
            Else
                pctGrupo = Convert.ToDecimal(filas(0)("porcentaje"), Globalization.CultureInfo.InvariantCulture)
            End If
            ' A key starting with "B|" marks a batch group.
            Dim esGrupoBatch As Boolean = kvp.Key.StartsWith("B|", StringComparison.Ordinal)
            AsignarRolesGrupoMuestreo(filas, pctGrupo, esGrupoBatch, ctx, EsGrupoMuestreoUtRx(kvp.Key))
        Next

        AjustarRolesMuestreoUtRxPorCriterioEfectivo(dt)

        ' Liberar mapa tras completar la asignacion de roles.
        _mapEndUtRxAutoMarcaje = Nothing
    End Sub

    ''' <summary>
    ''' Construye el mapa id_union -> end_ut_rx_auto para la marcaje.
    ''' </summary>
    Private Function ConstruirMapaEndUtRxAutoMarcaje(dt As DataTable) As Dictionary(Of Integer, String)
        ' The first non-blank value per union wins, and later rows never overwrite it. A table
        ' without end_ut_rx_auto yields an empty map.
        Dim mapa As New Dictionary(Of Integer, String)()
        If dt Is Nothing OrElse Not dt.Columns.Contains("end_ut_rx_auto") Then Return mapa

        For Each row As DataRow In dt.Rows
            If row.IsNull("id_union") OrElse row.IsNull("end_ut_rx_auto") Then Continue For
            Dim endUtRx As String = Convert.ToString(row("end_ut_rx_auto"), Globalization.CultureInfo.InvariantCulture).Trim()
            If endUtRx = "" Then Continue For
            Dim idUnion As Integer = Convert.ToInt32(row("id_union"), Globalization.CultureInfo.InvariantCulture)
            If Not mapa.ContainsKey(idUnion) Then mapa(idUnion) = endUtRx
        Next

        Return mapa
    End Function

    ''' <summary>
    ''' Returns "" for a null row, a missing column or a null value, so callers can compare with ""
    ''' safely.
    ''' </summary>
    Private Function TextoRolMuestreoFila(row As DataRow) As String
        If row Is Nothing OrElse Not row.Table.Columns.Contains("rol_muestreo") OrElse row.IsNull("rol_muestreo") Then Return ""
        Return Convert.ToString(row("rol_muestreo"), Globalization.CultureInfo.InvariantCulture).Trim()
    End Function

    ''' <summary>
    ''' Looks first at end_ut_rx_efectivo, then at the row's end_ut_rx_auto, and then at the module
    ''' map by union. Found values pass through NormalizarUtRxEfectivoTipoUnion. When all are blank,
    ''' "PAUT" is returned without normalization. The map step is skipped whenever the module field
    ''' is Nothing.
    ''' </summary>
    Private Function ResolverEffUtRxFilaMarcaje(row As DataRow) As String
        If row Is Nothing Then Return "PAUT"

        Dim eff As String = ""

        If row.Table.Columns.Contains("end_ut_rx_efectivo") AndAlso Not row.IsNull("end_ut_rx_efectivo") Then
            eff = Convert.ToString(row("end_ut_rx_efectivo"), Globalization.CultureInfo.InvariantCulture).Trim()
        End If

        If eff = "" AndAlso row.Table.Columns.Contains("end_ut_rx_auto") AndAlso Not row.IsNull("end_ut_rx_auto") Then
            eff = Convert.ToString(row("end_ut_rx_auto"), Globalization.CultureInfo.InvariantCulture).Trim()
        End If

        If eff = "" AndAlso _mapEndUtRxAutoMarcaje IsNot Nothing AndAlso row.Table.Columns.Contains("id_union") AndAlso Not row.IsNull("id_union") Then
            Dim idU As Integer = Convert.ToInt32(row("id_union"), Globalization.CultureInfo.InvariantCulture)
            Dim endUtRxAuto As String = Nothing
            If _mapEndUtRxAutoMarcaje.TryGetValue(idU, endUtRxAuto) AndAlso Not String.IsNullOrWhiteSpace(endUtRxAuto) Then
                eff = endUtRxAuto.Trim()
            End If
        End If

        If eff = "" Then Return "PAUT"

        Return NormalizarUtRxEfectivoTipoUnion(row, eff)
    End Function

    ''' <summary>
    ''' Returns the same value as the effective criterion, so the two applicability checks below
    ''' give identical results.
    ''' </summary>
    Private Function ResolverCriterioMuestreoUtRxFilaMarcaje(row As DataRow) As String
        Return ResolverEffUtRxFilaMarcaje(row)
    End Function

    Private Function EndUtRxAplicaEnFilaMarcaje(row As DataRow, codEnd As String) As Boolean
        Return EndRadUtAplicaEnUnion(ResolverEffUtRxFilaMarcaje(row), codEnd, EsUnionTratamientoTermicoEfectivoUtRx(row))
    End Function

    Private Function EndUtRxAplicaMuestreoEnFilaMarcaje(row As DataRow, codEnd As String) As Boolean
        Return EndRadUtAplicaEnUnion(ResolverCriterioMuestreoUtRxFilaMarcaje(row), codEnd, EsUnionTratamientoTermicoEfectivoUtRx(row))
    End Function

    ''' <summary>
    ''' Nothing becomes "Rx". UT-family values collapse to "UT", RX-family values keep their own
    ''' code, and anything else falls back to "Rx", each passed through SafeCodEndCol.
    ''' </summary>
    Private Function PrefPivotEndEfectivoUtRx(eff As String) As String
        Dim e As String = If(eff, "Rx").Trim()
        If EsEndFamiliaUt(e) Then Return SafeCodEndCol("UT")
        If EsEndFamiliaRx(e) Then Return SafeCodEndCol(e)
        Return SafeCodEndCol("Rx")
    End Function

    Private Sub AjustarRolesMuestreoUtRxPorCriterioEfectivo(dt As DataTable)
        ' No modificar roles de muestreo despues de construir los grupos.
    End Sub

End Module
