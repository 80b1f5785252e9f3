' Filters and orders the per-union marking data for END inspection and defines the pivot layout it
' is shown in. The long form carries one row per union and END; a union is kept or dropped as a
' whole, and every END row of a kept union stays. The pivot form carries one row per union, with a
' set of columns for each END code. Those column names are built with SafeCodEndCol plus a suffix,
' so the suffixes created by CrearEsquemaPivotDetalleMarcajeEnd must match the ones read by the
' pivot filter and the sampling-carrier check.
Imports System.Globalization

Partial Public Module PorcentajeEndLiberacionConsultas

    ' ====================== BLOQUE: VISTA_MARCAJE_DETALLE_END_VISITA ======================

    Private Function FiltrarLongDetalleVistaMarcaje(dt As DataTable, f As FiltroMarcajeEnd) As DataTable
        ' A null or empty table comes back as the same reference, not a copy, so callers may get
        ' the input object itself.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return dt
        If f Is Nothing Then Return dt

        ' Holds the unions that passed. A union counts as passed when any one of its rows meets
        ' every filter, even if its other END rows would not.
        Dim clavesPermitidas As New HashSet(Of Integer)()

        For Each row As DataRow In dt.Rows
            ' Every row needs a non-null id_union, because Convert.ToInt32 throws on DBNull.
            Dim idUnion As Integer = Convert.ToInt32(row("id_union"), CultureInfo.InvariantCulture)
            ' Once one row of a union has passed, its later rows are not checked again.
            If clavesPermitidas.Contains(idUnion) Then Continue For

            If f.IdContratoUnidad > 0 Then
                ' A null contract unit reads as 0, so it never matches a positive filter value.
                Dim rowIdCu As Integer = If(row.IsNull("id_contrato_unidad"), 0, Convert.ToInt32(row("id_contrato_unidad"), CultureInfo.InvariantCulture))
                If f.FiltroConjunto Then
                    If rowIdCu <> f.IdContratoUnidad Then Continue For
                ElseIf Not f.FiltroConjunto AndAlso f.IdContratoUnidad > 0 AndAlso Not String.IsNullOrWhiteSpace(f.NombreTecnico) Then
                    ' En una union compartida (CAMPO y TALLER) solo una U puede ser contrato_union,
                    ' aunque el cliente identifique el soportado doble por el numero base + LINEA.
                    Dim coincideU As Boolean = (rowIdCu = f.IdContratoUnidad)
                    ' Convert.ToString turns DBNull into an empty string, so a null technician
                    ' name is compared as "".
                    Dim coincideNombre As Boolean = String.Equals(Convert.ToString(row("nombre_tecnico"), CultureInfo.InvariantCulture).Trim(), f.NombreTecnico.Trim(), StringComparison.OrdinalIgnoreCase)
                    ' Without FiltroConjunto, a technician name widens the match: the row passes
                    ' if either the unit or the name matches.
                    If Not coincideU AndAlso Not coincideNombre Then Continue For
                ElseIf rowIdCu <> f.IdContratoUnidad Then
                    Continue For
                End If

            End If
            ' The name is checked on its own only when no contract unit is set; with a unit set,
            ' the name is handled in the branch above.
            If Not String.IsNullOrWhiteSpace(f.NombreTecnico) AndAlso f.IdContratoUnidad <= 0 AndAlso Not String.Equals(Convert.ToString(row("nombre_tecnico"), CultureInfo.InvariantCulture).Trim(), f.NombreTecnico.Trim(), StringComparison.OrdinalIgnoreCase) Then Continue For

            If Not String.IsNullOrWhiteSpace(f.CodIsometrico) Then
                ' Spaces become underscores on both sides before the case-insensitive substring
                ' test. For example, the filter " A 12 " becomes "A_12" and matches "X-A_12-B".
                Dim codIsoNorm As String = Convert.ToString(row("cod_isometrico"), CultureInfo.InvariantCulture).Replace(" "c, "_"c)
                Dim filtroNorm As String = f.CodIsometrico.Trim().Replace(" "c, "_"c)
                If codIsoNorm.IndexOf(filtroNorm, StringComparison.OrdinalIgnoreCase) < 0 Then Continue For
            End If

            ' The circuit code is a case-insensitive substring match on the trimmed filter.
            If Not String.IsNullOrWhiteSpace(f.CodCircuito) AndAlso Convert.ToString(row("cod_circuito"), CultureInfo.InvariantCulture).IndexOf(f.CodCircuito.Trim(), StringComparison.OrdinalIgnoreCase) < 0 Then Continue For

            ' Solo cuando la opcion de circuitos esta activada excluimos uniones A_/B_ sin circuito.
            ' Con ver_circuitos=0 la vista de monitorizacion debe conservar todas las uniones.
            If f.VerCircuitos AndAlso (row.IsNull("cod_circuito") OrElse String.IsNullOrWhiteSpace(Convert.ToString(row("cod_circuito"), CultureInfo.InvariantCulture))) Then Continue For

            ' Only "C" or "T" filter by place; any other value, including empty, keeps both Campo
            ' and Taller rows.
            If String.Equals(f.CampoTaller, "C", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(f.CampoTaller, "T", StringComparison.OrdinalIgnoreCase) Then
                Dim campoTallerRow As String = Convert.ToString(row("campo_taller"), CultureInfo.InvariantCulture)
                Dim campoObjetivo As String = If(String.Equals(f.CampoTaller, "C", StringComparison.OrdinalIgnoreCase), "Campo", "Taller")

                If Not String.Equals(campoTallerRow, campoObjetivo, StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If
            End If

            ' TieneSoldadoValido decides whether a row counts as produced, and this filter and the
            ' date filter below both depend on it.
            If f.SoloConProduccion AndAlso Not TieneSoldadoValido(row) Then Continue For

            ' Filtro por fecha de produccion
            If f.FiltrarFechaProduccion AndAlso TieneSoldadoValido(row) Then
                ' Only the date part is compared, so the time of day in fecha_soldado or
                ' FechaProduccion makes no difference.
                Dim fechaSoldado As DateTime = Convert.ToDateTime(row("fecha_soldado"), CultureInfo.InvariantCulture).Date
                If fechaSoldado <> f.FechaProduccion.Date Then Continue For
            ElseIf f.FiltrarFechaProduccion AndAlso Not TieneSoldadoValido(row) Then
                ' With the date filter on, a row with no valid weld can never match, so it is
                ' dropped.
                Continue For
            End If

            ' Marcar esta clave como valida
            clavesPermitidas.Add(idUnion)
        Next

        ' Si no hay claves permitidas, retornar tabla vacia
        If clavesPermitidas.Count = 0 Then
            ' Clone copies the columns but no rows, so the caller still gets the full schema.
            Return dt.Clone()
        End If

        ' Construir nueva tabla solo con las filas permitidas
        Dim dtFiltrada As DataTable = dt.Clone()

        ' Fase 1: Determinar qué id_union tienen el cod_end objetivo (HashSet para lookup O(1))
        Dim clavesConEnd As HashSet(Of Integer) = Nothing
        ' The END code filter works per union, not per row. A union stays if any of its
        ' passing-stage rows carries that code.
        If Not String.IsNullOrWhiteSpace(f.CodEnd) Then
            clavesConEnd = New HashSet(Of Integer)()
            For Each row As DataRow In dt.Rows
                Dim idU As Integer = Convert.ToInt32(row("id_union"), CultureInfo.InvariantCulture)
                If clavesPermitidas.Contains(idU) Then
                    ' This check runs on all rows of a union that passed the first stage,
                    ' including rows that did not themselves pass.
                    If String.Equals(Convert.ToString(row("cod_end"), CultureInfo.InvariantCulture).Trim(), f.CodEnd.Trim(), StringComparison.OrdinalIgnoreCase) Then
                        clavesConEnd.Add(idU)
                    End If
                End If
            Next
        End If

        ' Fase 2: Incluir filas cuya union cumple todos los filtros excepto el de END.
        ' Al no filtrar por END, una union puede mostrar su END soldador y END RX en filas diferentes.
        For Each row As DataRow In dt.Rows
            Dim idUnion As Integer = Convert.ToInt32(row("id_union"), CultureInfo.InvariantCulture)
            ' With no END filter the set stays Nothing, and every row of each allowed union is
            ' imported.
            If clavesPermitidas.Contains(idUnion) AndAlso (clavesConEnd Is Nothing OrElse clavesConEnd.Contains(idUnion)) Then
                dtFiltrada.ImportRow(row)
            End If
        Next

        Return dtFiltrada
    End Function

    ''' <summary>
    ''' Works on the pivot layout, so each row is one union with per-END column groups. It filters
    ''' by suggestion, batch and pending batch, sorts, and can trim to limiteFilas while still
    ''' keeping the sampling carriers.
    ''' </summary>
    Private Function FiltrarPivotDetalleVistaMarcaje(dt As DataTable, idAsunto As Integer, f As FiltroMarcajeEnd, batchNo As String, soloSugeridas As Boolean, soloBatchPend As Boolean, limiteFilas As Integer, Optional codEndsPrecargados As List(Of String) = Nothing) As DataTable
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return dt

        ' The preloaded list is used only when it is non-empty; otherwise the END codes are loaded
        ' for the matter.
        Dim codEnds As List(Of String) =
            If(codEndsPrecargados IsNot Nothing AndAlso codEndsPrecargados.Count > 0,
               codEndsPrecargados, CargarCodEndsMarcajeAsunto(idAsunto))

        Dim ordenadas As New List(Of DataRow)()
        For Each r As DataRow In dt.Rows
            ' A null suggestion reads as 0, so it is dropped when soloSugeridas is set.
            If soloSugeridas AndAlso Convert.ToInt32(If(r.IsNull("sugerida_fila"), 0, r("sugerida_fila")), CultureInfo.InvariantCulture) <> 1 Then
                Continue For
            End If
            If Not String.IsNullOrWhiteSpace(batchNo) AndAlso
               Not BatchFiltradoEnConsultaMarcaje(f, batchNo) Then
                Dim bQ As String = batchNo.Trim()
                Dim tieneBatch As Boolean = False
                For Each ceFB As String In codEnds
                    Dim colFB As String = SafeCodEndCol(ceFB) & "_batch"
                    ' END codes whose batch column is not in the table are ignored. The match is
                    ' exact on trimmed, case-insensitive text.
                    If dt.Columns.Contains(colFB) AndAlso Not r.IsNull(colFB) AndAlso String.Equals(Convert.ToString(r(colFB), CultureInfo.InvariantCulture).Trim(), bQ, StringComparison.OrdinalIgnoreCase) Then
                        tieneBatch = True : Exit For
                    End If
                Next
                If Not tieneBatch Then Continue For
            End If
            If soloBatchPend Then
                Dim tieneBatchPend As Boolean = False
                For Each ceQ As String In codEnds
                    Dim colBQ As String = SafeCodEndCol(ceQ)
                    If dt.Columns.Contains(colBQ & "_batch") Then
                        Dim bVal As String = If(r.IsNull(colBQ & "_batch"), "", Convert.ToString(r(colBQ & "_batch"), CultureInfo.InvariantCulture).Trim())
                        If bVal <> "" Then
                            Dim eCod As String = If(r.IsNull(colBQ & "_estado_cod"), "", Convert.ToString(r(colBQ & "_estado_cod"), CultureInfo.InvariantCulture).Trim().ToLowerInvariant())
                            ' A batch is pending when it is non-empty and its status code is
                            ' neither liberado nor informe, compared in lowercase.
                            If eCod <> "liberado" AndAlso eCod <> "informe" Then tieneBatchPend = True
                        End If
                    End If
                Next
                If Not tieneBatchPend Then Continue For
            End If
            ordenadas.Add(r)
        Next

        Dim dtOrdenada As DataTable = dt.Clone()
        For Each leftRow In ordenadas
            Dim rowCopy As DataRow = leftRow
            dtOrdenada.ImportRow(rowCopy)
        Next

        Dim dvf As DataView = dtOrdenada.DefaultView
        ' Suggested rows come first, then rows are ordered by isometric and union code. ToTable
        ' returns a new, sorted table.
        dvf.Sort = "sugerida_fila DESC, cod_isometrico, cod_union"
        Dim dtSortedCum As DataTable = dvf.ToTable()

        ' Trimming happens only when a positive limit is actually exceeded; 0 or a negative limit
        ' returns every row.
        If limiteFilas > 0 AndAlso dtSortedCum.Rows.Count > limiteFilas Then
            Dim dtSliced As DataTable = dtSortedCum.Clone()
            ' Fase 1: incluir todas las filas del portador (rol_muestreo activo en algun END).
            Dim uidsPortador As New HashSet(Of Integer)()
            For Each qrowPort In dtSortedCum.Rows
                Dim rowPort As DataRow = CType(qrowPort, DataRow)
                ' Phase 1 ignores the limit, so the result can be longer than limiteFilas when
                ' there are more carriers than the limit.
                If FilaPivotEsPortadorMuestreoActivo(rowPort, codEnds) AndAlso
                   Not rowPort.IsNull("id_union") Then
                    Dim uidP As Integer = Convert.ToInt32(rowPort("id_union"), CultureInfo.InvariantCulture)
                    If uidP > 0 AndAlso Not uidsPortador.Contains(uidP) Then
                        ' Carriers with a null or non-positive id_union are not taken here.
                        dtSliced.ImportRow(rowPort)
                        uidsPortador.Add(uidP)
                    End If
                End If
            Next
            ' Fase 2: rellenar con filas restantes (no portadoras ya importadas) hasta limiteFilas.
            For Each qrowRest In dtSortedCum.Rows
                Dim rowRest As DataRow = CType(qrowRest, DataRow)
                ' Example with limit 3 and sorted rows U1, U2 (carrier), U3, U4: phase 1 takes U2,
                ' then this loop adds U1 and U3 and stops. The result is U2, U1, U3, so carriers
                ' come first rather than in sort order.
                If dtSliced.Rows.Count >= limiteFilas Then Exit For
                ' Rows with a null id_union are never imported in either phase.
                If Not rowRest.IsNull("id_union") Then
                    Dim uidR As Integer = Convert.ToInt32(rowRest("id_union"), CultureInfo.InvariantCulture)
                    ' Rows with id_union 0 or below are not de-duplicated and are always imported
                    ' until the limit is reached.
                    If uidR <= 0 OrElse Not uidsPortador.Contains(uidR) Then
                        dtSliced.ImportRow(rowRest)
                        If uidR > 0 Then uidsPortador.Add(uidR)
                    End If
                End If
            Next
            Return dtSliced
        End If

        Return dtSortedCum
    End Function

    Private Function FilaPivotEsPortadorMuestreoActivo(row As DataRow, codEnds As List(Of String)) As Boolean

        ' A null row or a null END list counts as not a carrier.
        If row Is Nothing OrElse codEnds Is Nothing Then Return False
        For Each ce As String In codEnds

            Dim col As String = SafeCodEndCol(ce) & "_rol_muestreo"
            ' END codes without a role column in the table are skipped. The role is compared
            ' trimmed and case-insensitively against RolMuestreoActivo.
            If row.Table.Columns.Contains(col) AndAlso
               Not row.IsNull(col) AndAlso
               String.Equals(Convert.ToString(row(col), CultureInfo.InvariantCulture).Trim(), RolMuestreoActivo, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Sorts the long form; when a sugerida column exists, suggested rows come first. The sort is
    ''' set on the input table's DefaultView and stays there, while the result is a new table.
    ''' </summary>
    Private Function OrdenarDetalleMarcaje(dt As DataTable) As DataTable
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return dt
        If dt.Columns.Contains("sugerida") Then
            Dim dvf As DataView = dt.DefaultView
            ' DataView sorting needs every named column to exist, so batch_no_ep and
            ' posicion_en_batch must be in the long table.
            dvf.Sort = "sugerida DESC, cod_isometrico, cod_end, batch_no_ep, posicion_en_batch, cod_union"
            Return dvf.ToTable()
        Else
            Dim dv As DataView = dt.DefaultView
            dv.Sort = "cod_isometrico, cod_end, batch_no_ep, posicion_en_batch, cod_union"
            Return dv.ToTable()
        End If
    End Function

    Private Function FinalizarDetalleMarcajeEnd(idAsunto As Integer, dt As DataTable) As DataTable
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return dt

        ' Null or empty input is returned unchanged, with no pivot schema; otherwise the result
        ' comes from PivotDetalleMarcajeEnd.
        Return PivotDetalleMarcajeEnd(idAsunto, dt, Nothing)
    End Function

    ''' <summary>
    ''' Builds an empty pivot table with 27 fixed columns, followed by 19 columns for each END code.
    ''' If codEnds is Nothing, only the fixed columns are created.
    ''' </summary>
    Private Function CrearEsquemaPivotDetalleMarcajeEnd(codEnds As List(Of String)) As DataTable
        Dim dtPivot As New DataTable()
        dtPivot.Columns.Add("id_union", GetType(Integer))
        dtPivot.Columns.Add("cod_isometrico", GetType(String))
        dtPivot.Columns.Add("cod_linea", GetType(String))
        dtPivot.Columns.Add("cod_spool", GetType(String))
        dtPivot.Columns.Add("campo_taller", GetType(String))
        dtPivot.Columns.Add("cod_union", GetType(String))
        dtPivot.Columns.Add("especificacion", GetType(String))
        dtPivot.Columns.Add("material", GetType(String))
        dtPivot.Columns.Add("tipo_union", GetType(String))
        dtPivot.Columns.Add("cuenta_soldadas", GetType(Integer))
        dtPivot.Columns.Add("cuenta_soportes", GetType(Integer))
        dtPivot.Columns.Add("zona", GetType(String))
        dtPivot.Columns.Add("diametro", GetType(String))
        dtPivot.Columns.Add("schedule", GetType(String))
        dtPivot.Columns.Add("cod_soldado", GetType(String))
        dtPivot.Columns.Add("wps_produccion", GetType(String))
        dtPivot.Columns.Add("n_soldador_prod", GetType(Integer))
        dtPivot.Columns.Add("id_wps_prod", GetType(Integer))
        dtPivot.Columns.Add("aviso_produccion", GetType(String))
        dtPivot.Columns.Add("id_contrato_unidad", GetType(Integer))
        dtPivot.Columns.Add("fecha_soldado", GetType(DateTime))
        dtPivot.Columns.Add("sugerida_fila", GetType(Integer))
        dtPivot.Columns.Add("end_ut_rx_auto", GetType(String))
        dtPivot.Columns.Add("end_ut_rx_efectivo", GetType(String))
        dtPivot.Columns.Add("end_ut_rx_override", GetType(String))
        dtPivot.Columns.Add("is_tratamiento_termico", GetType(Integer))
        dtPivot.Columns.Add("marcada", GetType(Date))

        If codEnds IsNot Nothing Then
            For Each ce In codEnds
                ' Two codes that produce the same safe prefix would add a duplicate column name,
                ' and DataColumnCollection throws in that case.
                Dim cecol As String = SafeCodEndCol(ce)
                dtPivot.Columns.Add(cecol & "_aplica_ut_rx", GetType(Integer))
                dtPivot.Columns.Add(cecol & "_pct", GetType(Decimal))
                dtPivot.Columns.Add(cecol & "_req", GetType(Integer))
                dtPivot.Columns.Add(cecol & "_rol_muestreo", GetType(String))
                dtPivot.Columns.Add(cecol & "_rol_muestreo_tip", GetType(String))
                dtPivot.Columns.Add(cecol & "_estado", GetType(String))
                dtPivot.Columns.Add(cecol & "_confirmado", GetType(String))
                ' The pivot filter reads this column to match batchNo and to detect pending
                ' batches.
                dtPivot.Columns.Add(cecol & "_batch", GetType(String))
                dtPivot.Columns.Add(cecol & "_batch_tip", GetType(String))
                dtPivot.Columns.Add(cecol & "_sugerida", GetType(Integer))
                dtPivot.Columns.Add(cecol & "_id_end", GetType(Integer))
                dtPivot.Columns.Add(cecol & "_id_end_requerido", GetType(Integer))
                dtPivot.Columns.Add(cecol & "_remesa", GetType(String))
                dtPivot.Columns.Add(cecol & "_informe", GetType(String))
                dtPivot.Columns.Add(cecol & "_qa_interno", GetType(String))
                dtPivot.Columns.Add(cecol & "_v_b_ok", GetType(DateTime))
                dtPivot.Columns.Add(cecol & "_n_a", GetType(DateTime))
                ' The pending-batch filter reads this status code in lowercase against liberado
                ' and informe.
                dtPivot.Columns.Add(cecol & "_estado_cod", GetType(String))
                dtPivot.Columns.Add(cecol & "_sectores", GetType(String))
            Next
        End If

        Return dtPivot
    End Function

End Module
