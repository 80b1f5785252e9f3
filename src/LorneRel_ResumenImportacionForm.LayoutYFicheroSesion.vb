' Builds and drives the LorneRel import summary window. It lays out three panes and fills the
' action strip with phase buttons and selectors created at run time. It also ties the chosen file
' type and a previously imported session file to the importacion_datos_cliente service held in
' _imp. Load fixes the order: pane layout first, then every dynamic control, then one reorder and
' height fit of the action strip, and finally the view refresh. _imp and the summary in _res are
' the shared state, and when _imp is Nothing the window only shows the summary, with the action
' row collapsed. A chosen session file is reloaded into its combo, activated in the service and
' copied into _res, while a guard flag keeps programmatic combo changes from re-entering
' activation.
Imports System.Data
Imports MySqlConnector

Partial Public Class LorneRel_ResumenImportacionForm
    Inherits Form

    ''' <summary>Tras una fase 1 exitosa, hasta que se aplique DML (fase 2), no se permite repetir la carga completa.</summary>
    Private _revisionPreDmlCompletada As Boolean = False

    Private _logFase2 As New List(Of String)
    Private ReadOnly _syncOperacionesDbImportadorUi As New Object()
    Private _operacionDbImportadorEnCurso As Boolean = False
    ''' <summary>
    ''' Guard flag raised while code changes the file or type combos itself.
    ''' cboFicheroImportacionSesion_SelectedIndexChanged returns at once while it is True, so a
    ''' reload does not activate a file by accident.
    ''' </summary>
    Private _sincronizandoSelectorFicheroImportacion As Boolean = False
    Private _fase1EnEjecucion As Boolean = False
    Private _uiCerrada As Boolean = False
    Private _ultimaEtapaProgresoLog As String = ""
    Private _ultimoIdEnvioLoteSpool As Long = 0

    ''' <summary>
    ''' The service is mandatory on this path and a null one throws ArgumentNullException before any
    ''' field is set.
    ''' </summary>
    Public Sub New(servicioImportacion As importacion_datos_cliente)
        InitializeComponent()

        If servicioImportacion Is Nothing Then
            Throw New ArgumentNullException(NameOf(servicioImportacion))
        End If

        _imp = servicioImportacion
        ' Starts from the service's last summary when it has one, otherwise from an empty summary,
        ' so _res is never Nothing after this constructor.
        _res = If(_imp.UltimoResumen, New LorneRelResumenImportacion())
        _planes = Nothing
    End Sub

    ''' <summary>Modal sin refresco automático (compatibilidad).</summary>
    Public Shared Sub MostrarModal(owner As IWin32Window, resumen As LorneRelResumenImportacion)
        ' Builds the form from a summary alone, shown modally and disposed when it closes.
        Using dlg As New LorneRel_ResumenImportacionForm(resumen)
            dlg.ShowDialog(owner)
        End Using
    End Sub

    ''' <summary>Modal con refresco del resumen tras cada fase (2 pasos dentro del mismo <c>Form</c>).</summary>
    Public Shared Sub MostrarModalFlujoDosFases(owner As IWin32Window, servicioImportacion As importacion_datos_cliente)
        ' Builds the form from the live service, so the window can run the phases and refresh the
        ' summary after each one.
        Using dlg As New LorneRel_ResumenImportacionForm(servicioImportacion)
            dlg.ShowDialog(owner)
        End Using
    End Sub

    Private Sub LorneRel_ResumenImportacionForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        WindowState = FormWindowState.Maximized
        ConfigurarLayoutTresPaneles()
        ConfigurarPanelAccionesDescarga()

        ' Summary-only mode: the action row is hidden and its height forced to 0 so the grid takes
        ' the whole left pane.
        If _imp Is Nothing Then
            pnlAcciones.Visible = False
            tlpMain.RowStyles(0).SizeType = SizeType.Absolute
            tlpMain.RowStyles(0).Height = 0
            Text = "Resumen importación LorneRel"
        Else
            ' Runs before ConfigurarBotonAbrirCarpetaSqlControlIds and the rest so the checkbox,
            ' or its run-time copy, is already in flowAcciones when controls are reordered later.
            AsegurarCheckSoloGenerarSqlVisible()
            ConfigurarBotonAbrirCarpetaSqlControlIds()
            chkSoloGenerarSqlControlIds.Checked = _imp.SoloGenerarSqlControlIdsTrasFase1
            ' In the fast control-IDs process the phase 1 and phase 2 buttons get that flow's
            ' captions, and the DML button is made visible.
            If _imp.UsarNuevoProcesoControlIdsRapido Then
                btnFase1Cargar.Text = "1. Cargar fichero → control IDs + preflight"
                btnFase2AplicarDml.Text = "2. Aplicar INSERT/UPDATE en tablas destino"
                btnFase2AplicarDml.Visible = True
            End If
            ConfigurarZonaControlCliente()
        End If

        cmbFiltro.Items.Clear()
        cmbFiltro.Items.Add("(Todos)")
        cmbFiltro.Items.Add("INSERT")
        cmbFiltro.Items.Add("UPDATE")
        cmbFiltro.Items.Add("SIN_CAMBIOS")
        cmbFiltro.Items.Add("AVISO")
        cmbFiltro.SelectedIndex = 0
        ConfigurarColumnasGrid()

        ' The handler is attached only after SelectedIndex = 0, so setting the default does not
        ' fire FiltroCambiado before the grid is set up.
        AddHandler cmbFiltro.SelectedIndexChanged, AddressOf FiltroCambiado
        ' The type selector is created before the file selector, so the service already holds the
        ' chosen type when the imported-file list is first loaded.
        ConfigurarSelectorTipoFicheroImportacion()
        ConfigurarSelectorFicheroImportacionSesion()
        ConfigurarBotonAuditoriaBdVsFichero()
        ConfigurarBotonConflictosTemporales()
        ConfigurarBotonCompaneroConflictos()
        ConfigurarBotonReejecutarInsertMaestros()
        ConfigurarSemaforoImportacion()
        ConfigurarBotonFase1Excel()
        ConfigurarBotonVerConciliacionControlIds()
        ' Reordering comes after every Configurar* call because several of them add controls at
        ' fixed indices, and this pass sets the final order.
        ReorganizarOrdenControlesFlowAcciones()
        ' Height is fitted only once the strip holds all its controls, since the wrapped row count
        ' decides PreferredSize.
        AjustarAlturaPanelAcciones()
        ActualizarVista()
    End Sub

    Private Sub LorneRel_ResumenImportacionForm_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        AjustarProporcionColumnas()
    End Sub

    Private Sub LorneRel_ResumenImportacionForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' BeginInvoke posts the call to the message queue, so the split proportions are computed
        ' after the Shown handler returns, once the maximized sizes apply.
        BeginInvoke(New MethodInvoker(AddressOf AjustarProporcionColumnas))
    End Sub

    ''' <summary>
    ''' Nests a second SplitContainer in splitMain's left panel: tlpMain moves to its left side and
    ''' a new client-process group goes to its right, with splitMain.Panel2 as the third pane. The
    ''' nesting is done once, and later calls only re-apply the proportions.
    ''' </summary>
    Private Sub ConfigurarLayoutTresPaneles()
        If splitMain Is Nothing Then Return
        If splitProcesos Is Nothing Then
            splitProcesos = New SplitContainer() With {
                .Dock = DockStyle.Fill,
                .Orientation = Orientation.Vertical,
                .SplitterWidth = 6
            }
            splitProcesos.SuspendLayout()

            ' tlpMain has to leave splitMain.Panel1 before it can be added to the new container,
            ' because a control has a single parent.
            splitMain.Panel1.Controls.Remove(tlpMain)
            splitProcesos.Panel1.Controls.Add(tlpMain)

            grpControlCliente = New GroupBox() With {
                .Dock = DockStyle.Fill,
                .Text = "Proceso envío cliente",
                .Font = New Font("Tahoma", 9, FontStyle.Bold)
            }
            tlpControlCliente = New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 1,
                .RowCount = 2
            }
            ' The client pane's action list gets 62% of the height and the read-only text box the
            ' remaining 38%.
            tlpControlCliente.RowStyles.Add(New RowStyle(SizeType.Percent, 62.0F))
            tlpControlCliente.RowStyles.Add(New RowStyle(SizeType.Percent, 38.0F))
            flowAccionesCliente = New FlowLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .WrapContents = False,
                .AutoScroll = True,
                .AutoSize = False,
                .FlowDirection = FlowDirection.TopDown,
                .Padding = New Padding(8, 6, 8, 6)
            }
            txtResumenCliente = New TextBox() With {
                .Dock = DockStyle.Fill,
                .Multiline = True,
                .ReadOnly = True,
                .ScrollBars = ScrollBars.Vertical,
                .Font = New Font("Consolas", 9, FontStyle.Regular),
                .Text = "Acciones de control cliente:" & Environment.NewLine &
                        "- Seleccionar fichero ref (nombre/fecha)." & Environment.NewLine &
                        "- Comparar BD vs fichero." & Environment.NewLine &
                        "- Comparar dataset a enviar." & Environment.NewLine &
                        "- Baseline / rechazadas / checklist."
            }
            tlpControlCliente.Controls.Add(flowAccionesCliente, 0, 0)
            tlpControlCliente.Controls.Add(txtResumenCliente, 0, 1)
            grpControlCliente.Controls.Add(tlpControlCliente)
            splitProcesos.Panel2.Controls.Add(grpControlCliente)
            splitMain.Panel1.Controls.Add(splitProcesos)
            splitProcesos.ResumeLayout()
        End If

        AjustarProporcionColumnas()
    End Sub

    Private Sub ConfigurarPanelAccionesDescarga()
        If flowAcciones Is Nothing OrElse pnlAcciones Is Nothing Then Return

        ' Evita scroll vertical oculto y maximiza uso horizontal del panel de acciones.
        pnlAcciones.AutoScroll = False
        flowAcciones.SuspendLayout()
        flowAcciones.WrapContents = True
        flowAcciones.AutoScroll = False
        ' AutoSize with GrowAndShrink makes PreferredSize follow the wrapped rows, and
        ' AjustarAlturaPanelAcciones reads that value to size the action row.
        flowAcciones.AutoSize = True
        flowAcciones.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flowAcciones.FlowDirection = FlowDirection.LeftToRight
        flowAcciones.Dock = DockStyle.Top
        flowAcciones.Padding = New Padding(0, 0, 0, 4)
        flowAcciones.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Puts the known action controls first in the listed order and adds line breaks after groups.
    ''' Controls that are not listed keep their relative order after these.
    ''' </summary>
    Private Sub ReorganizarOrdenControlesFlowAcciones()
        If flowAcciones Is Nothing Then Return

        Dim ordenParaMover = New List(Of Control)()
        For Each c In New Control() {
            btnFase1Cargar,
            btnFase1Excel,
            btnFase2AplicarDml,
            chkLimpiarDesglose,
            chkSoloGenerarSqlControlIds,
            chkSoloGenerarSqlControlIdsRuntime,
            lblTipoFicheroImportacion,
            cboTipoFicheroImportacion,
            lblFicheroImportacionSesion,
            cboFicheroImportacionSesion,
            btnSeleccionarFicheroImportacion,
            btnCompaneroConflictos,
            btnReejecutarInsertMaestros,
            btnResolverConflictosTemporales,
            btnAbrirCarpetaSqlControlIds,
            btnVerConciliacionControlIds,
            btnAuditoriaBdVsFichero
        }
            ' Null controls and controls that are not in flowAcciones are skipped, so indices stay
            ' contiguous. For example, if btnFase1Excel is missing, btnFase2AplicarDml takes index
            ' 1.
            If c Is Nothing Then Continue For
            If Not flowAcciones.Controls.Contains(c) Then Continue For
            ordenParaMover.Add(c)
        Next

        For i As Integer = 0 To ordenParaMover.Count - 1
            flowAcciones.Controls.SetChildIndex(ordenParaMover(i), i)
        Next

        ' The first line ends after the SQL-only checkbox, and the run-time copy replaces the
        ' designer one as the anchor when that copy was added.
        Dim anclaSalto As Control = chkSoloGenerarSqlControlIds
        If chkSoloGenerarSqlControlIdsRuntime IsNot Nothing AndAlso flowAcciones.Controls.Contains(chkSoloGenerarSqlControlIdsRuntime) Then
            anclaSalto = chkSoloGenerarSqlControlIdsRuntime
        End If
        If anclaSalto IsNot Nothing Then
            flowAcciones.SetFlowBreak(anclaSalto, True)
        End If
        If btnSeleccionarFicheroImportacion IsNot Nothing Then
            flowAcciones.SetFlowBreak(btnSeleccionarFicheroImportacion, True)
        End If
        ' The third break falls after the reconciliation button, or after the companion-conflicts
        ' button only when the reconciliation button does not exist.
        If btnVerConciliacionControlIds IsNot Nothing Then
            flowAcciones.SetFlowBreak(btnVerConciliacionControlIds, True)
        ElseIf btnCompaneroConflictos IsNot Nothing Then
            flowAcciones.SetFlowBreak(btnCompaneroConflictos, True)
        End If
    End Sub

    ''' <summary>
    ''' Sizes row 0 of tlpMain to fit the action strip plus the traffic-light, path and progress
    ''' labels, clamped to 190–280 px.
    ''' </summary>
    Private Sub AjustarAlturaPanelAcciones()
        If pnlAcciones Is Nothing OrElse flowAcciones Is Nothing OrElse tlpMain Is Nothing OrElse tlpMain.RowStyles.Count = 0 Then Return

        ' Forces layout first so PreferredSize reflects the controls added by the Configurar*
        ' calls.
        flowAcciones.PerformLayout()

        Dim altoFlujo = Math.Max(flowAcciones.PreferredSize.Height, flowAcciones.Height)
        Dim altoSemaforo = If(lblSemaforoImportacion Is Nothing, 0, lblSemaforoImportacion.Height)
        Dim altoRuta = If(lblRutaFichero Is Nothing, 0, lblRutaFichero.Height)
        ' The progress panel counts only while it is visible; hidden, it adds 0.
        Dim altoProgreso = If(pnlProgresoFase1 IsNot Nothing AndAlso pnlProgresoFase1.Visible, pnlProgresoFase1.Height, 0)
        Dim holgura = pnlAcciones.Padding.Vertical + 10

        Dim altoObjetivo = altoFlujo + altoSemaforo + altoRuta + altoProgreso + holgura
        ' Worked example: flow 120 + traffic light 24 + path 20 + padding 6 + 10 gives 180, which
        ' is raised to 190. A total of 300 is cut to 280.
        altoObjetivo = CInt(Math.Max(190.0F, Math.Min(280.0F, altoObjetivo)))

        tlpMain.RowStyles(0).SizeType = SizeType.Absolute
        tlpMain.RowStyles(0).Height = altoObjetivo
    End Sub

    ''' <summary>
    ''' Gives splitMain 80% of its width for the left side and splits the inner container 50/50. For
    ''' example, 1500 px puts splitMain's splitter at 1200. Both right panels are uncollapsed first.
    ''' </summary>
    Private Sub AjustarProporcionColumnas()
        If splitMain Is Nothing Then Return
        splitMain.Panel2Collapsed = False
        ' A zero width, for example before the form is sized, skips the split rather than
        ' computing a distance of 0.
        If splitMain.ClientSize.Width > 0 Then
            Dim ideal = CInt(splitMain.ClientSize.Width * 0.8)
            SetSafeSplitterDistance(splitMain, ideal)
        End If
        If splitProcesos IsNot Nothing Then
            splitProcesos.Panel2Collapsed = False
            If splitProcesos.ClientSize.Width > 0 Then
                Dim idealProc = CInt(splitProcesos.ClientSize.Width * 0.5)
                SetSafeSplitterDistance(splitProcesos, idealProc)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clamps the requested distance between Panel1MinSize and the largest value that still leaves
    ''' Panel2MinSize plus the splitter. It does nothing when no such value exists, because an
    ''' out-of-range SplitterDistance assignment throws.
    ''' </summary>
    Private Shared Sub SetSafeSplitterDistance(sc As SplitContainer, desiredDistance As Integer)
        If sc Is Nothing Then Return
        Dim splitterWidth = Math.Max(0, sc.SplitterWidth)
        ' Uses width for vertical splitters and height for horizontal ones, since the distance
        ' runs along that axis.
        Dim totalWidth As Integer = If(sc.Orientation = Orientation.Vertical, sc.ClientSize.Width, sc.ClientSize.Height)
        If totalWidth <= 0 Then Return
        Dim availableWidth = Math.Max(0, totalWidth - splitterWidth)
        Dim minLeft = Math.Max(0, sc.Panel1MinSize)
        Dim minRight = Math.Max(0, sc.Panel2MinSize)
        Dim maxDistance = availableWidth - minRight
        If maxDistance < minLeft Then Return
        ' Example: total 1000, splitter 6 and both minimums 25 give a maximum of 969. A request of
        ' 800 stays at 800, and 990 becomes 969.
        Dim target = Math.Max(minLeft, Math.Min(desiredDistance, maxDistance))
        If target < minLeft OrElse target > maxDistance Then Return
        ' Assigns only when the value changes, so repeated Resize events do not set the same
        ' distance again.
        If target <> sc.SplitterDistance Then
            sc.SplitterDistance = target
        End If
    End Sub

    ''' <summary>
    ''' Makes sure the SQL-only checkbox is in the action strip and visible. If the designer control
    ''' ends up 4 px or smaller in either dimension, it adds a run-time checkbox with the same text
    ''' once.
    ''' </summary>
    Private Sub AsegurarCheckSoloGenerarSqlVisible()
        If _imp Is Nothing Then Return

        flowAcciones.WrapContents = True
        chkSoloGenerarSqlControlIds.Text = "Solo generar SQL control IDs"
        chkSoloGenerarSqlControlIds.AutoSize = True
        chkSoloGenerarSqlControlIds.Anchor = AnchorStyles.Left
        chkSoloGenerarSqlControlIds.Visible = True
        If Not flowAcciones.Controls.Contains(chkSoloGenerarSqlControlIds) Then
            flowAcciones.Controls.Add(chkSoloGenerarSqlControlIds)
        End If

        If chkSoloGenerarSqlControlIds.Width <= 4 OrElse chkSoloGenerarSqlControlIds.Height <= 4 Then
            If chkSoloGenerarSqlControlIdsRuntime Is Nothing Then
                chkSoloGenerarSqlControlIdsRuntime = New CheckBox() With {
                    .Name = "chkSoloGenerarSqlControlIdsRuntime",
                    .Text = "Solo generar SQL control IDs",
                    .AutoSize = True,
                    .Anchor = AnchorStyles.Left
                }
                flowAcciones.Controls.Add(chkSoloGenerarSqlControlIdsRuntime)
            End If
        End If
        flowAcciones.PerformLayout()
    End Sub

    ''' <summary>
    ''' Exists only in the older process: the button is skipped when the fast control-IDs process is
    ''' active, and it is created once and starts disabled.
    ''' </summary>
    Private Sub ConfigurarBotonAuditoriaBdVsFichero()
        If _imp Is Nothing OrElse _imp.UsarNuevoProcesoControlIdsRapido Then Return
        If btnAuditoriaBdVsFichero IsNot Nothing Then Return

        btnAuditoriaBdVsFichero = New Button() With {
            .AutoSize = True,
            .Name = "btnAuditoriaBdVsFichero",
            .Padding = New Padding(4, 0, 4, 0),
            .Text = "3. Auditar BD vs fichero (nuevos/faltantes)",
            .Enabled = False
        }
        flowAcciones.Controls.Add(btnAuditoriaBdVsFichero)
        ' In Load this index is later reset by ReorganizarOrdenControlesFlowAcciones, which lists
        ' this button last.
        flowAcciones.Controls.SetChildIndex(btnAuditoriaBdVsFichero, 2)
    End Sub

    ''' <summary>
    ''' Created once and disabled for every service-backed run. Index 3 is provisional, because Load
    ''' reorders the strip afterwards.
    ''' </summary>
    Private Sub ConfigurarBotonConflictosTemporales()
        If _imp Is Nothing Then Return
        If btnResolverConflictosTemporales IsNot Nothing Then Return

        btnResolverConflictosTemporales = New Button() With {
            .AutoSize = True,
            .Name = "btnResolverConflictosTemporales",
            .Padding = New Padding(4, 0, 4, 0),
            .Text = "Resolver conflictos temporales",
            .Enabled = False
        }
        flowAcciones.Controls.Add(btnResolverConflictosTemporales)
        flowAcciones.Controls.SetChildIndex(btnResolverConflictosTemporales, 3)
    End Sub

    Private Sub ConfigurarSelectorTipoFicheroImportacion()
        If _imp Is Nothing Then Return
        If cboTipoFicheroImportacion IsNot Nothing Then Return

        lblTipoFicheroImportacion = New Label() With {
            .AutoSize = True,
            .Name = "lblTipoFicheroImportacion",
            .Text = "Tipo fichero:",
            .Padding = New Padding(0, 6, 4, 0),
            .Anchor = AnchorStyles.Left
        }
        cboTipoFicheroImportacion = New ComboBox() With {
            .Name = "cboTipoFicheroImportacion",
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Width = 110,
            .Anchor = AnchorStyles.Left
        }
        ' WDUMP and SDUMP are always offered, and FJDUMP only for an asunto that the service marks
        ' as the FJDUMP pilot.
        cboTipoFicheroImportacion.Items.Add("WDUMP")
        cboTipoFicheroImportacion.Items.Add("SDUMP")
        If _imp.EsAsuntoPilotoFjdump() Then
            cboTipoFicheroImportacion.Items.Add("FJDUMP")
        End If
        ' The service type is compared in upper case, and blank or unknown values fall back to
        ' WDUMP. For example, "fjdump" on a non-pilot asunto selects WDUMP.
        Dim tipoActual = If(String.IsNullOrWhiteSpace(_imp.CodTipoFicheroImportacion), "WDUMP", _imp.CodTipoFicheroImportacion.ToUpperInvariant())
        If cboTipoFicheroImportacion.Items.Contains(tipoActual) Then
            cboTipoFicheroImportacion.SelectedItem = tipoActual
        Else
            cboTipoFicheroImportacion.SelectedItem = "WDUMP"
        End If

        flowAcciones.Controls.Add(lblTipoFicheroImportacion)
        flowAcciones.Controls.Add(cboTipoFicheroImportacion)
        ' Enlazar el combo con el servicio de importación antes de recargar la carpeta o
        ' ejecutar la fase 1. Evita cargar/previsualizar con el tipo por defecto y luego
        ' verse obligado a reiniciar el proceso para aplicar la selección del usuario.
        AplicarTipoFicheroImportacionDesdeUi()
        ' Phase 1 button captions follow the selected type, so they are refreshed right after the
        ' type is applied.
        ActualizarTextosBotonesFase1PorTipo()
    End Sub

    ''' <summary>
    ''' Adds the label, the 460 px file combo and the Buscar button to the strip, once, and fills
    ''' the combo straight away.
    ''' </summary>
    Private Sub ConfigurarSelectorFicheroImportacionSesion()
        If _imp Is Nothing Then Return
        If cboFicheroImportacionSesion IsNot Nothing Then Return

        lblFicheroImportacionSesion = New Label() With {
            .AutoSize = True,
            .Name = "lblFicheroImportacionSesion",
            .Text = "Fichero importación:",
            .Padding = New Padding(0, 6, 4, 0),
            .Anchor = AnchorStyles.Left
        }
        cboFicheroImportacionSesion = New ComboBox() With {
            .Name = "cboFicheroImportacionSesion",
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Width = 460,
            .Anchor = AnchorStyles.Left
        }
        btnSeleccionarFicheroImportacion = New Button() With {
            .AutoSize = True,
            .Name = "btnSeleccionarFicheroImportacion",
            .Padding = New Padding(4, 0, 4, 0),
            .Text = "Buscar..."
        }
        flowAcciones.Controls.Add(lblFicheroImportacionSesion)
        flowAcciones.Controls.Add(cboFicheroImportacionSesion)
        flowAcciones.Controls.Add(btnSeleccionarFicheroImportacion)
        CargarComboFicherosImportacionSesion()
    End Sub

    ''' <summary>
    ''' Rebuilds the imported-file list from the service and keeps the requested id selected. It
    ''' uses idPreseleccion when it is positive, otherwise the id selected before the reload, and
    ''' falls back to the placeholder.
    ''' </summary>
    Private Sub CargarComboFicherosImportacionSesion(Optional idPreseleccion As Long = 0)
        If _imp Is Nothing OrElse cboFicheroImportacionSesion Is Nothing Then Return

        ' The guard stays raised through the Finally, so even a failing listing leaves the flag
        ' False. Selections made during the reload do not activate anything, so callers must apply
        ' the selection themselves.
        _sincronizandoSelectorFicheroImportacion = True
        Try
            Dim idSeleccionado = idPreseleccion
            If idSeleccionado <= 0 Then
                Dim itemActual = TryCast(cboFicheroImportacionSesion.SelectedItem, ItemFicheroImportacionSesion)
                If itemActual IsNot Nothing Then idSeleccionado = itemActual.IdFichero
            End If

            cboFicheroImportacionSesion.Items.Clear()
            ' The placeholder has id 0, which AplicarFicheroImportacionSesionDesdeUi treats as "no
            ' file".
            cboFicheroImportacionSesion.Items.Add(New ItemFicheroImportacionSesion(0, "(Seleccione fichero importado...)", "", ""))

            Dim dtFicheros = _imp.ListarFicherosImportacionAsunto(True, Nothing)
            If dtFicheros IsNot Nothing Then
                For Each dr As DataRow In dtFicheros.Rows
                    Dim idFichero = Convert.ToInt64(dr("id_fichero"), Globalization.CultureInfo.InvariantCulture)
                    Dim nombreFichero = If(dr.IsNull("fichero"), "", Convert.ToString(dr("fichero"), Globalization.CultureInfo.InvariantCulture).Trim())
                    Dim estadoFichero = If(dr.IsNull("estado"), "", Convert.ToString(dr("estado"), Globalization.CultureInfo.InvariantCulture).Trim())
                    Dim tipoFichero = If(dr.IsNull("tipo_fichero"), "", Convert.ToString(dr("tipo_fichero"), Globalization.CultureInfo.InvariantCulture).Trim())

                    Dim fechaTexto = ""
                    Dim fechaFichero As DateTime
                    ' The date is parsed with the invariant culture. When it is null or
                    ' unparsable, the date segment is left out of the caption.
                    If Not dr.IsNull("fecha") AndAlso DateTime.TryParse(Convert.ToString(dr("fecha"), Globalization.CultureInfo.InvariantCulture), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, fechaFichero) Then
                        fechaTexto = fechaFichero.ToString("yyyy-MM-dd HH:mm", Globalization.CultureInfo.InvariantCulture)
                    End If

                    Dim nombreMostrado = nombreFichero
                    ' Long names are cut to 48 characters plus "...", and the item still keeps the
                    ' full name for _res.
                    If nombreMostrado.Length > 48 Then nombreMostrado = nombreMostrado.Substring(0, 48) & "..."
                    ' The type segment is always added, even when it is empty. For example, id 57
                    ' of type SDUMP with no date, name or state reads "id=57 · SDUMP".
                    Dim textoCombo = "id=" & idFichero.ToString(Globalization.CultureInfo.InvariantCulture) &
                        " · " & tipoFichero &
                        If(String.IsNullOrWhiteSpace(fechaTexto), "", " · " & fechaTexto) &
                        If(String.IsNullOrWhiteSpace(nombreMostrado), "", " · " & nombreMostrado) &
                        If(String.IsNullOrWhiteSpace(estadoFichero), "", " · " & estadoFichero)
                    cboFicheroImportacionSesion.Items.Add(New ItemFicheroImportacionSesion(idFichero, textoCombo, tipoFichero, nombreFichero))
                Next
            End If

            ' If no item matches idSeleccionado, index 0 is selected, which is the placeholder.
            Dim indice = 0
            For i = 0 To cboFicheroImportacionSesion.Items.Count - 1
                Dim item = TryCast(cboFicheroImportacionSesion.Items(i), ItemFicheroImportacionSesion)
                If item IsNot Nothing AndAlso item.IdFichero = idSeleccionado Then
                    indice = i
                    Exit For
                End If
            Next
            cboFicheroImportacionSesion.SelectedIndex = indice
        Finally
            _sincronizandoSelectorFicheroImportacion = False
        End Try
    End Sub

    ''' <summary>
    ''' Moves the type combo and the service to the type stored with the chosen file, so activation
    ''' runs under that file's type.
    ''' </summary>
    Private Sub SincronizarTipoFicheroUiDesdeItem(item As ItemFicheroImportacionSesion)
        If item Is Nothing OrElse cboTipoFicheroImportacion Is Nothing Then Return
        If String.IsNullOrWhiteSpace(item.TipoFichero) Then Return
        ' A type that EsTipoFicheroSoloPiloto170380 marks leaves the combo unchanged unless the
        ' asunto is the SDUMP pilot.
        If EsTipoFicheroSoloPiloto170380(item.TipoFichero) AndAlso Not _imp.EsAsuntoPilotoSdump() Then Return

        ' Raises the same flag that cboFicheroImportacionSesion_SelectedIndexChanged checks, and
        ' lowers it in the Finally.
        _sincronizandoSelectorFicheroImportacion = True
        Try
            Dim tipoNormalizado = If(String.IsNullOrWhiteSpace(item.TipoFichero), "WDUMP", item.TipoFichero.ToUpperInvariant())
            If cboTipoFicheroImportacion.Items.Contains(tipoNormalizado) Then
                cboTipoFicheroImportacion.SelectedItem = tipoNormalizado
            Else
                cboTipoFicheroImportacion.SelectedItem = "WDUMP"
            End If
            AplicarTipoFicheroImportacionDesdeUi()
            ActualizarTextosBotonesFase1PorTipo()
        Finally
            _sincronizandoSelectorFicheroImportacion = False
        End Try
    End Sub

    ''' <summary>
    ''' Activates the selected imported file in the service and records it in _res.
    ''' mostrarAvisoSiFalla decides whether an activation failure also shows a warning dialog; the
    ''' failure is logged either way.
    ''' </summary>
    Private Sub AplicarFicheroImportacionSesionDesdeUi(Optional mostrarAvisoSiFalla As Boolean = False)
        If _imp Is Nothing OrElse cboFicheroImportacionSesion Is Nothing Then Return

        Dim itemSeleccionado = TryCast(cboFicheroImportacionSesion.SelectedItem, ItemFicheroImportacionSesion)
        ' Having no item or the placeholder clears the active file id in the service and in _res,
        ' refreshes the phase buttons, and does not call ActivarFicheroImportacionSesion.
        If itemSeleccionado Is Nothing OrElse itemSeleccionado.IdFichero <= 0 Then
            _imp.UltimoIdFichero = 0
            If _res IsNot Nothing Then
                _res.IdFicheroGenerado = 0
            End If
            ActualizarBotonesFases()
            Return
        End If

        ' The type is synchronized before activation so the service applies the file's own type.
        SincronizarTipoFicheroUiDesdeItem(itemSeleccionado)
        Dim mensajeActivacion As String = Nothing
        ' On failure _res is left unchanged and only the warning and the log entry show the
        ' problem.
        If Not _imp.ActivarFicheroImportacionSesion(itemSeleccionado.IdFichero, mensajeActivacion) Then
            If mostrarAvisoSiFalla Then
                MostrarMensajePrimerPlano(If(mensajeActivacion, "No se pudo activar el fichero seleccionado."),
                    "LorneRel — fichero importación", MessageBoxButtons.OK, MessageBoxIcon.Warning, Me)
            End If
            AgregarLogFase2("AVISO fichero importación: " & If(mensajeActivacion, "no activable."))
            Return
        End If

        If _res Is Nothing Then _res = New LorneRelResumenImportacion()
        _res.IdFicheroGenerado = itemSeleccionado.IdFichero
        _res.IdAsunto = _imp._asunto
        _res.NombreFichero = itemSeleccionado.NombreFichero
        ' Marks phase 1 as done, because a file that was already imported counts as loaded, so the
        ' view's phase buttons can move on from it.
        _res.Fase1Ok = True
        AgregarLogFase2(mensajeActivacion)
        ActualizarVista()
    End Sub

    ''' <summary>
    ''' Reloads the combo with the given id preselected and applies it without a warning dialog. Ids
    ''' of 0 or less are ignored.
    ''' </summary>
    Private Sub SeleccionarFicheroImportacionEnCombo(idFichero As Long)
        If idFichero <= 0 OrElse cboFicheroImportacionSesion Is Nothing Then Return
        CargarComboFicherosImportacionSesion(idFichero)
        AplicarFicheroImportacionSesionDesdeUi()
    End Sub

    Private Sub cboFicheroImportacionSesion_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboFicheroImportacionSesion.SelectedIndexChanged
        ' Programmatic changes made while the guard is raised are ignored. Only user changes
        ' activate the file, and they show a dialog if activation fails.
        If _sincronizandoSelectorFicheroImportacion Then Return
        AplicarFicheroImportacionSesionDesdeUi(True)
    End Sub
End Class
