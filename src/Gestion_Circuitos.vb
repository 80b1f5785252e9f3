' Holds the designer-side half of a Windows Forms form: how it is disposed, the layout controls
' declared WithEvents, private state fields, public fields that outside code can set, and shared
' colour tables. Dispose releases the designer's component container before the base form's own
' cleanup. The WithEvents controls can be wired to handlers through Handles clauses. The other
' fields are plain variables that other code assigns and reads. The colour constants are shared by
' every instance, and the two family dictionaries use the same four keys.
Imports System.Net.Mail
Imports Microsoft.Identity.Client
Imports MySqlConnector
Imports DataGridViewAutoFilter
Imports System.Linq
Imports System.Drawing.Imaging
Imports System.Windows.Forms.DataVisualization.Charting

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Gestion_Circuitos
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Try/Finally makes the base Dispose run even if disposing the component container
        ' throws, so the form's own resources are still released.
        Try
            ' When disposing is False the call comes from finalization, so the managed container
            ' is left alone. The Nothing check covers a form whose designer created no components.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' The base call must always happen last, after this form's own container has been
            ' released.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Declaring these controls WithEvents lets handler methods attach to them through Handles
    ''' clauses. Reassigning a field detaches the handlers from the old control and attaches them to
    ''' the new one.
    ''' </summary>
    Friend WithEvents tlp_root As TableLayoutPanel
    Friend WithEvents lb_subtitulo As Label
    Friend WithEvents lb_pie As Label
    Friend WithEvents lb_hint_circuitos As Label
    Friend WithEvents tlp_barra As TableLayoutPanel
    Friend WithEvents lb_fecha As Label
    Friend WithEvents dtp_fecha_circuitos As DateTimePicker
    Friend WithEvents lb_circuito As Label
    Friend WithEvents lb_circuito_ficha As Label
    Friend WithEvents ck_circ_area As CheckBox
    Friend WithEvents split_medio As SplitContainer
    Friend WithEvents tlp_zona_sup As TableLayoutPanel
    Friend WithEvents split_superior As SplitContainer
    Friend WithEvents tlp_seleccion As TableLayoutPanel
    Friend WithEvents gb_ubicacion As GroupBox
    Friend WithEvents gb_circuitos As GroupBox
    Friend WithEvents tab_circuito As TabControl
    Friend WithEvents tp_circuito As TabPage
    Friend WithEvents tlp_tab_circuito As TableLayoutPanel
    Friend WithEvents gb_p_hidraulica As GroupBox
    Friend WithEvents gb_fechas As GroupBox
    Friend WithEvents gb_entrega_cliente As GroupBox
    Friend WithEvents tp_isometricos As TabPage
    Friend WithEvents tlp_tab_isometricos As TableLayoutPanel
    Friend WithEvents gb_configurar As GroupBox
    Friend WithEvents gb_isometricos As GroupBox
    Friend WithEvents gb_huerfanas As GroupBox
    Friend WithEvents tp_faltas As TabPage
    Friend WithEvents gb_faltas As GroupBox
    Friend WithEvents tp_ddcc As TabPage
    Friend WithEvents tlp_tab_ddcc As TableLayoutPanel
    Friend WithEvents gb_ddcc_lista As GroupBox
    Friend WithEvents gb_ddcc_acciones As GroupBox
    Friend WithEvents gb_ddcc_uniones As GroupBox
    Friend WithEvents gb_documentacion As GroupBox
    Friend WithEvents tp_dosier_config As TabPage
    Friend WithEvents gb_dosier_config As GroupBox
    Friend WithEvents split_inferior As SplitContainer
    Friend WithEvents tab_resumen As TabControl
    Friend WithEvents tp_resumen_global As TabPage
    Friend WithEvents tp_resumen_circuito As TabPage
    Friend WithEvents gb_datos_circuitos As GroupBox

    ''' <summary>
    ''' These fields lack WithEvents, so a Handles clause cannot bind to them. Any event wiring for
    ''' them has to use AddHandler wherever the objects are created.
    ''' </summary>
    Private _selPrueba As SelectorLista
    Private _selFluido As SelectorLista
    Private _selCategoria As SelectorLista
    Private _selRespProd As SelectorLista
    Private _selRespCal As SelectorLista
    Private _selManometros As SelectorLista
    Private _tbPresionPrueba As TextBox
    Private _lbPresionLineas As Label
    Private _lbCategoriaLineas As Label
    Private _lineasPruebaGen As Integer
    Private _fichaUnificadaTabla As DataTable
    Private _tbAlias As TextBox
    Private _lbCodCircuito As Label
    Private _cbAmbitoNotas As ComboBox
    Private _dgvNotas As DataGridView
    Private _tbNotaNueva As TextBox
    Private _txtLog As RichTextBox
    Private _lbLog As Label
    ''' <summary>
    ''' Integer fields like this start at 0 and Boolean fields start at False until code assigns
    ''' them, so 0 and False are the values seen before anything is loaded.
    ''' </summary>
    Private _idCircuitoFechas As Integer
    Private _estadoMaterial As String
    Private _conteosCacheConteos As DataTable
    Private _conteosCacheEnd As DataTable
    Private _selIsoAlcance As SelectorLista
    Private _selSpoolAlcance As SelectorLista
    Private _selUnionAlcance As SelectorLista
    Private _selIsoCircuito As SelectorLista
    Private _selHuerfanas As SelectorLista
    Private _cascadaEnCurso As Boolean
    Private _huerfanasCargadas As Boolean
    Private _verDatosCircuito As Boolean
    Private _ckVerDatosCircuito As CheckBox
    Private _idIsoFiltroDetalle As Integer
    ''' <summary>
    ''' The F suffix makes the literal a Single, so this constant matches Single-typed sizes such as
    ''' row heights without conversion. Because it is Const, its value is compiled into each place
    ''' it is used.
    ''' </summary>
    Private Const AltoFilaBotones As Single = 40.0F
    Private _selDisciplinaFalta As SelectorLista
    Private _selEmpleadosFalta As SelectorLista
    Private _tbAbiertaPorFalta As TextBox
    Private _tbRespCierreFalta As TextBox
    Private _tbDescripcionFalta As TextBox
    Private _tbDescripcionEnFalta As TextBox
    Private _rbImpFaltasCliente As RadioButton
    Private _rbImpFaltasTodas As RadioButton
    Private _cboIsoFalta As ComboBox
    Private _tbHojaFalta As TextBox
    Private _idCircuitoIsoCargado As Integer
    Private _idFaltaEditando As Integer
    Private _selDdccCircuito As SelectorLista
    Private _selUnionesDdcc As SelectorLista
    Private _tbCodDdcc As TextBox
    Private _ckIncluirSoldadasDdcc As CheckBox
    Private _btVincularDdcc As Button
    ''' <summary>
    ''' As a Const Double, changing 0.8 takes effect only after recompiling every place that reads
    ''' it.
    ''' </summary>
    Private Const UmbralAvanceSoldadura As Double = 0.8
    Private _barraAvanceGlobal As Panel
    Private _barraAvanceCircuito As Panel

    ''' <summary>
    ''' Public fields can be written by any code holding a reference to the form, and nothing checks
    ''' the values assigned. Reference-type fields such as the strings and formllamador stay Nothing
    ''' until someone sets them.
    ''' </summary>
    Public _id_cliente As String
    Public _asunto As Integer
    Public _auth_id As String
    Public id_acceso As Integer
    ''' <summary>
    ''' ArrayList stores elements as Object, so reading a permission back requires a cast or late
    ''' binding to get a usable type.
    ''' </summary>
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    Public formllamador As Form
    Dim asunto_txt As String
    Public id_isometrico As Integer

    ''' <summary>
    ''' These lists are declared but not created here, so they stay Nothing until outside code
    ''' assigns them. Calling a member on one before then raises a NullReferenceException.
    ''' </summary>
    Public todosEmpleados1 As List(Of String)
    Public todosEmpleados2 As List(Of String)
    Public todos_fluidos_pruebas As List(Of String)
    Public todos_manometros As List(Of String)
    Public todos_categorias_circ As List(Of String)
    Public todos_subasuntos As List(Of String)
    Public todos_sistemas As List(Of String)

    Private _selSistema As SelectorLista
    Private _selSubasunto As SelectorLista
    Private _selCircuitos As SelectorLista

    ''' <summary>
    ''' The Boolean flags below start False for each new form instance.
    ''' </summary>
    Private _cargaCircuitoGen As Integer
    Private _tabCircuitoCargada As Boolean
    Private _tabIsosCargada As Boolean
    Private _tabFaltasCargada As Boolean
    Private _tabDdccCargada As Boolean
    Private _tabDosierCargada As Boolean

    Private ultimo_seleccionado As Integer

    Private _btSemaforo As Button
    Private _frmSemaforo As CircuitoSemaforoForm

    Private _dgvDosierSecciones As DataGridView
    Private _dgvDosierEmisiones As DataGridView
    Private _lblDosierTitulo As Label
    Private _lblDosierMeta As Label
    Private _lblDetalleTitulo As Label
    Private _lblDetalleMeta As Label
    Private _lblDetalleEstado As Label
    Private _pnlDetalle As Panel
    Private _pnlEmisionesBody As Panel
    Private _btEmisionesToggle As Button
    Private _btDetalleAccion As Button
    Private _btDetalleCapturar As Button
    Private _btDetallePagina As Button
    Private _emisionesExpandido As Boolean
    Private _dtDosierSecciones As DataTable
    Private _overridePaginaGenerar As DocumentoDosierPagina


    ''' <summary>
    ''' Shared ReadOnly colours are created once per type and shared by every open instance. Color
    ''' is a structure, so each read hands out a copy.
    ''' </summary>
    Private Shared ReadOnly ColorEtapaHecha As Color = Color.FromArgb(226, 240, 227)
    ''' <summary>
    ''' SystemColors.Control follows the current Windows colour scheme, unlike the fixed ARGB values
    ''' around it, so the pending shade can vary between machines.
    ''' </summary>
    Private Shared ReadOnly ColorEtapaPendiente As Color = SystemColors.Control
    ''' <summary>
    ''' The dictionary uses the default case-sensitive string comparer. A lookup of "produccion"
    ''' therefore misses the "PRODUCCION" entry, and reading a missing key through the indexer
    ''' throws KeyNotFoundException.
    ''' </summary>
    Private Shared ReadOnly ColorFamilia As New Dictionary(Of String, Color) From {
        {"PRODUCCION", Color.FromArgb(206, 226, 246)},
        {"CALIDAD", Color.FromArgb(249, 234, 196)},
        {"CLIENTE", Color.FromArgb(226, 214, 243)},
        {"ENTREGA", Color.FromArgb(200, 232, 226)}
    }
    ''' <summary>
    ''' This table has the same four keys as ColorFamilia, with a darker shade for each one. For
    ''' PRODUCCION the shade goes from 206,226,246 down to 129,179,226. ReadOnly only stops the
    ''' field from being reassigned; entries can still be added or changed at run time, and any
    ''' change affects every form instance.
    ''' </summary>
    Private Shared ReadOnly ColorFamiliaCompleta As New Dictionary(Of String, Color) From {
        {"PRODUCCION", Color.FromArgb(129, 179, 226)},
        {"CALIDAD", Color.FromArgb(240, 199, 96)},
        {"CLIENTE", Color.FromArgb(186, 156, 226)},
        {"ENTREGA", Color.FromArgb(122, 200, 183)}
    }
    ''' <summary>
    ''' ReadOnly fixes the array reference but not its contents, so an element could still be
    ''' overwritten. The array holds two codes, and comparisons against them are as case-sensitive
    ''' as the comparer the reading code uses.
    ''' </summary>
    Private Shared ReadOnly CodigosRearme() As String = {"REARMADO", "RESTATEMENT"}

    ''' <summary>
    ''' This palette lists its ARGB values explicitly, so it does not change with the Windows theme.
    ''' </summary>
    Private Shared ReadOnly ColorTarjeta As Color = Color.FromArgb(247, 249, 251)
    Private Shared ReadOnly ColorTarjetaActiva As Color = Color.FromArgb(219, 234, 245)
    Private Shared ReadOnly ColorEndPendiente As Color = Color.FromArgb(170, 45, 45)
    Private Shared ReadOnly ColorEndRemesa As Color = Color.FromArgb(180, 110, 20)
    Private Shared ReadOnly ColorEndEjecutado As Color = Color.FromArgb(30, 120, 60)
    Private Shared ReadOnly ColorSinEnd As Color = Color.FromArgb(238, 238, 238)
    Private Shared ReadOnly ColorRotulo As Color = Color.FromArgb(60, 60, 60)
    Private Shared ReadOnly ColorHint As Color = Color.FromArgb(90, 90, 90)
    Private Shared ReadOnly ColorPieTexto As Color = Color.FromArgb(40, 40, 40)
    Private Shared ReadOnly ColorPieFondo As Color = Color.FromArgb(245, 248, 250)
    Private Shared ReadOnly ColorValorOk As Color = Color.FromArgb(30, 120, 60)
    Private Shared ReadOnly ColorValorAlerta As Color = Color.FromArgb(140, 60, 30)
    Private Shared ReadOnly ColorProduccionIni As Color = Color.FromArgb(31, 92, 148)
    Private Shared ReadOnly ColorProduccionFin As Color = Color.FromArgb(126, 181, 221)
    Private Shared ReadOnly ColorCalidadIni As Color = Color.FromArgb(27, 106, 62)
    Private Shared ReadOnly ColorCalidadFin As Color = Color.FromArgb(131, 194, 148)
    Private Shared ReadOnly ColorCarrilVacio As Color = Color.FromArgb(236, 239, 242)
    Private Shared ReadOnly ColorCarrilBorde As Color = Color.FromArgb(206, 212, 218)

    ''' <summary>
    ''' A separate palette with its own fixed colours. Changing a colour here does not affect the
    ''' colours declared above.
    ''' </summary>
    Private Shared ReadOnly DosierColorFondo As Color = Color.FromArgb(245, 247, 250)
    Private Shared ReadOnly DosierColorTarjeta As Color = Color.White
    Private Shared ReadOnly DosierColorBorde As Color = Color.FromArgb(214, 220, 230)
    Private Shared ReadOnly DosierColorTexto As Color = Color.FromArgb(32, 42, 54)
    Private Shared ReadOnly DosierColorTextoSuave As Color = Color.FromArgb(90, 102, 118)
    Private Shared ReadOnly DosierColorAcento As Color = Color.FromArgb(30, 95, 120)
    Private Shared ReadOnly DosierColorOk As Color = Color.FromArgb(46, 125, 90)
    Private Shared ReadOnly DosierColorWarn As Color = Color.FromArgb(170, 110, 30)
    Private Shared ReadOnly DosierColorMuted As Color = Color.FromArgb(130, 140, 155)

End Class
