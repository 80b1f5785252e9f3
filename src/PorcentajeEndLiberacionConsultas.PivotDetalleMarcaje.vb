' Turns a long table holding one row per union and end code into a wide table holding one row per
' union, with columns named by prefixing each end code. PivotDetalleMarcajeEnd builds the schema
' first. It fills the union-level columns from the first long row seen for each id_union, then
' fills per-end percentage, requirement, sampling role, batch, state and confirmation cells from
' every row. A fixed chain of whole-table passes follows, then
' LimpiarReqSinPorcentajePivotMarcaje, and the deduplicated result is returned. The helpers below
' address cells as prefix plus suffix and check that a column exists before writing optional ones.
Option Explicit On
Option Strict Off

Imports System.Globalization
Imports MySqlConnector

Partial Public Module PorcentajeEndLiberacionConsultas

    ''' <summary>
    ''' Pivotea el detalle "long" de union_end a una fila por union con
    ''' una columna {cod}_pct (decimal) y {cod}_req (int) por cada cod_end.
    ''' Rellena tambien las facetas materializadas: rol_muestreo, confirmado, estado.
    ''' Solo un estado por cod_end con la identidad (id_union, cod_end).
    ''' <paramref name="codEndsPrecargados"/> opcional: evita una segunda lectura.
    ''' </summary>
    Public Function PivotDetalleMarcajeEnd(idAsunto As Integer, dtLong As DataTable, Optional codEndsPrecargados As List(Of String) = Nothing) As DataTable

        ' A preloaded list is used as given only when it has at least one code. An empty list is
        ' treated like Nothing and causes a load for idAsunto.
        Dim codEnds As List(Of String) =
            If(codEndsPrecargados IsNot Nothing AndAlso codEndsPrecargados.Count > 0,
               codEndsPrecargados,
               CargarCodEndsMarcajeAsunto(idAsunto))
        ' The schema is built before the empty-input check, so an empty or Nothing dtLong still
        ' returns a table with every column and zero rows, and the post-passes are not run.
        Dim pivot = CrearEsquemaPivotDetalleMarcajeEnd(codEnds)

        If dtLong Is Nothing OrElse dtLong.Rows.Count = 0 Then
            Return pivot
        End If

        ' id_union -> fila pivotada
        Dim filas As New Dictionary(Of Integer, DataRow)()

        ' BeginLoadData suspends notifications, index maintenance and constraints while rows are
        ' added. The Finally block makes sure EndLoadData runs even when a Convert call throws
        ' partway through.
        pivot.BeginLoadData()
        Try
            For Each d As DataRow In dtLong.Rows
                ' A long row without id_union is dropped entirely, together with its end data.
                If d.IsNull("id_union") Then Continue For
                Dim idUnion As Integer = Convert.ToInt32(d("id_union"), CultureInfo.InvariantCulture)

                Dim fila As DataRow = Nothing
                ' Only the first long row for a union fills the union-level columns. Later rows
                ' with the same id_union reuse the stored DataRow and only add per-end cells, so
                ' if isometrico, zona or similar fields differ between rows, the first value wins.
                If Not filas.TryGetValue(idUnion, fila) Then
                    fila = pivot.NewRow()
                    fila("id_union") = idUnion

                    CopiarCampoPivotDetalle(d, fila, "cod_isometrico", "")
                    CopiarCampoPivotDetalle(d, fila, "cod_linea", "")
                    CopiarCampoPivotDetalle(d, fila, "cod_spool", "")
                    CopiarCampoPivotDetalle(d, fila, "campo_taller", "")
                    CopiarCampoPivotDetalle(d, fila, "cod_union", "")
                    CopiarCampoPivotDetalle(d, fila, "especificacion", "")
                    CopiarCampoPivotDetalle(d, fila, "material", "")
                    CopiarCampoPivotDetalle(d, fila, "tipo_union", "")
                    ' Optional source columns are guarded with Contains. The unguarded fields
                    ' around them are passed to CopiarCampoPivotDetalle without any check.
                    If dtLong.Columns.Contains("cuenta_soldadas") Then
                        CopiarCampoPivotDetalle(d, fila, "cuenta_soldadas", "")
                    End If
                    If dtLong.Columns.Contains("cuenta_soportes") Then
                        CopiarCampoPivotDetalle(d, fila, "cuenta_soportes", "")
                    End If
                    CopiarCampoPivotDetalle(d, fila, "zona", "")
                    CopiarCampoPivotDetalle(d, fila, "diametro", "")
                    CopiarCampoPivotDetalle(d, fila, "schedule", "")
                    CopiarCampoPivotDetalle(d, fila, "wps_produccion", "")
                    CopiarCampoPivotDetalle(d, fila, "aviso_produccion", "")
                    CopiarCampoPivotDetalle(d, fila, "id_contrato_unidad", "")
                    If dtLong.Columns.Contains("cod_soldado") Then
                        CopiarCampoPivotDetalle(d, fila, "cod_soldado", "")
                    End If
                    If dtLong.Columns.Contains("n_soldador_prod") Then
                        CopiarCampoPivotDetalle(d, fila, "n_soldador_prod", "")
                    End If
                    CopiarCampoPivotDetalle(d, fila, "id_wps_prod", "")
                    If dtLong.Columns.Contains("fecha_soldado") Then
                        CopiarCampoPivotDetalle(d, fila, "fecha_soldado", "")
                    End If

                    ' marcada is set only when f_marcado_campo exists and is not null. Otherwise
                    ' it keeps whatever the new row holds.
                    If dtLong.Columns.Contains("f_marcado_campo") AndAlso Not d.IsNull("f_marcado_campo") Then
                        fila("marcada") = Convert.ToDateTime(d("f_marcado_campo"), CultureInfo.InvariantCulture)
                    End If

                    ' The row-level suggestion flag starts at 0. Later end rows can only raise it
                    ' to 1, through an active role or sugerida = 1; nothing in the loop lowers it
                    ' again.
                    fila("sugerida_fila") = 0

                    ' Defaults: end ausente = 0
                    For Each cod As String In codEnds
                        Dim c As String = SafeCodEndCol(cod)
                        If pivot.Columns.Contains(c & "_req") Then fila(c & "_req") = 0
                        If pivot.Columns.Contains(c & "_sugerida") Then fila(c & "_sugerida") = 0
                        ' Unlike _req and _sugerida, which default to 0, an end that never appears
                        ' in the long data defaults to _aplica_ut_rx = 1.
                        If pivot.Columns.Contains(c & "_aplica_ut_rx") Then fila(c & "_aplica_ut_rx") = 1
                    Next

                    If dtLong.Columns.Contains("end_ut_rx_auto") AndAlso Not d.IsNull("end_ut_rx_auto") Then
                        fila("end_ut_rx_auto") = Convert.ToString(d("end_ut_rx_auto"), CultureInfo.InvariantCulture)
                    End If
                    If dtLong.Columns.Contains("end_ut_rx_efectivo") AndAlso Not d.IsNull("end_ut_rx_efectivo") Then
                        fila("end_ut_rx_efectivo") = Convert.ToString(d("end_ut_rx_efectivo"), CultureInfo.InvariantCulture)
                    End If
                    If dtLong.Columns.Contains("end_ut_rx_override") AndAlso Not d.IsNull("end_ut_rx_override") Then
                        ' Only the override value is trimmed. The auto and efectivo values are
                        ' stored exactly as read.
                        fila("end_ut_rx_override") = Convert.ToString(d("end_ut_rx_override"), CultureInfo.InvariantCulture).Trim()
                    End If

                    If dtLong.Columns.Contains("is_tratamiento_termico") Then
                        ' The treatment flag is stored as an integer, 1 or 0, not as a Boolean.
                        fila("is_tratamiento_termico") = If(EsUnionTratamientoTermico(d), 1, 0)
                    End If

                    ' The row is registered and added to the table before its end cells are
                    ' written. Later writes through fila therefore change the row that is already
                    ' in the table.
                    filas(idUnion) = fila
                    pivot.Rows.Add(fila)
                End If

                ' A long row with a null cod_end still creates the union row with its defaults,
                ' but contributes no end cells.
                If d.IsNull("cod_end") Then Continue For
                Dim codEnd As String = SafeCodEndCol(Convert.ToString(d("cod_end"), CultureInfo.InvariantCulture).Trim())

                ' A code that has no _pct column, for example one missing from codEnds, is skipped
                ' silently. None of its cells are written.
                If Not pivot.Columns.Contains(codEnd & "_pct") Then Continue For
                If Not d.IsNull("porcentaje") Then
                    ' A null porcentaje leaves the cell as it was: DBNull on a new row, or the
                    ' value from an earlier row for the same end.
                    fila(codEnd & "_pct") = Convert.ToDecimal(d("porcentaje"), CultureInfo.InvariantCulture)
                End If
                ' When es_req is missing or null, the requirement is reset to 0. So if two long
                ' rows share a union and end and the second lacks es_req, an earlier 1 becomes 0.
                If dtLong.Columns.Contains("es_req") AndAlso Not d.IsNull("es_req") Then
                    fila(codEnd & "_req") = Convert.ToInt32(d("es_req"), CultureInfo.InvariantCulture)
                ElseIf pivot.Columns.Contains(codEnd & "_req") Then
                    fila(codEnd & "_req") = 0
                End If

                CopiarCampoPivotDetalle(d, fila, codEnd & "_rol_muestreo", "rol_muestreo")
                CopiarCampoPivotDetalle(d, fila, codEnd & "_rol_muestreo_tip", "rol_muestreo_tip")

                ' rolTxt stays empty when the column is absent or null. That keeps
                ' cubiertoSoloPorOtra false and leaves sugerida_fila unchanged.
                Dim rolTxt As String = ""
                If dtLong.Columns.Contains("rol_muestreo") AndAlso Not d.IsNull("rol_muestreo") Then
                    rolTxt = Convert.ToString(d("rol_muestreo"), CultureInfo.InvariantCulture).Trim()
                    If String.Equals(rolTxt, RolMuestreoActivo, StringComparison.OrdinalIgnoreCase) Then
                        fila("sugerida_fila") = 1
                    End If
                End If
                ' A covered or consolidated role means the end's state is shown as covered by
                ' another union. The exception is when FilaLongDebeMostrarEstadoPropioEnPivot
                ' reports that this row should show its own state.
                Dim cubiertoSoloPorOtra As Boolean =
                    String.Equals(rolTxt, RolMuestreoCubierto, StringComparison.OrdinalIgnoreCase) OrElse
                    String.Equals(rolTxt, RolMuestreoConsolidado, StringComparison.OrdinalIgnoreCase)
                If cubiertoSoloPorOtra AndAlso FilaLongDebeMostrarEstadoPropioEnPivot(d) Then
                    cubiertoSoloPorOtra = False
                End If

                ' The batch is written in both branches below, and only when not null. A null
                ' batch therefore does not clear a value written by an earlier row for the same
                ' end.
                If dtLong.Columns.Contains("batch_no_ep") AndAlso Not d.IsNull("batch_no_ep") Then
                    fila(codEnd & "_batch") = Convert.ToString(d("batch_no_ep"), CultureInfo.InvariantCulture).Trim()
                End If
                If dtLong.Columns.Contains("batch_tooltip") AndAlso Not d.IsNull("batch_tooltip") Then
                    fila(codEnd & "_batch_tip") = Convert.ToString(d("batch_tooltip"), CultureInfo.InvariantCulture)
                End If

                If dtLong.Columns.Contains("sugerida") AndAlso Not d.IsNull("sugerida") Then
                    ' Any integer is stored in the end's suggestion cell, but only 1 raises
                    ' sugerida_fila. For example, 2 is stored as 2 and leaves the flag untouched.
                    Dim strSug As Integer = Convert.ToInt32(d("sugerida"), CultureInfo.InvariantCulture)
                    fila(codEnd & "_sugerida") = strSug
                    If strSug = 1 Then
                        fila("sugerida_fila") = 1
                    End If
                ElseIf pivot.Columns.Contains(codEnd & "_sugerida") Then
                    fila(codEnd & "_sugerida") = 0
                End If

                If dtLong.Columns.Contains("aplica_ut_rx") AndAlso Not d.IsNull("aplica_ut_rx") Then
                    fila(codEnd & "_aplica_ut_rx") = Convert.ToInt32(d("aplica_ut_rx"), CultureInfo.InvariantCulture)
                End If

                ' id_end is copied whether or not the end is covered by another union.
                CopiarCampoPivotDetalle(d, fila, codEnd & "_id_end", "id_end")

                If cubiertoSoloPorOtra Then
                    ' In the covered branch, the end's own test fields are blanked so the cell
                    ' carries only the covering-union text built from cubierto_por_union.
                    If pivot.Columns.Contains(codEnd & "_id_end_requerido") Then fila(codEnd & "_id_end_requerido") = DBNull.Value
                    If pivot.Columns.Contains(codEnd & "_remesa") Then fila(codEnd & "_remesa") = DBNull.Value
                    If pivot.Columns.Contains(codEnd & "_informe") Then fila(codEnd & "_informe") = DBNull.Value
                    If pivot.Columns.Contains(codEnd & "_qa_interno") Then fila(codEnd & "_qa_interno") = DBNull.Value
                    If pivot.Columns.Contains(codEnd & "_v_b_ok") Then fila(codEnd & "_v_b_ok") = DBNull.Value
                    If pivot.Columns.Contains(codEnd & "_n_a") Then fila(codEnd & "_n_a") = DBNull.Value
                    If pivot.Columns.Contains(codEnd & "_estado_cod") Then fila(codEnd & "_estado_cod") = DBNull.Value
                    If pivot.Columns.Contains(codEnd & "_sectores") Then fila(codEnd & "_sectores") = DBNull.Value

                    Dim cubiertoPor As String = ""
                    If dtLong.Columns.Contains("cubierto_por_union") AndAlso Not d.IsNull("cubierto_por_union") Then
                        cubiertoPor = Convert.ToString(d("cubierto_por_union"), CultureInfo.InvariantCulture).Trim()
                    End If
                    ' When cubierto_por_union is absent or null, an empty string is passed to
                    ' build the covered text.
                    fila(codEnd & "_estado") = TextoEstadoCubiertoPorUnionMuestreo(cubiertoPor)
                    If pivot.Columns.Contains(codEnd & "_confirmado") Then fila(codEnd & "_confirmado") = DBNull.Value
                Else
                    CopiarCampoPivotDetalle(d, fila, codEnd & "_id_end_requerido", "id_end_requerido")
                    CopiarCampoPivotDetalle(d, fila, codEnd & "_remesa", "remesa")
                    CopiarCampoPivotDetalle(d, fila, codEnd & "_informe", "informe")
                    CopiarCampoPivotDetalle(d, fila, codEnd & "_qa_interno", "qa_interno")
                    CopiarCampoPivotDetalle(d, fila, codEnd & "_v_b_ok", "v_b_ok")
                    CopiarCampoPivotDetalle(d, fila, codEnd & "_n_a", "n_a")
                    CopiarCampoPivotDetalle(d, fila, codEnd & "_estado_cod", "estado_end")
                    CopiarCampoPivotDetalle(d, fila, codEnd & "_sectores", "sectores_end")

                    ' The batch is read again here, trimmed, as one input to the visible state
                    ' text.
                    Dim nBatch As String = ""
                    If dtLong.Columns.Contains("batch_no_ep") AndAlso Not d.IsNull("batch_no_ep") Then
                        nBatch = Convert.ToString(d("batch_no_ep"), CultureInfo.InvariantCulture).Trim()
                    End If
                    Dim sectoresPivot As String = ""
                    If dtLong.Columns.Contains("sectores_end") AndAlso Not d.IsNull("sectores_end") Then
                        sectoresPivot = Convert.ToString(d("sectores_end"), CultureInfo.InvariantCulture).Trim()
                    End If

                    ' When the column is absent the helpers receive Nothing; when the value is
                    ' null they receive the raw DBNull.
                    Dim vbOkPivot As Object = If(d.Table.Columns.Contains("v_b_ok"), d("v_b_ok"), Nothing)
                    Dim naPivot As Object = If(d.Table.Columns.Contains("n_a"), d("n_a"), Nothing)

                    ' estado_end, remesa and informe are read without Contains checks.
                    ' Convert.ToString turns a DBNull value into an empty string.
                    Dim estadoTxt As String = TextoEstadoVisibleDetalleMarcaje(
                        Convert.ToString(d("estado_end"), CultureInfo.InvariantCulture),
                        Convert.ToString(d("remesa"), CultureInfo.InvariantCulture),
                        Convert.ToString(d("informe"), CultureInfo.InvariantCulture),
                        nBatch,
                        vbOkPivot,
                        naPivot,
                        sectoresPivot)
                    If dtLong.Columns.Contains("qa_interno") AndAlso Not d.IsNull("qa_interno") Then
                        Dim qaI As String = Convert.ToString(d("qa_interno"), CultureInfo.InvariantCulture).Trim()
                        If qaI <> "" Then
                            ' For example, a state "X" and an internal QA value "Y" give "X · Y".
                            ' A blank state gives just "Y".
                            estadoTxt = If(String.IsNullOrWhiteSpace(estadoTxt), qaI, estadoTxt & " · " & qaI)
                        End If
                    End If
                    ' A blank or whitespace-only text is stored as DBNull. The CType to Object
                    ' gives the If operator a common type for String and DBNull.
                    fila(codEnd & "_estado") = If(Not String.IsNullOrWhiteSpace(estadoTxt), CType(estadoTxt, Object), DBNull.Value)

                    Dim confTxt As String = TextoConfirmadoDetalleMarcaje(
                        Convert.ToString(d("estado_end"), CultureInfo.InvariantCulture),
                        Convert.ToString(d("informe"), CultureInfo.InvariantCulture),
                        vbOkPivot,
                        naPivot)
                    ' The confirmation text comes from the same estado_end, informe, v_b_ok and
                    ' n_a inputs and follows the same blank-to-DBNull rule.
                    fila(codEnd & "_confirmado") = If(Not String.IsNullOrWhiteSpace(confTxt), CType(confTxt, Object), DBNull.Value)
                End If

            Next
        Finally
            pivot.EndLoadData()
        End Try

        ' The post-passes run in this fixed order over the finished table.
        ' LimpiarReqSinPorcentajePivotMarcaje runs after them, so it sees the roles and states
        ' they leave behind. The deduplicated table, not pivot itself, is returned.
        AplicarUtDinamicoEnPivotMarcaje(pivot, codEnds)
        AplicarEndsTtEspecificacionEnPivotMarcaje(pivot, codEnds)
        AplicarExclusionMutuaMarcajeUtRxEnPivot(pivot)
        EspejarMuestreoUtRxCasadoEnPivotMarcaje(pivot)
        AjustarMuestreoUtRxCriterioEnPivotMarcaje(pivot)
        AsegurarRolActivoColumnaCriterioMuestreoEnPivotMarcaje(pivot)

        LimpiarReqSinPorcentajePivotMarcaje(pivot, codEnds)

        Return DeduplicarPivotDetallePorUnion(pivot)
    End Function

    ''' <summary>
    ''' For each row and end code with neither a percentage nor a mark, resets the requirement,
    ''' suggestion, role and batch cells, and clears some state texts. Ends that have either one are
    ''' left as the pass chain left them.
    ''' </summary>
    Private Sub LimpiarReqSinPorcentajePivotMarcaje(dt As DataTable, codEnds As List(Of String))
        If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse codEnds Is Nothing OrElse codEnds.Count = 0 Then Return
        For Each row As DataRow In dt.Rows
            For Each cod As String In codEnds
                Dim c As String = SafeCodEndCol(cod)
                If FilaPivotTienePorcentajeEnd(row, c) OrElse FilaPivotMarcadaEnd(row, c) Then Continue For
                If dt.Columns.Contains(c & "_req") Then row(c & "_req") = 0
                If dt.Columns.Contains(c & "_sugerida") Then row(c & "_sugerida") = 0
                ' Roles are reset to an empty string, not DBNull. TextoCeldaPivot reads both as
                ' empty, so PesoRolMuestreoTexto gives -1 either way.
                If dt.Columns.Contains(c & "_rol_muestreo") Then row(c & "_rol_muestreo") = ""
                If dt.Columns.Contains(c & "_rol_muestreo_tip") Then row(c & "_rol_muestreo_tip") = ""
                If dt.Columns.Contains(c & "_batch") Then row(c & "_batch") = DBNull.Value
                If dt.Columns.Contains(c & "_batch_tip") Then row(c & "_batch_tip") = DBNull.Value
                Dim colEst As String = c & "_estado"
                If dt.Columns.Contains(colEst) AndAlso Not row.IsNull(colEst) Then
                    Dim est As String = Convert.ToString(row(colEst), CultureInfo.InvariantCulture).Trim()
                    ' Only these exact trimmed values, or texts starting with either arrow marker,
                    ' are cleared. Any other state text stays in place.
                    If est = "G" OrElse est = "C" OrElse est.StartsWith("←", StringComparison.Ordinal) OrElse
                       est.StartsWith("<-", StringComparison.Ordinal) Then
                        row(colEst) = DBNull.Value
                    End If
                End If
            Next
        Next
    End Sub

    Private Sub EspejarMuestreoUtRxCasadoEnPivotMarcaje(dt As DataTable)
    End Sub

    ''' <summary>
    ''' A null row or an empty prefix returns -1, the same weight as an unknown role.
    ''' </summary>
    Private Function PesoRolMuestreoPivot(row As DataRow, pref As String) As Integer
        If row Is Nothing OrElse pref = "" Then Return -1
        Return PesoRolMuestreoTexto(TextoCeldaPivot(row, pref & "_rol_muestreo"))
    End Function

    ''' <summary>
    ''' Ranks roles: cumplido 3, activo 2, cubierto or consolidado 1, anything else -1; 0 is never
    ''' returned. Matching uses plain equality on the trimmed, lower-cased text, unlike the
    ''' OrdinalIgnoreCase comparisons used elsewhere.
    ''' </summary>
    Private Function PesoRolMuestreoTexto(rol As String) As Integer
        Dim s As String = (If(rol, "")).Trim().ToLowerInvariant()
        If s = RolMuestreoCumplido Then Return 3
        If s = RolMuestreoActivo Then Return 2
        If s = RolMuestreoCubierto OrElse s = RolMuestreoConsolidado Then Return 1
        Return -1
    End Function

    ''' <summary>
    ''' Returns an empty string for a null row, a missing column or DBNull. Other values are
    ''' returned trimmed, so callers can test for "" alone.
    ''' </summary>
    Private Function TextoCeldaPivot(row As DataRow, col As String) As String
        If row Is Nothing OrElse Not row.Table.Columns.Contains(col) OrElse row.IsNull(col) Then Return ""
        Return Convert.ToString(row(col), CultureInfo.InvariantCulture).Trim()
    End Function

    ''' <summary>
    ''' Copies the sampling role, tooltip, batch and state of one end prefix onto another prefix in
    ''' the same row, and sets the destination's requirement to match the resulting role.
    ''' </summary>
    Private Sub CopiarMuestreoUtRxCasadoPivot(row As DataRow, prefOrigen As String, prefDestino As String)
        If row Is Nothing OrElse prefOrigen = "" OrElse prefDestino = "" Then Return
        Dim origenRol As String = TextoCeldaPivot(row, prefOrigen & "_rol_muestreo")
        ' Nothing is copied when the origin has no role, so the destination stays untouched.
        If origenRol = "" Then Return

        Dim rolDest As String = origenRol
        ' An active origin becomes covered on the destination when
        ' EndUtRxAplicaMuestreoEnPivotPref rejects the destination. A consolidated origin becomes
        ' covered when the prefixes differ. Cumplido and cubierto pass through unchanged.
        If String.Equals(origenRol, RolMuestreoActivo, StringComparison.OrdinalIgnoreCase) AndAlso
           Not EndUtRxAplicaMuestreoEnPivotPref(row, prefDestino) Then
            rolDest = RolMuestreoCubierto
        ElseIf String.Equals(origenRol, RolMuestreoConsolidado, StringComparison.OrdinalIgnoreCase) AndAlso
               Not String.Equals(prefDestino, prefOrigen, StringComparison.OrdinalIgnoreCase) Then
            rolDest = RolMuestreoCubierto
        End If
        row(prefDestino & "_rol_muestreo") = rolDest

        Dim tipOrigen As String = TextoCeldaPivot(row, prefOrigen & "_rol_muestreo_tip")
        Dim batOrigen As String = TextoCeldaPivot(row, prefOrigen & "_batch")
        Dim estOrigen As String = TextoCeldaPivot(row, prefOrigen & "_estado")

        If row.Table.Columns.Contains(prefDestino & "_rol_muestreo_tip") Then
            ' The origin tip, batch and state are read before any destination write, so the
            ' tooltip reflects the origin even when both prefixes are the same.
            row(prefDestino & "_rol_muestreo_tip") = TooltipMuestreoUtRxCasado(prefDestino, prefOrigen, rolDest, batOrigen, estOrigen, tipOrigen)
        End If

        ' The batch is copied only when the origin batch is non-empty. The batch tip is copied
        ' only when the origin is not null and both columns exist.
        If batOrigen <> "" AndAlso row.Table.Columns.Contains(prefDestino & "_batch") Then
            row(prefDestino & "_batch") = batOrigen
        End If
        CopiarCampoPivotSiOrigen(row, prefOrigen & "_batch_tip", prefDestino & "_batch_tip")

        ' For a covered destination the state is chosen in order: a mirrorable origin state, then
        ' "G" for an active origin, then covered-by text for a consolidated origin. Otherwise,
        ' when the origin state is non-empty, an existing mirrorable destination state is kept and
        ' anything else becomes "G".
        If String.Equals(rolDest, RolMuestreoCubierto, StringComparison.OrdinalIgnoreCase) Then
            If EsEstadoMuestreoUtRxEspejable(estOrigen) AndAlso row.Table.Columns.Contains(prefDestino & "_estado") Then
                row(prefDestino & "_estado") = estOrigen
            ElseIf String.Equals(origenRol, RolMuestreoActivo, StringComparison.OrdinalIgnoreCase) AndAlso
                   row.Table.Columns.Contains(prefDestino & "_estado") Then
                row(prefDestino & "_estado") = "G"
            ElseIf String.Equals(origenRol, RolMuestreoConsolidado, StringComparison.OrdinalIgnoreCase) AndAlso
                   row.Table.Columns.Contains(prefDestino & "_estado") Then
                row(prefDestino & "_estado") = TextoEstadoCubiertoPorUnionMuestreo(ExtraerUnionPortadorDesdeEstadoMuestreo(estOrigen))
            ElseIf estOrigen <> "" AndAlso row.Table.Columns.Contains(prefDestino & "_estado") Then
                Dim estDest As String = TextoCeldaPivot(row, prefDestino & "_estado")
                If estDest = "" OrElse Not EsEstadoMuestreoUtRxEspejable(estDest) Then row(prefDestino & "_estado") = "G"
            End If
        ElseIf String.Equals(rolDest, RolMuestreoCumplido, StringComparison.OrdinalIgnoreCase) Then
            If row.Table.Columns.Contains(prefDestino & "_estado_cod") Then row(prefDestino & "_estado_cod") = DBNull.Value
            If row.Table.Columns.Contains(prefDestino & "_informe") Then row(prefDestino & "_informe") = DBNull.Value
            If row.Table.Columns.Contains(prefDestino & "_remesa") Then row(prefDestino & "_remesa") = DBNull.Value
            If row.Table.Columns.Contains(prefDestino & "_estado") Then row(prefDestino & "_estado") = DBNull.Value
        End If

        ' The requirement becomes 1 only for an active or fulfilled role, and 0 for covered,
        ' consolidated or any other role.
        If row.Table.Columns.Contains(prefDestino & "_req") Then
            row(prefDestino & "_req") = If(
                String.Equals(rolDest, RolMuestreoActivo, StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(rolDest, RolMuestreoCumplido, StringComparison.OrdinalIgnoreCase), 1, 0)
        End If
    End Sub

    ''' <summary>
    ''' A blank prefix returns False without resolving the effective UT/RX value or the
    ''' heat-treatment flag of the row.
    ''' </summary>
    Private Function EndUtRxAplicaEnFilaPivotPref(row As DataRow, pref As String) As Boolean
        If row Is Nothing OrElse String.IsNullOrWhiteSpace(pref) Then Return False
        Return EndRadUtAplicaEnUnion(ResolverEffUtRxFilaMarcaje(row), pref, EsUnionTratamientoTermicoEfectivoUtRx(row))
    End Function

    Private Sub AjustarMuestreoUtRxCriterioEnPivotMarcaje(dt As DataTable)
    End Sub

    Private Sub AsegurarRolActivoColumnaCriterioMuestreoEnPivotMarcaje(dt As DataTable)
    End Sub

    ''' <summary>
    ''' An end counts as pending when it has an id_end_requerido and its state code, compared in
    ''' lower case, is neither "liberado" nor "informe". A null or missing state code also counts as
    ''' pending.
    ''' </summary>
    Private Function FilaPivotTieneMarcaEnsayoPendiente(row As DataRow, pref As String) As Boolean
        If row Is Nothing OrElse String.IsNullOrWhiteSpace(pref) Then Return False
        Dim ccIrq As String = pref & "_id_end_requerido"
        If Not row.Table.Columns.Contains(ccIrq) OrElse row.IsNull(ccIrq) Then Return False
        Dim ccEstCodMc As String = pref & "_estado_cod"
        If row.Table.Columns.Contains(ccEstCodMc) AndAlso Not row.IsNull(ccEstCodMc) Then
            Dim ecos As String = Convert.ToString(row(ccEstCodMc), CultureInfo.InvariantCulture).Trim().ToLowerInvariant()
            If ecos = "liberado" OrElse ecos = "informe" Then Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' The value is copied only when both columns exist and the origin is not null. In every other
    ''' case the destination keeps its value.
    ''' </summary>
    Private Sub CopiarCampoPivotSiOrigen(row As DataRow, colOrigen As String, colDestino As String)
        If row Is Nothing Then Return
        If Not row.Table.Columns.Contains(colOrigen) OrElse Not row.Table.Columns.Contains(colDestino) Then Return
        If row.IsNull(colOrigen) Then Return
        row(colDestino) = row(colOrigen)
    End Sub

    Private Sub AplicarUtDinamicoEnPivotMarcaje(dt As DataTable, codEnds As List(Of String))
    End Sub

End Module
