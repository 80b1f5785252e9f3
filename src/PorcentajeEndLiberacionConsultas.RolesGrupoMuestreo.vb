' Assigns sampling roles and tooltip texts to the rows of one sampling group, either per block of
' rn numbers at a percentage or per batch. AsignarRolesGrupoMuestreo is the entry point: it sizes
' the block and the required quota, stops while no welded row has reached the group's first block,
' and counts fulfilled unions with ContarCuposCumplidosGrupoMuestreo. It then picks candidate rows
' for the missing quota, resolves the portador union and stamps every row with a role and text.
' Batch groups already tested as a whole go to AplicarRolesGrupoBatchConjuntoEnsayado, which only
' marks rows as fulfilled or covered. The final active-slot distribution runs only when
' PortadorMuestreoEsExternoAlGrupo does not report the portador as outside the group.
Imports System.Globalization

Partial Public Module PorcentajeEndLiberacionConsultas

    ''' <summary>
    ''' Counts distinct positive union ids among rows that both count as fulfilled and are eligible
    ''' for a slot, so several rows of one union add only 1 and rows with id 0 or less never add
    ''' anything; e.g. fulfilled eligible rows with ids 7, 7 and 0 give 1.
    ''' </summary>
    Private Function ContarCuposCumplidosGrupoMuestreo(lista As IList(Of DataRow), ctx As ContextoMuestreoMarcaje) As Integer
        If lista Is Nothing OrElse lista.Count = 0 Then Return 0

        Dim cumplidas As New HashSet(Of Integer)()
        For Each dr As DataRow In lista
            If FilaCuentaComoCumplidaGrupoMuestreo(dr, ctx) AndAlso FilaElegibleSlotMuestreo(dr) Then
                Dim uid As Integer = IdUnionFilaMarcaje(dr)
                If uid > 0 Then cumplidas.Add(uid)
            End If
        Next
        Return cumplidas.Count
    End Function

    ''' <summary>
    ''' Conjunto EP ya liberado por el portador aunque falten uniones.
    ''' No redistribuye cupos.
    ''' </summary>
    Private Sub AplicarRolesGrupoBatchConjuntoEnsayado(lista As List(Of DataRow), ctx As ContextoMuestreoMarcaje, esGrupoUtRx As Boolean, pct As Decimal, esBatch As Boolean)
        ' An empty group gets no roles. Otherwise the portador is resolved from the whole list
        ' with no new-quota rows, and every row ends up either Cumplido or Cubierto.
        If lista Is Nothing OrElse lista.Count = 0 Then Exit Sub

        Dim claveGrupo As String = ClaveGrupoMuestreoRow(lista(0), ctx)
        Dim nodoPortador As DataRow = Nothing
        Dim portadorCod As String = "", portadorEnd As String = "", codigoDesdeEnd As String = ""
        Dim portadorIdResuelto As Integer = 0
        ResolverPortadorGrupoMuestreo(lista, lista, New List(Of DataRow)(), ctx, claveGrupo, nodoPortador, portadorCod, portadorEnd, codigoDesdeEnd, portadorIdResuelto)
        Dim portadorId As Integer = portadorIdResuelto

        ' A missing id is taken from the first row whose union code matches the resolved code,
        ' ignoring case.
        If portadorId <= 0 AndAlso portadorCod <> "" Then
            For Each dr As DataRow In lista
                If String.Equals(CodUnionFilaMarcaje(dr), portadorCod, StringComparison.OrdinalIgnoreCase) Then
                    portadorId = IdUnionFilaMarcaje(dr)
                    Exit For
                End If
            Next
        End If

        ' With no union code resolved, the code derived from the END marking is used for the
        ' tooltips.
        If portadorCod = "" AndAlso codigoDesdeEnd <> "" Then portadorCod = codigoDesdeEnd

        Dim batchNo As String = ""
        ' The batch number comes from the first row when the column exists and is not null;
        ' otherwise ResolverBatchGrupoUtRx supplies it.
        If lista(0).Table.Columns.Contains("batch_no_ep") AndAlso Not lista(0).IsNull("batch_no_ep") Then
            batchNo = Convert.ToString(lista(0)("batch_no_ep"), CultureInfo.InvariantCulture).Trim()
        End If
        If batchNo = "" Then batchNo = ResolverBatchGrupoUtRx(lista(0), ctx)

        ' After alignment with the batch, portadorIdResuelto is reset to portadorId so both hold
        ' the same value from here on.
        AlinearPortadorConBatchAsunto(ctx, batchNo, portadorId, portadorCod, portadorEnd)
        portadorIdResuelto = portadorId

        Dim textoBase As String = If(batchNo <> "", "Batch " & batchNo & " · conjunto liberado", "Batch · conjunto liberado")
        If esGrupoUtRx Then textoBase &= " · muestreo"
        ' Batch B4 at 12.5 with esGrupoUtRx set gives "Batch B4 · conjunto liberado · muestreo ·
        ' 12.5%"; "0.##" drops trailing zeros, so 10.00 prints as 10.
        textoBase &= " · " & pct.ToString("0.##", CultureInfo.InvariantCulture) & "%"

        For Each dr As DataRow In lista
            ' Rows with their own completed test and the portador's own rows are marked fulfilled;
            ' all others are covered by the portador.
            If EnsayoCumplidoMarcaje(dr) OrElse EsMismaUnionPortadorMuestreo(dr, portadorId, portadorCod) Then
                AplicarRolMuestreoFila(dr, RolMuestreoCumplido, textoBase & " · ensayo realizado.")
            Else
                Dim cubiertoPor As String = CubiertoPorUnionMuestreoTexto(dr, portadorId, portadorCod)
                Dim tt As String = textoBase & " · grupo cubierto"
                If portadorCod <> "" AndAlso Not EsMismaUnionPortadorMuestreo(dr, portadorId, portadorCod) Then
                    tt &= " por " & portadorCod
                    If portadorEnd <> "" Then tt &= " (" & portadorEnd & ")"
                End If
                tt &= "."

                ' For UT/Rx groups the covered text is replaced by the combined tooltip; only a
                ' Nothing portador END falls back to "Rx", while an empty one is passed as it is.
                If esGrupoUtRx Then
                    Dim codEndRow As String = SafeCodEndCol(CodEndFilaMarcaje(dr))
                    Dim codEndPort As String = SafeCodEndCol(If(portadorEnd, "Rx"))
                    Dim casoMuestreo As String = TooltipMuestreoUtRxCasado(codEndRow, codEndPort, RolMuestreoCubierto,
                                                                           batchNo, TextoEstadoCubiertoPorUnionMuestreo(cubiertoPor), tt)
                    tt = casoMuestreo
                End If

                AplicarRolMuestreoFila(dr, RolMuestreoCubierto, tt)
                ' The covering union is written back only when the table has that column.
                If dr.Table.Columns.Contains("cubierto_por_union") Then dr("cubierto_por_union") = cubiertoPor
            End If
        Next
    End Sub

    Private Sub AsignarRolesGrupoMuestreo(lista As List(Of DataRow), pct As Decimal, esBatch As Boolean, ctx As ContextoMuestreoMarcaje, esGrupoUtRx As Boolean)
        If lista Is Nothing OrElse lista.Count = 0 Then Exit Sub

        ' A batch is one block with a quota of 1; otherwise block size and quota come from the
        ' percentage. A size or quota of 0 or less leaves the group untouched.
        Dim bloque As Integer = If(esBatch, lista.Count, TamanoBloqueEndPct(pct))
        If bloque <= 0 Then Exit Sub

        Dim requeridos As Integer = If(esBatch, 1, EndRequeridosTeoricos(lista.Count, pct))
        If requeridos <= 0 Then Exit Sub

        ' The highest rn is taken only from rows with a valid weld, so unwelded rows never make a
        ' block look reached.
        Dim maxRnMedido As Integer = 0
        For Each dr As DataRow In lista
            If TieneSoldadoValido(dr) AndAlso dr.Table.Columns.Contains("rn_muestreo_unidad") AndAlso Not dr.IsNull("rn_muestreo_unidad") Then
                maxRnMedido = Math.Max(maxRnMedido, Convert.ToInt32(dr("rn_muestreo_unidad"), CultureInfo.InvariantCulture))
            End If
        Next

        Dim rnPrimerGrupoCompleto As Integer = 0
        If esBatch Then
            ' A batch with no validly welded row gets no roles yet.
            If Not lista.Any(Function(r) TieneSoldadoValido(r)) Then Exit Sub
        Else
            Dim rnMuestreoValido As List(Of Integer) = lista _
                .Where(Function(r) r.Table.Columns.Contains("rn_muestreo_unidad") AndAlso Not r.IsNull("rn_muestreo_unidad")) _
                .Select(Function(r) Convert.ToInt32(r("rn_muestreo_unidad"), CultureInfo.InvariantCulture)) _
                .Where(Function(x) x > 0) _
                .ToList()
            If rnMuestreoValido.Count = 0 Then Exit Sub
            rnPrimerGrupoCompleto = ((rnMuestreoValido.Min() - 1) \ bloque) + 1

            ' The block start is (n - 1) * bloque + 1; with lowest rn 23 and bloque 10 that is 21,
            ' so roles wait until some welded row has rn 21 or more.
            If maxRnMedido < (rnPrimerGrupoCompleto - 1) * bloque + 1 Then Exit Sub
        End If

        ' A batch already tested as a whole skips quota counting and new slots entirely.
        If esBatch AndAlso GrupoBatchConjuntoYaEnsayado(lista, ctx) Then
            AplicarRolesGrupoBatchConjuntoEnsayado(lista, ctx, esGrupoUtRx, pct, esBatch)
            Exit Sub
        End If

        Dim cumplidas As Integer = ContarCuposCumplidosGrupoMuestreo(lista, ctx)
        Dim elegibles As List(Of DataRow) = lista.Where(Function(r) FilaElegibleSlotMuestreo(r)).ToList()
        ' Quota 2 with 3 fulfilled unions gives 0 missing, so no new candidates are picked.
        Dim faltantes As Integer = Math.Max(0, requeridos - cumplidas)

        Dim nuevasCupo As New List(Of DataRow)()
        If faltantes > 0 Then
            ' Candidates are ordered by weight first and then by rn or position, so ties in weight
            ' go to the earliest row.
            Dim candidatos As List(Of DataRow) = lista.Where(Function(r) FilaCandidataNuevoCupoSlotMuestreo(r)) _
                .OrderBy(Function(r) PesoCandidatoSlotMuestreo(r)) _
                .ThenBy(Function(r) RnOrPosicionMuestreo(r)) _
                .ToList()
            Dim idsNuevas As New HashSet(Of Integer)()
            For Each cand As DataRow In candidatos
                Dim uid As Integer = IdUnionFilaMarcaje(cand)
                ' A second row of an already picked union is skipped, rows with id 0 or less are
                ' always kept, and picking stops once the missing count is reached.
                If uid > 0 AndAlso Not idsNuevas.Add(uid) Then Continue For
                nuevasCupo.Add(cand)
                If nuevasCupo.Count >= faltantes Then Exit For
            Next
        End If

        Dim claveGrupo As String = If(lista.Count > 0, ClaveGrupoMuestreoRow(lista(0), ctx), "")
        Dim nodoPortador As DataRow = Nothing
        Dim portadorCod As String = "", portadorEnd As String = "", codigoDesdeEnd As String = ""
        Dim portadorIdResuelto As Integer = 0
        ' The resolver sees the eligible rows and the newly picked rows, not the whole list as in
        ' the already-tested batch path.
        ResolverPortadorGrupoMuestreo(lista, elegibles, nuevasCupo, ctx, claveGrupo, nodoPortador, portadorCod, portadorEnd, codigoDesdeEnd, portadorIdResuelto)

        Dim portadorId As Integer = portadorIdResuelto
        ' When the resolver returned no id but a node row, the id is read from that row.
        If portadorId <= 0 AndAlso nodoPortador IsNot Nothing Then
            portadorId = IdUnionFilaMarcaje(nodoPortador)
        End If

        ' The code is taken from the first row with the portador id; its END code is used only if
        ' none was resolved.
        If portadorCod = "" AndAlso portadorId > 0 Then
            For Each dr As DataRow In lista
                If IdUnionFilaMarcaje(dr) = portadorId Then
                    portadorCod = CodUnionFilaMarcaje(dr)
                    If portadorEnd <> "" Then Exit For
                    portadorEnd = CodEndFilaMarcaje(dr)
                    Exit For
                End If
            Next
        End If
        If portadorCod = "" AndAlso codigoDesdeEnd <> "" Then portadorCod = codigoDesdeEnd

        ' Only batch groups align the portador with the batch; block groups keep the resolved
        ' portador.
        If esBatch AndAlso lista.Count > 0 Then
            Dim batchNo As String = ""
            If lista(0).Table.Columns.Contains("batch_no_ep") AndAlso Not lista(0).IsNull("batch_no_ep") Then
                batchNo = Convert.ToString(lista(0)("batch_no_ep"), CultureInfo.InvariantCulture).Trim()
            End If
            If batchNo = "" Then batchNo = ResolverBatchGrupoUtRx(lista(0), ctx)
            AlinearPortadorConBatchAsunto(ctx, batchNo, portadorId, portadorCod, portadorEnd)
            portadorIdResuelto = portadorId
        End If
        Dim textoBase As String
        If esBatch Then
            ' With 3 distinct batch numbers (compared ignoring case), ratio 10, pct 20 and 2 cupos
            ' per rule, the text is "Consolidado Rx · 3 batches EP (10%→20%) · cupo 1 · 2
            ' batches/regla"; the last part appears only above 1.
            If EsGrupoMuestreoConsolidado(claveGrupo) Then
                Dim ratioConsolidacion As Decimal = LeerBatchPorcentajeEpRow(lista(0))
                Dim totalCupos As Integer = RatioConsolidacionBatchRegla(ratioConsolidacion, pct)
                Dim batchesOrigen As List(Of String) = lista _
                    .Where(Function(r) r.Table.Columns.Contains("batch_no_ep") AndAlso Not r.IsNull("batch_no_ep")) _
                    .Select(Function(r) Convert.ToString(r("batch_no_ep"), CultureInfo.InvariantCulture).Trim()) _
                    .Where(Function(x) x <> "") _
                    .Distinct(StringComparer.OrdinalIgnoreCase) _
                    .OrderBy(Function(x) x, StringComparer.OrdinalIgnoreCase) _
                    .ToList()
                textoBase = "Consolidado Rx · " & batchesOrigen.Count.ToString(CultureInfo.InvariantCulture) &
                            " batches EP (" & ratioConsolidacion.ToString("0.##", CultureInfo.InvariantCulture) & "%→" &
                            pct.ToString("0.##", CultureInfo.InvariantCulture) & "%) · cupo 1"
                If totalCupos > 1 Then
                    textoBase &= " · " & totalCupos.ToString(CultureInfo.InvariantCulture) & " batches/regla"
                End If
            Else
                Dim batchNo As String = ""
                If lista(0).Table.Columns.Contains("batch_no_ep") AndAlso Not lista(0).IsNull("batch_no_ep") Then
                    batchNo = Convert.ToString(lista(0)("batch_no_ep"), CultureInfo.InvariantCulture).Trim()
                End If
                ' The fallback batch lookup runs only for UT/Rx groups, so other batches without a
                ' number read just "Batch".
                If esGrupoUtRx AndAlso batchNo = "" Then batchNo = ResolverBatchGrupoUtRx(lista(0), ctx)
                Dim sufijoGrupo As String = If(esGrupoUtRx, "muestreo", "")
                textoBase = If(batchNo <> "", "Batch " & batchNo, "Batch") &
                            If(sufijoGrupo <> "", " · " & sufijoGrupo, "") &
                            " · " & pct.ToString("0.##", CultureInfo.InvariantCulture) &
                            "% · cupo " & requeridos.ToString(CultureInfo.InvariantCulture)
            End If
        Else
            ' Block number comes from the lowest positive rn in the group. rn 23 with bloque 10
            ' gives 3.
            Dim bloqueN As Integer = rnPrimerGrupoCompleto
            textoBase = "Bloque " & bloqueN.ToString(CultureInfo.InvariantCulture) &
                        " · " & pct.ToString("0.##", CultureInfo.InvariantCulture) & "% · cupo " & requeridos.ToString(CultureInfo.InvariantCulture)
        End If

        ' Branches are checked in order: fulfilled, then portador, then unions that count for END.
        ' A row matching none of them keeps whatever role it already had.
        For Each dr As DataRow In lista
            If FilaCuentaComoCumplidaGrupoMuestreo(dr, ctx) Then
                Dim tCump As String = textoBase & " · ensayo realizado en esta unión."
                ' A UT/Rx row counted as fulfilled without its own completed test gets the group
                ' wording.
                If esGrupoUtRx AndAlso Not EnsayoCumplidoMarcaje(dr) Then
                    tCump = textoBase & " · ensayo del grupo realizado en esta unión."
                End If
                AplicarRolMuestreoFila(dr, RolMuestreoCumplido, tCump)
            ElseIf EsMismaUnionPortadorMuestreo(dr, portadorId, portadorCod) OrElse
                   (portadorIdResuelto > 0 AndAlso IdUnionFilaMarcaje(dr) = portadorIdResuelto) Then
                Dim tRec As String = textoBase & " · ensayo requerido en esta unión."
                ' When the END-derived code names a different union than the resolved portador,
                ' the field-marked union is added to the text.
                If codigoDesdeEnd <> "" AndAlso Not EsMismaUnionPortadorMuestreo(dr, portadorIdResuelto, codigoDesdeEnd) Then
                    tRec &= " Marcada en campo: unión " & codigoDesdeEnd & "."
                End If
                AplicarRolMuestreoFila(dr, RolMuestreoActivo, tRec)
            ElseIf UnionCuentaEnd(dr) Then
                ' A union with its own test is not covered by the portador: it is fulfilled if
                ' done, otherwise active on its own.
                If UnionTieneEnsayoPropioMarcaje(dr) Then
                    If EnsayoCumplidoMarcaje(dr) Then
                        Dim tOwn As String = textoBase & " · ensayo realizado en esta unión."
                        If esGrupoUtRx Then
                            tOwn = textoBase & " · ensayo del grupo realizado en esta unión."
                        End If
                        AplicarRolMuestreoFila(dr, RolMuestreoCumplido, tOwn)
                    Else
                        AplicarRolMuestreoFila(dr, RolMuestreoActivo, textoBase & " · ensayo propio en esta unión (no cubierta por la portadora del grupo).")
                    End If
                Else
                    Dim t As String = textoBase & " · grupo cubierto"
                    If portadorCod <> "" AndAlso Not EsMismaUnionPortadorMuestreo(dr, portadorId, portadorCod) Then
                        t &= " por " & portadorCod
                        If portadorEnd <> "" Then t &= " (" & portadorEnd & ")"
                    End If
                    t &= "."
                    ' Rows with a batch/rule offset get the consolidated role, and their whole
                    ' text is replaced by the consolidated tooltip built from that row's own batch
                    ' and ratio.
                    Dim rolCubierto As String = If(TieneDesfaseBatchReglaRx(dr), RolMuestreoConsolidado, RolMuestreoCubierto)
                    If rolCubierto = RolMuestreoConsolidado Then
                        Dim batchEp As String = ""
                        If dr.Table.Columns.Contains("batch_no_ep") AndAlso Not dr.IsNull("batch_no_ep") Then
                            batchEp = Convert.ToString(dr("batch_no_ep"), CultureInfo.InvariantCulture).Trim()
                        End If
                        Dim ratioConsolidacion As Decimal = LeerBatchPorcentajeEpRow(dr)
                        Dim totalCupos As Integer = RatioConsolidacionBatchRegla(ratioConsolidacion, pct)
                        t = TooltipBatchRxConsolidado(ratioConsolidacion, pct, totalCupos, portadorCod, batchEp)
                    ElseIf esGrupoUtRx Then
                        Dim batchNo As String = ""
                        If lista(0).Table.Columns.Contains("batch_no_ep") AndAlso Not lista(0).IsNull("batch_no_ep") Then
                            batchNo = Convert.ToString(lista(0)("batch_no_ep"), CultureInfo.InvariantCulture).Trim()
                        End If
                        If batchNo = "" Then batchNo = ResolverBatchGrupoUtRx(lista(0), ctx)
                        Dim codEndRow As String = SafeCodEndCol(CodEndFilaMarcaje(dr))
                        Dim codEndPort As String = SafeCodEndCol(If(portadorEnd, "Rx"))
                        Dim cubiertoPor As String = CubiertoPorUnionMuestreoTexto(dr, portadorId, portadorCod)
                        t = TooltipMuestreoUtRxCasado(codEndRow, codEndPort, RolMuestreoCubierto,
                                                    batchNo, TextoEstadoCubiertoPorUnionMuestreo(cubiertoPor), t)
                    End If
                    AplicarRolMuestreoFila(dr, rolCubierto, t)
                    ' The covering union is stored only when the column exists, as in the
                    ' already-tested batch path.
                    If dr.Table.Columns.Contains("cubierto_por_union") Then dr("cubierto_por_union") = CubiertoPorUnionMuestreoTexto(dr, portadorId, portadorCod)
                End If
            End If
        Next

        ' The portador counts as holding a slot when any row reports an assigned slot for its id.
        Dim portadorUnionTieneCupo As Boolean = portadorId > 0 AndAlso lista.Any(Function(r) FilaUnionTieneCupoAsignadoMuestreo(r, portadorId))
        ' Active slots are redistributed only when the portador is not outside the group, and only
        ' if something is missing, eligible or already assigned to the portador.
        If Not PortadorMuestreoEsExternoAlGrupo(lista, portadorId, portadorCod) Then
            If faltantes > 0 OrElse lista.Any(Function(r) FilaElegibleSlotMuestreo(r)) OrElse portadorUnionTieneCupo Then
                RepartirCupoActivoGrupoMuestreo(lista, ctx, textoBase, portadorIdResuelto, portadorId, portadorCod, portadorEnd, codigoDesdeEnd,
                                                esGrupoUtRx, pct)
            End If
        End If
    End Sub

    ''' <summary>Portador que no existe en el grupo actual.</summary>
    Private Function PortadorMuestreoEsExternoAlGrupo(lista As IList(Of DataRow), portadorId As Integer,
                                                      portadorCod As String) As Boolean
        ' An empty list or a blank code gives False, and an id above 0 takes precedence over the
        ' code. Only the portador code is trimmed before comparing it with each row's code.
        If lista Is Nothing OrElse lista.Count = 0 Then Return False
        If portadorId > 0 Then Return Not lista.Any(Function(r) IdUnionFilaMarcaje(r) = portadorId)
        Dim cod As String = (If(portadorCod, "")).Trim()
        If cod = "" Then Return False
        Return Not lista.Any(Function(r) CodUnionFilaMarcaje(r) = cod)
    End Function

End Module
