' Shows a modal dialog where the user either picks an open batch (remesa) or creates a new one,
' then returns the chosen id and code in a Resultado. Mostrar reads the caller's ContextoRemesa
' and loads open batches, laboratories and END windows up front. It then builds a two-column
' TableLayoutPanel and wires lambdas that share captured locals: idEndSel, tecnicaRx, itemsRemesa,
' updRemesaCombo and idRemesaPorDefecto. The Accept handler validates the input and either saves
' inspectors on an existing batch or creates a new batch. It sets DialogResult OK only after that
' succeeds, and every other way of closing yields Cancelado = True.
Imports MySqlConnector

''' <summary>
''' Diálogo unificado END: selección temprana de END, laboratorio y técnico (Rx / PAUT).
''' </summary>
Public NotInheritable Class PorcentajeEndDlgRemesa

    ''' <summary>
    ''' Inputs supplied by the caller. IdEnd and UbicacionFs filter the batch list and feed the name
    ''' and create calls. PermitirElegirEnd adds the END and technique rows, and CodEmpleadoTecnico
    ''' or NombreTecnico preset the technician search.
    ''' </summary>
    Public NotInheritable Class ContextoRemesa
        Public Property ZonaCfg As PorcentajeEndAsuntoConsultas.ZonaTecnicoEnd
        Public Property IdEnd As Integer
        Public Property CodEnd As String = ""
        Public Property TecnicaRx As String = ""
        Public Property UbicacionFs As String = ""
        Public Property NombreTecnico As String = ""
        Public Property CodEmpleadoTecnico As Integer
        Public Property PermitirElegirEnd As Boolean
    End Class

    ''' <summary>
    ''' Cancelado starts True and is set False only inside the Accept handler after a successful
    ''' save or create, so callers should test it before reading IdRemesa or CodRemesa.
    ''' </summary>
    Public NotInheritable Class Resultado
        Public Property Cancelado As Boolean = True
        Public Property IdRemesa As Integer
        Public Property CodRemesa As String = ""
    End Class

    ''' <summary>
    ''' idRemesaPreseleccionada greater than 0 selects that batch on open and is reselected whenever
    ''' the list is rebuilt. A value of 0 or less shows the "(seleccionar remesa)" placeholder
    ''' instead.
    ''' </summary>
    Public Shared Function Mostrar(owner As Form, idAsunto As Integer, funciones As Funciones,
                                   ctx As ContextoRemesa,
                                   idRemesaPreseleccionada As Integer) As Resultado

        Dim resultadoDlg As New Resultado()
        ' A Nothing context is replaced by an empty one, so later reads need no null checks. In
        ' that case IdEnd is 0, PermitirElegirEnd is False and no technician is preset.
        ctx = If(ctx, New ContextoRemesa())

        Dim cfgEnd As PorcentajeEndAsuntoConsultas.ZonaTecnicoEnd = ctx.ZonaCfg
        Dim idEndSel As Integer = ctx.IdEnd
        Dim permitirEnd As Boolean = ctx.PermitirElegirEnd
        ' Two extra rows hold the END and Técnica combos. This value grows the dialog height by 64
        ' px, raises RowCount and pushes the new-batch rows down; for example, True gives a height
        ' of 720 + 64 = 784 and 14 rows.
        Dim filaExtraEnd As Integer = If(permitirEnd, 2, 0)
        ' This captured value is overwritten by dlg_sincronizarTecEnd when END choice is allowed,
        ' and it feeds both name generation and CrearRemesaEnd.
        Dim tecnicaRx As String = If(ctx.TecnicaRx, "").Trim()
        Dim ubicacionFs As String = PorcentajeEndMarcajeAcciones.NormalizarUbicacionFs(ctx.UbicacionFs)

        ' The same filtered query (asunto, END id, location) runs again in recalcularRemesas
        ' whenever the END combo changes idEndSel.
        Dim dtRemesas As DataTable = PorcentajeEndMarcajeAcciones.CargarRemesasAbiertasFiltradas(idAsunto, "", funciones, idEndSel, ubicacionFs)
        Dim dtLabs As DataTable = PorcentajeEndAsuntoConsultas.CargarLaboratoriosEnd()
        Dim dtVentanasEnd As DataTable = PorcentajeEndAsuntoConsultas.CargarVentanasEnd()
        Dim fechaRemesa As Date = Date.Today
        Dim nombreDefault As String = If(ctx.NombreTecnico, "").Trim()
        ' The technician name falls back from the context to the zone configuration, and is used
        ' below only when neither source gives an employee code.
        If nombreDefault.Length = 0 AndAlso cfgEnd IsNot Nothing Then nombreDefault = (If(cfgEnd.NombreTecnico, "")).Trim()
        Dim codLabDefault As String = If(cfgEnd?.Laboratorio, "").Trim()
        Dim idLabSel As Integer = If(cfgEnd?.IdLaboratorio, 0)
        ' Only the first tuple item, the window id, is used; 0 leaves the window combo on its
        ' default item.
        Dim idVentanaSel As Integer = PorcentajeEndAsuntoConsultas.ResolverVentanaEndManana().Item1

        Using dlg As New Form()
            dlg.Text = "Remesa END"
            dlg.FormBorderStyle = FormBorderStyle.FixedDialog
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.MinimizeBox = False
            dlg.MaximizeBox = False
            dlg.Width = 560
            ' The base height fits 12 rows; each extra END row adds 32 px.
            dlg.Height = 720 + filaExtraEnd * 32
            If owner IsNot Nothing Then dlg.Owner = owner

            Dim layout As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 2,
                .RowCount = 12 + filaExtraEnd,
                .Padding = New Padding(10)
            }
            layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110))
            layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            ' Every row starts at 30 px. Two of them are later replaced with taller styles, 88 px
            ' for the technician search and 168 px for the inspector panel.
            For fila As Integer = 0 To 11 + filaExtraEnd
                layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
            Next

            Dim lblAviso As New Label() With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}
            Dim sufijoEnd As String = ""
            ' CodEnd falls back to the numeric id only when it is Nothing; an empty string is kept
            ' as-is.
            If idEndSel > 0 Then sufijoEnd &= " · END: " & (If(ctx.CodEnd, idEndSel.ToString(Globalization.CultureInfo.InvariantCulture)))
            ' "F" is shown as Campo and any other non-empty value as Taller.
            If ubicacionFs <> "" Then sufijoEnd &= " · " & If(ubicacionFs = "F", "Campo", "Taller")

            ' The area and technician details appear only when the zone config exists and has a
            ' positive IdContratoUnidad; the lab part is omitted when Laboratorio is blank.
            If cfgEnd IsNot Nothing AndAlso cfgEnd.IdContratoUnidad > 0 Then
                lblAviso.Text = $"Área: {cfgEnd.CodUnidad} · Técnico: {cfgEnd.NombreTecnico}{If(String.IsNullOrWhiteSpace(cfgEnd.Laboratorio), "", $" · Lab: {cfgEnd.Laboratorio}")}{sufijoEnd}"
            Else
                lblAviso.Text = $"Sin técnico configurado para el área.{sufijoEnd}"
            End If
            layout.Controls.Add(lblAviso, 0, 0)
            layout.SetColumnSpan(lblAviso, 2)

            ' The location warning appears only when no location is set and END choice is off.
            ' filaBase then shifts every following row down by one, because the warning takes row
            ' 1.
            Dim avisoUbicacionVisible As Boolean = (ubicacionFs = "") AndAlso Not permitirEnd
            If avisoUbicacionVisible Then
                Dim lblFs As New Label() With {
                    .Dock = DockStyle.Fill,
                    .ForeColor = Color.DarkOrange,
                    .Text = "Seleccione Campo o Taller en el filtro superior para ubicación F/S en el nombre.",
                    .TextAlign = ContentAlignment.MiddleLeft
                }
                layout.Controls.Add(lblFs, 0, 1)
                layout.SetColumnSpan(lblFs, 2)
            End If
            Dim filaBase As Integer = If(avisoUbicacionVisible, 2, 1)

            Dim rbExistente As New RadioButton() With {
                .Text = "Usar remesa existente",
                .Checked = True,
                .AutoSize = True,
                .Dock = DockStyle.Fill
            }
            Dim rbNueva As New RadioButton() With {
                .Text = "Crear remesa nueva",
                .AutoSize = True,
                .Dock = DockStyle.Fill
            }
            layout.Controls.Add(rbExistente, 0, filaBase)
            layout.SetColumnSpan(rbExistente, 2)
            layout.Controls.Add(rbNueva, 0, filaBase + 1)
            layout.SetColumnSpan(rbNueva, 2)

            ' updRemesaCombo is raised to True around programmatic text changes. Because the
            ' TextChanged lambda captures the variable, Filtrar receives True during those changes
            ' and False during user typing.
            Dim itemsRemesa As New List(Of String)()
            Dim updRemesaCombo As Boolean = False
            If dtRemesas IsNot Nothing Then
                For Each fila As DataRow In dtRemesas.Rows
                    ' Each row supplies the "id" and "cod" columns; FormatoItem turns them into
                    ' the display strings that IdDesdeTexto later reads back.
                    Dim idRem As Integer = Convert.ToInt32(fila("id"), Globalization.CultureInfo.InvariantCulture)
                    Dim codRem As String = Convert.ToString(fila("cod"), Globalization.CultureInfo.InvariantCulture)
                    itemsRemesa.Add(PorcentajeEndComboBusqueda.FormatoItem(idRem, codRem))
                Next
            End If
            Dim cmbRemesa As New ComboBox() With {.Dock = DockStyle.Fill}
            PorcentajeEndComboBusqueda.ConfigurarEditable(cmbRemesa, 0)
            PorcentajeEndComboBusqueda.Restablecer(cmbRemesa, itemsRemesa, "(seleccionar remesa)", updRemesaCombo)
            PorcentajeEndComboBusqueda.AjustarAnchoDesplegable(cmbRemesa, itemsRemesa, "(seleccionar remesa)")
            ' A preselected id is chosen through SeleccionarPorId. Otherwise the placeholder text
            ' is set and index 0 selected while the flag is raised.
            If idRemesaPreseleccionada > 0 Then
                PorcentajeEndComboBusqueda.SeleccionarPorId(cmbRemesa, itemsRemesa, "(seleccionar remesa)", idRemesaPreseleccionada, funciones, updRemesaCombo)
            Else
                updRemesaCombo = True
                Try
                    cmbRemesa.Text = "(seleccionar remesa)"
                    If cmbRemesa.Items.Count > 0 Then cmbRemesa.SelectedIndex = 0
                Finally
                    updRemesaCombo = False
                End Try
            End If
            AddHandler cmbRemesa.TextChanged, Sub(s, ev)
                                                  PorcentajeEndComboBusqueda.Filtrar(cmbRemesa, itemsRemesa, "(seleccionar remesa)", updRemesaCombo)
                                              End Sub
            ' Starts as the preselection and is replaced by the new batch id after a create, so
            ' recalcularRemesas reselects that batch.
            Dim idRemesaPorDefecto As Integer = If(idRemesaPreseleccionada > 0, idRemesaPreseleccionada, 0)

            ' Clears and refills the same itemsRemesa list that the TextChanged filter uses,
            ' querying with the current idEndSel. It then restores the default selection exactly
            ' as the initial load does.
            Dim recalcularRemesas As Action =
                Sub()
                    Call itemsRemesa.Clear()
                    Dim dt As DataTable = PorcentajeEndMarcajeAcciones.CargarRemesasAbiertasFiltradas(idAsunto, "", funciones, idEndSel, ubicacionFs)
                    If dt IsNot Nothing Then
                        For Each fila As DataRow In dt.Rows
                            Dim idRem As Integer = Convert.ToInt32(fila("id"), Globalization.CultureInfo.InvariantCulture)
                            Dim codRem As String = Convert.ToString(fila("cod"), Globalization.CultureInfo.InvariantCulture)
                            Call itemsRemesa.Add(PorcentajeEndComboBusqueda.FormatoItem(idRem, codRem))
                        Next
                    End If
                    Call PorcentajeEndComboBusqueda.Restablecer(cmbRemesa, itemsRemesa, "(seleccionar remesa)", updRemesaCombo)
                    Call PorcentajeEndComboBusqueda.AjustarAnchoDesplegable(cmbRemesa, itemsRemesa, "(seleccionar remesa)")
                    If idRemesaPorDefecto > 0 Then
                        Call PorcentajeEndComboBusqueda.SeleccionarPorId(cmbRemesa, itemsRemesa, "(seleccionar remesa)", idRemesaPorDefecto, funciones, updRemesaCombo)
                    Else
                        updRemesaCombo = True
                        Try
                            cmbRemesa.Text = "(seleccionar remesa)"
                            If cmbRemesa.Items.Count > 0 Then cmbRemesa.SelectedIndex = 0
                        Finally
                            updRemesaCombo = False
                        End Try
                    End If
                End Sub

            ' The existing-batch combo sits two rows below filaBase; when END choice is on, the
            ' END and Técnica rows follow it directly.
            Dim filaExisteRemesa As Integer = filaBase + 2
            layout.Controls.Add(New Label() With {.Text = "Remesa", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, filaExisteRemesa)
            layout.Controls.Add(cmbRemesa, 1, filaExisteRemesa)

            Dim cboEndModal As ComboBox = Nothing
            Dim cboTecnicaModal As ComboBox = Nothing
            If permitirEnd Then
                cboEndModal = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
                ' END codes are ordered by the numeric value of orden, then by code.
                funciones.cargar_combobox2(cboEndModal, funciones.Consulta_datatable("SELECT id_end AS id, cod_end AS cod FROM gstpr_wm_end ORDER BY CAST(orden AS UNSIGNED), cod_end"), "cod", "id")
                ' The END combo is preselected with the context END only when an id was given.
                If idEndSel > 0 Then cboEndModal.SelectedValue = idEndSel

                cboTecnicaModal = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
                cboTecnicaModal.Items.Add("Rx")
                cboTecnicaModal.Items.Add("PAUT")
                ' PAUT is preselected only when the context technique is recognised as PAUT; any
                ' other value, including empty, selects Rx.
                cboTecnicaModal.SelectedItem = If(PorcentajeEndTecnicaRx.EsTecnicaPaut(tecnicaRx), "PAUT", "Rx")

                layout.Controls.Add(New Label() With {.Text = "END", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, filaExisteRemesa + 1)
                layout.Controls.Add(cboEndModal, 1, filaExisteRemesa + 1)
                layout.Controls.Add(New Label() With {.Text = "Técnica", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, filaExisteRemesa + 2)
                layout.Controls.Add(cboTecnicaModal, 1, filaExisteRemesa + 2)
            End If

            Dim txtNombre As New TextBox() With {.Text = "", .Dock = DockStyle.Fill}
            Dim dtpFecha As New DateTimePicker() With {
                .Value = fechaRemesa,
                .Format = DateTimePickerFormat.Short,
                .Dock = DockStyle.Fill
            }
            ' The employee catalog and the trimmed auth id configure the technician search. The
            ' same auth id is also passed to the inspector panel and to the inspector save.
            Dim dtEmpNva As List(Of String) = PorcentajeEndAsuntoConsultas.CargarCatalogoEmpleadosTecnicoEnd()
            Dim authDlg As String = (If(funciones?._auth_id, "")).Trim()
            Dim busTec As EmpleadoBuscadorEndUi.ControlBuscador = EmpleadoBuscadorEndUi.Crear(funciones, dtEmpNva, authDlg, dlg, True)
            ' The technician preset prefers the context employee code, then the zone config
            ' employee code, and finally a text search by the default name.
            If ctx.CodEmpleadoTecnico > 0 Then
                busTec.EstablecerPorCodigo(ctx.CodEmpleadoTecnico)
            ElseIf cfgEnd IsNot Nothing AndAlso cfgEnd.CodEmpleado.HasValue AndAlso cfgEnd.CodEmpleado.Value > 0 Then
                busTec.EstablecerPorCodigo(cfgEnd.CodEmpleado.Value)
            ElseIf nombreDefault.Length > 0 Then
                busTec.EstablecerPorTexto(nombreDefault)
            End If

            Dim cmbLaboratorio As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
            Dim cmbVentana As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}

            funciones.cargar_combobox2(cmbLaboratorio, dtLabs, "cod", "id")
            funciones.cargar_combobox2(cmbVentana, dtVentanasEnd, "cod", "id")
            ' Labs and windows are preselected only for positive ids; otherwise the combos keep
            ' whatever cargar_combobox2 leaves selected.
            If idLabSel > 0 Then cmbLaboratorio.SelectedValue = idLabSel
            If idVentanaSel > 0 Then cmbVentana.SelectedValue = idVentanaSel

            ' As an example, with no warning and END choice on, filaBase is 1, filaExisteRemesa is
            ' 3 and filaNuevaRemesa is 3 + 1 + 2 = 6. The Accept/Cancel row then lands at 6 + 7 =
            ' 13, which is the last of the 14 rows.
            Dim filaNuevaRemesa As Integer = filaExisteRemesa + 1 + filaExtraEnd
            ' The taller style is applied only when that row index exists in RowStyles.
            If filaNuevaRemesa + 2 < layout.RowStyles.Count Then
                layout.RowStyles(filaNuevaRemesa + 2) = New RowStyle(SizeType.Absolute, 88)
            End If
            layout.Controls.Add(New Label() With {.Text = "Nombre", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, filaNuevaRemesa)
            layout.Controls.Add(txtNombre, 1, filaNuevaRemesa)
            layout.Controls.Add(New Label() With {.Text = "Fecha remesa", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, filaNuevaRemesa + 1)
            layout.Controls.Add(dtpFecha, 1, filaNuevaRemesa + 1)
            layout.Controls.Add(New Label() With {.Text = "Técnico", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.TopLeft, .Padding = New Padding(0, 4, 0, 0)}, 0, filaNuevaRemesa + 2)
            layout.Controls.Add(busTec.Panel, 1, filaNuevaRemesa + 2)
            layout.Controls.Add(New Label() With {.Text = "Ventana", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, filaNuevaRemesa + 3)
            layout.Controls.Add(cmbVentana, 1, filaNuevaRemesa + 3)
            layout.Controls.Add(New Label() With {.Text = "Laboratorio", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, filaNuevaRemesa + 4)
            layout.Controls.Add(cmbLaboratorio, 1, filaNuevaRemesa + 4)

            Dim panelInspectores As PorcentajeEndRemesaInspectores.PanelUi = PorcentajeEndRemesaInspectores.PanelUi.Crear(dlg, authDlg)
            If filaNuevaRemesa + 5 < layout.RowStyles.Count Then
                layout.RowStyles(filaNuevaRemesa + 5) = New RowStyle(SizeType.Absolute, 168)
            End If
            layout.Controls.Add(New Label() With {.Text = "Inspectores lab", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.TopLeft, .Padding = New Padding(0, 4, 0, 0)}, 0, filaNuevaRemesa + 5)
            layout.Controls.Add(panelInspectores.Panel, 1, filaNuevaRemesa + 5)
            ' Initially lists the inspectors of the configured lab, with nothing preselected.
            panelInspectores.CargarParaLaboratorio(idLabSel, Nothing)

            Dim chkRemesaGeneral As New CheckBox() With {
                .Text = "Remesa general (nombre libre; inspector opcional; sin lab no cuenta como enviada)",
                .AutoSize = True,
                .Dock = DockStyle.Fill
            }
            layout.Controls.Add(chkRemesaGeneral, 0, filaNuevaRemesa + 6)
            layout.SetColumnSpan(chkRemesaGeneral, 2)

            Dim pnlBtnsAt As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(0, 6, 0, 0)}
            ' DialogResult None keeps the dialog open on Accept until the handler has validated
            ' and saved; Cancel closes it with Cancel.
            Dim btnAceptarAt As New Button() With {.Text = "Aceptar", .Width = 90, .DialogResult = System.Windows.Forms.DialogResult.None}
            Dim btnCancelarAt As New Button() With {.Text = "Cancelar", .Width = 90, .DialogResult = System.Windows.Forms.DialogResult.Cancel}
            pnlBtnsAt.Controls.Add(btnAceptarAt)
            pnlBtnsAt.Controls.Add(btnCancelarAt)
            layout.Controls.Add(pnlBtnsAt, 0, filaNuevaRemesa + 7)
            layout.SetColumnSpan(pnlBtnsAt, 2)

            ' Returns the selected lab id, or 0 when nothing or DBNull is selected.
            Dim dlg_IdLabSel As New Func(Of Integer)(
                Function()
                    If cmbLaboratorio.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cmbLaboratorio.SelectedValue) Then
                        Return Convert.ToInt32(cmbLaboratorio.SelectedValue, Globalization.CultureInfo.InvariantCulture)
                    End If
                    Return 0
                End Function)

            ' When the combo text resolves to a batch, loads that batch's lab and preselects its
            ' saved inspectors. When it does not resolve, loads the currently selected lab with
            ' nothing preselected.
            Dim dlg_refrescarInspectoresLab As Action =
                Sub()
                    Dim idRemDlg As Integer = PorcentajeEndComboBusqueda.IdDesdeTexto(cmbRemesa, funciones, "(seleccionar remesa)")
                    If idRemDlg <= 0 Then
                        panelInspectores.CargarParaLaboratorio(dlg_IdLabSel.Invoke(), Nothing)
                        Return
                    End If
                    Dim datos As PorcentajeEndMarcajeAcciones.DatosRemesaEdicion = PorcentajeEndMarcajeAcciones.CargarDatosRemesaParaEdicion(funciones, idRemDlg)
                    If datos.IdLaboratorio > 0 Then
                        Try
                            ' Setting the lab raises cmbLaboratorio.SelectedIndexChanged, but that
                            ' handler acts only in new mode. The empty Catch keeps a lab id
                            ' missing from the combo from aborting the refresh.
                            cmbLaboratorio.SelectedValue = datos.IdLaboratorio
                        Catch
                        End Try
                    End If
                    ' A batch without a lab falls back to the lab currently selected in the combo.
                    panelInspectores.CargarParaLaboratorio(If(datos.IdLaboratorio > 0, datos.IdLaboratorio, dlg_IdLabSel.Invoke()), PorcentajeEndRemesaInspectores.IdsInspectoresDeRemesa(idRemDlg))
                End Sub

            ' Without the END combo this returns the context code; with it, it returns the
            ' selected row's "cod", or "" when nothing is selected.
            Dim dlg_codEndSel As New Func(Of String)(
                Function()
                    If cboEndModal Is Nothing Then Return If(ctx.CodEnd, "").Trim()
                    Dim ddl As DataRowView = TryCast(cboEndModal.SelectedItem, DataRowView)
                    If ddl Is Nothing Then Return ""
                    Return Convert.ToString(ddl("cod"), Globalization.CultureInfo.InvariantCulture).Trim()
                End Function)

            ' Updates the captured idEndSel from the combo, keeping the old value when there is no
            ' selection, and enables the technique combo only for Rx-family END codes. tecnicaRx
            ' becomes "PAUT" only when enabled and PAUT is chosen; for example, a non-Rx END
            ' forces "". Without the END combo, the context technique is left untouched.
            Dim dlg_sincronizarTecEnd As Action =
                Sub()
                    If cboEndModal Is Nothing Then Return
                    If cboEndModal.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cboEndModal.SelectedValue) Then
                        idEndSel = Convert.ToInt32(cboEndModal.SelectedValue, Globalization.CultureInfo.InvariantCulture)
                    End If
                    Dim isPaut As Boolean = PorcentajeEndLiberacionConsultas.EsEndFamiliaRxPublico(dlg_codEndSel())
                    cboTecnicaModal.Enabled = isPaut
                    tecnicaRx = If(isPaut AndAlso PorcentajeEndTecnicaRx.EsTecnicaPaut(Convert.ToString(cboTecnicaModal.SelectedItem, Globalization.CultureInfo.InvariantCulture)), "PAUT", "")
                End Sub

            ' Skipped for general batches so a hand-typed name survives. Otherwise the name is
            ' rebuilt from the asunto, END, lab, date, location and technique.
            Dim dlg_actualizarNombreAuto As Action =
                Sub()
                    If chkRemesaGeneral.Checked Then Return
                    Dim idLabN As Integer = dlg_IdLabSel.Invoke()
                    txtNombre.Text = PorcentajeEndMarcajeAcciones.GenerarCodRemesaCnd(funciones, idAsunto, idEndSel, idLabN, dtpFecha.Value, ubicacionFs, tecnicaRx)
                End Sub

            ' Switches which controls are editable between the two modes. The inspector panel
            ' stays enabled in both modes because inspectors are saved for existing batches too.
            Dim dlg_modoExistenteActivo As Action =
                Sub()
                    Dim usarExistente As Boolean = Not rbNueva.Checked
                    cmbRemesa.Enabled = usarExistente
                    txtNombre.Enabled = Not usarExistente
                    dtpFecha.Enabled = Not usarExistente
                    busTec.TextBox.Enabled = Not usarExistente
                    busTec.ListBox.Enabled = Not usarExistente
                    busTec.ButtonNuevo.Enabled = Not usarExistente
                    cmbLaboratorio.Enabled = Not usarExistente
                    cmbVentana.Enabled = Not usarExistente
                    chkRemesaGeneral.Enabled = Not usarExistente
                    panelInspectores.EstablecerEnabled(True)
                    ' New mode syncs END and technique before generating the name, because the
                    ' generator reads idEndSel and tecnicaRx.
                    If Not usarExistente Then
                        dlg_sincronizarTecEnd.Invoke()
                        dlg_actualizarNombreAuto.Invoke()
                        panelInspectores.CargarParaLaboratorio(dlg_IdLabSel.Invoke(), Nothing)
                    Else
                        dlg_refrescarInspectoresLab.Invoke()
                    End If
                End Sub

            ' A switch raises CheckedChanged on both radio buttons, so the mode routine runs
            ' twice. Each run reads only the current control state.
            AddHandler rbExistente.CheckedChanged, Sub(s, ev)
                                                       dlg_modoExistenteActivo.Invoke()
                                                   End Sub
            AddHandler rbNueva.CheckedChanged, Sub(s, ev)
                                                   dlg_modoExistenteActivo.Invoke()
                                               End Sub
            ' Only unchecking "general" regenerates the name; checking it leaves the current text
            ' for the user to edit.
            AddHandler chkRemesaGeneral.CheckedChanged, Sub(s, ev)
                                                            If rbNueva.Checked AndAlso Not chkRemesaGeneral.Checked Then dlg_actualizarNombreAuto.Invoke()
                                                        End Sub
            AddHandler dtpFecha.ValueChanged, Sub(s, ev)
                                                  If rbNueva.Checked Then dlg_actualizarNombreAuto.Invoke()
                                              End Sub
            AddHandler cmbLaboratorio.SelectedIndexChanged, Sub(s, ev)
                                                                If rbNueva.Checked Then
                                                                    dlg_actualizarNombreAuto.Invoke()
                                                                    panelInspectores.CargarParaLaboratorio(dlg_IdLabSel.Invoke(), Nothing)
                                                                End If
                                                            End Sub
            ' Selecting a different existing batch reloads its lab and inspectors.
            AddHandler cmbRemesa.SelectedIndexChanged, Sub(s, ev)
                                                           If rbExistente.Checked Then dlg_refrescarInspectoresLab.Invoke()
                                                       End Sub
            ' These handlers are attached only when the END and technique combos were created.
            If permitirEnd Then
                ' Syncing runs first so the batch list reload and the name generation both use the
                ' new idEndSel and tecnicaRx.
                AddHandler cboEndModal.SelectedIndexChanged, Sub(s, ev)
                                                                 Call dlg_sincronizarTecEnd.Invoke()
                                                                 Call recalcularRemesas.Invoke()
                                                                 If rbNueva.Checked Then dlg_actualizarNombreAuto.Invoke()
                                                             End Sub
                AddHandler cboTecnicaModal.SelectedIndexChanged, Sub(s, ev)
                                                                     Call dlg_sincronizarTecEnd.Invoke()
                                                                     If rbNueva.Checked Then dlg_actualizarNombreAuto.Invoke()
                                                                 End Sub
            End If
            ' Every failed check shows a warning and returns, leaving the dialog open with
            ' DialogResult None.
            AddHandler btnAceptarAt.Click, Sub(s, ev)
                                               If rbExistente.Checked Then
                                                   ' A value of 0 or less means the text does not
                                                   ' resolve to a listed batch.
                                                   Dim idRemesaExistente As Integer = PorcentajeEndComboBusqueda.IdDesdeTexto(cmbRemesa, funciones, "(seleccionar remesa)")
                                                   If idRemesaExistente <= 0 Then
                                                       MessageBox.Show(dlg, "Seleccione una remesa.", dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                                       Return
                                                   End If
                                                   ' The batch must match the current END, which may
                                                   ' have been changed in the dialog, and the location
                                                   ' from the filter.
                                                   If Not PorcentajeEndMarcajeAcciones.RemesaCompatibleMarcaje(funciones, idRemesaExistente, idEndSel, ubicacionFs) Then
                                                       MessageBox.Show(dlg, "La remesa no coincide con el tipo END o la ubicación Campo/Taller del filtro." & vbCrLf & "Juntos solo admite END con la misma abreviatura de laboratorio (Rx con RxATT, PM con PMAtt…).", dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                                       Return
                                                   End If
                                                   Dim esGeneralElegida As Boolean = PorcentajeEndRemesaInspectores.EsRemesaGeneral(idRemesaExistente)
                                                   ' At least one inspector is required only when the
                                                   ' inspector schema is available and the batch is not
                                                   ' a general one.
                                                   If PorcentajeEndRemesaInspectores.EsquemaInspectoresDisponible() AndAlso panelInspectores.IdsSeleccionados().Count = 0 AndAlso Not esGeneralElegida Then
                                                       MessageBox.Show(dlg, "Debe asignar al menos un inspector de laboratorio a la remesa.", dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                                       Return
                                                   End If
                                                   ' The inspectors are written before the dialog
                                                   ' closes; a non-empty error string aborts the close.
                                                   Dim errExist As String = PorcentajeEndRemesaInspectores.GuardarInspectoresRemesa(idRemesaExistente, panelInspectores.IdsSeleccionados(), authDlg, esGeneralElegida)
                                                   If Not String.IsNullOrWhiteSpace(errExist) Then
                                                       MessageBox.Show(dlg, errExist, dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                                       Return
                                                   End If
                                                   resultadoDlg.IdRemesa = idRemesaExistente
                                                   ' CodRemesa is taken from the combo text as
                                                   ' displayed.
                                                   resultadoDlg.CodRemesa = Convert.ToString(cmbRemesa.Text, Globalization.CultureInfo.InvariantCulture).Trim()
                                                   resultadoDlg.Cancelado = False
                                                   dlg.DialogResult = System.Windows.Forms.DialogResult.OK
                                                   Exit Sub
                                               End If

                                               ' Ids and codes stay 0 and "" when nothing is
                                               ' selected, and are passed on that way to
                                               ' CrearRemesaEnd.
                                               Dim idLab As Integer = 0
                                               Dim idVentana As Integer = 0
                                               Dim ventanaCod As String = ""
                                               Dim labCod As String = ""
                                               If cmbLaboratorio.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cmbLaboratorio.SelectedValue) Then idLab = Convert.ToInt32(cmbLaboratorio.SelectedValue, Globalization.CultureInfo.InvariantCulture)
                                               If cmbVentana.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cmbVentana.SelectedValue) Then idVentana = Convert.ToInt32(cmbVentana.SelectedValue, Globalization.CultureInfo.InvariantCulture)
                                               If cmbLaboratorio.SelectedItem IsNot Nothing Then
                                                   Dim rvLab As DataRowView = TryCast(cmbLaboratorio.SelectedItem, DataRowView)
                                                   If rvLab IsNot Nothing Then labCod = Convert.ToString(rvLab("cod"), Globalization.CultureInfo.InvariantCulture)
                                               End If
                                               If cmbVentana.SelectedItem IsNot Nothing Then
                                                   Dim rvVen As DataRowView = TryCast(cmbVentana.SelectedItem, DataRowView)
                                                   If rvVen IsNot Nothing Then ventanaCod = Convert.ToString(rvVen("cod"), Globalization.CultureInfo.InvariantCulture)
                                               End If

                                               Dim idEmpNva As Integer = busTec.CodEmpleadoSeleccionado()
                                               Dim nombreTecnicoModal As String = busTec.NombreTecnicoCorto()
                                               ' An employee from the catalog is required; a
                                               ' free-text name alone is rejected.
                                               If idEmpNva <= 0 Then
                                                   MessageBox.Show(dlg, "Seleccione un técnico de la lista de empleados.", dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                                   Return
                                               End If

                                               Dim esGeneralNueva As Boolean = chkRemesaGeneral.Checked
                                               If PorcentajeEndRemesaInspectores.EsquemaInspectoresDisponible() AndAlso
                                                  panelInspectores.IdsSeleccionados().Count = 0 AndAlso Not esGeneralNueva Then
                                                   MessageBox.Show(dlg, "Debe asignar al menos un inspector de laboratorio a la remesa.", dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                                   Return
                                               End If

                                               ' Only a general batch needs a hand-typed name,
                                               ' since a normal batch's name is generated
                                               ' automatically.
                                               If esGeneralNueva AndAlso String.IsNullOrWhiteSpace(txtNombre.Text) Then
                                                   MessageBox.Show(dlg, "Indique el nombre de la remesa general.", dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                                   Return
                                               End If

                                               ' A non-empty Err keeps the dialog open; on success
                                               ' Id and Cod describe the created batch.
                                               Dim crea As (Id As Integer, Err As String, Cod As String) =
                                                   PorcentajeEndMarcajeAcciones.CrearRemesaEnd(funciones, txtNombre.Text.Trim(), idLab, labCod, dtpFecha.Value, idVentana, ventanaCod, nombreTecnicoModal, idEndSel, ubicacionFs, idEmpNva, tecnicaRx, esGeneralNueva, panelInspectores.IdsSeleccionados())
                                               If Not String.IsNullOrWhiteSpace(crea.Err) Then
                                                   MessageBox.Show(dlg, crea.Err, dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                                   Return
                                               End If
                                               resultadoDlg.IdRemesa = crea.Id
                                               resultadoDlg.CodRemesa = crea.Cod
                                               ' Sets the default id before switching to existing
                                               ' mode and reloading the list, so the new batch is
                                               ' reselected and its inspectors shown before the
                                               ' dialog closes.
                                               idRemesaPorDefecto = crea.Id
                                               rbExistente.Checked = True
                                               Call recalcularRemesas.Invoke()
                                               Call dlg_modoExistenteActivo.Invoke()

                                               resultadoDlg.Cancelado = False
                                               dlg.DialogResult = System.Windows.Forms.DialogResult.OK

                                           End Sub

            ' Applies the END and technique state and then the mode enablement once before
            ' showing, because no CheckedChanged fires for the initial radio state.
            dlg_sincronizarTecEnd.Invoke()
            dlg_modoExistenteActivo.Invoke()

            dlg.Controls.Add(layout)
            dlg.AcceptButton = btnAceptarAt
            dlg.CancelButton = btnCancelarAt

            ' The result is returned only when the dialog closed with OK and the Accept handler
            ' cleared Cancelado.
            If dlg.ShowDialog(owner) = System.Windows.Forms.DialogResult.OK AndAlso Not resultadoDlg.Cancelado Then
                Return resultadoDlg
            End If
        End Using

        ' Any other close, such as Cancel, the window close box or Esc, ends here with Cancelado
        ' True.
        resultadoDlg.Cancelado = True
        Return resultadoDlg
    End Function

End Class
