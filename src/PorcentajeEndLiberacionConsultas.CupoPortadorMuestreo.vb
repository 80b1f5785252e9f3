' Assigns a sampling role to each row of a marking table and builds its tooltip text, working one
' sampling group (a list of DataRows) at a time. RepartirCupoActivoGrupoMuestreo chooses the
' carrier union for a group and hands each row to AplicarRolMuestreoFila, which writes
' rol_muestreo, rol_muestreo_tip, cubierto_por_union, es_req and sugerida. The small readers for
' id_union, cod_union and cod_end return 0 or an empty string for missing columns or nulls, so
' callers treat 0 and "" as "absent". TooltipMuestreoUtRxCasado and the state helpers build and
' parse the visible state "G" or "← code". CalcularReqRemesaInformeDetalleMarcaje prepares the
' flag and batch tooltip columns for a whole table, and a later AplicarRolMuestreoFila call
' overwrites es_req and sugerida on the rows it touches.
Imports System.Text
Imports System.Globalization
Imports MySqlConnector
Imports System.Security.Permissions

Partial Public Module PorcentajeEndLiberacionConsultas

    ' Roles de muestreo que puede tomar cada fila de marcaje dentro de un grupo

    Private Sub RepartirCupoActivoGrupoMuestreo(lista As List(Of DataRow), ctx As ContextoMuestreoMarcaje, prefBloque As String, portadorIdCampo As Integer, idUnionPortador As Integer, portadorCod As String, portadorEnd As String, portadorCodCampo As String, esGrupoUtRx As Boolean, pct As Decimal)
        ' A null or empty group is left unchanged, and so is a group whose carrier the helper
        ' reports as outside it.
        If lista Is Nothing OrElse lista.Count = 0 Then Return
        If PortadorMuestreoEsExternoAlGrupo(lista, idUnionPortador, portadorCod) Then Return

        ' Only positive ids are collected, so rows with a missing or null id_union can never be
        ' matched as the carrier by the id checks below.
        Dim idsGrupo As New HashSet(Of Integer)()
        For Each filaId As DataRow In lista
            Dim idFilaGrupo As Integer = IdUnionFilaMarcaje(filaId)
            If idFilaGrupo > 0 Then
                idsGrupo.Add(idFilaGrupo)
            End If
        Next

        ' Unión que porta el ensayo requerido del grupo
        Dim idPortador As Integer = 0
        ' The carrier is found by a fixed priority: the id marked in the field if it belongs to
        ' the group, then the first row with a pending test mark where UT/RX sampling applies,
        ' then idUnionPortador if it is in the group, then a match on union code. For example,
        ' field id 57 with group ids {12, 15} falls through to the pending-mark scan.
        If portadorIdCampo > 0 AndAlso idsGrupo.Contains(portadorIdCampo) Then
            idPortador = portadorIdCampo
        End If

        If idPortador <= 0 Then
            For Each filaPend As DataRow In lista
                If TieneMarcaEnsayoPendienteMarcaje(filaPend) AndAlso EndUtRxAplicaMuestreoEnFilaMarcaje(filaPend, CodEndFilaMarcaje(filaPend)) Then
                    idPortador = IdUnionFilaMarcaje(filaPend)
                    If idPortador > 0 Then
                        Exit For
                    End If
                End If
            Next
        End If

        If idPortador <= 0 AndAlso idUnionPortador > 0 AndAlso idsGrupo.Contains(idUnionPortador) Then
            idPortador = idUnionPortador
        End If

        ' The code match ignores case, and when a field id is given it only accepts the row with
        ' that same id, so a code that matches a different union is skipped.
        If idPortador <= 0 AndAlso portadorCod <> "" Then
            For Each filaCod As DataRow In lista
                If String.Equals(CodUnionFilaMarcaje(filaCod), portadorCod, StringComparison.OrdinalIgnoreCase) Then
                    Dim idFilaCod As Integer = IdUnionFilaMarcaje(filaCod)
                    If idFilaCod > 0 Then
                        If portadorIdCampo <= 0 OrElse idFilaCod = portadorIdCampo Then
                            idPortador = idFilaCod
                            Exit For
                        End If
                    End If
                End If
            Next
        End If

        ' With no carrier resolved, no role in the group is assigned or changed.
        If idPortador <= 0 Then Return

        ' The carrier code comes from the first row of the carrier union, and stays empty if that
        ' row's cod_union is null.
        Dim codPortador As String = ""
        For Each filaPortador As DataRow In lista
            If IdUnionFilaMarcaje(filaPortador) = idPortador Then
                codPortador = CodUnionFilaMarcaje(filaPortador)
                Exit For
            End If
        Next

        For Each fila As DataRow In lista
            ' Rows already counted as fulfilled for the group keep their current role and tooltip.
            If FilaCuentaComoCumplidaGrupoMuestreo(fila, ctx) Then Continue For

            Dim idFila As Integer = IdUnionFilaMarcaje(fila)
            Dim codEnd As String = CodEndFilaMarcaje(fila)

            ' Rows of the carrier union become active when sampling applies to their own test
            ' column; other counted rows of that union are marked covered by the test in another
            ' column.
            If idFila = idPortador Then
                If EndUtRxAplicaMuestreoEnFilaMarcaje(fila, codEnd) Then
                    Dim tipActivo As String = prefBloque & " · ensayo requerido en esta unión."
                    ' The field note is added only when the chosen carrier differs from a positive
                    ' field id, for example field id 57 with carrier 12.
                    If portadorCodCampo <> "" AndAlso idPortador <> portadorIdCampo AndAlso portadorIdCampo > 0 Then
                        tipActivo = tipActivo & " Marcada en campo: unión " & portadorCodCampo & "."
                    End If
                    AplicarRolMuestreoFila(fila, RolMuestreoActivo, tipActivo)
                ElseIf UnionCuentaEnd(fila) Then
                    Dim prefColumna As String = SafeCodEndCol(codEnd)
                    Dim prefOrigen As String = PrefPivotEndEfectivoUtRx(ResolverCriterioMuestreoUtRxFilaMarcaje(fila))
                    Dim batchFila As String = ""
                    If fila.Table.Columns.Contains("batch_no_ep") AndAlso Not fila.IsNull("batch_no_ep") Then
                        batchFila = Convert.ToString(fila("batch_no_ep"), CultureInfo.InvariantCulture).Trim()
                    End If
                    Dim tipCubierto As String = TooltipMuestreoUtRxCasado(prefColumna, prefOrigen, RolMuestreoCubierto, batchFila, "G", prefBloque & " · columna complementaria cubierta por el ensayo en " & prefOrigen & ".")
                    AplicarRolMuestreoFila(fila, RolMuestreoCubierto, tipCubierto)
                    ' The column is cleared because the coverage comes from this same union, not
                    ' from another one.
                    If fila.Table.Columns.Contains("cubierto_por_union") Then
                        fila("cubierto_por_union") = ""
                    End If
                End If
            ElseIf UnionCuentaEnd(fila) Then
                ' Rows of other unions are covered only when they have no test of their own or
                ' that test is already fulfilled, so a union with its own pending test keeps its
                ' role.
                If Not UnionTieneEnsayoPropioMarcaje(fila) OrElse EnsayoCumplidoMarcaje(fila) Then
                    Dim tipGrupo As String = prefBloque & " · grupo cubierto"
                    If codPortador <> "" Then
                        tipGrupo = tipGrupo & " por " & codPortador
                        If portadorEnd <> "" Then
                            tipGrupo = tipGrupo & " (" & portadorEnd & ")"
                        End If
                    End If
                    tipGrupo &= "."

                    ' A batch that no longer matches the current rule turns the row into
                    ' consolidated, and its tooltip is replaced completely by the consolidated
                    ' text built from the batch percentage, the rule percentage and their ratio.
                    Dim rolFila As String = If(TieneDesfaseBatchReglaRx(fila), RolMuestreoConsolidado, RolMuestreoCubierto)
                    If rolFila = RolMuestreoConsolidado Then
                        Dim batchConsolidado As String = ""
                        If fila.Table.Columns.Contains("batch_no_ep") AndAlso Not fila.IsNull("batch_no_ep") Then
                            batchConsolidado = Convert.ToString(fila("batch_no_ep"), CultureInfo.InvariantCulture).Trim()
                        End If
                        Dim pctBatch As Decimal = LeerBatchPorcentajeEpRow(fila)
                        Dim ratio As Integer = RatioConsolidacionBatchRegla(pctBatch, pct)
                        tipGrupo = TooltipBatchRxConsolidado(pctBatch, pct, ratio, codPortador, batchConsolidado)
                    ElseIf esGrupoUtRx Then
                        Dim batchGrupo As String = ""
                        ' In a UT/RX group the batch is read from the group's first row, not from
                        ' the current row, and is resolved through the context when that value is
                        ' empty.
                        If lista(0).Table.Columns.Contains("batch_no_ep") AndAlso Not lista(0).IsNull("batch_no_ep") Then
                            batchGrupo = Convert.ToString(lista(0)("batch_no_ep"), CultureInfo.InvariantCulture).Trim()
                        End If
                        If batchGrupo = "" Then
                            batchGrupo = ResolverBatchGrupoUtRx(lista(0), ctx)
                        End If
                        Dim prefColumnaGrupo As String = SafeCodEndCol(codEnd)
                        Dim prefOrigenGrupo As String = PrefPivotEndEfectivoUtRx(ResolverCriterioMuestreoUtRxFilaMarcaje(fila))
                        ' The visible state is "G" when the row belongs to the carrier union and
                        ' "← code" otherwise, which the tooltip builder later parses back into a
                        ' union code.
                        Dim estadoGrupo As String = TextoEstadoCubiertoPorUnionMuestreo(CubiertoPorUnionMuestreoTexto(fila, idPortador, codPortador))
                        tipGrupo = TooltipMuestreoUtRxCasado(prefColumnaGrupo, prefOrigenGrupo, RolMuestreoCubierto, batchGrupo, estadoGrupo, tipGrupo)
                    End If

                    AplicarRolMuestreoFila(fila, rolFila, tipGrupo)
                    If fila.Table.Columns.Contains("cubierto_por_union") Then
                        ' This stores the carrier code, or an empty string for the carrier's own
                        ' rows, after AplicarRolMuestreoFila has already run for the row.
                        fila("cubierto_por_union") = CubiertoPorUnionMuestreoTexto(fila, idPortador, codPortador)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Picks the carrier row: the first pending slot with a pending test mark, then among fulfilled
    ''' rows one with an accepted report, then any fulfilled row, then the first fulfilled row.
    ''' Without fulfilled rows it uses the first pending slot's union, preferring a slot whose test
    ''' applies under that union's criterion. It returns Nothing only when both lists are null or
    ''' empty and no pending mark was found.
    ''' </summary>
    Private Function SeleccionarFilaPortadorMuestreo(cumplidos As IList(Of DataRow), pendSlots As IList(Of DataRow), Optional ctx As ContextoMuestreoMarcaje? = Nothing) As DataRow
        If pendSlots IsNot Nothing Then
            For Each filaPend As DataRow In pendSlots
                If TieneMarcaEnsayoPendienteMarcaje(filaPend) Then
                    Return filaPend
                End If
            Next
        End If

        If cumplidos IsNot Nothing AndAlso cumplidos.Count > 0 Then
            For Each filaAceptada As DataRow In cumplidos
                If EnsayoCumplidoMarcaje(filaAceptada) AndAlso InformeAceptadoDetalleMarcaje(LeerEstadoEndMarcaje(filaAceptada)) Then
                    Return filaAceptada
                End If
            Next
            For Each filaCumplida As DataRow In cumplidos
                If EnsayoCumplidoMarcaje(filaCumplida) Then
                    Return filaCumplida
                End If
            Next
            ' Reached only when no row in the list passes the fulfilled test, so the list order
            ' decides the result.
            Return cumplidos(0)
        ElseIf pendSlots IsNot Nothing AndAlso pendSlots.Count > 0 Then
            Dim primera As DataRow = pendSlots(0)
            If primera IsNot Nothing AndAlso Not primera.IsNull("id_union") Then
                Dim idUnion As Integer = Convert.ToInt32(primera("id_union"), CultureInfo.InvariantCulture)
                Dim criterio As String = ResolverCriterioMuestreoUtRxFilaMarcaje(primera)
                For Each filaSlot As DataRow In pendSlots
                    If filaSlot IsNot Nothing AndAlso Not filaSlot.IsNull("id_union") AndAlso Not filaSlot.IsNull("cod_end") AndAlso Convert.ToInt32(filaSlot("id_union"), CultureInfo.InvariantCulture) = idUnion AndAlso EndRadUtAplicaEnUnion(criterio, CodEndFilaMarcaje(filaSlot), EsUnionTratamientoTermicoEfectivoUtRx(filaSlot)) Then
                        Return filaSlot
                    End If
                Next
            End If
            Return primera
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Null or blank input gives "G"; a code such as "U-7" gives "← U-7", the form parsed by
    ''' ExtraerUnionPortadorDesdeEstadoMuestreo.
    ''' </summary>
    Public Function TextoEstadoCubiertoPorUnionMuestreo(codUnionPortador As String) As String
        Dim cod As String = If(codUnionPortador, "").Trim()
        If cod = "" Then
            Return "G"
        End If
        Return "← " & cod
    End Function

    Public Function TooltipMuestreoUtRxCasado(prefColumna As String, prefOrigen As String, rol As String, batchNo As String, estadoVisible As String, Optional tipOrigen As String = "") As String
        ' Equal column and origin prefixes, compared without case, mean the test sits in its own
        ' column, so only the caller's text is returned with no role prefix.
        If String.Equals(If(prefColumna, "").Trim(), If(prefOrigen, "").Trim(), StringComparison.OrdinalIgnoreCase) Then
            Return If(tipOrigen, "").Trim()
        End If

        ' A state of "G" or "C" yields no union, so the union part is left out of the text.
        Dim unionPortador As String = ExtraerUnionPortadorDesdeEstadoMuestreo(estadoVisible)
        Dim batch As String = If(batchNo, "").Trim()
        Dim origen As String = If(prefOrigen, "").Trim()
        ' The role is trimmed and lowercased before it is matched against the role constants, and
        ' an unknown role returns only the caller's text.
        Dim rolNormalizado As String = If(rol, "").Trim().ToLowerInvariant()
        Dim sb As New StringBuilder()

        Select Case rolNormalizado
            Case RolMuestreoCubierto
                sb.Append("Cubierto por ").Append(origen)
                If batch <> "" Then
                    sb.Append(" batch ").Append(batch)
                End If
                If unionPortador <> "" Then
                    sb.Append(" · unión ").Append(unionPortador)
                End If
                sb.Append(".")
            Case RolMuestreoConsolidado
                sb.Append("Consolidado Rx: batch EP desactualizado respecto regla vigente.")
                If batch <> "" Then
                    sb.Append(" Batch ").Append(batch).Append(".")
                End If
                If unionPortador <> "" Then
                    sb.Append(" Portador: ").Append(unionPortador).Append(".")
                End If
            Case RolMuestreoCumplido
                sb.Append("Grupo de muestreo cumplido")
                If batch <> "" Then
                    sb.Append(" · batch ").Append(batch)
                End If
                sb.Append(" · ensayo ").Append(origen)
                If unionPortador <> "" Then
                    sb.Append(" · unión ").Append(unionPortador)
                End If
                sb.Append(".")
            Case RolMuestreoActivo
                sb.Append("Ensayo requerido · grupo de muestreo")
                If batch <> "" Then
                    sb.Append(" · batch ").Append(batch)
                End If
                sb.Append(" (").Append(origen).Append(").")
            Case Else
                Return If(tipOrigen, "").Trim()
        End Select

        ' The caller's text follows the role text. For example, covered with origin "RX", batch
        ' "B3" and state "← U-7" gives "Cubierto por RX batch B3 · unión U-7." followed by that
        ' text.
        Dim tipExtra As String = If(tipOrigen, "").Trim()
        If tipExtra <> "" AndAlso sb.Length > 0 Then
            sb.Append(" ").Append(tipExtra)
        End If
        Return sb.ToString().Trim()
    End Function

    Public Function ExtraerUnionPortadorDesdeEstadoMuestreo(estadoVisible As String) As String
        Dim estado As String = If(estadoVisible, "").Trim()
        ' Both the arrow character and the two-character "<-" form are accepted, and the code
        ' after the prefix is trimmed.
        If estado.StartsWith("←", StringComparison.Ordinal) Then
            Return estado.Substring(1).Trim()
        ElseIf estado.StartsWith("<-", StringComparison.Ordinal) Then
            Return estado.Substring(2).Trim()
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Only "G", "C" and the two arrow forms count as mirrorable states; empty and any other text
    ''' do not.
    ''' </summary>
    Private Function EsEstadoMuestreoUtRxEspejable(estadoVisible As String) As Boolean
        Dim estado As String = If(estadoVisible, "").Trim()
        If estado = "" Then
            Return False
        ElseIf estado = "G" OrElse estado = "C" Then
            Return True
        ElseIf estado.StartsWith("←", StringComparison.Ordinal) OrElse estado.StartsWith("<-", StringComparison.Ordinal) Then
            Return True
        End If
        Return False
    End Function

    Private Function CodUnionFilaMarcaje(row As DataRow) As String
        ' A missing column, a null value or a null row all give an empty string.
        If row Is Nothing OrElse Not row.Table.Columns.Contains("cod_union") OrElse row.IsNull("cod_union") Then
            Return ""
        End If
        Return Convert.ToString(row("cod_union"), CultureInfo.InvariantCulture).Trim()
    End Function

    Private Function IdUnionFilaMarcaje(row As DataRow) As Integer
        ' Zero stands for "no id" here, which is why callers only accept positive ids.
        If row Is Nothing OrElse Not row.Table.Columns.Contains("id_union") OrElse row.IsNull("id_union") Then
            Return 0
        End If
        Return Convert.ToInt32(row("id_union"), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The id comparison wins when a positive carrier id is given and the row has an id; otherwise
    ''' the code is compared without case, and an empty carrier code never matches.
    ''' </summary>
    Private Function EsMismaUnionPortadorMuestreo(row As DataRow, idUnionPortador As Integer, portadorCod As String) As Boolean
        If row Is Nothing Then
            Return False
        ElseIf idUnionPortador > 0 AndAlso Not row.IsNull("id_union") Then
            Return Convert.ToInt32(row("id_union"), CultureInfo.InvariantCulture) = idUnionPortador
        ElseIf portadorCod = "" Then
            Return False
        End If
        Return String.Equals(portadorCod, CodUnionFilaMarcaje(row), StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function CubiertoPorUnionMuestreoTexto(row As DataRow, idUnionPortador As Integer, portadorCod As String) As String
        ' The carrier's own rows get an empty value so they do not show as covered by themselves.
        If EsMismaUnionPortadorMuestreo(row, idUnionPortador, portadorCod) Then
            Return ""
        End If
        Return portadorCod
    End Function

    Private Function CodEndFilaMarcaje(row As DataRow) As String
        If row Is Nothing OrElse Not row.Table.Columns.Contains("cod_end") OrElse row.IsNull("cod_end") Then
            Return ""
        End If
        Return Convert.ToString(row("cod_end"), CultureInfo.InvariantCulture).Trim()
    End Function

    ''' <summary>
    ''' Writes rol_muestreo and rol_muestreo_tip without checking that those columns exist, so
    ''' callers must provide them; the other columns are written only when present.
    ''' </summary>
    Private Sub AplicarRolMuestreoFila(row As DataRow, rol As String, tooltip As String)
        If row Is Nothing Then Return

        row("rol_muestreo") = rol
        row("rol_muestreo_tip") = If(tooltip, "").Trim()

        ' Covered and consolidated rows keep cubierto_por_union because their callers fill it;
        ' every other role clears it.
        If row.Table.Columns.Contains("cubierto_por_union") AndAlso Not String.Equals(rol, RolMuestreoCubierto, StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(rol, RolMuestreoConsolidado, StringComparison.OrdinalIgnoreCase) Then
            row("cubierto_por_union") = ""
        End If

        If row.Table.Columns.Contains("es_req") Then
            Dim esReq As Integer
            ' Only active and fulfilled roles count as required; sugerida is 1 only for the active
            ' role.
            If rol <> RolMuestreoActivo AndAlso rol <> RolMuestreoCumplido Then
                esReq = 0
            Else
                esReq = 1
            End If
            row("es_req") = esReq
        End If

        If row.Table.Columns.Contains("sugerida") Then
            row("sugerida") = If(rol = RolMuestreoActivo, 1, 0)
        End If
    End Sub

    ''' <summary>
    ''' Adds the missing flag and tooltip columns, then resets every row's suggestion to 0 and
    ''' recomputes its batch tooltip and required flag.
    ''' </summary>
    Private Sub CalcularReqRemesaInformeDetalleMarcaje(dt As DataTable)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return

        If Not dt.Columns.Contains("sugerida") Then
            dt.Columns.Add("sugerida", GetType(Integer))
        End If
        If Not dt.Columns.Contains("es_req") Then
            dt.Columns.Add("es_req", GetType(Integer))
        End If
        If Not dt.Columns.Contains("batch_tooltip") Then
            dt.Columns.Add("batch_tooltip", GetType(String))
        End If

        For Each fila As DataRow In dt.Rows
            fila("sugerida") = 0

            ' The batch columns are read without checking that they exist, so the table must
            ' contain them. For example, position 3, welder 14 and WPS 2 give "Pos. 3 · Sold. 14 ·
            ' WPS 2", and a null welder or WPS leaves that part blank.
            If Not fila.IsNull("batch_no_ep") AndAlso Not fila.IsNull("posicion_en_batch") Then
                Dim posicion As String = Convert.ToString(fila("posicion_en_batch"), CultureInfo.InvariantCulture)
                Dim soldador As String = If(fila.IsNull("batch_id_soldador"), "", Convert.ToString(fila("batch_id_soldador"), CultureInfo.InvariantCulture))
                Dim wps As String = If(fila.IsNull("batch_id_wps"), "", Convert.ToString(fila("batch_id_wps"), CultureInfo.InvariantCulture))
                fila("batch_tooltip") = "Pos. " & posicion & " · Sold. " & soldador & " · WPS " & wps
            Else
                fila("batch_tooltip") = ""
            End If

            ' A row is required only when the table has id_end_requerido, the value is not null
            ' and the union is eligible for the requirement.
            Dim tieneRequerido As Boolean = dt.Columns.Contains("id_end_requerido") AndAlso Not fila.IsNull("id_end_requerido")
            Dim esReq As Integer
            If Not tieneRequerido OrElse Not UnionElegibleReqMarcaje(fila) Then
                esReq = 0
            Else
                esReq = 1
            End If
            fila("es_req") = esReq
        Next
    End Sub

End Module
