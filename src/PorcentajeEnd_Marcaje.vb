' Hosts the END marking and batch window for one asunto, with its controls, filter state and
' counters held as fields of this partial class. The caller sets the public fields (asunto, auth
' id, client id, permissions, calling form) before showing it. Load checks the asunto, builds the
' helper objects, loads END detail preferences, hooks the detail binding source and builds the UI.
' Closing and Closed clear the shared spool-index hook and hide the shared tooltip popup, so those
' shared classes hold no reference to this window once it is gone.
Imports System.Globalization
Imports JalnoVio.PorcentajeEndMarcajeFiltros
Imports JalnoVio.PorcentajeEndConjuntoConsultas
Imports MySqlConnector

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class PorcentajeEnd_Marcaje
    Inherits System.Windows.Forms.Form

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Stays at its default 0 unless the caller assigns it before Show, and Load closes the form
    ''' for any value of 0 or less.
    ''' </summary>
    Public _asunto As Integer
    Public _auth_id As String = ""
    Public _id_cliente As Integer
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    ''' <summary>
    ''' Public so the caller can record which form opened this one.
    ''' </summary>
    Public formllamador As Form

    Private lblEstado As Label
    Private gbSeleccionarUnidad As GroupBox
    Private gbSeleccionarTecnico As GroupBox
    Private gbCampoTaller As GroupBox
    Private gbReservado As GroupBox
    Private tbUnidad As TextBox
    Private lbxUnidad As ListBox
    Private tbTecnico As TextBox
    Private lbxTecnico As ListBox
    ''' <summary>
    ''' Full lists kept beside the filterable list boxes, while the two flags below mark text
    ''' changes made by code rather than the user.
    ''' </summary>
    Private _catalogoUnidades As List(Of String)
    Private _catalogoTecnicos As List(Of String)
    Private _suprimirCambioTextoUnidad As Boolean
    Private _suprimirCambioTextoTecnico As Boolean
    Private rbCampoTodo As RadioButton
    Private rbCampo As RadioButton
    Private rbTaller As RadioButton
    Private chkVerCircuitos As CheckBox
    Private chkVerIsometricos As CheckBox
    Private chkFiltroConjunto As CheckBox
    Private chkSoloConProduccion As CheckBox
    Private chkFiltrarFechaProduccion As CheckBox
    Private btLimpiarFiltrosCalidad As Button
    Private dgvAmbito As DataGridView
    Private txtBuscarCircuito As TextBox
    Private txtBuscarIso As TextBox
    Private btLimpiarFiltroAmbito As Button
    Private selBatch As SelectorLista
    ''' <summary>
    ''' Keys are compared ignoring case, so "B1" and "b1" resolve to the same batch id.
    ''' </summary>
    Private ReadOnly _idBatchPorClave As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Private dgvDetalle As DataGridView
    Private gbDetalle As GroupBox
    Private pnlDetalleHost As Panel
    Private lblCargaAmbito As Label
    Private lblCargaDetalle As Label
    Private lblDetalleSinScope As Label
    Private btCargarDetalle As Button
    Private btVerEspecificacion As Button
    Private gbAmbitoMarcaje As GroupBox
    Private gbResumenBatchAmbito As GroupBox
    Private btVolverResumenBatch As Button
    Private dgvResumenBatchAmbito As DataGridView
    Private busRemesa As BuscadorListaColumnaControl
    Private chkRemesasCerradas As CheckBox
    Private busInforme As BuscadorListaColumnaControl
    Private busAlcance As BuscadorListaColumnaControl
    ''' <summary>
    ''' Placeholder texts for the three search boxes, kept distinct from any real remesa, informe or
    ''' alcance value.
    ''' </summary>
    Private Const PlaceholderRemesa As String = "(seleccionar remesa)"
    Private Const PlaceholderInforme As String = "(seleccionar informe)"
    Private Const PlaceholderAlcance As String = "(seleccionar alcance)"
    ''' <summary>
    ''' Permission key strings for the detail Excel export and for reverting a rejection.
    ''' </summary>
    Private Const PermisoExcelDetalleProyecto As String = "descargar_excel_porcentajeend_marcaje_detalle"
    Private Const PermisoRevertirRechazo As String = "revertir_rechazo_informe_end"
    ''' <summary>
    ''' Appended to the window title in Load, so the build in use is visible on screen.
    ''' </summary>
    Private Const MarcajeBuildId As String = "0812a"
    ''' <summary>
    ''' Upper bound of 500 unions for a partial refresh of the detail grid.
    ''' </summary>
    Private Const MaxUnionesRefreshParcialDetalle As Integer = 500
    Private chkSoloSugeridas As CheckBox
    Private chkSoloBatchPend As CheckBox
    Private dtpFechaProduccion As DateTimePicker
    Private btRecalcular As Button
    Private btRecargar As Button
    Private btDeshacer As Button
    Private btEnsayos As Button
    Private btInformeAreas As Button
    Private cboEndPct100 As ComboBox
    Private btExcelDetalleProyecto As Button
    Private btWeldingBook As Button
    Private _suprimirEventoEndPct100 As Boolean
    Private lblEndSeleccionado As Label
    ''' <summary>
    ''' Case-insensitive lookup from END display text to its abbreviation, unlike the id map further
    ''' down, which uses ordinal comparison and so treats "rx" and "RX" as different keys.
    ''' </summary>
    Private ReadOnly _endPct100AbrevPorTexto As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private btMarcarTodasPct100 As Button
    Private btUnionMarcada As Button
    Private btOkSinInforme As Button
    Private btNaSinInforme As Button
    Private btAnadirSeleccionRemesa As Button
    Private btCambiarRemesaSeleccion As Button
    Private btAnadirSeleccionInforme As Button
    Private btCambiarInformeSeleccion As Button
    Private btSacarDeInforme As Button
    Private btRegistrarInformeInterno As Button
    Private btVerInforme As Button
    Private btSubirPdfInforme As Button
    Private chkHistorialPdfInforme As CheckBox
    Private btExcelRemesa As Button
    Private btAbrirItemRemesa As Button
    Private btEditarRemesa As Button
    Private btAsignarInspectorRemesa As Button
    Private btSacarDeRemesa As Button
    Private btEditarInforme As Button
    Private btRevertirRechazo As Button
    Private btFiltrarUnionesRemesa As Button
    Private btFiltrarUnionesInforme As Button
    Private btFiltrarUnionesAlcance As Button
    Private chkRemesaInformeIgnorarFiltros As CheckBox
    ''' <summary>
    ''' Remesa, informe and alcance ids used to filter the detail, all starting at 0.
    ''' </summary>
    Private _idRemesaFiltroDetalle As Integer
    Private _idInformeFiltroDetalle As Integer
    Private _idAlcanceFiltroDetalle As Integer
    ''' <summary>
    ''' Holds a single snapshot, so there is at most one step available to undo.
    ''' </summary>
    Private _ultimaUndo As PorcentajeEndMarcajeUndo.Snapshot
    Private btCargarTodoGrids As Button
    Private lblLimiteGrids As Label
    ''' <summary>
    ''' All three flags start False: grids limited, nothing pending.
    ''' </summary>
    Private _sinLimiteGrids As Boolean = False
    Private _pendienteCargarTodo As Boolean = False
    Private _pendienteRecargaDetalle As Boolean = False
    ''' <summary>
    ''' Ordinal comparison: END text must match exactly, including case, to find its id.
    ''' </summary>
    Private ReadOnly _endPct100IdPorTexto As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
    Private _funciones As Funciones
    Private _funcionesTlp As Funciones_crear_tlp
    Private _filtroIsoDetalle As String = ""
    Private _filtroCircuitoDetalle As String = ""
    Private _filtroEndDetalle As String = ""
    Private _idAreaFiltro As Integer = 0
    Private _nombreTecnicoFiltro As String = ""
    Private _cargando As Boolean = False
    Private _cerrando As Boolean = False
    ''' <summary>
    ''' Integer counters and tokens for operations in progress, all starting at 0.
    ''' </summary>
    Private _excelDetalleProyectoEnCurso As Integer = 0
    Private _weldingBookEnCurso As Integer = 0
    Private _excelDetalleProyectoToken As Integer = 0
    Private _recargaTrasAccionEnCurso As Integer = 0
    Private _suprimirEventoBatch As Boolean = False
    ''' <summary>
    ''' Batch summary view state: starts on the "total" view with no active group, number or END.
    ''' </summary>
    Private _resumenBatchVista As String = "total"
    Private _resumenBatchGrupoActivo As String = ""
    Private _resumenBatchNoActivo As String = ""
    Private _resumenBatchEndActivo As String = ""
    Private ReadOnly _mapPrefEndAmbito As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Stack of summary navigation entries, so the most recently pushed view comes off first.
    ''' </summary>
    Private ReadOnly _pilaResumenBatch As New Stack(Of ResumenBatchPilaItem)()
    Private _timerFiltros As Timer
    Private _cargaDetalleExplicita As Boolean = False
    Private _snapUltimaRecargaValida As Boolean = False
    Private _snapUltimaRecarga As PorcentajeEndMarcajeRefresh.EstadoRecargaSnap
    ''' <summary>
    ''' Nullable structure: Nothing (HasValue False) means no suspended detail filters are held.
    ''' </summary>
    Private _filtrosDetalleSuspendidos As FiltrosDetalleSuspendidos?
    Private _filtrosGridDetalleSuspendidos As Dictionary(Of String, String)
    ''' <summary>
    ''' Defaults to 0, which equals FiltroExclusivoNinguno, so no exclusive filter is active until a
    ''' value from 1 (batch) to 4 (alcance) is assigned.
    ''' </summary>
    Private _tipoFiltroExclusivo As Integer
    Private Const FiltroExclusivoNinguno As Integer = 0
    Private Const FiltroExclusivoBatch As Integer = 1
    Private Const FiltroExclusivoRemesa As Integer = 2
    Private Const FiltroExclusivoInforme As Integer = 3
    Private Const FiltroExclusivoAlcance As Integer = 4
    Private _ctxDetalle As ContextMenuStrip
    Private _ctxBusInforme As ContextMenuStrip
    ''' <summary>
    ''' -1 lies outside any valid grid row or column index, so it marks that no cell has been
    ''' recorded for the context menu.
    ''' </summary>
    Private _ctxDetalleColIndex As Integer = -1
    Private _ctxDetalleRowIndex As Integer = -1
    Private _selTextoDetalle As PorcentajeEndGridTextoSeleccion
    ''' <summary>
    ''' The detail binding source is created with the form; Load attaches its ListChanged handler.
    ''' </summary>
    Private ReadOnly _bsDetalle As New BindingSource()
    Private btLimpiarFiltrosDetalle As Button
    Private btColumnasEndDetalle As Button
    Private btSeleccionDetalle As Button
    Private lblConteoDetalle As Label
    Private pnlFiltrosDetalle As Panel
    ''' <summary>
    ''' Detail filter text boxes keyed by column name, ignoring case.
    ''' </summary>
    Private ReadOnly _txtFiltrosDetalle As New Dictionary(Of String, TextBox)(StringComparer.OrdinalIgnoreCase)
    Private _columnaFiltroSoldadorActual As String = ""
    Private _timerFiltroDetalle As Timer
    Private _suprimirFiltroDetalle As Boolean
    Private _detalleEndsOcultos As HashSet(Of String)
    ''' <summary>
    ''' Note prefix text for additional tests, kept as a constant so every use shares the same
    ''' wording.
    ''' </summary>
    Private Const PrefijoNotaEnsayoAdicional As String = "Ensayo adicional grupo: "
    Private _estadoAvisosCargado As Boolean = False
    Private _estadoAvisosExtra As String = ""
    ''' <summary>
    ''' Start at -1, a value no elapsed millisecond count can take.
    ''' </summary>
    Private _ultimoMsAmbito As Long = -1
    Private _ultimoMsDetalle As Long = -1
    Private _telAccionActual As String = ""
    Private _cargaToken As Integer = 0
    ''' <summary>
    ''' Width of 540 reserved in the detail filter bar.
    ''' </summary>
    Private Const AnchoReservadoBarraFiltrosDetalle As Integer = 540

    Private _suprimirEventosSeleccionDetalle As Boolean = False
    Private _aplicandoFiltroDetalle As Boolean = False
    Private _enlazandoGridDetalle As Boolean = False
    Private btDetener As Button
    Private _accionToken As Integer = 0
    Private btFiltroRapidoA As Button
    Private btFiltroRapidoNa As Button
    Private cboFiltroNotaTexto As ComboBox
    Private btFiltroNotasRapido As Button
    ''' <summary>
    ''' Named tuple of filtered and unfiltered counts, both starting at (0, 0).
    ''' </summary>
    Private _filtroRapidoContadores As (Filtradas As Integer, SinFiltro As Integer) = (0, 0)
    Private _contadoresFiltrosRapidosGen As Integer = 0

    Private pnlNotasMarcaje As TableLayoutPanel
    Private pnlNotasToolbar As FlowLayoutPanel
    Private pnlNotasCaptura As TableLayoutPanel
    Private btVerNotas As Button
    Private btNuevaNota As Button
    Private btGuardarNota As Button
    Private btCancelarNota As Button
    Private lblNotasBadge As Label
    Private lblNotasContexto As Label
    Private lblNotaChars As Label
    Private cboNotaAmbito As ComboBox
    Private cboNotaPrioridad As ComboBox
    Private chkNotaFechaLimite As CheckBox
    Private dtpNotaFechaLimite As DateTimePicker
    Private txtNotaTexto As TextBox
    Private _notasOperativas As New List(Of PorcentajeEndNotaOperativaConsultas.NotaOperativaItem)
    Private _notasCapturaAbierta As Boolean = False
    Private _notaEditandoId As Integer = 0
    Private _suprimirNotaTextoChanged As Boolean = False
    Private _timerNotasSeleccion As Timer
    Private _cacheIdsUnionAmbitoNotas As HashSet(Of Integer)
    ''' <summary>
    ''' Nothing means no key has yet been stored for the cached union id set.
    ''' </summary>
    Private _cacheIdsUnionAmbitoNotasClave As String = Nothing

    ''' <summary>
    ''' Threshold of 600 rows and chunk size of 40: 100 ISO values, for example, fall into three
    ''' chunks of 40, 40 and 20.
    ''' </summary>
    Private Const UmbralFilasIndiceSpoolUi As Integer = 600
    Private Const TamChunkIsoIndiceSpool As Integer = 40
    ''' <summary>
    ''' Spool release cache: no table and asunto 0 until loaded, plus tokens that start at 0.
    ''' </summary>
    Private _dtSpoolLiberacionCache As DataTable = Nothing
    Private _spoolLibIdAsunto As Integer = 0
    Private _indiceSpoolCompletoAsuntoDisponible As Boolean = False
    Private _spoolSqlToken As Integer = 0
    Private _spoolVisibleToken As Integer = 0
    Private _spoolSqlTokenEnCurso As Integer = 0
    Private _spoolCacheScopeBatch As String = Nothing
    Private _enriquecerRestoEndsToken As Integer = 0
    Private _refrescoEnriquecerRestoEndsPendiente As Boolean = False

    ''' <summary>
    ''' Shared by every instance; ReadOnly fixes only the array reference, not its elements.
    ''' </summary>
    Private Shared ReadOnly SufijosBloqueEndDetalleMarcaje As String() = {
        "_aplica_ut_rx",
        "_pct",
        "_req",
        "_rol_muestreo",
        "_rol_muestreo_tip",
        "_estado",
        "_confirmado",
        "_batch",
        "_batch_tip",
        "_sugerida",
        "_id_end",
        "_id_end_requerido",
        "_remesa",
        "_informe",
        "_qa_interno",
        "_v_b_ok",
        "_n_a",
        "_estado_cod"
    }

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Disposes the designer component container only on an explicit Dispose call, not during
        ' finalization.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' In Finally so the base Form still releases its handle even if disposing the
            ' components throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        ' 
        ' PorcentajeEnd_Marcaje
        ' 
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0F, 13.0F)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1200, 700)
        Me.Name = "PorcentajeEnd_Marcaje"
        Me.Text = "Marcaje END / Batch LorneRel"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' InitializeComponent only sets the form's size, scaling, name, caption and maximized state;
    ''' none of the control fields above are created here.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub PorcentajeEnd_Marcaje_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Close inside Load still needs the Return, otherwise the rest of the setup would run
        ' against an invalid asunto.
        If _asunto <= 0 Then
            MessageBox.Show("Seleccione un asunto válido.", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Close()
            Return
        End If
        ' Both helpers receive the asunto and client id as strings, together with the auth id.
        _funciones = New Funciones(CStr(_asunto), _auth_id, CStr(_id_cliente))
        _funcionesTlp = New Funciones_crear_tlp(CStr(_asunto), _auth_id, CStr(_id_cliente))
        ' Set through the type name, so the value is not held per instance of this form.
        TelemetriaUi.Usuario = _auth_id
        CargarPreferenciasEndsDetalle()
        ' Attached before ConstruirUi, so list changes raised while the UI is being built already
        ' reach the handler.
        AddHandler _bsDetalle.ListChanged, AddressOf OnBsDetalleListChanged
        ' Runs before the UI is built, so the controls are filled after this asunto step has
        ' completed.
        PorcentajeEndMarcajeAcciones.AsegurarGenericosEndAsunto(_funciones, _auth_id, _asunto)
        ConstruirUi()
        ' Replaces the designer caption; for asunto 12 named X it reads "Marcaje END / Batch · X
        ' (12) · 0812a", and the invariant culture keeps the number's format independent of
        ' locale.
        Text = "Marcaje END / Batch · " & PorcentajeEndAsuntoConsultas.NombreAsunto(_asunto) & " (" & _asunto.ToString(CultureInfo.InvariantCulture) & ") · " & MarcajeBuildId
        ' A missing batch configuration only shows a status message; the form stays open.
        If Not PorcentajeEndLiberacionConsultas.TieneConfigBatch(_asunto) Then
            lblEstado.Text = "Asunto sin modo batch configurado (DodoM_asunto_porcentaje_end_config)."
        End If
    End Sub

    Private Sub PorcentajeEnd_Marcaje_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Set first, so later code can tell that the window is closing.
        _cerrando = True
        ' Clears the shared hook so the shared spool class no longer calls back into this form.
        PorcentajeEndSpoolLiberacion.AccionSolicitarIndiceCompleto = Nothing
        PorcentajeEndSpoolTooltipPopup.Ocultar()
    End Sub

    Private Sub PorcentajeEnd_Marcaje_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Repeats the closing steps and also resets the shared tooltip asunto to 0, so tooltips
        ' shown elsewhere are not tied to this form's asunto.
        _cerrando = True
        PorcentajeEndSpoolLiberacion.AccionSolicitarIndiceCompleto = Nothing
        PorcentajeEndGridEstilo.EstablecerAsuntoTooltipMarcaje(0)
        PorcentajeEndSpoolTooltipPopup.Ocultar()
    End Sub

End Class
