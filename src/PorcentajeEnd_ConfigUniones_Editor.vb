' Builds and fills the Producción, Aptitud and Calidad tabs of the union editor. It also fills the
' contrast boxes that compare the configured combo codes with a linked WDUMP/FJDUMP row.
' RegistrarTabsUnion creates the tabs once. CargarEditorUnion resets state, caches the dump row in
' _cacheEp, applies the contrast and then loads only the selected tab. CargarTabUnionActiva
' records each loaded tab in _tabsUnionCargadas, so each tab loads at most once per union; it also
' runs when the user changes tab. The Aptitud tab merges two stored-procedure results into one
' table, and PrimeraColumna copes with column names that vary between them.
Partial Public Class PorcentajeEnd_ConfigUniones
    Inherits Form

#Region "Construcción UI"

    ''' <summary>
    ''' The layout is a fixed 28-pixel caption row above a scrolling panel. tlpProdBloques is docked
    ''' to the top and auto-sizes, so the panel scrolls once its content is taller than the space.
    ''' Its single column is fixed at 360 pixels wide.
    ''' </summary>
    Private Function ConstruirTabProduccion() As Control
        Dim main As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Padding = New Padding(2)
        }
        main.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        main.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        lblProdMeta = New Label() With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Tahoma", 7.5F, FontStyle.Italic),
            .ForeColor = Color.FromArgb(70, 70, 70),
            .Text = "Producción · RO · LorneRel al lado (desactivado)"
        }
        Dim pnl As New Panel() With {.Dock = DockStyle.Fill, .AutoScroll = True, .Padding = New Padding(4, 2, 4, 2)}
        tlpProdBloques = New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .ColumnCount = 1,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }
        tlpProdBloques.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 360))
        pnl.Controls.Add(tlpProdBloques)
        main.Controls.Add(lblProdMeta, 0, 0)
        main.Controls.Add(pnl, 0, 1)
        Return main
    End Function

    ''' <summary>
    ''' Each call returns a new label. A dash is shown until a value is loaded.
    ''' </summary>
    Private Shared Function NuevaLblValor() As Label
        Return New Label() With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Tahoma", 8.25F, FontStyle.Bold),
            .Text = "—"
        }
    End Function

    ''' <summary>
    ''' Puts the title in column 0 and the value in column 1 of row fila, so tlp needs at least two
    ''' columns.
    ''' </summary>
    Private Shared Sub AgregarFilaRo(tlp As TableLayoutPanel, fila As Integer, titulo As String, valor As Label)
        tlp.Controls.Add(New Label() With {.Text = titulo, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Tahoma", 8.25F)}, 0, fila)
        tlp.Controls.Add(valor, 1, fila)
    End Sub

    ''' <summary>
    ''' Four rows: a 20-pixel caption, the process grid at 42%, a 32-pixel selector strip, and the
    ''' welder grid at 58%.
    ''' </summary>
    Private Function ConstruirTabAptitud() As Control
        Dim g As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 4,
            .Padding = New Padding(4)
        }
        g.RowStyles.Add(New RowStyle(SizeType.Absolute, 20))
        g.RowStyles.Add(New RowStyle(SizeType.Percent, 42))
        g.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
        g.RowStyles.Add(New RowStyle(SizeType.Percent, 58))
        lblAptitudMeta = New Label() With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Tahoma", 7.5F, FontStyle.Italic),
            .Text = "Procesos / WPS requeridos · soldadores aptos"
        }
        dgvAptitudProcesos = New DataGridView()
        PorcentajeEndGridEstilo.PrepararGrid(dgvAptitudProcesos, "pe_cfg_aptitud_proc")
        dgvAptitudProcesos.Dock = DockStyle.Fill
        dgvAptitudProcesos.ReadOnly = True
        dgvAptitudProcesos.AllowUserToAddRows = False
        dgvAptitudProcesos.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
        Dim pnlProc As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight}
        cboAptitudProceso = New ComboBox() With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Width = 90,
            .Font = New Font("Tahoma", 8.25F)
        }
        ' Two fixed choices with the first one preselected. CargarAptitudProcesos may switch the
        ' choice based on the first loaded row.
        cboAptitudProceso.Items.AddRange(New Object() {"GTAW", "SMAW"})
        If cboAptitudProceso.Items.Count > 0 Then cboAptitudProceso.SelectedIndex = 0
        btAptitudRefresh = New Button() With {
            .Text = "Soldadores aptos",
            .AutoSize = True,
            .Font = New Font("Tahoma", 8.25F)
        }
        AddHandler btAptitudRefresh.Click, AddressOf OnAptitudRefresh
        pnlProc.Controls.Add(New Label() With {.Text = "Proceso", .AutoSize = True, .Padding = New Padding(0, 6, 4, 0), .Font = New Font("Tahoma", 8.25F)})
        pnlProc.Controls.Add(cboAptitudProceso)
        pnlProc.Controls.Add(btAptitudRefresh)
        dgvAptitud = New DataGridView()
        PorcentajeEndGridEstilo.PrepararGrid(dgvAptitud, "pe_cfg_aptitud")
        dgvAptitud.Dock = DockStyle.Fill
        dgvAptitud.ReadOnly = True
        dgvAptitud.AllowUserToAddRows = False
        dgvAptitud.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
        g.Controls.Add(lblAptitudMeta, 0, 0)
        g.Controls.Add(dgvAptitudProcesos, 0, 1)
        g.Controls.Add(pnlProc, 0, 2)
        g.Controls.Add(dgvAptitud, 0, 3)
        Return g
    End Function

    ''' <summary>
    ''' A 110-pixel technique block made of four 26-pixel rows, a 22-pixel caption, and the notes
    ''' grid filling the remaining space.
    ''' </summary>
    Private Function ConstruirTabCalidad() As Control
        Dim main As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Padding = New Padding(4)
        }
        main.RowStyles.Add(New RowStyle(SizeType.Absolute, 110))
        main.RowStyles.Add(New RowStyle(SizeType.Absolute, 22))
        main.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        Dim tec As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 4
        }
        tec.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 80))
        tec.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        For i As Integer = 0 To 3
            tec.RowStyles.Add(New RowStyle(SizeType.Absolute, 26))
        Next
        lblTecAuto = NuevaLblValor()
        lblTecEfectiva = NuevaLblValor()
        cboTecOverride = New ComboBox() With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Width = 100,
            .Anchor = AnchorStyles.Left,
            .Font = New Font("Tahoma", 8.25F)
        }
        ' Index 0 is the automatic choice, and it is selected by default.
        cboTecOverride.Items.AddRange(New Object() {"— (auto)", "Rx", "PAUT"})
        If cboTecOverride.Items.Count > 0 Then cboTecOverride.SelectedIndex = 0
        Dim pnlTec As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight}
        btGuardarTec = New Button() With {.Text = "Guardar override", .AutoSize = True, .Font = New Font("Tahoma", 8.0F)}
        btLimpiarTec = New Button() With {.Text = "Limpiar", .AutoSize = True, .Font = New Font("Tahoma", 8.0F)}
        AddHandler btGuardarTec.Click, AddressOf OnGuardarTecOverride
        AddHandler btLimpiarTec.Click, AddressOf OnLimpiarTecOverride
        pnlTec.Controls.Add(cboTecOverride)
        pnlTec.Controls.Add(btGuardarTec)
        pnlTec.Controls.Add(btLimpiarTec)
        AgregarFilaRo(tec, 0, "Auto", lblTecAuto)
        AgregarFilaRo(tec, 1, "Efectiva", lblTecEfectiva)
        tec.Controls.Add(New Label() With {.Text = "Override", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Tahoma", 8.25F)}, 0, 2)
        tec.Controls.Add(pnlTec, 1, 2)
        tec.Controls.Add(New Label() With {.Text = "Notas operativas (lectura)", .Font = New Font("Tahoma", 8.0F, FontStyle.Bold), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 3)
        ' GetControlFromPosition returns the label added just above so it can span both columns.
        ' This only works after that label has been added.
        tec.SetColumnSpan(tec.GetControlFromPosition(0, 3), 2)
        Dim lblN As New Label() With {.Dock = DockStyle.Fill, .Text = "Notas", .Font = New Font("Tahoma", 8.0F), .TextAlign = ContentAlignment.MiddleLeft}
        dgvNotas = New DataGridView()
        PorcentajeEndGridEstilo.PrepararGrid(dgvNotas, "pe_cfg_notas")
        dgvNotas.Dock = DockStyle.Fill
        dgvNotas.ReadOnly = True
        dgvNotas.AllowUserToAddRows = False
        dgvNotas.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
        main.Controls.Add(tec, 0, 0)
        main.Controls.Add(lblN, 0, 1)
        main.Controls.Add(dgvNotas, 0, 2)
        Return main
    End Function

#End Region

#Region "Carga de pestañas"

    Private Sub RegistrarTabsUnion()
        ' Returns if there is no tab container or the tabs already exist. This keeps the method
        ' repeatable and attaches the tab-change handler only once.
        If tabsEditor Is Nothing OrElse tabProduccion IsNot Nothing Then Return
        tabProduccion = New TabPage("Producción")
        tabAptitud = New TabPage("Aptitud")
        tabCalidad = New TabPage("Calidad")
        tabProduccion.Controls.Add(ConstruirTabProduccion())
        tabAptitud.Controls.Add(ConstruirTabAptitud())
        tabCalidad.Controls.Add(ConstruirTabCalidad())
        tabsEditor.TabPages.Add(tabProduccion)
        tabsEditor.TabPages.Add(tabAptitud)
        tabsEditor.TabPages.Add(tabCalidad)
        AddHandler tabsEditor.SelectedIndexChanged, Sub(s, ev) AlCambiarTabEditor()
    End Sub

    ''' <summary>
    ''' The order matters. The loaded-tab set is cleared so every tab reloads for the new union, and
    ''' the grids are emptied. CargarCacheEp must run before AplicarEpCaracteristicas because EpVal
    ''' reads _cacheEp. The active tab is loaded last.
    ''' </summary>
    Private Sub CargarEditorUnion(idUnion As Integer)
        RegistrarTabsUnion()
        _tabsUnionCargadas.Clear()
        VaciarTabsUnion()
        CargarCacheEp(idUnion)
        AplicarEpCaracteristicas()
        CargarCacheProduccion(idUnion)
        CargarCalidadRx(idUnion)
        ActualizarResumenInferior()
        CargarTabUnionActiva()
    End Sub

    Private Sub CargarTabUnionActiva()
        ' Uses _idUnionEditor, not the id given to CargarEditorUnion, so that field must already
        ' hold the union being edited.
        If tabsEditor Is Nothing OrElse _idUnionEditor <= 0 Then Return
        Dim tab = tabsEditor.SelectedTab
        If tab Is Nothing Then Return
        If Not (tab Is tabProduccion OrElse tab Is tabAptitud OrElse tab Is tabCalidad) Then Return
        ' Add returns False when the tab is already in the set, which is what loads each tab only
        ' once per union.
        If Not _tabsUnionCargadas.Add(tab) Then Return
        If tab Is tabProduccion Then
            PintarProduccionRo()
        ElseIf tab Is tabAptitud Then
            CargarAptitudProcesos(_idUnionEditor)
        Else
            CargarNotasRo(_idUnionEditor)
        End If
    End Sub

    ''' <summary>
    ''' Clears only the Aptitud and notes grids and the Aptitud caption. Production labels are left
    ''' as they are.
    ''' </summary>
    Private Sub VaciarTabsUnion()
        If dgvAptitud IsNot Nothing Then dgvAptitud.DataSource = Nothing
        If dgvAptitudProcesos IsNot Nothing Then dgvAptitudProcesos.DataSource = Nothing
        If lblAptitudMeta IsNot Nothing Then lblAptitudMeta.Text = "Procesos / WPS requeridos · soldadores aptos"
        If dgvNotas IsNot Nothing Then dgvNotas.DataSource = Nothing
    End Sub

    ''' <summary>
    ''' Clears the grid first, then calls two stored procedures with the id formatted in the
    ''' invariant culture. It builds one four-column table with all "Requerido" rows followed by all
    ''' "Sugerido" rows.
    ''' </summary>
    Private Sub CargarAptitudProcesos(idUnion As Integer)
        If dgvAptitudProcesos IsNot Nothing Then dgvAptitudProcesos.DataSource = Nothing
        If lblAptitudMeta IsNot Nothing Then lblAptitudMeta.Text = "Procesos / WPS requeridos · soldadores aptos"
        If idUnion <= 0 OrElse _funcionesUi Is Nothing Then Return
        Try
            Dim dtHomolog = _funcionesUi.Consulta_datatable(
                "CALL sp_homolog_procesos_por_union(" & idUnion.ToString(Globalization.CultureInfo.InvariantCulture) & ")")
            ' The second argument is NULL and today's date, CURDATE(), is the reference date.
            Dim dtSug = _funcionesUi.Consulta_datatable(
                "CALL sp_sugerir_procesos_soldadura_union(" & idUnion.ToString(Globalization.CultureInfo.InvariantCulture) & ", NULL, CURDATE())")
            Dim tbl As New DataTable()
            tbl.Columns.Add("Origen", GetType(String))
            tbl.Columns.Add("Proceso", GetType(String))
            tbl.Columns.Add("WPS / detalle", GetType(String))
            tbl.Columns.Add("Estado", GetType(String))
            If dtHomolog IsNot Nothing Then
                For Each r As DataRow In dtHomolog.Rows
                    Dim proc = PrimeraColumna(r, "proceso", "codigo", "proceso_soldadura")
                    Dim wps = PrimeraColumna(r, "procedimiento", "wps", "id_wps", "wps_portugal")
                    Dim det = PrimeraColumna(r, "mensaje", "detalle", "espesor_mm", "p_number")
                    ' When no WPS is found, the WPS column falls back to the detail, and to a dash
                    ' if both are empty. Estado holds the detail or stays blank. For example, proc
                    ' "GTAW", empty wps and det "12.7" give the row Requerido, GTAW, 12.7, 12.7.
                    tbl.Rows.Add("Requerido", If(String.IsNullOrWhiteSpace(proc), "—", proc), If(String.IsNullOrWhiteSpace(wps), If(String.IsNullOrWhiteSpace(det), "—", det), wps), If(String.IsNullOrWhiteSpace(det), "", det))
                Next
            End If
            If dtSug IsNot Nothing Then
                For Each r As DataRow In dtSug.Rows
                    Dim proc = PrimeraColumna(r, "proceso", "codigo")
                    Dim ok = PrimeraColumna(r, "ok", "apto")
                    Dim wps = PrimeraColumna(r, "id_wps", "procedimiento")
                    Dim msg = PrimeraColumna(r, "mensaje", "modo_validacion")
                    ' OK only when the value is "1" or "True" in any letter case, so "true" gives
                    ' OK and "0" gives a dash. Estado is shown only when there is no message.
                    Dim estado = If(ok = "1" OrElse String.Equals(ok, "True", StringComparison.OrdinalIgnoreCase), "OK", "—")
                    tbl.Rows.Add("Sugerido", If(String.IsNullOrWhiteSpace(proc), "—", proc), If(String.IsNullOrWhiteSpace(wps), "—", wps), If(String.IsNullOrWhiteSpace(msg), estado, msg))
                Next
            End If
            dgvAptitudProcesos.DataSource = tbl
            If lblAptitudMeta IsNot Nothing Then
                lblAptitudMeta.Text = "Procesos/WPS: " & tbl.Rows.Count.ToString(Globalization.CultureInfo.InvariantCulture) & " · pulse «Soldadores aptos» para homologados del proceso"
            End If
            ' Looks at the first row, which is a required row whenever the homologation procedure
            ' returned any. It is upper-cased and GTAW is checked before SMAW, so "gtaw/smaw"
            ' selects GTAW. If neither matches, the current selection stays.
            If cboAptitudProceso IsNot Nothing AndAlso tbl.Rows.Count > 0 Then
                Dim procRaw = Convert.ToString(tbl.Rows(0)("Proceso"), Globalization.CultureInfo.InvariantCulture).Trim().ToUpperInvariant()
                If procRaw.Contains("GTAW") Then
                    cboAptitudProceso.SelectedItem = "GTAW"
                ElseIf procRaw.Contains("SMAW") Then
                    cboAptitudProceso.SelectedItem = "SMAW"
                End If
            End If
        Catch ex As Exception
            ' The error is shown in the caption. If the error happens before the table is bound,
            ' the grid stays empty as cleared at the start.
            If lblAptitudMeta IsNot Nothing Then lblAptitudMeta.Text = "Aptitud procesos: " & ex.Message & " (¿SP en PRE?)"
        End Try
    End Sub

    ''' <summary>
    ''' Tries the names in priority order and returns the first one that exists, is not null and is
    ''' not blank after trimming. It returns "" if none qualifies. For example, with proceso set to
    ''' DBNull and codigo set to " SMAW ", it returns "SMAW".
    ''' </summary>
    Private Shared Function PrimeraColumna(r As System.Data.DataRow, ParamArray nombres() As String) As String
        If r Is Nothing OrElse r.Table Is Nothing Then Return ""
        For Each n In nombres
            If Not r.Table.Columns.Contains(n) Then Continue For
            If r(n) Is Nothing OrElse IsDBNull(r(n)) Then Continue For
            Dim s = Convert.ToString(r(n), Globalization.CultureInfo.InvariantCulture).Trim()
            If s.Length > 0 Then Return s
        Next
        Return ""
    End Function

    Private Sub CargarCacheEp(idUnion As Integer)
        ' Cleared first so that a missing query, an empty result or any swallowed exception all
        ' leave Nothing. Only the first returned row is kept.
        _cacheEp = Nothing
        If idUnion <= 0 OrElse _funcionesUi Is Nothing Then Return
        Try
            Dim sql = PorcentajeEndConfigUnionesConsultasUnion.SqlContrasteWdump(_funcionesUi, _asunto, idUnion)
            If String.IsNullOrWhiteSpace(sql) Then Return
            Dim dt = _funcionesUi.Consulta_datatable(sql)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then _cacheEp = dt.Rows(0)
        Catch
            _cacheEp = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Each contrast pairs a dump value with the current combo code. For FJDUMP sources, the
    ''' schedule box is compared with the rating combo instead of the schedule combo.
    ''' </summary>
    Private Sub AplicarEpCaracteristicas()
        Dim fuente = EpVal("ep_fuente")
        Dim isFj = String.Equals(fuente, "FJDUMP", StringComparison.OrdinalIgnoreCase)
        SetEpContraste(txtEpTipoUnion, EpVal("ep_tipo_union"), TextoComboActual(cboTipoUnion))
        SetEpContraste(txtEpZona, EpVal("ep_zona"), TextoComboActual(cboZona))
        SetEpContraste(txtEpDiametro, EpVal("ep_diametro"), TextoComboActual(cboDiametro))
        Dim schCfg = If(isFj, TextoComboActual(cboRating), TextoComboActual(cboSchedule))
        SetEpContraste(txtEpSchedule, EpVal("ep_schedule"), schCfg)
        SetEpContraste(txtEpMaterial, EpVal("ep_material"), TextoComboActual(cboMaterial))
        SetEpContraste(txtEpEspecificacion, EpVal("ep_especificacion"), TextoComboActual(cboEspecificacion))
        If lblEpCab IsNot Nothing Then
            lblEpCab.Text = "LorneRel"
            Dim fic = EpVal("id_fichero_wdump")
            Dim tip As String
            ' The tooltip depends on the source. An unrecognised source with a file id gets a
            ' generic text, and no file id means no linked dump row.
            If isFj Then
                tip = "Contraste FJDUMP · fichero #" & fic & vbCrLf &
                      "Ø←Diam · Sch/Rating←Rating · Espec←Service_Class · Zona←Cat_" & vbCrLf &
                      "Elementos: Bolt_Ident/Desc · Gasket_Desc · prod←Joint_Date/Jointer"
            ElseIf String.Equals(fuente, "WDUMP", StringComparison.OrdinalIgnoreCase) Then
                tip = "Contraste WDUMP · fichero #" & fic & vbCrLf &
                      "TU←Weld_Type · Zona←Weld_Cat · Espec←Service_class"
            ElseIf fic.Length > 0 Then
                tip = "Contraste LorneRel · fichero #" & fic
            Else
                tip = "Sin fila WDUMP/FJDUMP vinculada a esta unión"
            End If
            Dim tp = TipEpCabecera()
            If tp IsNot Nothing Then tp.SetToolTip(lblEpCab, tip)
        End If
        AplicarEpElementos()
    End Sub

    Private Function TipEpCabecera() As ToolTip
        ' Created on first use and reused afterwards, so repeated calls do not stack up ToolTip
        ' instances.
        If tipEpCabecera Is Nothing Then
            tipEpCabecera = New ToolTip() With {.AutoPopDelay = 12000, .InitialDelay = 400, .ReshowDelay = 200}
        End If
        Return tipEpCabecera
    End Function

    Private Function EpVal(col As String) As String
        ' Returns "" when there is no cached row or the column is missing. Otherwise the value is
        ' formatted with FmtTxt.
        If _cacheEp Is Nothing OrElse Not _cacheEp.Table.Columns.Contains(col) Then Return ""
        Return FmtTxt(_cacheEp(col))
    End Function

    Private Shared Function TextoComboActual(cbo As ComboBox) As String
        If cbo Is Nothing Then Return ""
        Dim ic = TryCast(cbo.SelectedItem, PorcentajeEndConfigUnionesPersistencia.ItemCat)
        ' Returns "" when nothing is selected, the item is not an ItemCat, or its Id is not
        ' positive. Appending "" turns a Nothing code into an empty string before Trim.
        If ic Is Nothing OrElse ic.Id <= 0 Then Return ""
        Return (ic.Cod & "").Trim()
    End Function

#End Region

End Class
