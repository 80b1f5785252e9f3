' Builds the detail panel pieces of the form and handles how the user works with the right detail
' grid and the left scope grid. Shared factories create styled grids, metric labels, two-column
' metric blocks and progress bars. A double-click on dgvAmbito turns the clicked cell into exactly
' one of the exclusive filters _filtroCircuitoDetalle, _filtroIsoDetalle or _filtroEndDetalle,
' then reloads the detail at once. A right-click on dgvDetalle first selects the row and records
' the cell, so the menu's Opening handler reads that row when it enables items. Row predicates
' then decide from pivot columns named by an END prefix whether the UT/Rx technique applies to a
' union.
Imports System.Data
Imports System.Drawing
Imports System.Security.Cryptography
Partial Public Class PorcentajeEnd_Marcaje
    Inherits System.Windows.Forms.Form

    ' ================================================================
    ' Grid derecho de detalle y grid izquierdo (ambito); panel derecho.
    ' ================================================================


    ' Filtros exclusivos desde clic en Ambito: solo uno por consulta (el ultimo clic gana)

    ' Mapa prefijo de columna en ambito pivot -> cod_end

    Private Shared Function CrearGrid(modo As String) As DataGridView
        ' Every setting of the new grid comes from PrepararGrid for the given modo, so grids made
        ' here differ only by that mode.
        Dim dgv As New DataGridView()
        PorcentajeEndGridEstilo.PrepararGrid(dgv, modo)
        Return dgv
    End Function

    Private Shared Function CrearMetricaLabel(tam As Single, estilo As FontStyle) As Label
        ' The em dash placeholder is the same text that OnAmbitoDoubleClick treats as empty.
        ' AutoEllipsis cuts long values instead of wrapping them inside the fixed cell.
        Return New Label() With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Tahoma", tam, estilo),
            .Text = "—",
            .AutoEllipsis = True
        }
    End Function

    ' Bloque de metricas dispuesto en 2 columnas (nombre | valor), filas proporcionales al numero de registros.
    Private Shared Function CrearBloqueMetricas(pares As Tuple(Of String, Label)()) As TableLayoutPanel
        ' At least one row is kept so an empty array still gives a valid layout and 100 / filas
        ' never divides by zero. With 4 pairs each row gets 25%; with none, one empty row takes
        ' 100%.
        Dim filas As Integer = Math.Max(1, pares.Length)
        Dim tlp As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = filas,
            .Padding = New Padding(0, 0, 4, 0)
        }
        ' Names take 46% of the width and values 54%.
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 46))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 54))
        For i As Integer = 0 To filas - 1
            tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F / filas))
            ' This guard matters only for an empty array, where filas is 1 but there is no pair to
            ' place.
            If i < pares.Length Then
                Dim lblNombre As New Label() With {
                    .Text = pares(i).Item1,
                    .Dock = DockStyle.Fill,
                    .TextAlign = ContentAlignment.MiddleLeft,
                    .Font = New Font("Tahoma", 8.25F, FontStyle.Regular),
                    .ForeColor = Color.FromArgb(60, 60, 60)
                }
                tlp.Controls.Add(lblNombre, 0, i)
                ' The caller's value label is placed as it is, so later changes to its Text show
                ' in this block with no lookup.
                tlp.Controls.Add(pares(i).Item2, 1, i)
            End If
        Next
        Return tlp
    End Function

    Private Shared Function CrearEtiquetaAvance(titulo As String) As Label
        ' AutoSize is off so Dock Fill alone sets the size inside the table cell.
        Return New Label() With {
            .Text = titulo,
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Tahoma", 8.25F, FontStyle.Regular),
            .ForeColor = Color.FromArgb(60, 60, 60),
            .AutoSize = False
        }
    End Function

    Private Shared Sub PintarBarraProgreso(contenedor As Panel, pct As Integer, color As Color)
        ' Clearing and disposing first keeps exactly one bar per container on repeated repaints.
        Funciones.LimpiarYLiberarControles(contenedor)
        ' Clamping keeps the width formula inside the container: -20 becomes 0 and 150 becomes
        ' 100.
        pct = Math.Max(0, Math.Min(100, pct))
        ' The bar is inset by 1 pixel on each side. With a client width of 202 and pct 50, the
        ' width is (202 - 2) * 50 / 100 = 100; with pct 0, Math.Max still gives a 1-pixel sliver.
        Dim barra As New Panel() With {
            .Height = Math.Max(1, contenedor.ClientSize.Height - 2),
            .Width = Math.Max(1, CInt((contenedor.ClientSize.Width - 2) * pct / 100.0)),
            .BackColor = color,
            .Location = New Point(1, 1)
        }
        contenedor.Controls.Add(barra)
    End Sub

    Private Sub OnAmbitoDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        ' Double-clicks are ignored while the form is loading, so no filter can start mid-load.
        If _cargando Then Return
        ' A negative index means a header cell, which has no value to filter on.
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
        ' Clearing runs before the value check, so a double-click on a blank or placeholder cell
        ' still drops the previous exclusive filters, but it returns without a reload.
        LimpiarFiltrosExclusivosDetalle()
        Dim columnName As String = dgvAmbito.Columns(e.ColumnIndex).Name
        Dim row = dgvAmbito.Rows(e.RowIndex)
        Dim valor As String = Convert.ToString(row.Cells(e.ColumnIndex).Value, Globalization.CultureInfo.InvariantCulture).Trim()
        If String.IsNullOrWhiteSpace(valor) OrElse valor = "—" Then Return


        ' Los checks manejan el nivel; el doble clic solo aporta el código sobre el que se filtra.
        Dim verIsos As Boolean = chkVerIsometricos IsNot Nothing AndAlso chkVerIsometricos.Checked
        ' Both flags are read from the checkboxes. A missing checkbox counts as unchecked.
        Dim verCirc As Boolean = chkVerCircuitos IsNot Nothing AndAlso chkVerCircuitos.Checked

        ' The column name alone picks which filter wins. Each branch clears the filters it does
        ' not set, so only the last click's code stays.
        Select Case columnName
            Case "cod_circuito"
                ' A circuit code replaces any iso or END filter and is echoed in the circuit
                ' search box.
                _filtroCircuitoDetalle = valor
                _filtroIsoDetalle = ""
                _filtroEndDetalle = ""
                If txtBuscarCircuito IsNot Nothing Then txtBuscarCircuito.Text = valor
                ' Circuito implica isoméricos: auto-check Ver isométricos
                If verCirc AndAlso chkVerIsometricos IsNot Nothing Then
                    ' The handler is detached around the programmatic Checked change, so
                    ' OnVerIsometricosChanged is not raised by this switch and re-attached
                    ' afterwards.
                    RemoveHandler chkVerIsometricos.CheckedChanged, AddressOf OnVerIsometricosChanged
                    chkVerIsometricos.Checked = True
                    AddHandler chkVerIsometricos.CheckedChanged, AddressOf OnVerIsometricosChanged
                    verIsos = True
                    verCirc = False
                End If

            Case "cod_isometrico"
                ' An isometric code wins over an END filter and is echoed in the iso search box.
                _filtroIsoDetalle = valor
                _filtroEndDetalle = ""
                txtBuscarIso.Text = valor

            Case "cod_end"
                ' The END code is used directly, and the iso filter is dropped.
                _filtroEndDetalle = valor
                _filtroIsoDetalle = ""

            Case Else
                ' Columna END pivot: filtro end + iso o circuito según check expandido
                If verIsos AndAlso dgvAmbito.Columns.Contains("cod_isometrico") Then
                    ' When isometrics are expanded, the row's own isometric narrows the detail,
                    ' unless it is blank or the placeholder.
                    Dim isoVal As String = Convert.ToString(row.Cells("cod_isometrico").Value, Globalization.CultureInfo.InvariantCulture).Trim()
                    If Not String.IsNullOrWhiteSpace(isoVal) AndAlso isoVal <> "—" Then
                        _filtroIsoDetalle = isoVal
                        txtBuscarIso.Text = isoVal
                    End If
                    Dim pref As String = columnName
                    ' The END code comes from the column prefix before the last underscore, looked
                    ' up in _mapPrefEndAmbito. A column named "p1_pct" gives "p1"; "a_b_c" gives
                    ' "a_b". A name with no underscore, or one starting with it, leaves the END
                    ' filter unset.
                    Dim idxU As Integer = pref.LastIndexOf("_"c)
                    If idxU > 0 Then
                        Dim prefBase As String = pref.Substring(0, idxU)
                        Dim codEnd As String = Nothing
                        If _mapPrefEndAmbito.TryGetValue(prefBase, codEnd) Then
                            _filtroEndDetalle = codEnd
                        End If
                    End If
                ElseIf verCirc AndAlso dgvAmbito.Columns.Contains("cod_circuito") Then
                    ' In circuit-expanded mode the row's circuit is used instead, and the iso
                    ' filter is cleared at the end of the branch.
                    Dim circVal As String = Convert.ToString(row.Cells("cod_circuito").Value, Globalization.CultureInfo.InvariantCulture).Trim()
                    If Not String.IsNullOrWhiteSpace(circVal) AndAlso circVal <> "—" Then
                        _filtroCircuitoDetalle = circVal
                        If txtBuscarCircuito IsNot Nothing Then txtBuscarCircuito.Text = circVal
                    End If
                    Dim pref As String = columnName
                    Dim idxU As Integer = pref.LastIndexOf("_"c)
                    If idxU > 0 Then
                        Dim prefBase As String = pref.Substring(0, idxU)
                        Dim codEnd As String = Nothing
                        If _mapPrefEndAmbito.TryGetValue(prefBase, codEnd) Then
                            _filtroEndDetalle = codEnd
                        End If
                    End If
                    _filtroIsoDetalle = ""
                Else
                    ' With neither level expanded, the row's cod_end is preferred over
                    ' cod_isometrico; if neither column exists, no filter is set.
                    If dgvAmbito.Columns.Contains("cod_end") Then
                        _filtroEndDetalle = Convert.ToString(row.Cells("cod_end").Value, Globalization.CultureInfo.InvariantCulture)
                        _filtroIsoDetalle = ""
                    ElseIf dgvAmbito.Columns.Contains("cod_isometrico") Then
                        _filtroIsoDetalle = Convert.ToString(row.Cells("cod_isometrico").Value, Globalization.CultureInfo.InvariantCulture)
                        txtBuscarIso.Text = _filtroIsoDetalle
                        _filtroEndDetalle = ""
                    End If
                End If
        End Select


        ' Limpiar filtros de textbox al hacer doble clic (recargar desde cero)
        LimpiarFiltrosTextBoxDetalle(False)
        ' The timer is stopped so a pending tick from earlier typing does not fire after the
        ' immediate apply below.
        If _timerFiltroDetalle IsNot Nothing Then _timerFiltroDetalle.Stop()
        ' Doble clic en Ambito: recarga completa bajo demanda.
        ActualizarLabelEndSeleccionado()
        ' The END label is refreshed before the filters are applied, so it already names the new
        ' filter during the reload.
        AplicarFiltrosInmediato()
    End Sub

    Private Sub OnCtxDetalleOpening(sender As Object, e As System.ComponentModel.CancelEventArgs)
        ' "Copiar texto" → deshabilitar si no hay celda seleccionable o hay un editor de texto activo
        Dim mnuCopiarTexto = TryCast(_ctxDetalle.Items("mnuCopiarTexto"), ToolStripMenuItem)
        If mnuCopiarTexto IsNot Nothing AndAlso _selTextoDetalle IsNot Nothing Then
            ' The caption switches between copying the selected part of the text and copying the
            ' whole cell, based on the text helper.
            mnuCopiarTexto.Enabled = _selTextoDetalle.TieneTextoParaCopiar()
            mnuCopiarTexto.Text = If(_selTextoDetalle.TieneSeleccionParcial(), "Copiar selección", "Copiar celda")
        End If

        Dim mnuCopiarFilas = TryCast(_ctxDetalle.Items("mnuCopiarFilas"), ToolStripMenuItem)
        If mnuCopiarFilas IsNot Nothing AndAlso _selTextoDetalle IsNot Nothing Then
            ' The row count only picks the singular or plural caption. Enabled comes from the
            ' helper.
            Dim nFilas As Integer = dgvDetalle.SelectedRows.Count
            mnuCopiarFilas.Enabled = _selTextoDetalle.TieneFilasParaCopiar()
            mnuCopiarFilas.Text = If(nFilas <= 1, "Copiar fila (Excel)", "Copiar filas seleccionadas (Excel)")
        End If

        Dim mnuCopiarTodoGrid = TryCast(_ctxDetalle.Items("mnuCopiarTodoGrid"), ToolStripMenuItem)
        If mnuCopiarTodoGrid IsNot Nothing AndAlso _selTextoDetalle IsNot Nothing Then
            mnuCopiarTodoGrid.Enabled = _selTextoDetalle.TieneGridVisibleParaCopiar()
        End If

        ' "Ver en Inspección" -> solo habilitado si hay fila seleccionada con id_union > 0
        Dim mnuVerId = TryCast(_ctxDetalle.Items("mnuVerId"), ToolStripMenuItem)
        If mnuVerId IsNot Nothing Then
            Dim idUnionSel As Integer = 0
            If dgvDetalle.SelectedRows.Count > 0 Then
                ' Only the first selected row is read. Without a selection, or when id_union is
                ' not a positive integer, the item is disabled.
                idUnionSel = EnteroCelda(dgvDetalle.SelectedRows(0), "id_union")
            End If
            mnuVerId.Enabled = (idUnionSel > 0)
        End If

        Dim mnuAsignarInspectorRem = TryCast(_ctxDetalle.Items("mnuAsignarInspectorRemesa"), ToolStripMenuItem)
        If mnuAsignarInspectorRem IsNot Nothing Then
            ' Both conditions must hold: the inspector schema must be available and a remesa must
            ' be selected with an id above 0.
            mnuAsignarInspectorRem.Enabled = PorcentajeEndRemesaInspectores.EsquemaInspectorEnRiDisponible() AndAlso IdRemesaSeleccionada() > 0
        End If

        ' This runs before the early return, so the marcaje items are refreshed even when no row
        ' is selected.
        ActualizarMenuMarcajeDetalleContextual()

        ' With no selection the Rx/PAUT items are not touched and keep the Text, Enabled and
        ' Checked state from the last opening.
        If dgvDetalle.SelectedRows.Count = 0 Then Return
        Dim rowSel = dgvDetalle.SelectedRows(0)


        ' Leer columnas Rx/PAUT de la fila seleccionada
        Dim rxAut As String = ""
        Dim rxEf As String = ""
        Dim rxOvr As String = ""
        If dgvDetalle.Columns.Contains("end_ut_rx_auto") Then
            ' Each Rx/PAUT value is read only if its column exists in the current grid layout, and
            ' is otherwise left blank.
            rxAut = Convert.ToString(rowSel.Cells("end_ut_rx_auto").Value, Globalization.CultureInfo.InvariantCulture).Trim()
        End If
        If dgvDetalle.Columns.Contains("end_ut_rx_efectivo") Then
            rxEf = Convert.ToString(rowSel.Cells("end_ut_rx_efectivo").Value, Globalization.CultureInfo.InvariantCulture).Trim()
        End If
        If dgvDetalle.Columns.Contains("end_ut_rx_override") Then
            rxOvr = Convert.ToString(rowSel.Cells("end_ut_rx_override").Value, Globalization.CultureInfo.InvariantCulture).Trim()
        End If

        Dim mnuRxAuto = TryCast(_ctxDetalle.Items("mnuUtRxAuto"), ToolStripMenuItem)
        Dim mnuUt = TryCast(_ctxDetalle.Items("mnuUtRxUt"), ToolStripMenuItem)
        Dim mnuRx = TryCast(_ctxDetalle.Items("mnuUtRxRx"), ToolStripMenuItem)
        ' True when any selected row, not just the first, has tipo_union SW. It blocks only Forzar
        ' PAUT below.
        Dim seleccionGlobalSoloSw = dgvDetalle.SelectedRows.Cast(Of DataGridViewRow)().Any(
            Function(r) FilaDetalleEsTipoUnionSw(r))
        ' The Rx family quota check looks only at the first selected row, even with several rows
        ' selected.
        Dim filaConCupoRxPaut = PorcentajeEndLiberacionConsultas.UnionTieneCupoFamiliaRxEnGridRow(dgvDetalle, rowSel)
        If mnuRxAuto IsNot Nothing Then
            ' An automatic value of "Rx" gives the caption "Rx/PAUT: automático (Rx)"; a blank
            ' value gives no parentheses.
            mnuRxAuto.Text = "Rx/PAUT: automático" & If(rxAut = "", "", " (" & rxAut & ")")
            ' Solo el grid pivote por ISO (no grid simple END): END aplicable ENDUT o ENDRX con cupo familia Rx en ried.
            Dim pAut = EsDetallePivotGrid() AndAlso filaConCupoRxPaut
            mnuRxAuto.Enabled = pAut
            ' Automatic is shown checked whenever there is no override value.
            mnuRxAuto.Checked = String.IsNullOrWhiteSpace(rxOvr)
        End If
        If mnuUt IsNot Nothing Then
            mnuUt.Text = "Forzar PAUT"
            Dim pUt = EsDetallePivotGrid() AndAlso filaConCupoRxPaut AndAlso Not seleccionGlobalSoloSw
            mnuUt.Enabled = pUt
            ' Both "PAUT" and "UT" overrides mark Forzar PAUT as checked, ignoring case.
            mnuUt.Checked = (String.Equals(rxOvr, "PAUT", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(rxOvr, "UT", StringComparison.OrdinalIgnoreCase))
        End If
        If mnuRx IsNot Nothing Then
            mnuRx.Text = "Forzar Rx"
            Dim pRx = EsDetallePivotGrid() AndAlso filaConCupoRxPaut
            mnuRx.Enabled = pRx
            mnuRx.Checked = (String.Equals(rxOvr, "Rx", StringComparison.OrdinalIgnoreCase))
        End If

    End Sub

    Private Function FilaDetalleEsTipoUnionSw(row As DataGridViewRow) As Boolean
        ' When the column is missing or the row is Nothing, the row counts as not SW. The value is
        ' trimmed and compared without case.
        If row Is Nothing OrElse Not dgvDetalle.Columns.Contains("tipo_union") Then Return False
        Return String.Equals(Convert.ToString(row.Cells("tipo_union").Value, Globalization.CultureInfo.InvariantCulture).Trim(), "SW", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function FilaDetalleSinSoldado(row As DataGridViewRow) As Boolean
        ' When the column is missing the row counts as welded. A null, DBNull or unparseable date,
        ' or a year of 1 or less (DateTime.MinValue), counts as not welded.
        If row Is Nothing OrElse Not dgvDetalle.Columns.Contains("fecha_soldado") Then Return False
        Dim v = row.Cells("fecha_soldado").Value
        If v Is Nothing OrElse IsDBNull(v) Then Return True
        Try
            Return Convert.ToDateTime(v, Globalization.CultureInfo.InvariantCulture).Year <= 1
        Catch
            Return True
        End Try
    End Function

    Private Function UtRxAplicaEnFilaDetalle(row As DataGridViewRow, pref As String, codEnd As String) As Boolean
        ' A union that is not welded always counts as applicable, before any END rule is looked
        ' at.
        If FilaDetalleSinSoldado(row) Then Return True
        Dim rxEf As String = ""
        If dgvDetalle.Columns.Contains("end_ut_rx_efectivo") Then
            rxEf = Convert.ToString(row.Cells("end_ut_rx_efectivo").Value, Globalization.CultureInfo.InvariantCulture)
        End If
        Dim esTt As Boolean = False
        ' A heat-treatment flag of exactly 1 marks the union as treated. Any other number clears
        ' it.
        If dgvDetalle.Columns.Contains("is_tratamiento_termico") Then
            Dim vt = row.Cells("is_tratamiento_termico").Value
            If vt IsNot Nothing AndAlso Not IsDBNull(vt) Then
                esTt = (Convert.ToInt32(vt, Globalization.CultureInfo.InvariantCulture) = 1)
            End If
        End If
        If esTt Then
            ' The raw flag is refined from the bound DataRow only when the grid row is bound to a
            ' DataRowView; otherwise the raw value stands.
            Dim dvFila As DataRowView = TryCast(row.DataBoundItem, DataRowView)
            If dvFila IsNot Nothing Then
                esTt = PorcentajeEndLiberacionConsultas.EsUnionTratamientoTermicoEfectivoUtRx(dvFila.Row)
            End If
        End If
        ' For PWHT, RxATT/DTT and PmATT/DTT ENDs, the result depends only on the prefix's
        ' _aplica_ut_rx column. Any nonzero value means it applies; a missing column or null value
        ' means it does not.
        If PorcentajeEndLiberacionConsultas.EsEndPwht(codEnd) OrElse PorcentajeEndLiberacionConsultas.EsEndRxAttDtt(codEnd) OrElse PorcentajeEndLiberacionConsultas.EsEndPmAttDtt(codEnd) Then
            If Not String.IsNullOrWhiteSpace(pref) AndAlso dgvDetalle.Columns.Contains(pref & "_aplica_ut_rx") Then
                Dim o = row.Cells(pref & "_aplica_ut_rx").Value
                If o IsNot Nothing AndAlso Not IsDBNull(o) Then
                    Return Convert.ToInt32(o, Globalization.CultureInfo.InvariantCulture) <> 0
                End If
            End If
            Return False
        End If
        If PorcentajeEndLiberacionConsultas.EsEndFamiliaUt(codEnd) OrElse PorcentajeEndLiberacionConsultas.EsEndRxSimple(codEnd) OrElse PorcentajeEndLiberacionConsultas.EsEndPmSimple(codEnd) Then
            ' For UT-family and simple Rx/Pm ENDs, the technique rule is tried first. If it fails,
            ' the per-prefix column decides only for ENDs that use UT/Rx mutual exclusion;
            ' otherwise the result is false.
            If PorcentajeEndLiberacionConsultas.EndRadUtAplicaEnUnion(rxEf, codEnd, esTt) Then Return True
            If PorcentajeEndLiberacionConsultas.EndUsaExclusionMutuaUtRx(codEnd) Then
                If Not String.IsNullOrWhiteSpace(pref) AndAlso dgvDetalle.Columns.Contains(pref & "_aplica_ut_rx") Then
                    Dim o = row.Cells(pref & "_aplica_ut_rx").Value
                    If o IsNot Nothing AndAlso Not IsDBNull(o) Then
                        Return Convert.ToInt32(o, Globalization.CultureInfo.InvariantCulture) <> 0
                    End If
                End If
            End If
            Return False
        End If
        ' Any other END applies by default. Only a mutual-exclusion END with a value in its
        ' _aplica_ut_rx column can turn that into false.
        If PorcentajeEndLiberacionConsultas.EndUsaExclusionMutuaUtRx(codEnd) Then
            If Not String.IsNullOrWhiteSpace(pref) AndAlso dgvDetalle.Columns.Contains(pref & "_aplica_ut_rx") Then
                Dim o = row.Cells(pref & "_aplica_ut_rx").Value
                If o IsNot Nothing AndAlso Not IsDBNull(o) Then
                    Return Convert.ToInt32(o, Globalization.CultureInfo.InvariantCulture) <> 0
                End If
            End If
        End If
        Return True
    End Function

    Private Function LeerRolMuestreoFilaPivot(row As DataGridViewRow, pref As String) As String
        ' Returns an empty string when the row, the prefix or the column is missing, so callers
        ' can compare the text without null checks.
        If row Is Nothing OrElse String.IsNullOrWhiteSpace(pref) Then Return ""
        Dim colRol As String = pref & "_rol_muestreo"
        If Not dgvDetalle.Columns.Contains(colRol) Then Return ""
        Return Convert.ToString(row.Cells(colRol).Value, Globalization.CultureInfo.InvariantCulture).Trim()
    End Function

    ''' <summary>Fila muestreada en END genérica (carga real): puede requerir control e informe aunque aplique_ut_rx=0.</summary>
    Private Function EsFilaMuestreoCubierta(row As DataGridViewRow, pref As String) As Boolean
        Dim rol As String = LeerRolMuestreoFilaPivot(row, pref)
        ' Only the roles "cubierto" and "consolidado" count, ignoring case. An empty role returns
        ' False.
        If Not String.Equals(rol, "cubierto", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(rol, "consolidado", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If
        ' Marca propia del END anfitrión (doc. DC): no hay UT/RX extra por muestreo
        If FilaDetalleTieneMarcaEnsayoPropia(row, pref) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' The row has its own mark when the prefix's required-END id is above 0 and its state code is
    ''' neither "liberado" nor "informe". A missing state column counts as an open mark.
    ''' </summary>
    Private Function FilaDetalleTieneMarcaEnsayoPropia(row As DataGridViewRow, pref As String) As Boolean
        If row Is Nothing OrElse String.IsNullOrWhiteSpace(pref) Then Return False
        Dim colIdEnd As String = pref & "_id_end_requerido"
        If Not dgvDetalle.Columns.Contains(colIdEnd) Then Return False
        If EnteroCelda(row, colIdEnd) <= 0 Then Return False
        Dim codEst As String = ""
        Dim colEstCod As String = pref & "_estado_cod"
        If dgvDetalle.Columns.Contains(colEstCod) Then
            codEst = Convert.ToString(row.Cells(colEstCod).Value, Globalization.CultureInfo.InvariantCulture).Trim().ToLowerInvariant()
        End If
        If codEst = "liberado" OrElse codEst = "informe" Then Return False
        Return True
    End Function

    ''' <summary>
    ''' The carrier union is looked up in this order: the prefix-specific column, then the generic
    ''' cubierto_por_union column, then text parsed from the prefix's estado column. Blank values
    ''' fall through to the next source.
    ''' </summary>
    Private Function CodUnionPortadorMuestreoFila(row As DataGridViewRow, pref As String) As String
        If row Is Nothing OrElse String.IsNullOrWhiteSpace(pref) Then Return ""
        Dim colPort As String = pref & "_cubierto_por_union"
        If dgvDetalle.Columns.Contains(colPort) Then
            Dim v As String = Convert.ToString(row.Cells(colPort).Value, Globalization.CultureInfo.InvariantCulture).Trim()
            If v <> "" Then Return v
        End If
        If dgvDetalle.Columns.Contains("cubierto_por_union") Then
            Dim v As String = Convert.ToString(row.Cells("cubierto_por_union").Value, Globalization.CultureInfo.InvariantCulture).Trim()
            If v <> "" Then Return v
        End If
        Dim colEst As String = pref & "_estado"
        If Not dgvDetalle.Columns.Contains(colEst) Then Return ""
        Return PorcentajeEndLiberacionConsultas.ExtraerUnionPortadorDesdeEstadoMuestreo(
            Convert.ToString(row.Cells(colEst).Value, Globalization.CultureInfo.InvariantCulture))
    End Function

    ''' <summary>Técnica UT/Rx: muestreo cubierto o regla por END/tipo de unión.</summary>
    Private Function UtRxAplicaOEsMuestreoCubierto(row As DataGridViewRow, pref As String, codEnd As String) As Boolean
        ' A covered sampling row short-circuits the END and union-type rules.
        If EsFilaMuestreoCubierta(row, pref) Then Return True
        Return UtRxAplicaEnFilaDetalle(row, pref, codEnd)
    End Function

    Private Shared Function NormalizarEstadoCodMarcaje(estado As String) As String
        ' Null or blank text becomes "sin_marcar", and anything else is trimmed and lowercased: "
        ' Liberado " becomes "liberado".
        Dim e As String = If(estado, "").Trim().ToLowerInvariant()
        If e = "" Then Return "sin_marcar"
        Return e
    End Function

    Private Function CodUnionFilaDetalle(row As DataGridViewRow) As String
        ' Returns an empty string when the row or the cod_union column is missing, and otherwise
        ' the trimmed code.
        If row Is Nothing OrElse Not dgvDetalle.Columns.Contains("cod_union") Then Return ""
        Return Convert.ToString(row.Cells("cod_union").Value, Globalization.CultureInfo.InvariantCulture).Trim()
    End Function

    Private Function ConfirmarEnsayoAdicionalGrupo(codIso As String, codUnion As String, codEnd As String, codPort As String,
                                                    estadoPortCod As String, estadoPortVis As String) As (Ok As Boolean, Nota As String)
        ' The dialog's result becomes a tuple: a cancel gives (False, ""), and otherwise (True,
        ' Nota) with the note as the dialog returned it.
        Dim res As PorcentajeEndDlgEnsayoAdicionalGrupo.Resultado =
            PorcentajeEndDlgEnsayoAdicionalGrupo.Mostrar(Me, codIso, codUnion, codEnd, codPort, estadoPortCod, estadoPortVis)
        If res.Cancelado Then Return (False, "")
        Return (True, res.Nota)
    End Function

    Private Function MensajeEndUtRxNoAplica(codEnd As String, row As DataGridViewRow) As String
        ' The technique defaults to "Rx" when the column is missing or its value is blank.
        Dim rxEf As String = "Rx"
        If dgvDetalle.Columns.Contains("end_ut_rx_efectivo") Then
            rxEf = Convert.ToString(row.Cells("end_ut_rx_efectivo").Value, Globalization.CultureInfo.InvariantCulture).Trim()
            If rxEf = "" Then rxEf = "Rx"
        End If
        Dim esTt As Boolean = False
        If dgvDetalle.Columns.Contains("is_tratamiento_termico") Then
            Dim vt = row.Cells("is_tratamiento_termico").Value
            If vt IsNot Nothing AndAlso Not IsDBNull(vt) Then
                esTt = (Convert.ToInt32(vt, Globalization.CultureInfo.InvariantCulture) = 1)
            End If
        End If
        ' For technique PAUT on a heat-treated union, the detail reads "técnica Rx/PAUT: PAUT ·
        ' tratamiento térmico (PWHT / RxATT·RxDTT)".
        Dim detalle As String = "técnica Rx/PAUT: " & rxEf
        If esTt Then detalle &= " · tratamiento térmico (PWHT / RxATT·RxDTT)"
        ' For a PWHT END the whole detail text is replaced, dropping the technique and
        ' heat-treatment parts.
        If PorcentajeEndLiberacionConsultas.EsEndPwht(codEnd) Then
            detalle = "PWHT solo aplica si la especificación exige tratamiento térmico"
        End If
        Return "El END " & codEnd & " no aplica a esta unión (" & detalle & ")." & vbCrLf &
               "Use el END aplicable o cambie la técnica Rx/PAUT con clic derecho."
    End Function

    Private Sub OnDetalleCellMouseDown(sender As Object, e As DataGridViewCellMouseEventArgs)
        ' Only right-clicks on data rows act. A header row (index -1) is ignored, while a
        ' row-header column index of -1 is stored as it is.
        If e.Button = MouseButtons.Right AndAlso e.RowIndex >= 0 Then
            ' The selection is replaced by the clicked row, because the Opening handler reads
            ' SelectedRows(0) to enable and check items.
            dgvDetalle.ClearSelection()
            dgvDetalle.Rows(e.RowIndex).Selected = True
            ' Registro de la celda bajo el cursor antes de abrir el menú.
            _selTextoDetalle?.NotificarClicDerecho(e.RowIndex, e.ColumnIndex)
            _ctxDetalleColIndex = e.ColumnIndex
            _ctxDetalleRowIndex = e.RowIndex
            ' The spool tooltip popup is hidden so it is not left showing over the context menu.
            PorcentajeEndSpoolTooltipPopup.Ocultar()
            ' Mostrar el menú explícitamente aquí (clic derecho directo sobre el grid).
            MostrarContextoDetalleEnClick(dgvDetalle, e)
        End If
    End Sub

    Private Sub OnCopiarTextoDetalle(sender As Object, e As EventArgs)
        ' The message appears only when the helper exists and reports nothing copied. Without a
        ' helper the click does nothing.
        If _selTextoDetalle IsNot Nothing AndAlso Not _selTextoDetalle.CopiarAlPortapapeles() Then
            MessageBox.Show("No hay texto para copiar.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Private Sub OnCopiarFilasDetalle(sender As Object, e As EventArgs)
        ' The message appears only when the helper exists and copies no rows. Without a helper the
        ' click does nothing.
        If _selTextoDetalle IsNot Nothing AndAlso Not _selTextoDetalle.CopiarFilasSeleccionadasAlPortapapeles() Then
            MessageBox.Show("No hay filas seleccionadas para copiar.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Private Sub OnCopiarTodoGridDetalle(sender As Object, e As EventArgs)
        ' The message appears only when the helper exists and finds no visible detail data.
        ' Without a helper the click does nothing.
        If _selTextoDetalle IsNot Nothing AndAlso Not _selTextoDetalle.CopiarGridVisibleAlPortapapeles() Then
            MessageBox.Show("No hay datos visibles en el detalle para copiar.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

End Class
