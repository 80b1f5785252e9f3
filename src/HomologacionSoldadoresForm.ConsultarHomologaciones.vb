' Builds and drives the "Consultar / probar" tab, and handles form load, splitter sizing and the
' homologation header. One tab offers four query types from a single parameter bar.
' ConsultaTipoChanged shows the matching result panel and inputs, and EjecutarConsultaUnificada
' sends Consultar or Enter to the loader for the selected type. The isometric panel keeps the
' chosen id in the hidden txtIdIsometrico, which the union-to-WPS shortcuts read before opening
' HomologacionWpsDesdeUnionForm. The header logic runs in a cycle: selecting a row in dgvHomolog
' fills the fields, GuardarCabecera inserts when no row is current and updates otherwise, and then
' the list is reloaded and the saved id is reselected.
Partial Public Class HomologacionSoldadoresForm
    Inherits Form

#Region "Pestaña Consultar / probar"

    Private Function CrearTabConsultar() As TabPage
        Dim tab = New TabPage("Consultar / probar")
        Dim host = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Padding = New Padding(6)
        }
        ' Three rows: a 36 px parameter bar, the result area taking all remaining height, and a 30
        ' px guidance footer.
        host.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
        host.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        host.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))

        ' Barra única de parámetros (estilo Solvirel): primera fila del tab
        Dim filtros = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 12,
            .RowCount = 1,
            .Margin = New Padding(0)
        }
        filtros.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 40))
        filtros.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))
        filtros.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 70))
        filtros.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 100))
        filtros.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 70))
        filtros.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 100))
        filtros.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 48))
        filtros.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 100))
        filtros.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 40))
        filtros.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110))
        filtros.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        ' Only columns 0–10 receive controls; this last percent column absorbs spare width so the
        ' fixed-width inputs stay packed to the left.
        filtros.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        cboConsultaTipo = New ComboBox() With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}
        SolvirelUi.EstiloCombo(cboConsultaTipo)
        ' The item order is the index contract shared by ConsultaTipoChanged and
        ' EjecutarConsultaUnificada: 0 employee, 1 union, 2 isometric, 3 test welder; reordering
        ' these strings changes which loader runs.
        cboConsultaTipo.Items.AddRange(New Object() {
            "Por empleado", "Por unión", "Por isométrico", "Probar soldador en unión"})
        ' Set before the handler is attached, so it fires no event; the initial layout comes from
        ' the explicit call near the end of this method.
        cboConsultaTipo.SelectedIndex = 0
        AddHandler cboConsultaTipo.SelectedIndexChanged, AddressOf ConsultaTipoChanged

        lblConsultaClave = CrearLabelAsistente("Empleado")
        txtConsultaClave = CrearTxt("txtConsultaClave")
        lblConsultaEmpleado = CrearLabelAsistente("Empleado")
        txtConsultaEmpleado = CrearTxt("txtConsultaEmpleado")
        lblConsultaFecha = CrearLabelAsistente("Fecha")
        dtpConsultaFecha = CrearDtp("dtpConsultaFecha")
        lblConsultaProceso = CrearLabelAsistente("Proc.")
        cboConsultaProceso = New ComboBox() With {
            .Name = "cboConsultaProceso",
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        SolvirelUi.EstiloCombo(cboConsultaProceso)
        cboConsultaProceso.Items.AddRange(New Object() {"SMAW", "GTAW", "GTAW+SMAW", "Ambos"})
        ' Index 1 makes "GTAW" the default process rather than the first entry.
        cboConsultaProceso.SelectedIndex = 1
        btnConsultar = CrearBtn("Consultar")
        SolvirelUi.EstiloBotonPrimarioCompacto(btnConsultar)

        AddHandler btnConsultar.Click, Sub(a, e) EjecutarConsultaUnificada()
        AddHandler txtConsultaClave.KeyDown,
            Sub(s, ev)
                If ev.KeyCode = Keys.Enter Then
                    ' Suppressing the key press stops the Enter from reaching the text box, so it
                    ' does not ding or insert anything, while the query still runs.
                    ev.SuppressKeyPress = True
                    EjecutarConsultaUnificada()
                End If
            End Sub
        AddHandler txtConsultaEmpleado.KeyDown,
            Sub(s, ev)
                If ev.KeyCode = Keys.Enter Then
                    ev.SuppressKeyPress = True
                    EjecutarConsultaUnificada()
                End If
            End Sub

        filtros.Controls.Add(CrearLabelAsistente("Tipo"), 0, 0)
        filtros.Controls.Add(cboConsultaTipo, 1, 0)
        filtros.Controls.Add(lblConsultaClave, 2, 0)
        filtros.Controls.Add(txtConsultaClave, 3, 0)
        filtros.Controls.Add(lblConsultaEmpleado, 4, 0)
        filtros.Controls.Add(txtConsultaEmpleado, 5, 0)
        filtros.Controls.Add(lblConsultaFecha, 6, 0)
        filtros.Controls.Add(dtpConsultaFecha, 7, 0)
        filtros.Controls.Add(lblConsultaProceso, 8, 0)
        filtros.Controls.Add(cboConsultaProceso, 9, 0)
        filtros.Controls.Add(btnConsultar, 10, 0)

        ' Área de resultados (paneles según tipo)
        Dim pnlMain = New Panel() With {.Dock = DockStyle.Fill}

        ' Four Fill-docked panels share pnlMain; ConsultaTipoChanged keeps exactly one visible,
        ' starting with the employee panel.
        pnlConsultaEmp = New Panel() With {.Dock = DockStyle.Fill, .Visible = True}
        dgvEmpCap = CrearDgv()
        pnlConsultaEmp.Controls.Add(dgvEmpCap)

        pnlConsultaUnion = New Panel() With {.Dock = DockStyle.Fill, .Visible = False}
        Dim splitUnion = New SplitContainer() With {
            .Dock = DockStyle.Fill, .Orientation = Orientation.Vertical, .SplitterDistance = 420}
        Dim gbProc = CrearGroupBoxSolvirel("gb_cons_proc", "WPS / procesos requeridos")
        Dim gbSold = CrearGroupBoxSolvirel("gb_cons_sold", "Soldadores OK")
        dgvUnionProcesos = CrearDgv()
        dgvUnionSoldadores = CrearDgv()
        gbProc.Controls.Add(dgvUnionProcesos)
        gbSold.Controls.Add(dgvUnionSoldadores)
        splitUnion.Panel1.Controls.Add(gbProc)
        splitUnion.Panel2.Controls.Add(gbSold)
        pnlConsultaUnion.Controls.Add(splitUnion)

        pnlConsultaIso = New Panel() With {.Dock = DockStyle.Fill, .Visible = False}
        ' Hidden holder for the selected isometric id; it is written by
        ' IsometricoBuscadorSeleccionado and parsed by the union double-click and the create
        ' button.
        txtIdIsometrico = CrearTxt("txtIdIsometrico")
        txtIdIsometrico.Visible = False
        Dim gbIsoBuscar = New GroupBox() With {.Text = "Buscar isométrico", .Dock = DockStyle.Top, .Height = 88}
        Dim tlpIso = _funciones.cargar_tlp_iso()
        gbIsoBuscar.Controls.Add(tlpIso)
        Dim txtBuscadorIso As TextBox = Nothing
        Dim lstBuscadorIso As ListBox = Nothing
        ' If the search container holds more than one TextBox or ListBox, the last one found is
        ' the one wired.
        For Each c As Control In tlpIso.Controls
            If TypeOf c Is TextBox Then txtBuscadorIso = DirectCast(c, TextBox)
            If TypeOf c Is ListBox Then lstBuscadorIso = DirectCast(c, ListBox)
        Next
        If txtBuscadorIso IsNot Nothing Then AddHandler txtBuscadorIso.Leave, AddressOf IsometricoBuscadorSeleccionado ' Sincronizar al salir del buscador
        If lstBuscadorIso IsNot Nothing Then AddHandler lstBuscadorIso.Leave, AddressOf IsometricoBuscadorSeleccionado
        Dim pnlIsoAcc = New Panel() With {.Dock = DockStyle.Top, .Height = 34, .Padding = New Padding(2)}
        Dim btnCrearDesdeUnion = CrearBtn("Crear combinación desde unión…")
        SolvirelUi.EstiloBotonSecundarioCompacto(btnCrearDesdeUnion)
        btnCrearDesdeUnion.AutoSize = True
        AddHandler btnCrearDesdeUnion.Click, Sub(a, e) CrearHashDesdeUnionIsometrico() ' Botón para crear hash desde unión seleccionada
        pnlIsoAcc.Controls.Add(btnCrearDesdeUnion)
        dgvIsoUniones = CrearDgv()
        AddHandler dgvIsoUniones.CellDoubleClick, AddressOf IsoUnionDobleClick ' Crear hash desde unión con doble clic
        ' WinForms docks from the last-added control backwards, so gbIsoBuscar lands on top,
        ' pnlIsoAcc below it, and the grid, added first, fills what remains.
        pnlConsultaIso.Controls.Add(dgvIsoUniones)
        pnlConsultaIso.Controls.Add(pnlIsoAcc)
        pnlConsultaIso.Controls.Add(gbIsoBuscar)
        pnlConsultaIso.Controls.Add(txtIdIsometrico)

        pnlConsultaProbar = New Panel() With {.Dock = DockStyle.Fill, .Visible = False}
        lblConsultaMsg = New Label() With {
            .Dock = DockStyle.Top, .Height = 26, .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(4, 0, 0, 0), .Font = SolvirelUi.FuenteUi(9.0F, True)}
        dgvProbarResult = CrearDgv()
        ' The grid is added before the Top-docked label for the same reason, so the label stays
        ' above the grid.
        pnlConsultaProbar.Controls.Add(dgvProbarResult)
        pnlConsultaProbar.Controls.Add(lblConsultaMsg)

        pnlMain.Controls.Add(pnlConsultaProbar)
        pnlMain.Controls.Add(pnlConsultaIso)
        pnlMain.Controls.Add(pnlConsultaUnion)
        pnlMain.Controls.Add(pnlConsultaEmp)

        lblPieConsulta = CrearPieGuia("Elija el tipo de consulta, complete los datos y pulse Consultar.")
        host.Controls.Add(filtros, 0, 0)
        host.Controls.Add(pnlMain, 0, 1)
        host.Controls.Add(lblPieConsulta, 0, 2)
        tab.Controls.Add(host)
        ' Applies the visibility and texts for index 0 now that every control exists.
        ConsultaTipoChanged(Nothing, EventArgs.Empty)
        Return tab
    End Function

    Private Sub ConsultaTipoChanged(sender As Object, e As EventArgs)
        If cboConsultaTipo Is Nothing Then Return
        Dim idx = cboConsultaTipo.SelectedIndex
        ' Example: idx 3 shows the union key, employee, date and process inputs; idx 2 hides the
        ' key, date and process so only the isometric search matters.
        Dim emp = (idx = 0), uni = (idx = 1), iso = (idx = 2), prob = (idx = 3)
        If pnlConsultaEmp IsNot Nothing Then pnlConsultaEmp.Visible = emp
        If pnlConsultaUnion IsNot Nothing Then pnlConsultaUnion.Visible = uni
        If pnlConsultaIso IsNot Nothing Then pnlConsultaIso.Visible = iso
        If pnlConsultaProbar IsNot Nothing Then pnlConsultaProbar.Visible = prob
        If lblConsultaClave IsNot Nothing Then lblConsultaClave.Visible = Not iso
        If txtConsultaClave IsNot Nothing Then txtConsultaClave.Visible = Not iso
        If lblConsultaEmpleado IsNot Nothing Then lblConsultaEmpleado.Visible = prob
        If txtConsultaEmpleado IsNot Nothing Then txtConsultaEmpleado.Visible = prob
        If lblConsultaFecha IsNot Nothing Then lblConsultaFecha.Visible = Not iso
        If dtpConsultaFecha IsNot Nothing Then dtpConsultaFecha.Visible = Not iso
        If lblConsultaProceso IsNot Nothing Then lblConsultaProceso.Visible = (uni OrElse prob)
        If cboConsultaProceso IsNot Nothing Then cboConsultaProceso.Visible = (uni OrElse prob)
        ' These branches touch the label, button and footer without null checks, so this part
        ' relies on CrearTabConsultar having built them first.
        If emp Then
            lblConsultaClave.Text = "Empleado"
            btnConsultar.Text = "Consultar"
            lblPieConsulta.Text = "Indique el código de empleado y la fecha; pulse Consultar para ver sus capacidades vigentes."
        ElseIf uni Then
            lblConsultaClave.Text = "id unión"
            btnConsultar.Text = "Consultar"
            lblPieConsulta.Text = "Indique id_unión, fecha y proceso: verá WPS requeridos (izq.) y soldadores OK (dcha.)."
        ElseIf iso Then
            btnConsultar.Text = "Cargar uniones"
            lblPieConsulta.Text = "Busque el isométrico arriba; pulse Cargar uniones o selecciónelo en la lista. Doble clic en una unión → crear combinación en Preparar WPS."
        Else
            lblConsultaClave.Text = "id unión"
            btnConsultar.Text = "Validar"
            lblPieConsulta.Text = "Indique id_unión, empleado, fecha y proceso; Validar comprueba si ese soldador puede soldar la unión."
        End If
    End Sub

    Private Sub EjecutarConsultaUnificada()
        If cboConsultaTipo Is Nothing Then Return
        ' A SelectedIndex of -1 matches no case and does nothing; the union query fills the
        ' processes grid first, then the welders grid.
        Select Case cboConsultaTipo.SelectedIndex
            Case 0 : CargarCapacidadesEmpleado()
            Case 1 : CargarProcesosUnion() : CargarSoldadoresUnion()
            Case 2 : CargarUnionesIsometrico()
            Case 3 : EjecutarProbarUnion()
        End Select
    End Sub

    Private Sub IsometricoBuscadorSeleccionado(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The sender may be either the search TextBox or its ListBox; both share a parent, and the
        ' first TextBox in it holds the text that is turned into an id.
        Dim parent = CType(sender, Control).Parent
        If parent Is Nothing Then Exit Sub
        Dim txt As TextBox = Nothing
        For Each c As Control In parent.Controls
            If TypeOf c Is TextBox Then txt = DirectCast(c, TextBox) : Exit For
        Next
        If txt Is Nothing Then Exit Sub
        Dim s = txt.Text
        ' The search text is converted through _funciones.id_dato into the hidden id box, and the
        ' unions are reloaded from it at once.
        txtIdIsometrico.Text = _funciones.id_dato(s)
        CargarUnionesIsometrico()
    End Sub

    Private Sub IsoUnionDobleClick(sender As Object, e As DataGridViewCellEventArgs)
        ' Clicks on the header row (RowIndex -1) are ignored; the values are read from the current
        ' row.
        If e.RowIndex < 0 OrElse dgvIsoUniones.CurrentRow Is Nothing Then Return
        Dim idUnion = Convert.ToInt32(dgvIsoUniones.CurrentRow.Cells("id_union").Value)
        Dim codUnion = Convert.ToString(dgvIsoUniones.CurrentRow.Cells("cod_union").Value)
        Dim idIso As Integer = 0
        ' An empty or non-numeric box leaves idIso at 0, which later skips the code lookup.
        Integer.TryParse(txtIdIsometrico.Text.Trim(), idIso)
        AbrirCrearHashDesdeUnion(idIso, 0, idUnion, codUnion)
    End Sub

    Private Sub CrearHashDesdeUnionIsometrico()
        Dim idIso As Integer = 0
        Integer.TryParse(txtIdIsometrico.Text.Trim(), idIso)
        ' Passes no union (0 and Nothing), so the dialog opens without a preselected union.
        AbrirCrearHashDesdeUnion(idIso, 0, 0, Nothing)
    End Sub

    Private Sub AbrirCrearHashDesdeUnion(ByVal idIso As Integer, ByVal codIso As String,
                                       ByVal idUnion As Integer, ByVal codUnion As String)
        ' The tab switches before the WPS check, so when no WPS is chosen the user is already on
        ' the tab where one can be picked.
        tabMain.SelectedIndex = 1 ' Ir a pestaña Preparar WPS
        Dim idWps = ObtenerIdWpsCatalogo()
        If idWps <= 0 Then
            MessageBox.Show("Seleccione primero un WPS (asistente Homologar o pestaña Preparar WPS).",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim codIsoStr = ""
        ' With idIso 0 the isometric code is passed on as an empty string.
        If idIso > 0 Then
            codIsoStr = _funciones.Consulta_string(
                "SELECT cod_isometrico FROM gstpr_wm_isometricos WHERE id_isometrico = " & idIso.ToString(), "cod_isometrico")
        End If
        Using f As New HomologacionWpsDesdeUnionForm(_funciones, _authId, _idAsunto, idWps, idIso, codIsoStr,
                                                        idUnion, codUnion)
            ' The WPS catalog is refreshed only when the dialog confirms with OK.
            If f.ShowDialog(Me) = DialogResult.OK Then RefrescarCatalogoWps()
        End Using
    End Sub

#End Region

#Region "Eventos del formulario"

    Private Sub FormLoad(ByVal sender As Object, ByVal e As System.EventArgs)
        dtpFHomolog.Value = Date.Today
        ' Expiry defaults to three years after today, the same offset used for new rows and for
        ' rows with no stored expiry.
        If dtpFCaducidad IsNot Nothing Then dtpFCaducidad.Value = Date.Today.AddYears(3)
        If dtpConsultaFecha IsNot Nothing Then dtpConsultaFecha.Value = Date.Today
        CargarHomologaciones()
        ActualizarPieGuia()
        ' Forced, so the splitter is sized at load even if a resize has already run.
        AjustarSplitHomolog(True)
    End Sub

    Private Sub HomologSplit_SizeChanged(sender As Object, e As EventArgs)
        AjustarSplitHomolog(False)
    End Sub

    Private Sub AjustarSplitHomolog(ByVal forzar As Boolean)
        If _splitHomolog Is Nothing Then Return
        Dim w As Integer = _splitHomolog.Width
        If w < 400 Then Return
        ' After the first successful adjustment, resizes no longer move the splitter; only forced
        ' calls do. Widths under 400 return without setting the flag, so a later, wider resize
        ' still adjusts.
        If _splitHomologAjustado AndAlso Not forzar Then Return
        Try
            ' Minimum sizes are cleared first because SplitterDistance throws when the new value
            ' violates the current minimums.
            _splitHomolog.Panel1MinSize = 0
            _splitHomolog.Panel2MinSize = 0
            Dim sw As Integer = Math.Max(1, _splitHomolog.SplitterWidth)
            Dim izq As Integer = CInt(w * 0.2)
            ' Left pane is 20% of the width, clamped between 140 and w-280-splitter. Example:
            ' w=1000, sw=4 gives 200; w=500 gives 100, raised to 140.
            izq = Math.Max(140, Math.Min(izq, w - 280 - sw))
            _splitHomolog.SplitterDistance = izq
            _splitHomolog.Panel1MinSize = Math.Min(140, izq)
            _splitHomolog.Panel2MinSize = Math.Min(280, w - izq - sw)
            _splitHomologAjustado = True
        Catch
        End Try
    End Sub

    Private Function SqlFecha(ByVal d As DateTimePicker) As String
        ' A picker with a visible, unchecked checkbox means "no date" and becomes SQL NULL.
        If d.ShowCheckBox AndAlso Not d.Checked Then Return "NULL"
        ' An invariant-culture yyyy-MM-dd literal keeps the date format independent of the machine
        ' locale.
        Return "'" & d.Value.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) & "'"
    End Function

    Private Sub CargarHomologaciones()
        Dim sv As Integer = If(chkSoloVigentes.Checked, 1, 0)
        ' Backslashes and single quotes are doubled so the text stays a single string literal; a
        ' blank filter becomes NULL below.
        Dim fil = If(txtFiltroHomolog.Text, "").Trim().Replace("\", "\\").Replace("'", "''")
        Dim filSql = If(String.IsNullOrEmpty(fil), "NULL", "'" & fil & "'")
        Dim s = "CALL sp_homolog_listar(NULL, " & sv.ToString() & ", NULL, " & filSql & ")"
        EnlazarGrid(dgvHomolog, _funciones.Consulta_datatable(s))
    End Sub

    Private Sub HomologSelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If dgvHomolog.CurrentRow Is Nothing Then Return
        Dim row = dgvHomolog.CurrentRow
        Dim idHomolog As Integer = Convert.ToInt32(row.Cells("id_homologacion").Value)
        lblCabeceraId.Text = "Homologación: " & idHomolog.ToString()

        Dim codEmp As Integer = 0
        ' TryParse leaves codEmp at 0 for null or non-numeric cells, which shows as an empty
        ' employee box.
        Integer.TryParse(Convert.ToString(row.Cells("cod_empleado").Value), codEmp)
        txtCodEmpleadoCab.Text = If(codEmp > 0, codEmp.ToString(System.Globalization.CultureInfo.InvariantCulture), "")
        Dim procWps As String = Convert.ToString(row.Cells("wps").Value)
        ' Falls back to procedimiento_wps when the wps column is blank.
        If String.IsNullOrWhiteSpace(procWps) Then procWps = Convert.ToString(row.Cells("procedimiento_wps").Value)
        Dim idWps As Integer = 0
        Integer.TryParse(Convert.ToString(row.Cells("id_wps").Value), idWps)
        RellenarCamposWps(If(idWps > 0, idWps.ToString(System.Globalization.CultureInfo.InvariantCulture), ""),
                          procWps,
                          Convert.ToString(row.Cells("wps_portugal").Value))
        SincronizarSelectoresAsistente(codEmp, idWps)

        If row.Cells("f_homologacion").Value IsNot DBNull.Value Then
            dtpFHomolog.Value = Convert.ToDateTime(row.Cells("f_homologacion").Value)
        End If
        ' The issue date is set first because the fallback expiry is computed from it: issue date
        ' plus three years.
        If row.Cells("f_caducidad").Value IsNot DBNull.Value Then
            dtpFCaducidad.Value = Convert.ToDateTime(row.Cells("f_caducidad").Value)
        Else
            dtpFCaducidad.Value = dtpFHomolog.Value.AddYears(3)
        End If
        chkIsVigenteCab.Checked = (Convert.ToInt32(row.Cells("is_vigente").Value) = 1)

        ActualizarInfoEmpleado(row)
        ' Capacities are reloaded for the selected id, then the capacity editor is resynchronised
        ' to the new grid contents.
        RecargarCapacidades(idHomolog)
        ActualizarPieGuia()
    End Sub

    Private Sub ActualizarInfoEmpleado(ByVal row As DataGridViewRow)
        If row Is Nothing Then
            lblInfoEmpleado.Text = "Escriba parte del nombre o código del soldador."
            Return
        End If
        Dim nom = Convert.ToString(row.Cells("nombre_empleado").Value)
        Dim cod = Convert.ToString(row.Cells("cod_soldador").Value)
        Dim pt = Convert.ToString(row.Cells("cod_sold_portugal").Value)
        lblInfoEmpleado.Text = String.Format("Seleccionado: {0}  ·  cod. empleado {1}  ·  soldador {2}{3}",
            nom, Convert.ToString(row.Cells("cod_empleado").Value), cod,
            If(String.IsNullOrWhiteSpace(pt), "", " / PT " & pt))
    End Sub

    Private Sub RecargarCapacidades(ByVal idHomolog As Integer)
        If dgvCapacidades Is Nothing Then Return
        Dim s = "CALL sp_homolog_capacidades_listar(" & idHomolog.ToString() & ")"
        EnlazarGrid(dgvCapacidades, _funciones.Consulta_datatable(s))
        SincronizarFormularioCapacidadTrasCarga()
    End Sub

    Private Sub NuevaHomologacion()
        ' Primero sin fila actual ni selección: así la selección vacía no recarga la homologación que
        ' estaba en pantalla sobre los campos que se limpian abajo, y GuardarCabecera inserta.
        dgvHomolog.CurrentCell = Nothing
        dgvHomolog.ClearSelection()
        lblCabeceraId.Text = "Homologación: (nueva)"
        txtCodEmpleadoCab.ResetText()
        LimpiarCamposWps()
        LimpiarSelectoresAsistente()
        dtpFHomolog.Value = Date.Today
        dtpFCaducidad.Value = Date.Today.AddYears(3)
        chkIsVigenteCab.Checked = True
        If lblResumenWps IsNot Nothing Then lblResumenWps.Text = "Ningún WPS seleccionado."
        If lblEstadoWpsHomolog IsNot Nothing Then lblEstadoWpsHomolog.Text = ""
        If btnPrepararWps IsNot Nothing Then btnPrepararWps.Visible = False
        If dgvCapacidades IsNot Nothing Then dgvCapacidades.DataSource = Nothing
        LimpiarFormularioCapacidad()
        EnfocarSelectorAsistente(selSoldadorAsist)
        ActualizarPieGuia()
    End Sub

    Private Function ObtenerIdHomologSeleccionado() As Integer
        ' Zero means no current row; GuardarCabecera treats that as "create new".
        If dgvHomolog.CurrentRow Is Nothing Then Return 0
        Return Convert.ToInt32(dgvHomolog.CurrentRow.Cells("id_homologacion").Value)
    End Function

    Private Sub GuardarCabecera()
        Dim codEmp As Integer = 0, idWps As Integer = 0
        If Not Integer.TryParse(txtCodEmpleadoCab.Text.Trim(), codEmp) OrElse codEmp <= 0 Then
            If lblPieHomolog IsNot Nothing Then lblPieHomolog.Text = "Falta el soldador: elíjalo en el paso A."
            MessageBox.Show("Seleccione un soldador en el paso A.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            EnfocarSelectorAsistente(selSoldadorAsist)
            Return
        End If

        ' Without a numeric id, the typed procedure name is resolved first, then the Portugal
        ' code; the id box is read again afterwards, so a resolution only counts if it filled
        ' txtIdWpsCab.
        If Not Integer.TryParse(txtIdWpsCab.Text.Trim(), idWps) OrElse idWps <= 0 Then
            If txtWpsCab.Text.Trim().Length > 0 Then
                ResolverWps("PROCEDIMIENTO", txtWpsCab.Text.Trim(), True)
            ElseIf txtWpsPortugalCab.Text.Trim().Length > 0 Then
                ResolverWps("PORTUGAL", txtWpsPortugalCab.Text.Trim(), True)
            End If
            Integer.TryParse(txtIdWpsCab.Text.Trim(), idWps)
        End If
        If idWps <= 0 Then
            If lblPieHomolog IsNot Nothing Then lblPieHomolog.Text = "Falta el WPS: elíjalo en el paso B."
            MessageBox.Show("Seleccione un WPS en el paso B.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            EnfocarSelectorAsistente(selWpsAsist)
            Return
        End If


        Dim fd = "'" & dtpFHomolog.Value.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) & "'"
        Dim idHomolog As Integer = ObtenerIdHomologSeleccionado()
        ' Captured before idHomolog is replaced by the insert result, so the footer message can
        ' tell a create from an update.
        Dim creando As Boolean = (idHomolog <= 0)
        If idHomolog <= 0 Then
            Dim ins = "INSERT INTO DodoM_HomologacionSoldadores (cod_empleado, id_wps, f_homologacion, e_crear, f_crear) " &
                      "VALUES (" & codEmp & ", " & idWps.ToString() & ", " & fd & ", " & _authId & ", NOW())"
            ' The return value is taken as the new row id; zero or negative means the insert
            ' failed.
            idHomolog = _funciones.ejecutar_insert(ins)
            If idHomolog <= 0 Then
                MessageBox.Show("No se pudo crear la homologación.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If
            ' Capacidad automática por defecto
            RegenerarCapacidadesInterno(idHomolog, idWps)
        Else
            Dim up = "UPDATE DodoM_HomologacionSoldadores SET cod_empleado = " & codEmp & ", id_wps = " & idWps.ToString() &
                     ", f_homologacion = " & fd & " WHERE id_homologacion = " & idHomolog & " AND f_eliminar IS NULL"
            _funciones.ejecutar_update(up)
        End If
        CargarHomologaciones()
        ' After the reload, the saved row is reselected by id; if the active filter hides it,
        ' nothing is selected.
        SeleccionarHomologacionEnGrid(idHomolog)
        If lblPieHomolog IsNot Nothing Then
            lblPieHomolog.Text = If(creando,
                "Homologación creada. Revise las capacidades a la derecha; si faltan, use «Regenerar» o «Preparar este WPS».",
                "Homologación guardada. Capacidades a la derecha.")
        End If
    End Sub

    Private Sub SeleccionarHomologacionEnGrid(ByVal idHomolog As Integer)
        If dgvHomolog Is Nothing OrElse idHomolog <= 0 Then Return
        For Each r As DataGridViewRow In dgvHomolog.Rows
            ' The placeholder new row is skipped, and only the first matching row is selected.
            If Not r.IsNewRow AndAlso Convert.ToInt32(r.Cells("id_homologacion").Value) = idHomolog Then
                r.Selected = True : dgvHomolog.CurrentCell = r.Cells(0) : Exit For
            End If
        Next
    End Sub

    Private Sub RegenerarCapacidades()
        Dim idHom As Integer = ObtenerIdHomologSeleccionado()
        Dim idWps As Integer = 0
        ' Needs both a current homologation and a positive WPS id in the header box.
        If idHom <= 0 OrElse Not Integer.TryParse(txtIdWpsCab.Text.Trim(), idWps) OrElse idWps <= 0 Then
            MessageBox.Show("Seleccione homologacion con id_wps.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        RegenerarCapacidadesInterno(idHom, idWps)
        ' Re-runs the selection handler with no sender to refresh the header and the capacities
        ' grid from the current row.
        HomologSelectionChanged(Nothing, EventArgs.Empty)
    End Sub

#End Region

End Class
