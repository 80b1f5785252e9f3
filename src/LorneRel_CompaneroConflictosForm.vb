' Shows a modal review window that compares the rows of one imported file, identified by an id,
' against the database, and lets the user record per-row decisions (database wins, file wins,
' ignore), resolve duplicated-key rows, and confirm before the import continues. The constructor
' fixes the mode flags, copies any preloaded tables and reconciles the file id, then InitializeUi
' builds the layout and attaches one Shown handler: it either triggers Detect automatically or
' loads the data asynchronously. Conflict rows are kept in _dtConflictos. In the dual pre-DML
' mode, the phase-2 DML review rows are kept in _dtRevisionDml. Both tables are shown through
' fresh DataViews, which the filter combo and the active tab select. The shared Mostrar* entry
' points build the form in a given mode and report whether it closed with OK. Only
' btnConfirmar_Click sets that result, after the import object has persisted the decisions.
Imports System.Text

''' <summary>
''' LorneRel — ventana unificada para diferencias fichero vs BD (fase 2 DML y control IDs INSERT maestros).
''' </summary>
Partial Public Class LorneRel_CompaneroConflictosForm

    ''' <summary>
    ''' Import object that every detection, listing, decision and confirmation call goes through.
    ''' After most calls its UltimoError is read to decide whether to show a message or stop.
    ''' </summary>
    Private ReadOnly _imp As importacion_datos_cliente
    ''' <summary>0 = usar el último fichero en memoria al abrir.</summary>
    Private _idFichero As Long
    ''' <summary>
    ''' Plan list that is passed to confirmation and to the DML review listing. When it is non-null
    ''' together with _modoPreDml, it turns on the two-tab layout.
    ''' </summary>
    Private ReadOnly _planes As List(Of LorneRelPlanFilaImportacion)
    ''' <summary>
    ''' Pre-DML mode: the buttons are labelled for continuing to the DML, and a successful confirm
    ''' closes the window with OK.
    ''' </summary>
    Private ReadOnly _modoPreDml As Boolean
    ''' <summary>
    ''' Control-IDs mode. Confirm also counts blocking conflicts and runs the master inserts. The
    ''' window closes with OK only if both steps pass.
    ''' </summary>
    Private ReadOnly _modoAntesControlIds As Boolean
    ''' <summary>True cuando se abre tras detectar/cargar el fichero.</summary>
    Private ReadOnly _modoTrasStaging As Boolean
    ''' <summary>True si las diferencias vienen de _dtConflictos y no debe reejecutarse DetectarConflictosImportacion.</summary>
    Private ReadOnly _omitirAutoDetectar As Boolean

    ''' <summary>
    ''' Conflict rows behind the audit grid. Each detection, decision or duplicate resolution
    ''' replaces the whole table by listing it again; the code here never edits it row by row.
    ''' Nothing clears the grid.
    ''' </summary>
    Private _dtConflictos As DataTable
    ''' <summary>
    ''' DML review rows behind the second tab. Decisions are saved against this in-memory table, and
    ''' confirm applies it to _planes. Each new listing receives it as the previous table.
    ''' </summary>
    Private _dtRevisionDml As DataTable
    ''' <summary>True en pre-DML cuando hay planes UPDATE: dos pestañas (auditoría fichero vs BD + DML real a ejecutar).</summary>
    Private ReadOnly _dualRevisionFase2 As Boolean

    ''' <summary>
    ''' The constructor order matters. The file id is reconciled before InitializeUi because the
    ''' labels, the Detect button and the choice of Shown handler all read _idFichero. InitializeUi
    ''' runs last because it reads every mode flag.
    ''' </summary>
    Public Sub New(imp As importacion_datos_cliente,
                   Optional idFichero As Long = 0,
                   Optional planes As List(Of LorneRelPlanFilaImportacion) = Nothing,
                   Optional modoPreDml As Boolean = False,
                   Optional modoAntesControlIds As Boolean = False,
                    Optional modoTrasStaging As Boolean = False,
                    Optional omitirAutoDetectar As Boolean = False,
                    Optional dtConflictosPreCargado As DataTable = Nothing,
                    Optional dtRevisionDmlPreCargado As DataTable = Nothing)
        _imp = imp
        _idFichero = idFichero
        ' Only needs _imp, so it can run before the remaining fields are assigned.
        AsegurarIdFicheroCompatibleImportacion()
        _planes = planes
        _modoPreDml = modoPreDml
        _modoAntesControlIds = modoAntesControlIds
        _modoTrasStaging = modoTrasStaging
        _omitirAutoDetectar = omitirAutoDetectar
        If dtConflictosPreCargado IsNot Nothing Then
            ' The caller's table is copied, so relisting and decisions made in this window do not
            ' alter the table the caller passed in.
            _dtConflictos = dtConflictosPreCargado.Copy()
        End If
        If dtRevisionDmlPreCargado IsNot Nothing Then
            _dtRevisionDml = dtRevisionDmlPreCargado.Copy()
        End If
        ' Dos pestañas: auditoría (fichero|BD campo a campo) + DML real (solo UPDATE/INSERT que ejecutará fase 2).
        _dualRevisionFase2 = _modoPreDml AndAlso _planes IsNot Nothing
        InitializeUi()
    End Sub

    ''' <summary>
    ''' Evita que la revisión pre-insert arrastre un id antiguo de otro fichero
    ''' cuando el maestro de importación ya cargó una carga nueva del mismo día.
    ''' </summary>
    Private Sub AsegurarIdFicheroCompatibleImportacion()
        ' Without an import object the id is left exactly as passed.
        If _imp Is Nothing Then Return
        ' Zero or negative means "not given", so the id of the last loaded file is used instead.
        If _idFichero <= 0 Then _idFichero = _imp.UltimoIdFichero
        ' Still no id: the window starts with the "load a file" status and Detect disabled.
        If _idFichero <= 0 Then Return

        Dim [error] As String = Nothing
        ' A valid id is kept as it is, and the type synchronisation at the end is skipped.
        If _imp.ValidarIdFicheroParaImportacion(_idFichero, [error]) Then
            Return
        End If

        ' The requested id failed validation. The latest loaded id replaces it only if that id is
        ' different and passes validation itself; otherwise the invalid id stays and Detect later
        ' rejects it with the validation message.
        Dim idUltimo = _imp.UltimoIdFichero
        If idUltimo > 0 AndAlso idUltimo <> _idFichero Then
            Dim errorUltimo As String = Nothing
            If _imp.ValidarIdFicheroParaImportacion(idUltimo, errorUltimo) Then
                _idFichero = idUltimo
            End If
        End If

        ' Reached only after the first validation failed, whether or not the id was replaced. The
        ' file type held by the import object is then aligned with whichever id is now in use.
        If _idFichero > 0 Then
            _imp.SincronizarTipoFicheroImportacionDesdeIdFichero(_idFichero, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Excel WDUMP COM debe ejecutarse en STA: se lanza en un hilo STA explícito y se espera con Join.
    ''' </summary>
    Public Shared Function EjecutarImportacionExcelSta(Of T)(action As Func(Of T)) As T
        ' Public entry point for callers outside the form. It uses the same STA helper as the
        ' workbook load button.
        Return EjecutarEnHiloSta(action)
    End Function

    ''' <summary>
    ''' Runs the delegate on a new thread marked STA and blocks the caller until it finishes. The
    ''' result, or the caught exception, is handed back through captured locals. If the delegate
    ''' throws, that exception is thrown again on the calling thread; otherwise the delegate's value
    ''' is returned.
    ''' </summary>
    Private Shared Function EjecutarEnHiloSta(Of T)(action As Func(Of T)) As T
        Dim resultado As T = Nothing
        Dim excepcion As Exception = Nothing
        Dim hilo As New System.Threading.Thread(Sub()
            Try
                resultado = action()
            Catch ex As Exception
                excepcion = ex
            End Try
        End Sub)
        ' The apartment state has to be set before Start; the thread cannot be switched to STA
        ' once it is running.
        hilo.SetApartmentState(System.Threading.ApartmentState.STA)
        ' Background thread, so a stuck import does not keep the process alive after the
        ' application exits.
        hilo.IsBackground = True
        hilo.Start()
        ' Join blocks whichever thread calls this method. btnCargarExcel_Click therefore calls it
        ' inside Task.Run, so the UI thread stays responsive.
        hilo.Join()
        If excepcion IsNot Nothing Then Throw excepcion
        Return resultado
    End Function

    Private Sub InitializeUi()
        ' _asunto is read without a null check here, so the form needs a non-null import object
        ' even though some helpers test for Nothing.
        Me.Text = "LorneRel — Revisar diferencias fichero vs BD (asunto " & _imp._asunto.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Width = 1280
        Me.Height = 780
        Me.MinimumSize = New Size(960, 600)

        ' Four stacked rows: the notice label (36 px), the toolbar (56 px), the grid or tabs
        ' filling the rest, and the button bar (48 px).
        Dim layout As New TableLayoutPanel()
        layout.Dock = DockStyle.Fill
        layout.ColumnCount = 1
        layout.RowCount = 4
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 56))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))

        lblAviso = New Label()
        lblAviso.Dock = DockStyle.Fill
        lblAviso.Padding = New Padding(8, 6, 8, 0)
        lblAviso.ForeColor = Color.DarkRed
        ' The flags are tested in a fixed priority: control IDs, then after staging, then pre-DML,
        ' then the standalone text. If more than one flag is set, the first match decides the
        ' notice.
        If _modoAntesControlIds Then
            lblAviso.Text = "Revise diferencias fichero vs BD y confirme INSERT maestros (2/7-7/7). Obligatorio antes del DML de datos."
        ElseIf _modoTrasStaging Then
            lblAviso.Text = "Auditoría fichero vs BD (referencia). Para ver INSERT/UPDATE reales, ejecute primero el análisis de fase 2."
        ElseIf _modoPreDml Then
            If _dualRevisionFase2 Then
                lblAviso.Text = "La pestaña INSERT/UPDATE muestra exactamente lo que ejecutará la fase 2. La pestaña de auditoría lista diferencias campo a campo (no todo se aplica al DML)."
            Else
                lblAviso.Text = "Decida qué conservar: valor en BD o valor del fichero de esta importación."
            End If
        Else
            lblAviso.Text = "Fichero de esta sesión vs BD destino WM. Pulse Detectar diferencias."
        End If

        Dim pnlTop As New FlowLayoutPanel()
        pnlTop.Dock = DockStyle.Fill
        pnlTop.FlowDirection = FlowDirection.LeftToRight
        pnlTop.WrapContents = True
        pnlTop.Padding = New Padding(8, 4, 8, 0)

        btnCargarExcel = New Button()
        btnCargarExcel.Text = "Importar Excel WDUMP..."
        btnCargarExcel.AutoSize = True
        ' The workbook load button exists in every mode but is visible only when neither pre-DML
        ' nor control IDs is active.
        btnCargarExcel.Visible = (Not _modoPreDml AndAlso Not _modoAntesControlIds)

        btnDetectar = New Button()
        btnDetectar.Text = "Detectar diferencias"
        btnDetectar.AutoSize = True
        ' Detection needs a file id. Without one the user must load a file first.
        btnDetectar.Enabled = (_idFichero > 0)

        cboFiltroTipo = New ComboBox()
        cboFiltroTipo.DropDownStyle = ComboBoxStyle.DropDownList
        cboFiltroTipo.Width = 220
        ' Initial single-grid filter list. In dual mode ConfigurarFiltroSegunTabActiva rebuilds
        ' it, and that version adds the phase-1 state filters.
        cboFiltroTipo.Items.AddRange(New Object() {
            "(campos importables)",
            "(todos)",
            "VALORES_DISTINTOS",
            "BD_NULL_EXCEL_VALOR",
            "BD_VALOR_EXCEL_NULL",
            "SOLO_EN_EXCEL",
            "CLAVE_DUPLICADA",
            "TRAMO_DUPLICADO_BD"
        })
        ' Index 0 is "(campos importables)", so the first view shows only the three field-value
        ' difference types.
        cboFiltroTipo.SelectedIndex = 0

        lblEstado = New Label()
        lblEstado.AutoSize = True
        lblEstado.MaximumSize = New Size(900, 0)
        ' The status line mentions pre-SQL decisions only when pre-DML mode has a file id.
        ' Otherwise it shows the id, or asks for a file when there is none.
        lblEstado.Text = If(_modoPreDml AndAlso _idFichero > 0,
            "Pre-SQL (fase 2): id_fichero=" & _idFichero.ToString(System.Globalization.CultureInfo.InvariantCulture) & ". Decida qué UPDATEs aplicar antes de generar SQL. Pulse Detectar diferencias si la lista está vacía.",
            If(_idFichero > 0,
                "id_fichero=" & _idFichero.ToString(System.Globalization.CultureInfo.InvariantCulture) & ". Pulse Detectar diferencias.",
                "Cargue un fichero en fase 1 (CSV LorneRel o Excel)."))

        pnlTop.Controls.Add(btnCargarExcel)
        pnlTop.Controls.Add(btnDetectar)
        Dim lblFiltro As New Label()
        lblFiltro.Text = "Filtro:"
        lblFiltro.AutoSize = True
        lblFiltro.Padding = New Padding(8, 6, 0, 0)
        pnlTop.Controls.Add(lblFiltro)
        pnlTop.Controls.Add(cboFiltroTipo)
        pnlTop.Controls.Add(lblEstado)

        ' The grid is read-only. Decisions are made in the dialogs opened by double-click or by
        ' the buttons, never by editing cells.
        dgv = New DataGridView()
        dgv.Dock = DockStyle.Fill
        dgv.ReadOnly = True
        dgv.AllowUserToAddRows = False
        dgv.AllowUserToDeleteRows = False
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
        dgv.RowHeadersVisible = False
        AddHandler dgv.CellDoubleClick, AddressOf dgv_CellDoubleClick

        Dim pnlGrid As Control
        ' Dual mode places dgv on the audit tab and a second grid on the DML tab. Both share one
        ' double-click handler, which uses the sender to know which grid was clicked.
        If _dualRevisionFase2 Then
            _tabRevision = New TabControl()
            _tabRevision.Dock = DockStyle.Fill

            Dim tabFichero As New TabPage("Auditoría (referencia)")
            dgv.Dock = DockStyle.Fill
            tabFichero.Controls.Add(dgv)

            Dim tabDml As New TabPage("INSERT/UPDATE que se ejecutarán")
            _dgvFase2 = New DataGridView()
            _dgvFase2.Dock = DockStyle.Fill
            _dgvFase2.ReadOnly = True
            _dgvFase2.AllowUserToAddRows = False
            _dgvFase2.AllowUserToDeleteRows = False
            _dgvFase2.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            _dgvFase2.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
            _dgvFase2.RowHeadersVisible = False
            AddHandler _dgvFase2.CellDoubleClick, AddressOf dgv_CellDoubleClick
            tabDml.Controls.Add(_dgvFase2)

            _tabRevision.TabPages.Add(tabFichero)
            _tabRevision.TabPages.Add(tabDml)
            ' The DML tab is selected before the change handler is attached, so no handler runs
            ' while the form is being built. The filter list for that tab is set up explicitly
            ' further down.
            _tabRevision.SelectedIndex = 1
            AddHandler _tabRevision.SelectedIndexChanged, AddressOf tabRevision_SelectedIndexChanged
            pnlGrid = _tabRevision
        Else
            pnlGrid = dgv
        End If

        Dim pnlBottom As New FlowLayoutPanel()
        pnlBottom.Dock = DockStyle.Fill
        ' With right-to-left flow the first control added sits rightmost, so Close ends up at the
        ' far right and the duplicate resolver at the far left.
        pnlBottom.FlowDirection = FlowDirection.RightToLeft
        pnlBottom.Padding = New Padding(0, 6, 8, 0)

        btnCerrar = New Button()
        btnCerrar.Text = If(_modoAntesControlIds, "Cancelar revisión", If(_modoPreDml, "Cancelar DML", "Cerrar"))
        btnCerrar.DialogResult = DialogResult.Cancel
        btnCerrar.AutoSize = True
        btnExportar = New Button()
        btnExportar.Text = "Exportar script SQL (revisión manual)"
        btnExportar.AutoSize = True
        ' Export and SQL review stay disabled until a detection or a preloaded load has filled the
        ' grids.
        btnExportar.Enabled = False

        btnRevisarSql = New Button()
        btnRevisarSql.Text = "Revisar SQL propuesto..."
        btnRevisarSql.AutoSize = True
        btnRevisarSql.Enabled = False

        ' Kept as a local variable only. ActualizarBotonesSegunConflictos later finds it through
        ' its Name, so renaming the control would leave it permanently disabled.
        Dim btnResolverDup As New Button()
        ' The label depends on the file type: one type resolves ISO+Spool duplicates, the other
        ' ISO+Weld.
        btnResolverDup.Text = If(_imp IsNot Nothing AndAlso _imp.EsTipoFicheroSdumpImportacion(), "Resolver duplicado ISO+Spool...", "Resolver duplicado ISO+Weld...")
        btnResolverDup.AutoSize = True
        btnResolverDup.Enabled = False
        btnResolverDup.Name = "btnResolverDup"

        btnConfirmar = New Button()
        btnConfirmar.Text = If(_modoAntesControlIds, "Confirmar y ejecutar INSERT maestros (2/7-7/7)",
                              If(_modoPreDml,
                                 If(_dualRevisionFase2, "Confirmar INSERT/UPDATE y continuar al DML", "Confirmar diferencias y continuar al DML"),
                                 If(_modoTrasStaging, "Confirmar diferencias y continuar", "Confirmar decisiones")))
        btnConfirmar.AutoSize = True
        ' In the three guided modes Confirm is available at once. In the standalone mode it is
        ' enabled only after a detection.
        btnConfirmar.Enabled = (_modoAntesControlIds OrElse _modoPreDml OrElse _modoTrasStaging)

        pnlBottom.Controls.Add(btnCerrar)
        pnlBottom.Controls.Add(btnConfirmar)
        pnlBottom.Controls.Add(btnExportar)
        pnlBottom.Controls.Add(btnRevisarSql)
        pnlBottom.Controls.Add(btnResolverDup)

        layout.Controls.Add(lblAviso, 0, 0)
        layout.Controls.Add(pnlTop, 0, 1)
        layout.Controls.Add(pnlGrid, 0, 2)
        layout.Controls.Add(pnlBottom, 0, 3)
        Me.Controls.Add(layout)

        ' Escape and the Close button both end with DialogResult.Cancel, so every Mostrar* entry
        ' point returns False unless confirm set OK.
        Me.CancelButton = btnCerrar
        AddHandler btnCargarExcel.Click, AddressOf btnCargarExcel_Click
        AddHandler btnDetectar.Click, AddressOf btnDetectar_Click
        AddHandler btnRevisarSql.Click, AddressOf btnRevisarSql_Click
        AddHandler btnResolverDup.Click, AddressOf btnResolverDup_Click
        AddHandler btnExportar.Click, AddressOf btnExportar_Click
        AddHandler btnConfirmar.Click, AddressOf btnConfirmar_Click
        ' Changing the filter rebuilds the view of whichever grid is active.
        AddHandler cboFiltroTipo.SelectedIndexChanged, AddressOf AplicarFiltroGrilla

        ' Exactly one Shown handler is chosen. With preloaded tables and omission requested, the
        ' preloaded path runs. With an id in standalone or pre-DML mode, Detect is clicked
        ' automatically. With an id in control-IDs or after-staging mode, the preloaded path runs
        ' and lists the conflicts itself. With no id, no handler is attached.
        If _omitirAutoDetectar AndAlso (_dtConflictos IsNot Nothing OrElse _dtRevisionDml IsNot Nothing) Then
            AddHandler Me.Shown, AddressOf Form_ShownConDatosPreCargados
        ElseIf _idFichero > 0 AndAlso Not _modoAntesControlIds AndAlso Not _modoTrasStaging Then
            AddHandler Me.Shown, AddressOf Form_ShownDetectarConflictos
        ElseIf _idFichero > 0 AndAlso (_modoAntesControlIds OrElse _modoTrasStaging) Then
            AddHandler Me.Shown, AddressOf Form_ShownConDatosPreCargados
        End If

        ' Dual mode starts on the DML tab, so its filter list is built now and the status line is
        ' shown before any data exists.
        If _dualRevisionFase2 Then
            ConfigurarFiltroSegunTabActiva()
            ActualizarResumenEstado()
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the status text from the visible audit row count and, in dual mode, from a DML
    ''' summary.
    ''' </summary>
    Private Sub ActualizarResumenEstado()
        If _imp Is Nothing Then Return
        ' Counts rows in the filtered audit view, not in the whole table, and counts 0 while
        ' nothing is bound.
        Dim nAuditoria As Integer = If(dgv.DataSource Is Nothing, 0, dgv.Rows.Count)
        If _dualRevisionFase2 Then
            ' The summary tuple is read as Item2 = INSERT count, Item3 = UPDATE count and Item4 =
            ' rows still pending. The pending part is added only when Item4 is above zero.
            Dim res = _imp.ResumirRevisionDmlFase2(_dtRevisionDml)
            lblEstado.Text = "DML a ejecutar: " & res.Item2.ToString(System.Globalization.CultureInfo.InvariantCulture) & " INSERT, " &
                            res.Item3.ToString(System.Globalization.CultureInfo.InvariantCulture) & " UPDATE" &
                            If(res.Item4 > 0, " (" & res.Item4.ToString(System.Globalization.CultureInfo.InvariantCulture) & " pendientes revisar)", "") &
                            " | Auditoría visible: " & nAuditoria.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                            " | id_fichero=" & _idFichero.ToString(System.Globalization.CultureInfo.InvariantCulture)
        ElseIf _modoTrasStaging OrElse Not _dualRevisionFase2 Then
            lblEstado.Text = "Auditoría: " & nAuditoria.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                " diferencias visibles" & If(Not _dualRevisionFase2, ". Ejecute análisis fase 2 para ver INSERT/UPDATE reales.", ".") &
                " id_fichero=" & _idFichero.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End If
    End Sub

    ''' <summary>
    ''' Confirm runs in a fixed order. First the conflict decisions are confirmed, then any reported
    ''' error stops the process, then the DML review decisions are applied to the plans, and finally
    ''' the mode-specific step closes the window or informs the user. Without a file id nothing
    ''' happens.
    ''' </summary>
    Private Sub btnConfirmar_Click(sender As Object, e As EventArgs)
        If _idFichero <= 0 Then Return
        Try
            _imp.ConfirmarDecisionesConflictosImportacion(_idFichero, _planes, True)

            ' Any non-blank error text stops confirmation before the plans are touched, and the
            ' window stays open for corrections.
            Dim aviso = _imp.UltimoError
            If Not String.IsNullOrWhiteSpace(aviso) Then
                MessageBox.Show(Me, aviso, "Confirmar decisiones", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return
            End If

            ' DML review decisions are written into the plan list only in the dual mode, and only
            ' when a review table was loaded or preloaded.
            If _dualRevisionFase2 AndAlso _dtRevisionDml IsNot Nothing Then
                _imp.AplicarDecisionesRevisionDmlFase2EnPlanes(_planes, _dtRevisionDml)
            End If

            ' Control-IDs mode adds two gates before closing with OK. No blocking conflicts may
            ' remain, and the master insert run must report success.
            If _modoAntesControlIds Then
                Dim nBloq = _imp.ContarConflictosBloqueantesImportacion(_idFichero)
                If nBloq > 0 Then
                    MessageBox.Show(Me,
                        "Quedan " & nBloq.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                        " conflictos bloqueantes (SOLO_EN_EXCEL, CLAVE_DUPLICADA, TRAMO_DUPLICADO_BD)." & vbCrLf &
                        "Resuélvalos antes de ejecutar INSERT maestros (2/7-7/7).",
                        "Conflictos bloqueantes", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return
                End If

                If Not _imp.EjecutarControlIdsInsertMaestrosPorAsunto(_idFichero, False, Nothing, Nothing) Then
                    ' If the import object gives no error text (Nothing), the fixed fallback
                    ' message is shown instead.
                    MessageBox.Show(Me, If(_imp.UltimoError, "No se pudo ejecutar INSERT maestros en control IDs."),
                        "Control IDs", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return
                End If
                Me.DialogResult = DialogResult.OK
                Me.Close()
                Return
            End If

            ' After-staging mode needs no further step and closes with OK once the decisions are
            ' confirmed.
            If _modoTrasStaging Then
                Me.DialogResult = DialogResult.OK
                Me.Close()
                Return
            End If

            ' In pre-DML mode the window closes so the caller can go on to the DML. The standalone
            ' window stays open and only reports that the decisions were applied.
            If _modoPreDml Then
                Me.DialogResult = DialogResult.OK
                Me.Close()
            Else
                MessageBox.Show(Me, "Decisiones aplicadas a los planes DML (campos donde gana BD eliminados del UPDATE).",
                    "Confirmado", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            ' Any exception from the import calls is shown, and the window stays open with its
            ' current result.
            MessageBox.Show(Me, ex.Message, "Confirmar decisiones", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The DML grid counts as active only when the tab control exists and its second tab is
    ''' selected. Otherwise the audit grid is active.
    ''' </summary>
    Private Function DgvActivo() As DataGridView
        If _tabRevision IsNot Nothing AndAlso _tabRevision.SelectedIndex = 1 AndAlso _dgvFase2 IsNot Nothing Then
            Return _dgvFase2
        End If
        Return dgv
    End Function

    ''' <summary>
    ''' True only in dual mode while the DML tab is in front.
    ''' </summary>
    Private Function EnTabFase2Dml() As Boolean
        Return (_tabRevision IsNot Nothing AndAlso _tabRevision.SelectedIndex = 1)
    End Function

    ''' <summary>
    ''' The filter list is rebuilt first so the refilter reads the items that belong to the newly
    ''' selected tab. The button states are then recalculated for that grid.
    ''' </summary>
    Private Sub tabRevision_SelectedIndexChanged(sender As Object, e As EventArgs)
        ConfigurarFiltroSegunTabActiva()
        AplicarFiltroGrilla(Nothing, EventArgs.Empty)
        ActualizarBotonesSegunConflictos()
    End Sub

    Private Sub ConfigurarFiltroSegunTabActiva()
        If Not _dualRevisionFase2 OrElse cboFiltroTipo Is Nothing Then Return
        ' The current text is captured before Clear, because clearing the items drops the
        ' selection.
        Dim prev As String = If(cboFiltroTipo.SelectedItem Is Nothing, "", Convert.ToString(cboFiltroTipo.SelectedItem, System.Globalization.CultureInfo.InvariantCulture))
        cboFiltroTipo.Items.Clear()
        If EnTabFase2Dml() Then
            cboFiltroTipo.Items.AddRange(New Object() {
                "(DML pendientes)",
                "(todos DML)",
                "DML_FASE2",
                "DML_FASE2_INSERT"
            })
        Else
            ' The audit list in dual mode adds pending and decided filters based on the phase-1
            ' estado column.
            cboFiltroTipo.Items.AddRange(New Object() {
                "(campos importables)",
                "(todos)",
                "(solo pendientes fase 1)",
                "(decididos fase 1)",
                "VALORES_DISTINTOS",
                "BD_NULL_EXCEL_VALOR",
                "BD_VALOR_EXCEL_NULL",
                "SOLO_EN_EXCEL",
                "CLAVE_DUPLICADA",
                "TRAMO_DUPLICADO_BD"
            })
        End If
        ' The loop compares items to the previous text ignoring case and stops at the first match.
        ' idx stays 0 when nothing matches.
        If cboFiltroTipo.Items.Count > 0 Then
            Dim idx As Integer = 0
            For i = 0 To cboFiltroTipo.Items.Count - 1
                If String.Equals(Convert.ToString(cboFiltroTipo.Items(i), System.Globalization.CultureInfo.InvariantCulture), prev, StringComparison.OrdinalIgnoreCase) Then
                    idx = i
                    Exit For
                End If
            Next
            cboFiltroTipo.SelectedIndex = idx
        End If
    End Sub

    ''' <summary>
    ''' Synchronous counterpart of CargarRevisionDmlFase2Async, with the same guards. It refilters
    ''' only when the DML tab is visible.
    ''' </summary>
    Private Sub CargarRevisionDmlFase2()
        If Not _dualRevisionFase2 OrElse _planes Is Nothing OrElse _idFichero <= 0 Then Return
        _dtRevisionDml = _imp.ListarRevisionDmlFase2DesdePlanes(_idFichero, _planes, _dtRevisionDml)
        If EnTabFase2Dml() Then
            AplicarFiltroGrilla(Nothing, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Refilters whichever grid is active. The audit path builds a new DataView over _dtConflictos
    ''' from the combo text, rebinds dgv, then redoes the column layout and the button states.
    ''' </summary>
    Private Sub AplicarFiltroGrilla(sender As Object, e As EventArgs)
        If EnTabFase2Dml() Then
            AplicarFiltroGrillaFase2()
            Return
        End If
        If _dtConflictos Is Nothing Then
            dgv.DataSource = Nothing
            Return
        End If
        ' No selection becomes an empty string, which matches none of the branches and so shows
        ' every row.
        Dim filtroTipo As String = If(cboFiltroTipo.SelectedItem Is Nothing, "", Convert.ToString(cboFiltroTipo.SelectedItem, System.Globalization.CultureInfo.InvariantCulture))
        Dim dv As New DataView(_dtConflictos)
        ' Each filter applies only if the column it needs exists. Otherwise the view is left
        ' unfiltered rather than failing.
        If filtroTipo = "(campos importables)" AndAlso _dtConflictos.Columns.Contains("tipo_conflicto") Then
            dv.RowFilter = "tipo_conflicto IN ('VALORES_DISTINTOS','BD_NULL_EXCEL_VALOR','BD_VALOR_EXCEL_NULL')"
        ElseIf filtroTipo = "(solo pendientes fase 1)" AndAlso _dtConflictos.Columns.Contains("estado") Then
            dv.RowFilter = "estado = 'PENDIENTE'"
        ElseIf filtroTipo = "(decididos fase 1)" AndAlso _dtConflictos.Columns.Contains("estado") Then
            dv.RowFilter = "estado <> 'PENDIENTE'"
        ElseIf filtroTipo.Length > 0 AndAlso Not filtroTipo.StartsWith("(", StringComparison.Ordinal) AndAlso _dtConflictos.Columns.Contains("tipo_conflicto") Then
            dv.RowFilter = "tipo_conflicto = '" & filtroTipo.Replace("'", "''") & "'"
        End If
        ' Rebinding a new view recreates the grid columns, so hiding, renaming and ordering must
        ' run again afterwards.
        dgv.DataSource = dv
        ConfigurarColumnasGrillaConflictos(dgv)
        ActualizarBotonesSegunConflictos()
        If _dualRevisionFase2 Then
            ActualizarResumenEstado()
        End If
    End Sub
    Private Sub AplicarFiltroGrillaFase2()
        If _dgvFase2 Is Nothing Then Return
        If _dtRevisionDml Is Nothing Then
            _dgvFase2.DataSource = Nothing
            Return
        End If
        Dim filtroTipo As String = If(cboFiltroTipo.SelectedItem Is Nothing, "", Convert.ToString(cboFiltroTipo.SelectedItem, System.Globalization.CultureInfo.InvariantCulture))
        Dim dv As New DataView(_dtRevisionDml)
        If filtroTipo = "(DML pendientes)" AndAlso _dtRevisionDml.Columns.Contains("estado") Then
            dv.RowFilter = "estado = 'PENDIENTE'"
        ElseIf filtroTipo.Length > 0 AndAlso Not filtroTipo.StartsWith("(", StringComparison.Ordinal) AndAlso
               _dtRevisionDml.Columns.Contains("tipo_conflicto") Then
            dv.RowFilter = "tipo_conflicto = '" & filtroTipo.Replace("'", "''") & "'"
        End If
        ' Layout is suspended around the rebinding and column setup, so the grid redraws once at
        ' the end.
        _dgvFase2.SuspendLayout()
        Try
            _dgvFase2.DataSource = dv
            ActualizarResumenEstado()
            ConfigurarColumnasGrillaConflictos(_dgvFase2)
        Finally
            _dgvFase2.ResumeLayout()
        End Try
        ActualizarBotonesSegunConflictos()
    End Sub

    ''' <summary>
    ''' SQL review is enabled when the active grid shows at least one row. The duplicate resolver is
    ''' enabled only on the audit tab, and only when the whole conflict table (not the filtered
    ''' view) holds a CLAVE_DUPLICADA or TRAMO_DUPLICADO_BD row, compared without regard to case.
    ''' </summary>
    Private Sub ActualizarBotonesSegunConflictos()
        Dim g = DgvActivo()
        Dim hay As Boolean = (g IsNot Nothing AndAlso g.Rows.Count > 0)
        btnRevisarSql.Enabled = hay
        Dim btnDup = TryCast(FindControlRecursive(Me, "btnResolverDup"), Button)
        If btnDup IsNot Nothing Then
            btnDup.Enabled = Not EnTabFase2Dml() AndAlso _dtConflictos IsNot Nothing AndAlso
                             _dtConflictos.AsEnumerable().Any(Function(r)
                                                           ' The conflict table is assumed to have a
                                                           ' tipo_conflicto column. A null cell is treated as
                                                           ' an empty string.
                                                           Dim t As String = If(r("tipo_conflicto")?.ToString(), "")
                                                           Return String.Equals(t, "CLAVE_DUPLICADA", StringComparison.OrdinalIgnoreCase) OrElse
                                                                  String.Equals(t, "TRAMO_DUPLICADO_BD", StringComparison.OrdinalIgnoreCase)
                                                       End Function)
        End If
    End Sub

    ''' <summary>
    ''' Applies to whichever grid is passed, or to dgv by default. It hides the technical id and SQL
    ''' columns, gives readable headers, and sets a fixed display order. It does nothing when the
    ''' grid has no columns yet.
    ''' </summary>
    Private Sub ConfigurarColumnasGrillaConflictos(Optional grid As DataGridView = Nothing)
        Dim g = If(grid, dgv)
        If g Is Nothing OrElse g.Columns Is Nothing OrElse g.Columns.Count = 0 Then Return
        For Each ocultar In {"sql_solucion", "id_fichero", "id_desglose_csv", "id_asunto", "id_revision", "num_linea_fichero"}
            If g.Columns.Contains(ocultar) Then
                g.Columns(ocultar).Visible = False
            End If
        Next
        RenombrarColumnaGrillaSiExiste(g, "campo_diccionario", "Campo CSV")
        RenombrarColumnaGrillaSiExiste(g, "tabla_destino", "Tabla destino")
        RenombrarColumnaGrillaSiExiste(g, "columna_destino", "Columna destino")
        RenombrarColumnaGrillaSiExiste(g, "valor_fichero", "Fichero (id | val)")
        RenombrarColumnaGrillaSiExiste(g, "valor_bbdd", "BD (id | val)")
        RenombrarColumnaGrillaSiExiste(g, "tipo_conflicto", "Tipo")
        RenombrarColumnaGrillaSiExiste(g, "sugerencia", "Sugerencia")
        RenombrarColumnaGrillaSiExiste(g, "motivo_sugerencia", "Motivo")
        RenombrarColumnaGrillaSiExiste(g, "estado", "Estado")
        RenombrarColumnaGrillaSiExiste(g, "decision_usuario", "Decisión")
        RenombrarColumnaGrillaSiExiste(g, "iso_number", "ISO")
        RenombrarColumnaGrillaSiExiste(g, "weld_no", "Weld")
        RenombrarColumnaGrillaSiExiste(g, "spool_no", "Spool")
        RenombrarColumnaGrillaSiExiste(g, "id_union", "id_union")
        ' DisplayIndex values are handed out in sequence only to the columns that exist. Example:
        ' with weld_no missing, iso_number gets 0 and spool_no gets 1. Columns not in this list
        ' keep the positions that remain.
        Dim orden = New String() {"iso_number", "weld_no", "spool_no", "id_union", "campo_diccionario", "tabla_destino",
                                  "columna_destino", "tipo_conflicto", "estado", "decision_usuario",
                                  "valor_fichero", "valor_bbdd", "sugerencia", "motivo_sugerencia", "id_conflicto"}
        Dim i As Integer = 0
        For Each col In orden
            If g.Columns.Contains(col) Then
                g.Columns(col).DisplayIndex = i
                i += 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Headers are renamed only for columns that exist, so tables that lack some fields still
    ''' display.
    ''' </summary>
    Private Shared Sub RenombrarColumnaGrillaSiExiste(g As DataGridView, nombreCol As String, titulo As String)
        If g.Columns.Contains(nombreCol) Then
            g.Columns(nombreCol).HeaderText = titulo
        End If
    End Sub

    ''' <summary>
    ''' The two conflict types that are resolved by choosing a database candidate instead of a value
    ''' decision.
    ''' </summary>
    Private Shared Function EsConflictoDuplicadoTramoUnion(tipo As String) As Boolean
        Return String.Equals(tipo, "CLAVE_DUPLICADA", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(tipo, "TRAMO_DUPLICADO_BD", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Always reads the current row of the audit grid. The button is disabled on the DML tab, so
    ''' the audit grid is the one in use.
    ''' </summary>
    Private Sub btnResolverDup_Click(sender As Object, e As EventArgs)
        If dgv.CurrentRow Is Nothing Then
            MessageBox.Show(Me, "Seleccione una fila CLAVE_DUPLICADA o TRAMO_DUPLICADO_BD.", "Resolver duplicado",
                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim tipo = CeldaTexto(dgv.CurrentRow, "tipo_conflicto")
        If Not EsConflictoDuplicadoTramoUnion(tipo) Then
            MessageBox.Show(Me, "La fila seleccionada no es un duplicado de tramo/unión.", "Resolver duplicado",
                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' delegar al dialogo de resolver duplicado
        MostrarDialogoResolverClaveDuplicada(dgv.CurrentRow)
    End Sub

    ''' <summary>
    ''' Depth-first search by exact, case-sensitive Name that returns the first match or Nothing.
    ''' </summary>
    Private Shared Function FindControlRecursive(root As Control, name As String) As Control
        If root Is Nothing Then Return Nothing
        If String.Equals(root.Name, name, StringComparison.Ordinal) Then Return root
        For Each child As Control In root.Controls
            Dim found = FindControlRecursive(child, name)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Header cells (row -1) are ignored. Duplicate-type rows open the candidate resolver, and
    ''' every other row, including DML review rows, opens the SQL review dialog.
    ''' </summary>
    Private Sub dgv_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex >= 0 Then
            Dim g = TryCast(sender, DataGridView)
            If g IsNot Nothing Then
                Dim row = g.Rows(e.RowIndex)
                Dim tipo = CeldaTexto(row, "tipo_conflicto")
                If EsConflictoDuplicadoTramoUnion(tipo) Then
                    MostrarDialogoResolverClaveDuplicada(row)
                Else
                    MostrarDialogoRevisionSql(row)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the grid on the active tab, so the same button reviews either audit or DML rows.
    ''' </summary>
    Private Sub btnRevisarSql_Click(sender As Object, e As EventArgs)
        Dim g = DgvActivo()
        If g.CurrentRow Is Nothing Then
            MessageBox.Show(Me, "Seleccione una fila de conflicto.", "Revisar SQL", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        MostrarDialogoRevisionSql(g.CurrentRow)
    End Sub

    ''' <summary>
    ''' Builds a read-only text view of one row and offers copy and decision buttons. Rows whose
    ''' type starts with DML_FASE2 are decided through the review table by the text id_revision. All
    ''' other rows are decided through the numeric id_conflicto.
    ''' </summary>
    Private Sub MostrarDialogoRevisionSql(row As DataGridViewRow)
        If row Is Nothing Then Return

        Dim tipo As String = CeldaTexto(row, "tipo_conflicto")
        Dim esRevisionPlan = tipo.StartsWith("DML_FASE2", StringComparison.OrdinalIgnoreCase)
        Dim idCfg As Long = 0
        Dim idRev As String = ""
        If row.DataGridView.Columns.Contains("id_revision") Then idRev = CeldaTexto(row, "id_revision")

        Dim campo As String = CeldaTexto(row, "campo_diccionario")
        Dim tabla As String = CeldaTexto(row, "tabla_destino")
        Dim col As String = CeldaTexto(row, "columna_destino")
        Dim valBd As String = CeldaTexto(row, "valor_bbdd")
        Dim valFic As String = CeldaTexto(row, "valor_fichero")
        Dim sug As String = CeldaTexto(row, "sugerencia")
        Dim motivo As String = CeldaTexto(row, "motivo_sugerencia")

        If row.DataGridView.Columns.Contains("id_conflicto") Then
            Dim v = row.Cells("id_conflicto").Value
            ' A missing or null id_conflicto leaves idCfg at 0, which the title and the conflict
            ' decision calls then use.
            If v IsNot Nothing AndAlso v IsNot DBNull.Value Then idCfg = Convert.ToInt64(v, System.Globalization.CultureInfo.InvariantCulture)
        End If

        Dim sql As String = CeldaTexto(row, "sql_solucion")

        Using dlg As New Form()
            dlg.Text = If(esRevisionPlan, "Revisar DML fase 2 — " & idRev, "Revisar SQL - conflicto " & idCfg.ToString(System.Globalization.CultureInfo.InvariantCulture))
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.Width = 920
            dlg.Height = 620
            dlg.MinimizeBox = False

            Dim layout As New TableLayoutPanel()
            layout.Dock = DockStyle.Fill
            layout.ColumnCount = 1
            layout.RowCount = 2
            layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))

            Dim txt As New TextBox()
            txt.Dock = DockStyle.Fill
            txt.Multiline = True
            txt.ScrollBars = ScrollBars.Both
            txt.ReadOnly = True
            txt.Font = New Font("Consolas", 9)
            txt.Text = ConstruirTextoRevisionConflicto(idCfg, tipo, campo, tabla, col, valBd, valFic, sug, motivo, sql)

            Dim pnlBtn As New FlowLayoutPanel()
            pnlBtn.Dock = DockStyle.Fill
            pnlBtn.FlowDirection = FlowDirection.RightToLeft

            Dim btnCerrar As New Button() With {.Text = "Cerrar", .DialogResult = DialogResult.Cancel, .AutoSize = True}
            Dim btnCopiar As New Button() With {.Text = "Copiar SQL", .AutoSize = True}
            Dim btnPickBD As New Button() With {.Text = "Decidir: gana BD", .AutoSize = True}
            Dim btnPickFich As New Button() With {.Text = "Decidir: gana fichero", .AutoSize = True}

            AddHandler btnCopiar.Click,
                Sub()
                    Try
                        ' Copies the proposed SQL, or the whole displayed text when no SQL exists.
                        ' A clipboard failure is shown instead of being thrown.
                        Clipboard.SetText(If(String.IsNullOrWhiteSpace(sql), txt.Text, sql))
                        MessageBox.Show(dlg, "Copiado al portapapeles.", "Copiar", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Catch ex As Exception
                        MessageBox.Show(dlg, ex.Message, "Copiar", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End Sub
            AddHandler btnPickBD.Click,
                Sub()
                    ' On success the DML path only refilters the in-memory review table. The
                    ' conflict path lists the conflicts again, passing True in single mode and
                    ' False in dual mode, and refilters. The dialog closes only when the decision
                    ' was saved.
                    Dim ok = If(esRevisionPlan,
                        _imp.GuardarDecisionRevisionDmlFase2(_dtRevisionDml, idRev, "BD"),
                        _imp.GuardarDecisionConflictoImportacion(idCfg, "BD"))
                    If ok Then
                        MessageBox.Show(dlg, "Decisión guardada: gana BD.", "Decisión", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        If esRevisionPlan Then
                            AplicarFiltroGrillaFase2()
                        Else
                            _dtConflictos = _imp.ListarConflictosImportacion(_idFichero, Not _dualRevisionFase2)
                            AplicarFiltroGrilla(Nothing, EventArgs.Empty)
                        End If
                        dlg.Close()
                    Else
                        MessageBox.Show(dlg, _imp.UltimoError, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End Sub
            AddHandler btnPickFich.Click,
                Sub()
                    ' Same flow as the database-wins button, but records FICHERO as the decision.
                    Dim ok = If(esRevisionPlan,
                        _imp.GuardarDecisionRevisionDmlFase2(_dtRevisionDml, idRev, "FICHERO"),
                        _imp.GuardarDecisionConflictoImportacion(idCfg, "FICHERO"))
                    If ok Then
                        MessageBox.Show(dlg, "Decisión guardada: gana fichero.", "Decisión", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        If esRevisionPlan Then
                            AplicarFiltroGrillaFase2()
                        Else
                            _dtConflictos = _imp.ListarConflictosImportacion(_idFichero, Not _dualRevisionFase2)
                            AplicarFiltroGrilla(Nothing, EventArgs.Empty)
                        End If
                        dlg.Close()
                    Else
                        MessageBox.Show(dlg, _imp.UltimoError, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End Sub

            pnlBtn.Controls.Add(btnCerrar)
            pnlBtn.Controls.Add(btnPickFich)
            pnlBtn.Controls.Add(btnPickBD)
            pnlBtn.Controls.Add(btnCopiar)

            layout.Controls.Add(txt, 0, 0)
            layout.Controls.Add(pnlBtn, 0, 1)
            dlg.Controls.Add(layout)
            dlg.CancelButton = btnCerrar
            ' Modal to the review window. Closing with Cancel leaves the grids as they were unless
            ' a decision was saved first.
            dlg.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Lets the user narrow the database candidates for one duplicated file row and match it to one
    ''' of them. Candidates come from the tramo or the union listing, depending on the file type,
    ''' and each is identified by the matching id column.
    ''' </summary>
    Private Sub MostrarDialogoResolverClaveDuplicada(row As DataGridViewRow)
        If row Is Nothing Then Return

        ' Converted without a null check, so the row must carry an id_conflicto value for the
        ' resolver to open.
        Dim idConf As Long = Convert.ToInt64(row.Cells("id_conflicto").Value, System.Globalization.CultureInfo.InvariantCulture)
        Dim idDesglose As Long = 0
        Dim isoNumber As String = CeldaTexto(row, "iso_number")
        Dim weldNo As String = CeldaTexto(row, "weld_no")
        Dim spoolNo As String = CeldaTexto(row, "spool_no")
        Dim motivo As String = CeldaTexto(row, "motivo_sugerencia")

        If row.DataGridView.Columns.Contains("id_desglose_csv") Then
            Dim v = row.Cells("id_desglose_csv").Value
            If v IsNot Nothing AndAlso v IsNot DBNull.Value Then idDesglose = Convert.ToInt64(v, System.Globalization.CultureInfo.InvariantCulture)
        End If

        ' Without the row id from the file the candidates cannot be listed, so the dialog is not
        ' opened.
        If idDesglose <= 0 Then
            MessageBox.Show(Me, "Fila sin id_desglose_csv.", "Resolver duplicado", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim dtCandidatos As DataTable
        Dim esSdump As Boolean = _imp.EsTipoFicheroSdumpImportacion()
        Dim nombreId As String
        If esSdump Then
            dtCandidatos = _imp.ListarCandidatosTramoConflictoDuplicado(_idFichero, idDesglose)
            nombreId = "id_tramo"
        Else
            dtCandidatos = _imp.ListarCandidatosUnionConflictoDuplicado(_idFichero, idDesglose)
            nombreId = "id_union"
        End If

        ' No candidates: the import error is shown if it is not Nothing, otherwise a fixed
        ' message.
        If dtCandidatos Is Nothing OrElse dtCandidatos.Rows.Count = 0 Then
            MessageBox.Show(Me, If(_imp.UltimoError, "No hay candidatos en BD para esta fila."), "Resolver duplicado", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Using dlg As New Form()
            dlg.Text = "Resolver " & CeldaTexto(row, "tipo_conflicto") & " — conflicto " & idConf.ToString(System.Globalization.CultureInfo.InvariantCulture)
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.Width = 820
            dlg.Height = 480
            dlg.MinimizeBox = False

            Dim layout As New TableLayoutPanel()
            layout.Dock = DockStyle.Fill
            layout.ColumnCount = 1
            layout.RowCount = 3
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 72))
            layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))

            Dim lblContext As New Label()
            lblContext.Dock = DockStyle.Fill
            lblContext.Padding = New Padding(8)
            lblContext.Text = "Fichero: ISO=" & isoNumber & " | Weld=" & weldNo & " | Spool=" & spoolNo & Environment.NewLine &
                (If(String.IsNullOrWhiteSpace(motivo), "", motivo & Environment.NewLine)) &
                If(esSdump,
                    "Descarte candidatos erróneos hasta quedar uno, o elija el tramo correcto (se unificarán duplicados en BD).",
                    "Descarte candidatos erróneos hasta quedar uno, o elija directamente la unión correcta.")

            Dim gridCand As New DataGridView()
            gridCand.Dock = DockStyle.Fill
            gridCand.ReadOnly = True
            gridCand.AllowUserToAddRows = False
            gridCand.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            gridCand.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
            ' Bound first to a copy, but refreshGrid runs before the dialog is shown and rebinds
            ' to dtCandidatos itself, so discards remove rows from the visible table.
            gridCand.DataSource = dtCandidatos.Copy()

            Dim pnlCand As New FlowLayoutPanel()
            pnlCand.Dock = DockStyle.Fill
            pnlCand.FlowDirection = FlowDirection.RightToLeft
            pnlCand.Padding = New Padding(0, 6, 8, 0)

            Dim btnCerrar As New Button() With {.Text = "Cerrar", .AutoSize = True, .DialogResult = DialogResult.Cancel}
            Dim btnIgnorar As New Button() With {.Text = "Ignorar fila fichero", .AutoSize = True}
            Dim btnDescartar As New Button() With {.Text = "Descartar candidato seleccionado", .AutoSize = True}
            Dim btnAplicar As New Button() With {.Text = If(esSdump, "Casar con tramo seleccionado", "Casar con unión seleccionada"), .AutoSize = True}
            Dim refreshGrid As Action
            ' Rebinding via Nothing forces the grid to reread the table. Match stays enabled while
            ' one candidate remains, and Discard needs more than one, so the last candidate can
            ' never be discarded.
            refreshGrid = Sub()
                              gridCand.DataSource = Nothing
                              gridCand.DataSource = dtCandidatos
                              btnAplicar.Enabled = dtCandidatos.Rows.Count > 0
                              btnDescartar.Enabled = dtCandidatos.Rows.Count > 1
                          End Sub
            AddHandler btnDescartar.Click,
                Sub()
                    If gridCand.CurrentRow Is Nothing Then Return
                    Dim idCandidatoDescartar As Long = Convert.ToInt64(gridCand.CurrentRow.Cells(nombreId).Value, System.Globalization.CultureInfo.InvariantCulture)
                    ' Discarding removes the candidate only from the in-memory table; no database
                    ' call is made. Example: 3 candidates, two discards, 1 left, Discard is
                    ' disabled and a prompt points to the match button.
                    Dim rowCandidato = dtCandidatos.AsEnumerable().FirstOrDefault(Function(r) Convert.ToInt64(r(nombreId), System.Globalization.CultureInfo.InvariantCulture) = idCandidatoDescartar)
                    If rowCandidato IsNot Nothing Then
                        dtCandidatos.Rows.Remove(rowCandidato)
                    End If
                    refreshGrid()
                    If dtCandidatos.Rows.Count = 1 Then
                        MessageBox.Show(dlg, "Queda un solo candidato: pulse «" & btnAplicar.Text & "».", "Resolver duplicado",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                End Sub
            AddHandler btnAplicar.Click,
                Sub()
                    If gridCand.CurrentRow Is Nothing Then
                        MessageBox.Show(dlg, "Seleccione un candidato.", "Casar", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Return
                    End If
                    Dim idCandidato As Long = Convert.ToInt64(gridCand.CurrentRow.Cells(nombreId).Value, System.Globalization.CultureInfo.InvariantCulture)
                    ' The import object resolves the conflict against the chosen id, using the
                    ' tramo method or the union method depending on the file type.
                    Dim resuelto = If(esSdump,
                        _imp.ResolverClaveDuplicadaTramoImportacion(idConf, idCandidato),
                        _imp.ResolverClaveDuplicadaImportacion(idConf, idCandidato))
                    If resuelto Then
                        ' After a successful match, detection runs again on the UI thread and the
                        ' conflicts are listed again, so the audit grid drops or changes the
                        ' resolved row.
                        _imp.DetectarConflictosImportacion(_idFichero, Nothing)
                        _dtConflictos = _imp.ListarConflictosImportacion(_idFichero, True)
                        AplicarFiltroGrilla(Nothing, EventArgs.Empty)
                        lblEstado.Text = "Duplicado resuelto (" & nombreId & "=" & idCandidato.ToString(System.Globalization.CultureInfo.InvariantCulture) & "). Diferencias re-detectadas."
                        dlg.DialogResult = DialogResult.OK
                        dlg.Close()
                    Else
                        MessageBox.Show(dlg, _imp.UltimoError, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End Sub
            AddHandler btnIgnorar.Click,
                Sub()
                    ' Ignoring stores the IGNORAR decision and lists the conflicts again without
                    ' running detection.
                    If _imp.GuardarDecisionConflictoImportacion(idConf, "IGNORAR") Then
                        _dtConflictos = _imp.ListarConflictosImportacion(_idFichero, True)
                        AplicarFiltroGrilla(Nothing, EventArgs.Empty)
                        dlg.Close()
                    Else
                        MessageBox.Show(dlg, _imp.UltimoError, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End Sub

            pnlCand.Controls.Add(btnCerrar)
            pnlCand.Controls.Add(btnIgnorar)
            pnlCand.Controls.Add(btnDescartar)
            pnlCand.Controls.Add(btnAplicar)

            layout.Controls.Add(lblContext, 0, 0)
            layout.Controls.Add(gridCand, 0, 1)
            layout.Controls.Add(pnlCand, 0, 2)
            dlg.Controls.Add(layout)
            dlg.CancelButton = btnCerrar
            ' Sets the initial button states for the candidate count before the dialog appears.
            refreshGrid.Invoke()
            dlg.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Returns an empty string for a null row, a missing column, Nothing or DBNull. Callers can
    ''' therefore use Length and StartsWith without null checks. The row must belong to a grid.
    ''' </summary>
    Private Shared Function CeldaTexto(row As DataGridViewRow, nombreColumna As String) As String
        If row Is Nothing OrElse Not row.DataGridView.Columns.Contains(nombreColumna) Then Return ""
        Dim v = row.Cells(nombreColumna).Value
        If v Is Nothing OrElse v Is DBNull.Value Then Return ""
        Return Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Formats the review text. The reason line appears only when it is non-empty, and a
    ''' placeholder replaces an empty SQL text. Both inputs come from CeldaTexto and so are never
    ''' Nothing.
    ''' </summary>
    Private Shared Function ConstruirTextoRevisionConflicto(idConf As Long, tipo As String, campo As String,
                                                              tabla As String, columna As String,
                                                              valBd As String, valFichero As String,
                                                              sugerencia As String, motivo As String,
                                                              sqlSol As String) As String
        Dim sb As New StringBuilder()
        sb.AppendLine("=== CONFLICTO " & idConf.ToString(System.Globalization.CultureInfo.InvariantCulture) & " ===")
        sb.AppendLine("Tipo: " & tipo)
        sb.AppendLine("Campo: " & campo)
        sb.AppendLine("Tabla destino: " & tabla)
        sb.AppendLine("Columna destino: " & columna)
        sb.AppendLine()
        sb.AppendLine("--- Valores (2 orígenes) ---")
        sb.AppendLine("BD actual:  " & valBd)
        sb.AppendLine("Fichero:    " & valFichero)
        sb.AppendLine()
        sb.AppendLine("Sugerencia: " & sugerencia)
        If motivo.Length > 0 Then sb.AppendLine("Motivo: " & motivo)
        sb.AppendLine()
        sb.AppendLine("--- SQL propuesto (referencia; el DML usa las decisiones confirmadas) ---")
        sb.AppendLine(If(sqlSol.Length > 0, sqlSol, "(sin SQL generado para este tipo de conflicto)"))
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Suggests a file name made of the asunto and a local timestamp, then shows how many
    ''' statements the import object wrote. Cancelling the save dialog exports nothing.
    ''' </summary>
    Private Sub btnExportar_Click(sender As Object, e As EventArgs)
        If _idFichero <= 0 Then Return
        Using sfd As New SaveFileDialog()
            sfd.Filter = "SQL (*.sql)|*.sql"
            sfd.FileName = "conflictos_import_" & _imp._asunto.ToString(System.Globalization.CultureInfo.InvariantCulture) & "_" &
                DateTime.Now.ToString("yyyyMMdd_HHmmss", System.Globalization.CultureInfo.InvariantCulture) & ".sql"
            If sfd.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim n = _imp.ExportarScriptConflictosCompanero(_idFichero, sfd.FileName)
            MessageBox.Show(Me, "Exportadas " & n.ToString(System.Globalization.CultureInfo.InvariantCulture) & " sentencias." & vbCrLf &
                "Revise el fichero antes de ejecutarlo en PRE.", "Exportar", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Using
    End Sub

    ''' <summary>Diferencias fichero vs BD antes del guardado/confirm usuario en staging (opcional).</summary>
    Public Shared Function MostrarTrasStagingFase1(imp As importacion_datos_cliente, idFichero As Long,
                                                   owner As Form) As Boolean
        ' Conflicts are listed before construction and passed in with omission requested, so the
        ' Shown handler displays them without running detection again.
        Dim dtConf As DataTable = Nothing
        If idFichero > 0 Then dtConf = imp.ListarConflictosImportacion(idFichero, True)
        Using dlg As New LorneRel_CompaneroConflictosForm(imp, idFichero, modoTrasStaging:=True, omitirAutoDetectar:=True, dtConflictosPreCargado:=dtConf)
            ' An owner that is missing, disposed or without a handle is not used, and the dialog
            ' opens without an owner. If the owner is disposed during the owned call, the result
            ' is False.
            If owner Is Nothing OrElse owner.IsDisposed OrElse Not owner.IsHandleCreated Then
                Return dlg.ShowDialog() = DialogResult.OK
            End If
            Try
                Return dlg.ShowDialog(owner) = DialogResult.OK
            Catch ex As ObjectDisposedException
                Return False
            End Try
        End Using
    End Function

    ''' <summary>Control IDs: revisar diferencias fichero/BD y confirmar en la misma ventana antes de INSERT maestros 2/7-7/7.</summary>
    Public Shared Function MostrarAntesControlIdsInsert(imp As importacion_datos_cliente, idFichero As Long,
                                                         owner As Form) As Boolean
        ' Same flow as the after-staging entry point, but in control-IDs mode, so confirming also
        ' runs the blocking-conflict check and the master inserts.
        Dim dtConf As DataTable = Nothing
        If idFichero > 0 Then dtConf = imp.ListarConflictosImportacion(idFichero, True)
        Using dlg As New LorneRel_CompaneroConflictosForm(imp, idFichero, modoAntesControlIds:=True, omitirAutoDetectar:=True, dtConflictosPreCargado:=dtConf)
            If owner Is Nothing OrElse owner.IsDisposed OrElse Not owner.IsHandleCreated Then
                Return dlg.ShowDialog() = DialogResult.OK
            End If
            Try
                Return dlg.ShowDialog(owner) = DialogResult.OK
            Catch ex As ObjectDisposedException
                Return False
            End Try
        End Using
    End Function

    ''' <summary>Revisión desde resumen fase 2 (pre-ejecución DML).</summary>
    Public Shared Function MostrarPreDml(imp As importacion_datos_cliente, idFichero As Long,
                                           planes As List(Of LorneRelPlanFilaImportacion),
                                           owner As Form,
                                           Optional dtConflictos As DataTable = Nothing,
                                           Optional dtRevisionDml As DataTable = Nothing) As Boolean
        ' Detection is skipped only when a table was supplied. With neither table and a valid id,
        ' the Shown handler clicks Detect instead.
        Dim omitir = (dtConflictos IsNot Nothing OrElse dtRevisionDml IsNot Nothing)
        Using dlg As New LorneRel_CompaneroConflictosForm(imp, idFichero, planes, modoPreDml:=True, omitirAutoDetectar:=omitir, dtConflictosPreCargado:=dtConflictos, dtRevisionDmlPreCargado:=dtRevisionDml)
            If owner Is Nothing OrElse owner.IsDisposed OrElse Not owner.IsHandleCreated Then
                Return dlg.ShowDialog() = DialogResult.OK
            End If
            Try
                Return dlg.ShowDialog(owner) = DialogResult.OK
            Catch ex As ObjectDisposedException
                Return False
            End Try
        End Using
    End Function

    ''' <summary>Revisión con el último fichero cargado, sin decisión obligatoria.</summary>
    Public Shared Sub Mostrar(imp As importacion_datos_cliente, owner As Form)
        ' Opens on the last loaded id in the standalone mode and ignores the dialog result.
        Dim idFichero As Long = imp.UltimoIdFichero
        Using dlg As New LorneRel_CompaneroConflictosForm(imp, idFichero)
            dlg.ShowDialog(owner)
        End Using
    End Sub

    ''' <summary>
    ''' Detaches itself so it runs only once per window. Task.Yield lets the window finish appearing
    ''' before the detection click runs.
    ''' </summary>
    Private Async Sub Form_ShownDetectarConflictos(sender As Object, e As EventArgs)
        RemoveHandler Me.Shown, AddressOf Form_ShownDetectarConflictos
        Await Task.Yield()
        btnDetectar.PerformClick()
    End Sub

    ''' <summary>
    ''' Fills the grids without running detection. It lists conflicts and DML review rows only when
    ''' they were not preloaded, brings the DML tab to the front in dual mode, then refilters and
    ''' enables buttons from what is now visible. The wait cursor is always reset.
    ''' </summary>
    Private Async Sub Form_ShownConDatosPreCargados(sender As Object, e As EventArgs)
        RemoveHandler Me.Shown, AddressOf Form_ShownConDatosPreCargados
        Await Task.Yield()
        Me.UseWaitCursor = True
        Try
            If _dtConflictos Is Nothing AndAlso _idFichero > 0 Then
                _dtConflictos = Await Task.Run(Function() _imp.ListarConflictosImportacion(_idFichero, True))
            End If
            If _dualRevisionFase2 AndAlso _dtRevisionDml Is Nothing AndAlso _planes IsNot Nothing Then
                Await CargarRevisionDmlFase2Async()
            End If
            If _dualRevisionFase2 AndAlso _tabRevision IsNot Nothing Then
                _tabRevision.SelectedIndex = 1
            End If
            AplicarFiltroGrilla(Nothing, EventArgs.Empty)
            ActualizarResumenEstado()
            Dim pendientes = _imp.ContarRevisionDmlFase2Pendiente(_dtRevisionDml)
            ' Example: an empty active grid with 2 pending review rows still counts as having DML,
            ' so review and export are enabled.
            Dim hayDml = DgvActivo().Rows.Count > 0 OrElse pendientes > 0
            btnRevisarSql.Enabled = hayDml
            btnExportar.Enabled = hayDml
            ActualizarBotonesSegunConflictos()
            ' In pre-DML, control-IDs and after-staging modes Confirm is always enabled. In the
            ' other modes it depends on hayDml.
            btnConfirmar.Enabled = _modoPreDml OrElse _modoAntesControlIds OrElse hayDml OrElse _modoTrasStaging
        Finally
            Me.UseWaitCursor = False
        End Try
    End Sub

    ''' <summary>
    ''' Loads a workbook as the current import file. The load runs inside Task.Run on a dedicated
    ''' STA thread, and progress text is sent back to the status label. On success it adopts the new
    ''' file id and re-enables Detect for it.
    ''' </summary>
    Private Async Sub btnCargarExcel_Click(sender As Object, e As EventArgs)
        Using ofd As New OpenFileDialog()
            ofd.Title = "Excel WDUMP - importación unificada (fase 1)"
            ofd.Filter = "Excel (*.xlsx)|*.xlsx|Todos|*.*"
            If ofd.ShowDialog(Me) <> DialogResult.OK Then Return

            btnCargarExcel.Enabled = False
            btnDetectar.Enabled = False
            Me.UseWaitCursor = True
            Try
                ' Progress is created on the UI thread, so each message reported from the worker
                ' updates the label on the UI thread.
                Dim progreso As New Progress(Of String)(Sub(m) lblEstado.Text = m)
                Dim cargado = Await Task.Run(Function()
                                                 Return EjecutarEnHiloSta(
                                                      Function()
                                                          Return _imp.ProcesarExcelComoFicheroImportacion(
                                                              ofd.FileName, "WDUMP", False, progreso, Nothing)
                                                      End Function)
                                             End Function)

                If Not cargado.Ok Then
                    ' The import object's error text is preferred over the result message when it
                    ' is non-blank.
                    Dim msg = If(String.IsNullOrWhiteSpace(_imp.UltimoError), cargado.Mensaje, _imp.UltimoError)
                    MessageBox.Show(Me, msg, "Import Excel", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If

                ' id_fichero de staging; si no viene informado se usa IdCompaneroCarga.
                _idFichero = If(cargado.IdFichero > 0, cargado.IdFichero, cargado.IdCompaneroCarga)
                lblEstado.Text = cargado.Mensaje & " Ejecute fase 2 en el resumen y vuelva aquí para detectar conflictos."
                If cargado.AvisosCabecera.Count > 0 Then
                    MessageBox.Show(Me, String.Join(Environment.NewLine, cargado.AvisosCabecera),
                        "Avisos cabeceras", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                ' Detect is re-enabled only here. After a failed or cancelled load it stays
                ' disabled.
                btnDetectar.Enabled = (_idFichero > 0)
            Finally
                Me.UseWaitCursor = False
                btnCargarExcel.Enabled = True
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Validates the id, runs detection off the UI thread, lists the conflicts and, in dual mode,
    ''' the DML review rows, then sets the button states. A detection error is shown but does not
    ''' stop the listing.
    ''' </summary>
    Private Async Sub btnDetectar_Click(sender As Object, e As EventArgs)
        ' Same fallback to the last loaded id as in the constructor, applied when the window
        ' started without one.
        If _idFichero <= 0 Then _idFichero = _imp.UltimoIdFichero
        If _idFichero <= 0 Then Return

        Dim errorValidacion As String = Nothing
        If Not _imp.ValidarIdFicheroParaImportacion(_idFichero, errorValidacion) Then
            MessageBox.Show(Me, errorValidacion, "Detección de diferencias", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        btnDetectar.Enabled = False
        Me.UseWaitCursor = True
        Try
            Dim progreso As New Progress(Of String)(Sub(m) lblEstado.Text = m)
            Dim n As Integer = Await Task.Run(
                 Function()
                     Return _imp.DetectarConflictosImportacion(_idFichero, progreso)
                 End Function)
            If Not String.IsNullOrWhiteSpace(_imp.UltimoError) Then
                MessageBox.Show(Me, _imp.UltimoError, "Detección de diferencias", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If

            _dtConflictos = Await Task.Run(Function() _imp.ListarConflictosImportacion(_idFichero, True))
            If _dualRevisionFase2 Then
                Await CargarRevisionDmlFase2Async()
            End If
            If _dualRevisionFase2 AndAlso _tabRevision IsNot Nothing Then
                _tabRevision.SelectedIndex = 1
            End If
            AplicarFiltroGrilla(Nothing, EventArgs.Empty)
            ActualizarResumenEstado()

            Dim nPendDml = _imp.ContarRevisionDmlFase2Pendiente(_dtRevisionDml)
            ' Counts rows on the active grid plus pending DML review rows to decide whether review
            ' and export have anything to show.
            Dim hayDml = DgvActivo().Rows.Count > 0 OrElse nPendDml > 0
            btnRevisarSql.Enabled = hayDml
            ' Export also becomes available when detection reported rows, even if the current
            ' filter hides them all.
            btnExportar.Enabled = hayDml OrElse n > 0
            ActualizarBotonesSegunConflictos()
            ' In the standalone mode, Confirm is enabled when something is visible or pending, or
            ' when detection found nothing. Example: n = 0 with an empty grid still allows
            ' confirming.
            btnConfirmar.Enabled = _modoPreDml OrElse _modoAntesControlIds OrElse hayDml OrElse (n = 0)
        Finally
            Me.UseWaitCursor = False
            ' Detect is always re-enabled, even after an exception, so the user can try again.
            btnDetectar.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Async listing of the DML review rows, with the same guards as the synchronous version. The
    ''' previous table is captured in a local before the background call, so the worker does not
    ''' read the field while it is being replaced.
    ''' </summary>
    Private Async Function CargarRevisionDmlFase2Async() As Task
        If Not _dualRevisionFase2 OrElse _planes Is Nothing OrElse _idFichero <= 0 Then Return
        Dim dtAnterior As DataTable = _dtRevisionDml
        _dtRevisionDml = Await Task.Run(
            Function()
                Return _imp.ListarRevisionDmlFase2DesdePlanes(_idFichero, _planes, dtAnterior)
            End Function)
        If EnTabFase2Dml() Then
            AplicarFiltroGrilla(Nothing, EventArgs.Empty)
        End If
    End Function

End Class
