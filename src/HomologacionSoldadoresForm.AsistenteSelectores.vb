' Drives the welder-homologation wizard: two searchable pickers (welder and WPS) fill the header
' text boxes, guidance labels follow the wizard step, and the "Preparar WPS" tab is built here.
' CargarCatalogosAsistente loads employees and non-deleted WPS rows into the pickers and into
' three id-keyed dictionaries. The selection handlers read those dictionaries to fill the header,
' then refresh the footer through ActualizarPieGuia. SincronizarSelectoresAsistente raises
' _syncAsistenteEnCurso while it selects items in code, so the handlers do not react to those
' changes. ActualizarEstadoWpsHomolog sets btnPrepararWps.Visible, and ActualizarPieGuia reads it,
' so the status should be refreshed before the footer.
Partial Public Class HomologacionSoldadoresForm
    Inherits Form

    ''' <summary>
    ''' Builds the text of an SQL integer literal from a grid cell. An empty or DBNull cell gives
    ''' "NULL", and a cell holding 7 gives "7". A cell whose value cannot be converted to Int32
    ''' makes Convert.ToInt32 throw.
    ''' </summary>
    Private Function SqlIntNullableRow(ByVal row As DataGridViewRow, ByVal col As String) As String
        Dim v As Object = row.Cells(col).Value
        If v Is Nothing OrElse v Is DBNull.Value Then Return "NULL"
        Return Convert.ToInt32(v).ToString()
    End Function

    ''' <summary>
    ''' A WPS must already be chosen in the catalog tab. The dialog is modal, and the catalog is
    ''' refreshed only when it returns OK, so cancelling leaves the grid as it was.
    ''' </summary>
    Private Sub CrearHashDesdeUnion()
        Dim idWps As Integer = ObtenerIdWpsCatalogo()
        If idWps <= 0 Then
            MessageBox.Show("Seleccione un WPS en Preparar WPS.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Using dlg As New HomologacionWpsDesdeUnionForm(_funciones, _authId, _idAsunto, idWps, 0, Nothing, 0, Nothing)
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                RefrescarCatalogoWps()
            End If
        End Using
    End Sub

    Private Sub ActualizarEstadoWpsHomolog()
        If lblResumenWps Is Nothing Then Return
        Dim idWps As Integer = 0
        ' TryParse leaves 0 when the text is blank or not numeric, so both cases count as "no WPS
        ' selected".
        Integer.TryParse(txtIdWpsCab.Text.Trim(), idWps)
        If idWps <= 0 Then
            lblResumenWps.Text = "Ningún WPS seleccionado."
            lblEstadoWpsHomolog.Text = ""
            btnPrepararWps.Visible = False
            Return
        End If
        Dim nombre As String = txtWpsCab.Text.Trim()
        Dim pt As String = txtWpsPortugalCab.Text.Trim()
        lblResumenWps.Text = "WPS " & nombre & If(String.IsNullOrWhiteSpace(pt), "", " / PT " & pt) & "  (id " & idWps.ToString() & ")"

        ' Only the parsed integer goes into the CALL text. The first row must supply num_hash and
        ' aviso_incompleto.
        Dim det As DataTable = _funciones.Consulta_datatable(
            "CALL sp_homolog_wps_detalle(" & idWps.ToString() & ")")
        ' When the detail cannot be read, the prepare button is still offered, so the user has a
        ' way to complete the WPS.
        If det Is Nothing OrElse det.Rows.Count = 0 Then
            lblEstadoWpsHomolog.Text = "No se pudo leer el detalle del WPS."
            btnPrepararWps.Visible = True
            Return
        End If
        Dim numHash As Integer = Convert.ToInt32(det.Rows(0)("num_hash"))
        Dim aviso As String = Convert.ToString(det.Rows(0)("aviso_incompleto"))
        ' Three outcomes. Zero combinations means not ready (orange). A non-blank warning shows
        ' the warning plus the count (orange). Otherwise it is ready (green). The prepare button
        ' is hidden only in the ready case.
        If numHash <= 0 Then
            lblEstadoWpsHomolog.Text = "Aún no está listo: faltan combinaciones."
            lblEstadoWpsHomolog.ForeColor = Color.DarkOrange
            btnPrepararWps.Visible = True
        ElseIf Not String.IsNullOrWhiteSpace(aviso) Then
            lblEstadoWpsHomolog.Text = aviso & "  ·  " & numHash.ToString() & " combinación(es)."
            lblEstadoWpsHomolog.ForeColor = Color.DarkOrange
            btnPrepararWps.Visible = True
        Else
            lblEstadoWpsHomolog.Text = "Listo para homologar · " & numHash.ToString() & " combinación(es)."
            lblEstadoWpsHomolog.ForeColor = Color.DarkGreen
            btnPrepararWps.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Jumps from the wizard to the "Preparar WPS" tab (index 1). It reloads the catalog explicitly
    ''' and focuses Guardar so the user can continue editing there.
    ''' </summary>
    Private Sub IrAPrepararWpsSeleccionado()
        Dim idWps As Integer = 0
        Integer.TryParse(txtIdWpsCab.Text.Trim(), idWps)
        If idWps <= 0 Then
            MessageBox.Show("Seleccione primero un WPS en el asistente.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If tabMain IsNot Nothing Then
            ' Index 1 is the "Preparar WPS" page. This depends on the order in which the pages are
            ' added to tabMain.
            tabMain.SelectedIndex = 1
        End If
        RefrescarCatalogoWps()
        If lblPieWpsCat IsNot Nothing Then
            lblPieWpsCat.Text = "Complete datos y combinaciones; pulse «Generar plantilla» y luego «Volver a Homologar»."
        End If
        If btnGuardarDatosWps IsNot Nothing Then
            btnGuardarDatosWps.Focus()
        End If
    End Sub

    ' Al cambiar de pestaña se refresca lo que muestra la nueva: el pie guía de "Homologar soldador",
    ' el WPS del catálogo en "Preparar WPS" y los paneles del tipo de consulta en "Consultar / probar".
    Private Sub AlTambiarPestaña()
        If tabMain Is Nothing Then Return
        Select Case tabMain.SelectedIndex
            Case 0 : ActualizarPieGuia()
            Case 1 : RefrescarCatalogoWps()
            ' Calls the query-type change handler directly, with the combo as sender, so the
            ' consultation panels match the current combo value.
            Case 2 : ConsultaTipoChanged(cboConsultaTipo, EventArgs.Empty)
        End Select
    End Sub

    Private Sub ActualizarPieGuia()
        ' Does nothing unless the "Homologar soldador" tab (index 0) is showing. If tabMain does
        ' not exist yet, it still runs.
        If tabMain IsNot Nothing AndAlso tabMain.SelectedIndex <> 0 Then Return
        If lblPieHomolog Is Nothing Then Return
        Dim codEmp As Integer = 0
        Integer.TryParse((If(txtCodEmpleadoCab Is Nothing, "", txtCodEmpleadoCab.Text)).Trim(), codEmp)
        Dim idWps As Integer = 0
        Integer.TryParse((If(txtIdWpsCab Is Nothing, "", txtIdWpsCab.Text)).Trim(), idWps)
        ' The step shown is the first one still missing. Employee 0 gives step A whatever the WPS.
        ' Employee 15 with WPS 0 gives step B. Both set gives step C.
        If lblPasoIndicador IsNot Nothing Then
            If codEmp <= 0 Then
                lblPasoIndicador.Text = "Paso A · Soldador"
            ElseIf idWps <= 0 Then
                lblPasoIndicador.Text = "Paso B · WPS"
            Else
                lblPasoIndicador.Text = "Paso C · Fechas y guardar"
            End If
        End If
        If codEmp <= 0 Then
            lblPieHomolog.Text = "Siguiente: elija el soldador (paso A) escribiendo en el buscador."
        ElseIf idWps <= 0 Then
            lblPieHomolog.Text = "Siguiente: elija el WPS (paso B). Si no está listo, aparecerá «Preparar este WPS…»."
        ElseIf btnPrepararWps IsNot Nothing AndAlso btnPrepararWps.Visible Then
            lblPieHomolog.Text = "El WPS no está completo: pulse «Preparar este WPS…» o guarde igual y regenere después."
        Else
            lblPieHomolog.Text = "Siguiente: revise fechas y pulse «Guardar homologación» (se generan las capacidades)."
        End If
    End Sub

    ''' <summary>
    ''' The order matters: CargarCatalogosAsistente returns at once unless both selectors exist, so
    ''' the catalogs are loaded only after both are created and hooked up.
    ''' </summary>
    Private Sub CrearSelectoresAsistente(ByVal tlpAsist As TableLayoutPanel, ByVal filaSoldador As Integer, ByVal filaWps As Integer)
        selSoldadorAsist = New SelectorLista("Soldador", "Escriba nombre o código…", "soldadores", False, 0, True, True)
        selWpsAsist = New SelectorLista("WPS", "Escriba código o nombre…", "WPS", False, 0, True, True)
        AddHandler selSoldadorAsist.SeleccionCambiada, AddressOf SoldadorAsistSeleccionCambiada
        AddHandler selWpsAsist.SeleccionCambiada, AddressOf WpsAsistSeleccionCambiada
        tlpAsist.Controls.Add(selSoldadorAsist.Contenedor, 0, filaSoldador)
        tlpAsist.Controls.Add(selWpsAsist.Contenedor, 0, filaWps)
        CargarCatalogosAsistente()
    End Sub

    Private Sub CargarCatalogosAsistente()
        If selSoldadorAsist Is Nothing OrElse selWpsAsist Is Nothing Then Return

        ' IFNULL turns missing codes and names into empty strings, so Convert.ToString never
        ' receives DBNull. Rows come sorted by full name.
        Dim tEmp As DataTable = _funciones.Consulta_datatable(
            "SELECT e.cod_empleado, IFNULL(e.cod_soldador, '') AS cod_soldador, " &
            "IFNULL(e.cod_soldador_Portugal, '') AS cod_sold_portugal, " &
            "IFNULL(e.nombre_completo, '') AS nombre_empleado " &
            "FROM empleados e ORDER BY e.nombre_completo")
        Dim itemsEmp As New List(Of SelectorLista.Item)
        ' Cleared before refilling so a reload drops entries for employees that no longer exist.
        _asistEmpDetalle.Clear()
        If tEmp IsNot Nothing Then
            For Each r As DataRow In tEmp.Rows
                Dim codEmp As Integer = Convert.ToInt32(r("cod_empleado"))
                Dim nombre As String = Convert.ToString(r("nombre_empleado"))
                Dim codSold As String = Convert.ToString(r("cod_soldador"))
                Dim codPt As String = Convert.ToString(r("cod_sold_portugal"))
                ' Builds the list label. A name N with welder code S12 and employee 40 gives "N ·
                ' S12 (40)". An empty name gives "Empleado 40 (40)". The invariant culture keeps
                ' the digits free of regional formatting.
                Dim nombreMostrar As String = If(String.IsNullOrWhiteSpace(nombre), "Empleado " & codEmp.ToString(System.Globalization.CultureInfo.InvariantCulture), nombre)
                If Not String.IsNullOrWhiteSpace(codSold) Then
                    nombreMostrar &= " · " & codSold
                End If
                nombreMostrar &= " (" & codEmp.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")"
                itemsEmp.Add(New SelectorLista.Item(codEmp, nombreMostrar))
                ' The indexer overwrites rather than failing, so a repeated cod_empleado keeps the
                ' last row's text. This text appears in lblInfoEmpleado when the welder is picked.
                _asistEmpDetalle(codEmp) = "Seleccionado: " & nombre & "  ·  cod. empleado " & codEmp.ToString(System.Globalization.CultureInfo.InvariantCulture) & "  ·  soldador " & codSold &
                    If(String.IsNullOrWhiteSpace(codPt), "", " / PT " & codPt)
            Next
        End If
        selSoldadorAsist.Cargar(itemsEmp)

        ' Skips WPS rows marked deleted (f_eliminar set). TRIM plus NULLIF/IFNULL turns blank or
        ' missing names into "".
        Dim tWps As DataTable = _funciones.Consulta_datatable(
            "SELECT w.id_wps, IFNULL(NULLIF(TRIM(w.procedimiento), ''), '') AS wps, " &
            "IFNULL(NULLIF(TRIM(w.wps_portugal), ''), '') AS wps_portugal " &
            "FROM gstpr_calidad_wps w " &
            "WHERE w.f_eliminar IS NULL " &
            "ORDER BY w.procedimiento, w.wps_portugal, w.id_wps")
        Dim itemsWps As New List(Of SelectorLista.Item)
        _asistWpsNombre.Clear()
        _asistWpsPortugal.Clear()
        If tWps IsNot Nothing Then
            For Each r As DataRow In tWps.Rows
                Dim idWps As Integer = Convert.ToInt32(r("id_wps"))
                Dim nombreWps As String = Convert.ToString(r("wps"))
                Dim nombrePt As String = Convert.ToString(r("wps_portugal"))
                ' A WPS with procedure P-1, id 7 and PT name Q gives "P-1 (id 7) / PT Q". A blank
                ' procedure gives "id 7 (id 7)".
                Dim et As String = If(String.IsNullOrWhiteSpace(nombreWps), "id " & idWps.ToString(System.Globalization.CultureInfo.InvariantCulture), nombreWps)
                et &= " (id " & idWps.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")"
                If Not String.IsNullOrWhiteSpace(nombrePt) Then
                    et &= " / PT " & nombrePt
                End If
                itemsWps.Add(New SelectorLista.Item(idWps, et))
                ' Stores the raw names, not the display label, because WpsAsistSeleccionCambiada
                ' passes them on to RellenarCamposWps.
                _asistWpsNombre(idWps) = nombreWps
                _asistWpsPortugal(idWps) = nombrePt
            Next
        End If
        selWpsAsist.Cargar(itemsWps)
    End Sub

    Private Sub SoldadorAsistSeleccionCambiada(ByVal sender As Object, ByVal e As EventArgs)
        ' Ignores changes made by SincronizarSelectoresAsistente, so setting a picker in code does
        ' not overwrite the header again.
        If _syncAsistenteEnCurso OrElse selSoldadorAsist Is Nothing Then Return
        ' Clearing the picker also clears the employee code, so ActualizarPieGuia drops back to
        ' step A.
        If selSoldadorAsist.Seleccion Is Nothing Then
            txtCodEmpleadoCab.Text = ""
            If lblInfoEmpleado IsNot Nothing Then
                lblInfoEmpleado.Text = "Escriba parte del nombre o código del soldador."
            End If
            ActualizarPieGuia()
            Return
        End If

        Dim codEmp As Integer = selSoldadorAsist.Seleccion.Id
        txtCodEmpleadoCab.Text = codEmp.ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim info As String = Nothing
        ' Uses the detail text from the catalog load when it exists, and falls back to the
        ' picker's own Cod otherwise.
        If _asistEmpDetalle.TryGetValue(codEmp, info) Then
            lblInfoEmpleado.Text = info
        Else
            lblInfoEmpleado.Text = "Seleccionado: " & selSoldadorAsist.Seleccion.Cod
        End If
        ActualizarPieGuia()
    End Sub

    Private Sub WpsAsistSeleccionCambiada(ByVal sender As Object, ByVal e As EventArgs)
        If _syncAsistenteEnCurso OrElse selWpsAsist Is Nothing Then Return
        ' A cleared selection wipes all WPS header fields through LimpiarCamposWps.
        If selWpsAsist.Seleccion Is Nothing Then
            LimpiarCamposWps()
            Return
        End If
        Dim idWps As Integer = selWpsAsist.Seleccion.Id
        Dim nombreWps As String = Nothing
        Dim nombrePt As String = Nothing
        _asistWpsNombre.TryGetValue(idWps, nombreWps)
        _asistWpsPortugal.TryGetValue(idWps, nombrePt)
        ' A WPS with an empty stored name uses the picker's Cod instead. A missing PT name becomes
        ' "", so RellenarCamposWps never gets Nothing for it.
        If String.IsNullOrWhiteSpace(nombreWps) Then nombreWps = selWpsAsist.Seleccion.Cod
        RellenarCamposWps(idWps.ToString(System.Globalization.CultureInfo.InvariantCulture), nombreWps, If(nombrePt, ""))
    End Sub

    ''' <summary>
    ''' Selects the given ids in both pickers without raising the wizard handlers. Any value of 0 or
    ''' less clears that picker.
    ''' </summary>
    Private Sub SincronizarSelectoresAsistente(Optional ByVal codEmpleado As Integer = 0, Optional ByVal idWps As Integer = 0)
        If selSoldadorAsist Is Nothing AndAlso selWpsAsist Is Nothing Then Return
        ' The flag is reset in Finally, so an exception while selecting cannot leave the handlers
        ' muted for good.
        _syncAsistenteEnCurso = True
        Try
            If selSoldadorAsist IsNot Nothing Then
                If codEmpleado > 0 Then
                    selSoldadorAsist.SeleccionarPorId(codEmpleado)
                    Dim info As String = Nothing
                    If _asistEmpDetalle.TryGetValue(codEmpleado, info) Then
                        ' The welder handler is suppressed here, so the info label is updated
                        ' directly when detail text is known.
                        lblInfoEmpleado.Text = info
                    End If
                Else
                    selSoldadorAsist.LimpiarSeleccion()
                End If
            End If
            If selWpsAsist IsNot Nothing Then
                If idWps > 0 Then
                    selWpsAsist.SeleccionarPorId(idWps)
                Else
                    selWpsAsist.LimpiarSeleccion()
                End If
            End If
        Finally
            _syncAsistenteEnCurso = False
        End Try
    End Sub

    Private Sub LimpiarSelectoresAsistente()
        ' The sync suppresses the handlers, so the info prompt has to be restored here by hand.
        SincronizarSelectoresAsistente(0, 0)
        If lblInfoEmpleado IsNot Nothing Then
            lblInfoEmpleado.Text = "Escriba parte del nombre o código del soldador."
        End If
    End Sub

    Private Sub EnfocarSelectorAsistente(ByVal sel As SelectorLista)
        If sel Is Nothing OrElse sel.Contenedor Is Nothing Then Return
        sel.Contenedor.Focus()
        ' Focusing the container alone does not reach its inner control. SelectNextControl moves
        ' forward through tab stops, including nested children, without wrapping, which puts the
        ' caret in the picker's first focusable child.
        sel.Contenedor.SelectNextControl(sel.Contenedor, True, True, True, False)
    End Sub

    Private Function CrearTabCatalogoWps() As TabPage
        Dim pg As New TabPage("Preparar WPS")
        ' Three rows: header strip 42%, combinations 58%, and a fixed 28-pixel footer guide.
        Dim tlp As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .Padding = New Padding(4)}
        tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 42.0F))
        tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 58.0F))
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))
        ' Holds the selected catalog WPS id. It is hidden and skipped by Tab, and is added to the
        ' page itself rather than to the layout grid.
        txtIdWpsCat = CrearTxt("txtIdWpsCat") : txtIdWpsCat.Visible = False : txtIdWpsCat.TabStop = False
        txtWpsCat = CrearTxt("txtWpsCat")
        txtWpsPortugalCat = CrearTxt("txtWpsPortugalCat")
        txtEsp1Cat = CrearTxt("txtEsp1Cat")
        txtEsp2Cat = CrearTxt("txtEsp2Cat")
        txtAporteVarilla = CrearTxt("txtAporteVarilla") : txtAporteVarilla.Visible = False
        txtAporteElectrodo = CrearTxt("txtAporteElectrodo") : txtAporteElectrodo.Visible = False
        chkTodosEspesores = CrearChk("Todos los espesores", 1)
        tlp.Controls.Add(CrearFranjaWpsCabecera(), 0, 0)
        tlp.Controls.Add(CrearFranjaCombinaciones(), 0, 1)
        lblPieWpsCat = CrearPieGuia("Elija un WPS a la izquierda; edite datos al centro. Abajo: combinaciones o desde unión.")
        tlp.Controls.Add(lblPieWpsCat, 0, 2)
        pg.Controls.Add(tlp)
        pg.Controls.Add(txtIdWpsCat)
        ' The catalogs are loaded after every control they fill has been created.
        CargarCatalogosPrepararWps()
        CargarListaWpsCat()
        Return pg
    End Function

    Private Function CrearFranjaWpsCabecera() As Control
        Dim gb As GroupBox = CrearGroupBoxSolvirel("gb_prep_wps", "WPS a preparar")
        ' Three columns: grid 25%, WPS data 35%, and a 40% column filled by an empty panel.
        Dim tlp As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 1, .Padding = New Padding(4)}
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25.0F))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 35.0F))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 40.0F))
        Me.dgvWpsCat = CrearDgv()
        ' Single selection, so WpsCatSelectionChanged always deals with at most one WPS row.
        Me.dgvWpsCat.MultiSelect = False
        AddHandler Me.dgvWpsCat.SelectionChanged, AddressOf WpsCatSelectionChanged
        Dim gbLista As GroupBox = CrearGroupBoxSolvirel("gb_prep_wps_lista", "Catálogo WPS")
        gbLista.Padding = New Padding(4)
        gbLista.Controls.Add(Me.dgvWpsCat)
        tlp.Controls.Add(gbLista, 0, 0)
        Dim gbCat As GroupBox = CrearGroupBoxSolvirel("gb_prep_wps_datos", "Datos del WPS")
        gbCat.Padding = New Padding(6)
        ' Four columns alternate a 70-pixel label with a 50% field. Rows are name, thicknesses,
        ' material pickers (filling the rest) and a 36-pixel button bar.
        Dim tlpCat As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 4, .RowCount = 4, .Padding = New Padding(2)}
        tlpCat.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 70.0F))
        tlpCat.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        tlpCat.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 70.0F))
        tlpCat.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        tlpCat.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))
        tlpCat.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))
        tlpCat.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        tlpCat.RowStyles.Add(New RowStyle(SizeType.Absolute, 36.0F))
        tlpCat.Controls.Add(CrearLabelAsistente("Nombre"), 0, 0)
        tlpCat.Controls.Add(Me.txtWpsCat, 1, 0)
        tlpCat.Controls.Add(CrearLabelAsistente("PT"), 2, 0)
        tlpCat.Controls.Add(Me.txtWpsPortugalCat, 3, 0)
        ' The thickness row spans all four columns and uses its own five-column grid: minimum,
        ' maximum and the "all thicknesses" check box.
        Dim tlpEsp As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 5, .Margin = New Padding(0)}
        tlpEsp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 58.0F))
        tlpEsp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25.0F))
        tlpEsp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 58.0F))
        tlpEsp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25.0F))
        tlpEsp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        tlpEsp.Controls.Add(CrearLabelAsistente("Esp.min"), 0, 0)
        tlpEsp.Controls.Add(Me.txtEsp1Cat, 1, 0)
        tlpEsp.Controls.Add(CrearLabelAsistente("Esp.max"), 2, 0)
        tlpEsp.Controls.Add(Me.txtEsp2Cat, 3, 0)
        tlpEsp.Controls.Add(Me.chkTodosEspesores, 4, 0)
        tlpCat.Controls.Add(tlpEsp, 0, 1)
        tlpCat.SetColumnSpan(tlpEsp, 4)
        Me.selVarilla = New SelectorLista("Varilla", "Escriba parte del material…", "materiales", False, 0, True, True)
        Me.selElectrodo = New SelectorLista("Electrodo", "Escriba parte del material…", "materiales", False, 0, True, True)
        tlpCat.Controls.Add(Me.selVarilla.Contenedor, 0, 2)
        tlpCat.SetColumnSpan(Me.selVarilla.Contenedor, 2)
        tlpCat.Controls.Add(Me.selElectrodo.Contenedor, 2, 2)
        tlpCat.SetColumnSpan(Me.selElectrodo.Contenedor, 2)
        Dim flp As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False}
        Me.btnGuardarDatosWps = CrearBtn("Guardar")
        SolvirelUi.EstiloBotonPrimarioCompacto(Me.btnGuardarDatosWps)
        Me.btnCancelarDatosWps = CrearBtn("Cancelar")
        SolvirelUi.EstiloBotonSecundarioCompacto(Me.btnCancelarDatosWps)
        Dim btnGenerar As Button = CrearBtn("Generar plantilla")
        SolvirelUi.EstiloBotonSecundarioCompacto(btnGenerar)
        Me.btnVolverHomologar = CrearBtn("Volver a Homologar")
        SolvirelUi.EstiloBotonSecundarioCompacto(Me.btnVolverHomologar)
        AddHandler Me.btnGuardarDatosWps.Click, Sub() GuardarDatosWpsInline()
        AddHandler Me.btnCancelarDatosWps.Click, Sub() CancelarDatosWpsInline()
        AddHandler btnGenerar.Click, Sub() GuardarYGenerarPlantillaWps()
        AddHandler Me.btnVolverHomologar.Click, Sub() VolverAHomologarDesdeCatalogo()
        ' All four buttons get the same auto size and right margin so they line up without
        ' wrapping in the flow panel.
        For Each b As Button In {Me.btnGuardarDatosWps, Me.btnCancelarDatosWps, btnGenerar, Me.btnVolverHomologar}
            b.AutoSize = True
            b.Margin = New Padding(0, 2, 6, 2)
            flp.Controls.Add(b)
        Next
        ' The "Generar plantilla" button is stored in the field only after setup, for use by code
        ' outside this method.
        Me.btnGuardarGenerarWps = btnGenerar
        tlpCat.Controls.Add(flp, 0, 3)
        tlpCat.SetColumnSpan(flp, 4)
        gbCat.Controls.Add(tlpCat)
        tlp.Controls.Add(gbCat, 1, 0)
        tlp.Controls.Add(New Panel() With {.Dock = DockStyle.Fill}, 2, 0)
        gb.Controls.Add(tlp)
        Return gb
    End Function

End Class
