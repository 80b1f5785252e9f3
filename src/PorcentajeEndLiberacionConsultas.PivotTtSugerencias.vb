' Normalizes pivot rows whose column groups are keyed by a prefix from SafeCodEndCol, and loads,
' filters and sorts detail rows for marking. For rows that EsUnionTratamientoTermico accepts,
' AplicarEndsTtEspecificacionEnPivotMarcaje sets the percentage, applicability and requirement
' cells code by code, then fills empty status cells through AsegurarEstadoCodSinMarcarPivotEnd.
' The detail loaders run SQL built elsewhere and pass the result to
' AplicarSugerenciasYOrdenDetalle, which flags rows whose "id_union|id_end" key is in a suggestion
' set and sorts flagged rows first. CargarMapaSugerenciasMarcaje builds that set, so
' ClaveUnionEnd's format is the contract on both sides. Methods that open a Conexion close it in
' Finally.
Imports System.Globalization
Imports System.Security.Principal
Imports MySqlConnector

Partial Module PorcentajeEndLiberacionConsultas

#Region "Pivot coherencia marcaje TT efectivo (final único)"

    Private Sub AplicarEndsTtEspecificacionEnPivotMarcaje(dt As DataTable, codEnds As List(Of String))
        ' A table without is_tratamiento_termico is returned untouched, so no code group on any
        ' row changes.
        If dt Is Nothing OrElse Not dt.Columns.Contains("is_tratamiento_termico") Then Exit Sub

        For Each row As DataRow In dt.Rows
            If EsUnionTratamientoTermico(row) Then
                ' The operative choice comes from end_ut_rx_efectivo, falls back to end_ut_rx_auto
                ' when that is null, blank or missing, and stays "" when both are absent.
                Dim efectivoOperativo As String = ""
                If row.Table.Columns.Contains("end_ut_rx_efectivo") AndAlso Not row.IsNull("end_ut_rx_efectivo") Then
                    efectivoOperativo = Convert.ToString(row("end_ut_rx_efectivo"), CultureInfo.InvariantCulture).Trim()
                End If
                If efectivoOperativo = "" AndAlso row.Table.Columns.Contains("end_ut_rx_auto") AndAlso Not row.IsNull("end_ut_rx_auto") Then
                    efectivoOperativo = Convert.ToString(row("end_ut_rx_auto"), CultureInfo.InvariantCulture).Trim()
                End If
                Dim pctRadio As Nullable(Of Decimal) = ResolverPctRadiografiaUnionPivot(row)
                If Not pctRadio.HasValue Then pctRadio = 100D

                Dim prefPwhtReg As String = SafeCodEndCol("PWHT")
                Dim aplicaPwhtUnion As Boolean = FilaPivotPwhtAplicable(row)
                ' When the union needs the PWHT group, that group is forced to 100 %, marked
                ' applicable and given a requirement through EstablecerReqPivotMarcajeTt.
                If aplicaPwhtUnion AndAlso dt.Columns.Contains(prefPwhtReg & "_pct") Then
                    row(prefPwhtReg & "_pct") = 100D
                    If dt.Columns.Contains(prefPwhtReg & "_aplica_ut_rx") Then row(prefPwhtReg & "_aplica_ut_rx") = 1
                    EstablecerReqPivotMarcajeTt(row, prefPwhtReg, 100D)
                End If

                If aplicaPwhtUnion AndAlso pctRadio.HasValue Then
                    Dim prefRxAtt As String = SafeCodEndCol("RxATT")
                    If dt.Columns.Contains(prefRxAtt & "_pct") Then
                        ' A positive percentage already on the row is kept; only a null or
                        ' non-positive one is replaced. Example: RxATT_pct 0 with pctRadio 25
                        ' becomes 25, while RxATT_pct 10 stays 10 and the requirement is set with
                        ' 10.
                        If row.IsNull(prefRxAtt & "_pct") OrElse Convert.ToDecimal(row(prefRxAtt & "_pct"), CultureInfo.InvariantCulture) <= 0D Then
                            row(prefRxAtt & "_pct") = pctRadio.Value
                        End If
                        If dt.Columns.Contains(prefRxAtt & "_aplica_ut_rx") Then row(prefRxAtt & "_aplica_ut_rx") = 1
                        Dim pctRxAttReg As Decimal = Convert.ToDecimal(row(prefRxAtt & "_pct"), CultureInfo.InvariantCulture)
                        EstablecerReqPivotMarcajeTt(row, prefRxAtt, pctRxAttReg)
                    End If

                    ' Only the column group that matches the operative choice is filled. "UT"
                    ' fills the UT group, and "Rx" fills RxDTT.
                    If efectivoOperativo = "UT" Then
                        Dim prefUT_t As String = SafeCodEndCol("UT")
                        If dt.Columns.Contains(prefUT_t & "_pct") Then
                            If row.IsNull(prefUT_t & "_pct") OrElse Convert.ToDecimal(row(prefUT_t & "_pct"), CultureInfo.InvariantCulture) <= 0D Then
                                row(prefUT_t & "_pct") = pctRadio.Value
                            End If
                            If dt.Columns.Contains(prefUT_t & "_aplica_ut_rx") Then row(prefUT_t & "_aplica_ut_rx") = 1
                            Dim pctUTReg As Decimal = Convert.ToDecimal(row(prefUT_t & "_pct"), CultureInfo.InvariantCulture)
                            EstablecerReqPivotMarcajeTt(row, prefUT_t, pctUTReg)
                        End If
                        Dim prefRx_t As String = SafeCodEndCol("RxDTT")
                        ' When UT is chosen, RxDTT stops being applicable unless the row already
                        ' holds a required END id for it. Rows with a required id keep their flag.
                        If dt.Columns.Contains(prefRx_t & "_aplica_ut_rx") AndAlso row.IsNull(prefRx_t & "_id_end_requerido") Then
                            row(prefRx_t & "_aplica_ut_rx") = 0
                        End If
                    ElseIf efectivoOperativo = "Rx" Then
                        Dim prefRxDtt As String = SafeCodEndCol("RxDTT")
                        If dt.Columns.Contains(prefRxDtt & "_pct") Then
                            If row.IsNull(prefRxDtt & "_pct") OrElse Convert.ToDecimal(row(prefRxDtt & "_pct"), CultureInfo.InvariantCulture) <= 0D Then
                                row(prefRxDtt & "_pct") = pctRadio.Value
                            End If
                            If dt.Columns.Contains(prefRxDtt & "_aplica_ut_rx") Then row(prefRxDtt & "_aplica_ut_rx") = 1
                            Dim RxDTT_t As Decimal = Convert.ToDecimal(row(prefRxDtt & "_pct"), CultureInfo.InvariantCulture)
                            EstablecerReqPivotMarcajeTt(row, prefRxDtt, RxDTT_t)
                        End If
                    End If
                Else
                    ' When PWHT does not apply, all four code groups lose their applicability and
                    ' requirement, except groups that already hold a required END id.
                    For Each codLimpTt As String In {"RxATT", "RxDTT", "PMAtt", "PMDtt"}
                        Dim prefLimpTt As String = SafeCodEndCol(codLimpTt)
                        If dt.Columns.Contains(prefLimpTt & "_aplica_ut_rx") AndAlso row.IsNull(prefLimpTt & "_id_end_requerido") Then
                            row(prefLimpTt & "_aplica_ut_rx") = 0
                        End If
                        If dt.Columns.Contains(prefLimpTt & "_req") AndAlso row.IsNull(prefLimpTt & "_id_end_requerido") Then
                            row(prefLimpTt & "_req") = 0
                        End If
                    Next
                End If

                Dim ht_t As Boolean = False
                For Each codPm_t As String In {"PMAtt", "PMDtt"}
                    Dim prefPM_t As String = SafeCodEndCol(codPm_t)
                    If Not dt.Columns.Contains(prefPM_t & "_pct") Then Continue For
                    Dim tienePct_t As Boolean = dt.Columns.Contains(prefPM_t & "_id_end_requerido") AndAlso Not row.IsNull(prefPM_t & "_id_end_requerido")
                    Dim pctPm_t As Decimal = 0D
                    If Not row.IsNull(prefPM_t & "_pct") Then pctPm_t = Convert.ToDecimal(row(prefPM_t & "_pct"), CultureInfo.InvariantCulture)
                    ' A PM group stays applicable if it has a required id, or if PWHT applies and
                    ' its percentage is positive. Example: PMAtt_pct 20 with no required id is
                    ' flagged 1 with requirement 20 under PWHT, but is flagged 0 with _req 0
                    ' without it.
                    If tienePct_t OrElse (aplicaPwhtUnion AndAlso pctPm_t > 0D) Then
                        If dt.Columns.Contains(prefPM_t & "_aplica_ut_rx") Then row(prefPM_t & "_aplica_ut_rx") = 1
                        If pctPm_t > 0D Then EstablecerReqPivotMarcajeTt(row, prefPM_t, pctPm_t)
                        ht_t = True
                    Else
                        If dt.Columns.Contains(prefPM_t & "_aplica_ut_rx") Then row(prefPM_t & "_aplica_ut_rx") = 0
                        If dt.Columns.Contains(prefPM_t & "_req") Then row(prefPM_t & "_req") = 0
                    End If
                Next

                Dim prefRx As String = SafeCodEndCol("Rx")
                Dim prefPM As String = SafeCodEndCol("PM")
                Dim prefUT_t2 As String = SafeCodEndCol("UT")
                ' Under PWHT, the plain Rx group is switched off unless it has its own required
                ' id.
                If aplicaPwhtUnion AndAlso pctRadio.HasValue Then
                    If dt.Columns.Contains(prefRx & "_aplica_ut_rx") AndAlso row.IsNull(prefRx & "_id_end_requerido") Then
                        row(prefRx & "_aplica_ut_rx") = 0
                    End If
                End If
                If aplicaPwhtUnion Then
                    ' The plain PM group is switched off only when a PMAtt/PMDtt group replaced it
                    ' and PM has no required id.
                    If ht_t AndAlso dt.Columns.Contains(prefPM & "_aplica_ut_rx") AndAlso row.IsNull(prefPM & "_id_end_requerido") Then
                        row(prefPM & "_aplica_ut_rx") = 0
                    End If
                End If

                ' Under PWHT, the UT flag follows the operative choice, compared
                ' case-insensitively. Any value other than UT clears it, UT sets it to 1, and
                ' groups with a required id are left as they are.
                If aplicaPwhtUnion AndAlso Not String.Equals(efectivoOperativo, "UT", StringComparison.OrdinalIgnoreCase) Then
                    If dt.Columns.Contains(prefUT_t2 & "_aplica_ut_rx") AndAlso row.IsNull(prefUT_t2 & "_id_end_requerido") Then
                        row(prefUT_t2 & "_aplica_ut_rx") = 0
                    End If
                ElseIf aplicaPwhtUnion AndAlso dt.Columns.Contains(prefUT_t2 & "_aplica_ut_rx") AndAlso row.IsNull(prefUT_t2 & "_id_end_requerido") Then
                    row(prefUT_t2 & "_aplica_ut_rx") = 1
                End If

                ' These calls run after every flag above is final, because
                ' AsegurarEstadoCodSinMarcarPivotEnd skips groups whose _aplica_ut_rx is 0.
                AsegurarEstadoCodSinMarcarPivotEnd(row, prefUT_t2)
                AsegurarEstadoCodSinMarcarPivotEnd(row, SafeCodEndCol("RxATT"))
                AsegurarEstadoCodSinMarcarPivotEnd(row, SafeCodEndCol("RxDTT"))
                AsegurarEstadoCodSinMarcarPivotEnd(row, SafeCodEndCol("PMAtt"))
                AsegurarEstadoCodSinMarcarPivotEnd(row, SafeCodEndCol("PMDtt"))
                AsegurarEstadoCodSinMarcarPivotEnd(row, prefPwhtReg)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fills an empty _estado_cod with "sin_marcar" for a group that is applicable, has a
    ''' percentage and is not yet marked.
    ''' </summary>
    Private Sub AsegurarEstadoCodSinMarcarPivotEnd(row As DataRow, pref As String)
        If row Is Nothing OrElse String.IsNullOrWhiteSpace(pref) OrElse row.Table Is Nothing Then Exit Sub
        Dim col As String = pref & "_estado_cod"
        If Not row.Table.Columns.Contains(col) Then Exit Sub
        ' A status that is already set and not blank is never overwritten.
        If Not row.IsNull(col) AndAlso Convert.ToString(row(col), CultureInfo.InvariantCulture).Trim() <> "" Then Exit Sub
        Dim ap As String = pref & "_aplica_ut_rx"
        ' A null or missing applicability column does not block the fill; only an explicit 0 does.
        If row.Table.Columns.Contains(ap) AndAlso Not row.IsNull(ap) AndAlso Convert.ToInt32(row(ap), CultureInfo.InvariantCulture) = 0 Then
            Exit Sub
        End If
        ' The combined condition reduces to "has a percentage and is not marked". A marked group
        ' passes the outer test but fails the inner one.
        If FilaPivotTienePorcentajeEnd(row, pref) OrElse FilaPivotMarcadaEnd(row, pref) Then
            If Not FilaPivotMarcadaEnd(row, pref) Then
                row(col) = "sin_marcar"
            End If
        End If
    End Sub

#End Region

#Region "Exclusión mutua marcaje supervisor UT vs RxEsp en pivot"

    Private Sub AplicarExclusionMutuaMarcajeUtRxEnPivot(dt As DataTable)

    End Sub

    ''' <summary>
    ''' Decides between UT and the marked Rx group. end_ut_rx_override takes precedence over
    ''' end_ut_rx_efectivo. "UT" returns True and any value starting with "Rx" returns False, both
    ''' case-insensitively. Otherwise the side with the higher progress weight wins, and ties go to
    ''' Rx.
    ''' </summary>
    Private Function PreferirUtEnExclusionMutuaPivot(row As DataRow, prefUt As String, prefRxMarcado As String) As Boolean
        If row Is Nothing Then Return False
        Dim efectivo As String = ""
        If row.Table.Columns.Contains("end_ut_rx_override") AndAlso Not row.IsNull("end_ut_rx_override") Then
            efectivo = Convert.ToString(row("end_ut_rx_override"), CultureInfo.InvariantCulture).Trim()
        End If
        If efectivo = "" AndAlso row.Table.Columns.Contains("end_ut_rx_efectivo") AndAlso Not row.IsNull("end_ut_rx_efectivo") Then
            efectivo = Convert.ToString(row("end_ut_rx_efectivo"), CultureInfo.InvariantCulture).Trim()
        End If
        If String.Equals(efectivo, "UT", StringComparison.OrdinalIgnoreCase) Then Return True
        If efectivo.StartsWith("Rx", StringComparison.OrdinalIgnoreCase) Then Return False
        ' Example: UT with a remesa (weight 3) against Rx that is only marcado (weight 1) returns
        ' True. If both have weight 2, the result is False.
        Dim pesoUt As Integer = PesoOperativaPivotEndMarcaje(row, prefUt)
        Dim pesoRx As Integer = PesoOperativaPivotEndMarcaje(row, prefRxMarcado)
        If pesoUt > pesoRx Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Ranks how far a group has progressed: 4 for a report or informe/liberado status, 3 for a
    ''' remesa, 2 for ok/n_a without a report or a confirmation of A or N/A, 1 for a required id or
    ''' marcado, and 0 otherwise. A cell value of "0" counts as empty for informe and remesa.
    ''' </summary>
    Private Function PesoOperativaPivotEndMarcaje(row As DataRow, pref As String) As Integer
        If row Is Nothing OrElse String.IsNullOrWhiteSpace(pref) Then Return 0
        Dim informe As String = TextoCeldaPivot(row, pref & "_informe")
        If informe <> "" AndAlso informe <> "0" Then Return 4
        Dim estadoCod As String = TextoCeldaPivot(row, pref & "_estado_cod").ToLowerInvariant()
        If estadoCod = "informe" OrElse estadoCod = "liberado" Then Return 4
        Dim remesa As String = TextoCeldaPivot(row, pref & "_remesa")
        If remesa <> "" AndAlso remesa <> "0" Then Return 3
        If estadoCod = "remesa" Then Return 3
        If estadoCod = "ok_sin_informe" OrElse estadoCod = "n_a_sin_informe" Then Return 2
        Dim confirmado As String = TextoCeldaPivot(row, pref & "_confirmado")
        If confirmado = "A" OrElse confirmado = "N/A" Then Return 2
        If row.Table.Columns.Contains(pref & "_id_end_requerido") AndAlso Not row.IsNull(pref & "_id_end_requerido") Then Return 1
        If estadoCod = "marcado" Then Return 1
        Return 0
    End Function

    Private Sub LimpiarOperativaPivotEnd(row As DataRow, pref As String)
        ' Sets every operational column of the group to DBNull and skips suffixes the table does
        ' not have, so a partial column set is fine.
        If row Is Nothing OrElse pref = "" Then Exit Sub
        Dim sufijos() As String = {"_id_end_requerido", "_remesa", "_informe", "_estado", "_estado_cod", "_confirmado", "_v_b_ok", "_n_a", "_batch", "_batch_tip", "_req"}
        For Each suf As String In sufijos
            Dim col As String = pref & suf
            If row.Table.Columns.Contains(col) Then row(col) = DBNull.Value
        Next
    End Sub

#End Region

#Region "Pivot detalle: deduplicar por id_union y sortear"

    ''' <summary>
    ''' Keeps the first row of each id_union in the current row order and keeps every row whose
    ''' id_union is null. Example: ids 5, 5, 7 keep the first and third rows. A table with one row
    ''' or no id_union column is returned as is, without sorting.
    ''' </summary>
    Private Function DeduplicarPivotDetallePorUnion(dt As DataTable) As DataTable
        If dt Is Nothing OrElse dt.Rows.Count <= 1 OrElse Not dt.Columns.Contains("id_union") Then Return dt

        Dim idsUnionEnPivot As New HashSet(Of Integer)()
        Dim dtFiltrado As DataTable = dt.Clone()

        For Each row As DataRow In dt.Rows
            If row.IsNull("id_union") Then
                dtFiltrado.ImportRow(row)
            Else
                Dim idUnion As Integer = Convert.ToInt32(row("id_union"), CultureInfo.InvariantCulture)
                If idsUnionEnPivot.Add(idUnion) Then
                    dtFiltrado.ImportRow(row)
                End If
            End If
        Next

        ' Both branches return a new table sorted by sugerida_fila descending, then isometric and
        ' union. The sort needs those three columns, and the first branch also sets the input
        ' table's DefaultView.Sort.
        If dtFiltrado.Rows.Count = dt.Rows.Count Then
            Dim dvMarcaje As DataView = dt.DefaultView
            dvMarcaje.Sort = "sugerida_fila DESC, cod_isometrico, cod_union"
            Return dvMarcaje.ToTable()
        Else
            Dim dv As DataView = dtFiltrado.DefaultView
            dv.Sort = "sugerida_fila DESC, cod_isometrico, cod_union"
            Return dv.ToTable()
        End If
    End Function

#End Region

    Private Sub CopiarCampoPivotDetalle(src As DataRow, dest As DataRow, destCol As String, Optional srcCol As String = "")
        ' A blank srcCol means the same column name on both sides. If either column is missing,
        ' nothing is copied, and a null source becomes DBNull in the destination.
        If String.IsNullOrWhiteSpace(srcCol) Then srcCol = destCol
        If Not dest.Table.Columns.Contains(destCol) OrElse Not src.Table.Columns.Contains(srcCol) Then Exit Sub
        If src.IsNull(srcCol) Then
            dest(destCol) = DBNull.Value
        Else
            dest(destCol) = src(srcCol)
        End If
    End Sub

#Region "Detalle marcaje con sugerencias por par (id_union, id_end)"

    Private Function CargarDetalleMarcajeEndPct100(idAsunto As Integer, codEnd As String, codIsometrico As String, f As FiltroMarcajeEnd, soloBatchPend As Boolean, limiteFilas As Integer) As DataTable
        ' The callback adds no parameters, so the SQL from SqlDetalleMarcajePct100 must carry all
        ' its values inline.
        Return EjecutarConsulta(SqlDetalleMarcajePct100(idAsunto, codEnd, codIsometrico, f, soloBatchPend, limiteFilas),
            Sub(cmd)
            End Sub, 0)
    End Function

    Private Function CargarDetalleMarcajeEndReglas(idAsunto As Integer, codEnd As String, codIsometrico As String, f As FiltroMarcajeEnd, soloBatchPend As Boolean, limiteFilas As Integer) As DataTable
        Dim dtCrudo As DataTable = EjecutarConsulta(SqlDetalleMarcajeEnd(idAsunto, codEnd, codIsometrico, "", f, soloBatchPend, limiteFilas),
            Sub(cmd)
            End Sub, 0)

        If dtCrudo.Rows.Count = 0 Then Return dtCrudo
        ' With a row limit, no suggestion map is loaded. The empty set leaves every row with
        ' sugerida 0, and the rows are only sorted.
        If limiteFilas > 0 Then Return AplicarSugerenciasYOrdenDetalle(dtCrudo, New HashSet(Of String)(StringComparer.Ordinal), False)

        Return AplicarSugerenciasYOrdenDetalle(dtCrudo, CargarMapaSugerenciasMarcaje(idAsunto, codEnd, codIsometrico, "", f.IdContratoUnidad, f), False)
    End Function

    Private Function CargarDetalleMarcajeEndConSugerencias(idAsunto As Integer, codEnd As String, codIsometrico As String, batchNo As String, idContratoUnidad As Integer, soloBatchPend As Boolean, sug As HashSet(Of String), Optional limiteFilas As Integer = 0, Optional fm As FiltroMarcajeEnd = Nothing) As DataTable
        Dim f As FiltroMarcajeEnd = ResolverFiltroMarcaje(idAsunto, fm, idContratoUnidad, codIsometrico, batchNo, codEnd)
        Dim dtCrudo As New DataTable
        Dim cx As New Conexion(Nothing)
        Try
            If Not cx.IsOpen() Then cx.AbrirConexion(True)
            ' The pair filter is appended to the base SQL, so the set passed in both restricts the
            ' rows and marks them. A null or empty set appends " AND 1 = 0" and yields no rows.
            Using cmd As New MySqlCommand(SqlDetalleMarcajeEnd(idAsunto, codEnd, codIsometrico, batchNo, f, soloBatchPend, limiteFilas) & SqlFiltroParesUnionEnd(sug), cx.conexion)
                cmd.CommandTimeout = TimeoutConsultaPeSeg
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dtCrudo)
                End Using
            End Using
        Finally
            cx.CerrarConexion()
        End Try

        If dtCrudo.Rows.Count = 0 Then Return dtCrudo
        Return AplicarSugerenciasYOrdenDetalle(dtCrudo, sug, False)
    End Function

    ''' <summary>
    ''' Each "idUnion|idEnd" key is parsed to integers and formatted again, so only digits and
    ''' commas reach the SQL, and a non-numeric key throws FormatException. Example: {"12|3","14|3"}
    ''' gives " AND (u.id_union, r.id_end) IN ((12,3), (14,3))". The base query must use the aliases
    ''' u and r.
    ''' </summary>
    Private Function SqlFiltroParesUnionEnd(sug As HashSet(Of String)) As String
        If sug Is Nothing OrElse sug.Count = 0 Then Return " AND 1 = 0"
        Dim pares = sug.Select(Function(p)
                                   Dim ps = p.Split("|"c)
                                   Return "(" & Integer.Parse(ps(0), CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture) & "," & Integer.Parse(ps(1), CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture) & ")"
                               End Function)
        Return " AND (u.id_union, r.id_end) IN (" & String.Join(", ", pares) & ")"
    End Function

    ''' <summary>
    ''' Example: union 12 with END 3 gives "12|3". The same format is used to fill the map and to
    ''' look keys up.
    ''' </summary>
    Private Function ClaveUnionEnd(idUnion As Integer, idEnd As Integer) As String
        Return idUnion.ToString(CultureInfo.InvariantCulture) & "|" & idEnd.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Adds the sugerida/sugerencia columns when needed and sets them for every row. id_union and
    ''' id_end must be non-null, because Convert.ToInt32 rejects DBNull.
    ''' </summary>
    Private Function AplicarSugerenciasYOrdenDetalle(dt As DataTable, sug As HashSet(Of String), soloSugeridas As Boolean) As DataTable
        If Not dt.Columns.Contains("sugerida") Then dt.Columns.Add("sugerida", GetType(Integer))
        If Not dt.Columns.Contains("sugerencia") Then dt.Columns.Add("sugerencia", GetType(String))

        ' The loop runs backward so that deleting a row does not shift the rows still to be
        ' visited. AcceptChanges then removes the deleted rows before the sort.
        For i As Integer = dt.Rows.Count - 1 To 0 Step -1
            Dim row As DataRow = dt.Rows(i)
            Dim idUnion As Integer = Convert.ToInt32(row("id_union"), CultureInfo.InvariantCulture)
            Dim idEnd As Integer = Convert.ToInt32(row("id_end"), CultureInfo.InvariantCulture)
            If sug.Contains(ClaveUnionEnd(idUnion, idEnd)) Then
                row("sugerida") = 1
                row("sugerencia") = "Sugerida"
            Else
                row("sugerida") = 0
                row("sugerencia") = ""
                If soloSugeridas Then row.Delete()
            End If
        Next

        dt.AcceptChanges()
        Dim dv As DataView = dt.DefaultView
        ' The sort needs the columns cod_isometrico, cod_end, batch_no_ep, posicion_en_batch and
        ' cod_union. Suggested rows come first, and ToTable returns a new table in that order.
        dv.Sort = "sugerida DESC, cod_isometrico, cod_end, batch_no_ep, posicion_en_batch, cod_union"
        Return dv.ToTable()
    End Function

    Private Function CargarMapaSugerenciasMarcaje(idAsunto As Integer, codEnd As String, codIsometrico As String, batchNo As String, idContratoUnidad As Integer, Optional fm As FiltroMarcajeEnd = Nothing) As HashSet(Of String)
        Dim f As FiltroMarcajeEnd = ResolverFiltroMarcaje(idAsunto, fm, idContratoUnidad, codIsometrico, batchNo, codEnd)
        ' Keys are compared ordinally, and duplicate pairs returned by the query collapse into one
        ' entry.
        Dim mapa As New HashSet(Of String)(StringComparer.Ordinal)
        Dim cx As New Conexion(Nothing)
        Try
            If Not cx.IsOpen() Then cx.AbrirConexion(True)
            Using cmd As New MySqlCommand(SqlSugerenciasMarcaje(idAsunto, codEnd, codIsometrico, batchNo, f), cx.conexion)
                cmd.CommandTimeout = TimeoutConsultaPeSeg
                Using dr As MySqlDataReader = cmd.ExecuteReader
                    Do While dr.Read
                        mapa.Add(ClaveUnionEnd(Convert.ToInt32(dr("id_union"), CultureInfo.InvariantCulture), Convert.ToInt32(dr("id_end"), CultureInfo.InvariantCulture)))
                    Loop
                End Using
            End Using
        Finally
            cx.CerrarConexion()
        End Try
        Return mapa
    End Function

#End Region
    ''' <summary>
    ''' Returns the asunto's configuration row plus cola_pendiente, the count of queue rows not yet
    ''' processed. When no configuration exists, the table has no rows.
    ''' </summary>
    Public Function CargarEstadoRuntime(idAsunto As Integer) As DataTable
        Dim dt As New DataTable
        Dim cx As New Conexion(Nothing)
        Try
            If Not cx.IsOpen() Then cx.AbrirConexion(True)
            Dim sql As String =
                "SELECT c.ambito, c.modo_batch, c.recalc_pendiente, c.f_ultimo_recalc, " &
                "(SELECT COUNT(*) FROM DodoM_pe_recalc_cola q WHERE q.id_asunto = c.id_asunto AND q.procesado = 0) AS cola_pendiente " &
                "FROM DodoM_asunto_porcentaje_end_config c WHERE c.id_asunto = @a"
            ' The first attempt also reads origen_batch, with null mapped to 'NINGUNO'. If it
            ' throws for any reason, the query is run again without that column.
            Try
                Using cmd As New MySqlCommand(
                    "SELECT c.ambito, c.modo_batch, IFNULL(c.origen_batch, 'NINGUNO') AS origen_batch, c.recalc_pendiente, c.f_ultimo_recalc, " &
                    "(SELECT COUNT(*) FROM DodoM_pe_recalc_cola q WHERE q.id_asunto = c.id_asunto AND q.procesado = 0) AS cola_pendiente " &
                    "FROM DodoM_asunto_porcentaje_end_config c WHERE c.id_asunto = @a", cx.conexion)
                    cmd.Parameters.AddWithValue("@a", idAsunto)
                    Using da As New MySqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using
                End Using
            Catch
                Using cmd As New MySqlCommand(sql, cx.conexion)
                    cmd.Parameters.AddWithValue("@a", idAsunto)
                    Using da As New MySqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using
                End Using
                ' After the fallback, origen_batch is added and filled with "NINGUNO", so callers
                ' always find that column whichever query succeeded.
                If Not dt.Columns.Contains("origen_batch") Then
                    dt.Columns.Add("origen_batch", GetType(String))
                    For Each dr As DataRow In dt.Rows
                        dr("origen_batch") = "NINGUNO"
                    Next
                End If
            End Try
        Finally
            cx.CerrarConexion()
        End Try
        Return dt
    End Function

End Module
