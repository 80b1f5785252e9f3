Imports System.ComponentModel
Imports System.Data.Common
Imports System.Runtime.CompilerServices
Imports MySqlConnector

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class LorneRel_ResumenImportacionForm
    Inherits System.Windows.Forms.Form

    Private Shared ReadOnly ColumnasFechaProduccionCliente As String() = {
        "Cutting Date",
        "Beveling Date",
        "Fitup Date",
        "Preheat Date",
        "Weld Date"
    }

    ' ─────────────────────────────────────────────────────────────────────────
    '  Estado
    ' ─────────────────────────────────────────────────────────────────────────

    Private _res As LorneRelResumenImportacion
    Private ReadOnly _imp As importacion_datos_cliente

    Private _planes As List(Of LorneRelPlanFilaImportacion)

    ' ── Botones ─────────────────────────────────────────────────────────────

    Private lblSemaforoImportacion As Label

    ' Selector ficheros cargados / trabajados con LorneRel
    Private lblTipoFicheroImportacion As Label
    Private lblFicheroImportacionSesion As Label

    ' Selector ficheros cliente
    Private lblSeparadorControlCliente As Label
    Private lblFicheroRefCliente As Label
    Private txtIdFicheroRefCliente As TextBox
    Private lblFicheroRefSeleccionado As Label
    Private dtpFechaProduccionCliente As DateTimePicker
    Private dtpFechaCapturaProduccion As DateTimePicker
    Private chkSoloGenerarSqlControlIdsRuntime As CheckBox

    ' Informes persistidos en memoria dentro de la pantalla
    Private _ultimaAuditoriaBdVsFichero As DataTable
    Private _ultimosConflictosTemporales As DataTable

    Private _ultimoPreflight As LorneRelPreflightImportacionResultado

    ' Estado de UI
    Private splitProcesos As SplitContainer
    Private grpControlCliente As GroupBox
    Private tlpControlCliente As TableLayoutPanel
    Private flowAccionesCliente As FlowLayoutPanel
    Private txtResumenCliente As TextBox

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.splitMain = New System.Windows.Forms.SplitContainer()
        Me.tlpMain = New System.Windows.Forms.TableLayoutPanel()
        Me.pnlAcciones = New System.Windows.Forms.Panel()
        Me.pnlProgresoFase1 = New System.Windows.Forms.Panel()
        Me.lblProgresoFilas = New System.Windows.Forms.Label()
        Me.progressFilas = New System.Windows.Forms.ProgressBar()
        Me.flowAcciones = New System.Windows.Forms.FlowLayoutPanel()
        Me.btnFase1Cargar = New System.Windows.Forms.Button()
        Me.btnFase2AplicarDml = New System.Windows.Forms.Button()
        Me.chkLimpiarDesglose = New System.Windows.Forms.CheckBox()
        Me.chkSoloGenerarSqlControlIds = New System.Windows.Forms.CheckBox()
        Me.lblRutaFichero = New System.Windows.Forms.Label()
        Me.txtResumen = New System.Windows.Forms.TextBox()
        Me.pnlGrid = New System.Windows.Forms.TableLayoutPanel()
        Me.lblFiltro = New System.Windows.Forms.Label()
        Me.cmbFiltro = New System.Windows.Forms.ComboBox()
        Me.dgvOps = New System.Windows.Forms.DataGridView()
        Me.pnlBottom = New System.Windows.Forms.FlowLayoutPanel()
        Me.btnCerrar = New System.Windows.Forms.Button()
        Me.grpLogImportacion = New System.Windows.Forms.GroupBox()
        Me.txtLogImportacion = New System.Windows.Forms.RichTextBox()
        CType(Me.splitMain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splitMain.Panel1.SuspendLayout()
        Me.splitMain.Panel2.SuspendLayout()
        Me.splitMain.SuspendLayout()
        Me.tlpMain.SuspendLayout()
        Me.pnlAcciones.SuspendLayout()
        Me.pnlProgresoFase1.SuspendLayout()
        Me.flowAcciones.SuspendLayout()
        Me.pnlGrid.SuspendLayout()
        CType(Me.dgvOps, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlBottom.SuspendLayout()
        Me.grpLogImportacion.SuspendLayout()
        Me.SuspendLayout()
        '
        'splitMain
        '
        Me.splitMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitMain.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.splitMain.Location = New System.Drawing.Point(0, 0)
        Me.splitMain.Name = "splitMain"
        '
        'splitMain.Panel1
        '
        Me.splitMain.Panel1.Controls.Add(Me.tlpMain)
        '
        'splitMain.Panel2
        '
        Me.splitMain.Panel2.Controls.Add(Me.grpLogImportacion)
        Me.splitMain.Panel2MinSize = 180
        Me.splitMain.Size = New System.Drawing.Size(984, 611)
        Me.splitMain.SplitterDistance = 780
        Me.splitMain.TabIndex = 1
        '
        'tlpMain
        '
        Me.tlpMain.ColumnCount = 1
        Me.tlpMain.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpMain.Controls.Add(Me.pnlAcciones, 0, 0)
        Me.tlpMain.Controls.Add(Me.txtResumen, 0, 1)
        Me.tlpMain.Controls.Add(Me.pnlGrid, 0, 2)
        Me.tlpMain.Controls.Add(Me.pnlBottom, 0, 3)
        Me.tlpMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlpMain.Location = New System.Drawing.Point(0, 0)
        Me.tlpMain.Name = "tlpMain"
        Me.tlpMain.RowCount = 4
        Me.tlpMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 210.0!))
        Me.tlpMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 32.0!))
        Me.tlpMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 68.0!))
        Me.tlpMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 44.0!))
        Me.tlpMain.Size = New System.Drawing.Size(780, 611)
        Me.tlpMain.TabIndex = 0
        '
        'pnlAcciones
        '
        Me.pnlAcciones.Controls.Add(Me.lblRutaFichero)
        Me.pnlAcciones.Controls.Add(Me.pnlProgresoFase1)
        Me.pnlAcciones.Controls.Add(Me.flowAcciones)
        Me.pnlAcciones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlAcciones.Location = New System.Drawing.Point(3, 3)
        Me.pnlAcciones.Name = "pnlAcciones"
        Me.pnlAcciones.Padding = New System.Windows.Forms.Padding(6, 4, 6, 4)
        Me.pnlAcciones.Size = New System.Drawing.Size(774, 204)
        Me.pnlAcciones.TabIndex = 3
        '
        'pnlProgresoFase1
        '
        Me.pnlProgresoFase1.Controls.Add(Me.lblProgresoFilas)
        Me.pnlProgresoFase1.Controls.Add(Me.progressFilas)
        Me.pnlProgresoFase1.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlProgresoFase1.Location = New System.Drawing.Point(6, 46)
        Me.pnlProgresoFase1.Name = "pnlProgresoFase1"
        Me.pnlProgresoFase1.Size = New System.Drawing.Size(762, 46)
        Me.pnlProgresoFase1.TabIndex = 2
        Me.pnlProgresoFase1.Visible = False
        '
        'lblProgresoFilas
        '
        Me.lblProgresoFilas.AutoEllipsis = True
        Me.lblProgresoFilas.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblProgresoFilas.Location = New System.Drawing.Point(0, 0)
        Me.lblProgresoFilas.Name = "lblProgresoFilas"
        Me.lblProgresoFilas.Size = New System.Drawing.Size(762, 18)
        Me.lblProgresoFilas.TabIndex = 0
        Me.lblProgresoFilas.Text = "Leyendo fichero: 0 / 0"
        '
        'progressFilas
        '
        Me.progressFilas.Dock = System.Windows.Forms.DockStyle.Top
        Me.progressFilas.Location = New System.Drawing.Point(0, 18)
        Me.progressFilas.Name = "progressFilas"
        Me.progressFilas.Size = New System.Drawing.Size(762, 18)
        Me.progressFilas.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.progressFilas.TabIndex = 1
        '
        'flowAcciones
        '
        Me.flowAcciones.AutoSize = True
        Me.flowAcciones.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.flowAcciones.Controls.Add(Me.btnFase1Cargar)
        Me.flowAcciones.Controls.Add(Me.btnFase2AplicarDml)
        Me.flowAcciones.Controls.Add(Me.chkLimpiarDesglose)
        Me.flowAcciones.Controls.Add(Me.chkSoloGenerarSqlControlIds)
        Me.flowAcciones.Dock = System.Windows.Forms.DockStyle.Top
        Me.flowAcciones.Location = New System.Drawing.Point(6, 4)
        Me.flowAcciones.Name = "flowAcciones"
        Me.flowAcciones.Size = New System.Drawing.Size(762, 130)
        Me.flowAcciones.TabIndex = 0
        Me.flowAcciones.WrapContents = True
        '
        'btnFase1Cargar
        '
        Me.btnFase1Cargar.AutoSize = True
        Me.btnFase1Cargar.Location = New System.Drawing.Point(3, 3)
        Me.btnFase1Cargar.Name = "btnFase1Cargar"
        Me.btnFase1Cargar.Padding = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.btnFase1Cargar.Size = New System.Drawing.Size(340, 36)
        Me.btnFase1Cargar.TabIndex = 0
        Me.btnFase1Cargar.Text = "1. Cargar fichero → staging y análisis DML"
        Me.btnFase1Cargar.UseVisualStyleBackColor = True
        '
        'btnFase2AplicarDml
        '
        Me.btnFase2AplicarDml.AutoSize = True
        Me.btnFase2AplicarDml.Enabled = False
        Me.btnFase2AplicarDml.Location = New System.Drawing.Point(349, 3)
        Me.btnFase2AplicarDml.Name = "btnFase2AplicarDml"
        Me.btnFase2AplicarDml.Padding = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.btnFase2AplicarDml.Size = New System.Drawing.Size(268, 36)
        Me.btnFase2AplicarDml.TabIndex = 1
        Me.btnFase2AplicarDml.Text = "2. Aplicar INSERT/UPDATE en tablas destino"
        Me.btnFase2AplicarDml.UseVisualStyleBackColor = True
        '
        'chkLimpiarDesglose
        '
        Me.chkLimpiarDesglose.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.chkLimpiarDesglose.AutoSize = True
        Me.chkLimpiarDesglose.Location = New System.Drawing.Point(623, 11)
        Me.chkLimpiarDesglose.Name = "chkLimpiarDesglose"
        Me.chkLimpiarDesglose.Size = New System.Drawing.Size(220, 17)
        Me.chkLimpiarDesglose.TabIndex = 2
        Me.chkLimpiarDesglose.Text = "Limpiar desglose/valores previos del asunto"
        Me.chkLimpiarDesglose.UseVisualStyleBackColor = True
        '
        'chkSoloGenerarSqlControlIds
        '
        Me.chkSoloGenerarSqlControlIds.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.chkSoloGenerarSqlControlIds.AutoSize = True
        Me.chkSoloGenerarSqlControlIds.Location = New System.Drawing.Point(849, 11)
        Me.chkSoloGenerarSqlControlIds.Name = "chkSoloGenerarSqlControlIds"
        Me.chkSoloGenerarSqlControlIds.Size = New System.Drawing.Size(107, 17)
        Me.chkSoloGenerarSqlControlIds.TabIndex = 3
        Me.chkSoloGenerarSqlControlIds.Text = "Solo generar SQL"
        Me.chkSoloGenerarSqlControlIds.UseVisualStyleBackColor = True
        '
        'lblRutaFichero
        '
        Me.lblRutaFichero.AutoEllipsis = True
        Me.lblRutaFichero.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblRutaFichero.Location = New System.Drawing.Point(6, 172)
        Me.lblRutaFichero.Name = "lblRutaFichero"
        Me.lblRutaFichero.Padding = New System.Windows.Forms.Padding(0, 4, 0, 0)
        Me.lblRutaFichero.Size = New System.Drawing.Size(762, 28)
        Me.lblRutaFichero.TabIndex = 1
        Me.lblRutaFichero.Text = "Fichero: (use el botón 1 para elegir e importar)"
        '
        'txtResumen
        '
        Me.txtResumen.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtResumen.Font = New System.Drawing.Font("Consolas", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtResumen.Location = New System.Drawing.Point(3, 95)
        Me.txtResumen.Multiline = True
        Me.txtResumen.Name = "txtResumen"
        Me.txtResumen.ReadOnly = True
        Me.txtResumen.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtResumen.Size = New System.Drawing.Size(774, 141)
        Me.txtResumen.TabIndex = 0
        Me.txtResumen.TabStop = False
        '
        'pnlGrid
        '
        Me.pnlGrid.ColumnCount = 2
        Me.pnlGrid.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 120.0!))
        Me.pnlGrid.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.pnlGrid.Controls.Add(Me.lblFiltro, 0, 0)
        Me.pnlGrid.Controls.Add(Me.cmbFiltro, 1, 0)
        Me.pnlGrid.Controls.Add(Me.dgvOps, 0, 1)
        Me.pnlGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlGrid.Location = New System.Drawing.Point(3, 242)
        Me.pnlGrid.Name = "pnlGrid"
        Me.pnlGrid.RowCount = 2
        Me.pnlGrid.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 32.0!))
        Me.pnlGrid.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.pnlGrid.SetColumnSpan(Me.dgvOps, 2)
        Me.pnlGrid.Size = New System.Drawing.Size(774, 322)
        Me.pnlGrid.TabIndex = 1
        '
        'lblFiltro
        '
        Me.lblFiltro.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblFiltro.AutoSize = True
        Me.lblFiltro.Location = New System.Drawing.Point(3, 9)
        Me.lblFiltro.Name = "lblFiltro"
        Me.lblFiltro.Size = New System.Drawing.Size(107, 13)
        Me.lblFiltro.TabIndex = 0
        Me.lblFiltro.Text = "Filtrar operación DML"
        '
        'cmbFiltro
        '
        Me.cmbFiltro.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.cmbFiltro.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFiltro.FormattingEnabled = True
        Me.cmbFiltro.Location = New System.Drawing.Point(123, 5)
        Me.cmbFiltro.Name = "cmbFiltro"
        Me.cmbFiltro.Size = New System.Drawing.Size(220, 21)
        Me.cmbFiltro.TabIndex = 1
        '
        'dgvOps
        '
        Me.dgvOps.AllowUserToAddRows = False
        Me.dgvOps.AllowUserToDeleteRows = False
        Me.dgvOps.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.DisplayedCellsExceptHeaders
        Me.dgvOps.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvOps.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvOps.Location = New System.Drawing.Point(3, 35)
        Me.dgvOps.Name = "dgvOps"
        Me.dgvOps.ReadOnly = True
        Me.dgvOps.RowHeadersVisible = False
        Me.dgvOps.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvOps.Size = New System.Drawing.Size(768, 284)
        Me.dgvOps.TabIndex = 2
        '
        'pnlBottom
        '
        Me.pnlBottom.Controls.Add(Me.btnCerrar)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlBottom.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.pnlBottom.Location = New System.Drawing.Point(3, 570)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Padding = New System.Windows.Forms.Padding(0, 6, 8, 0)
        Me.pnlBottom.Size = New System.Drawing.Size(774, 38)
        Me.pnlBottom.TabIndex = 2
        '
        'btnCerrar
        '
        Me.btnCerrar.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCerrar.Location = New System.Drawing.Point(686, 9)
        Me.btnCerrar.Name = "btnCerrar"
        Me.btnCerrar.Size = New System.Drawing.Size(88, 26)
        Me.btnCerrar.TabIndex = 0
        Me.btnCerrar.Text = "Cerrar"
        Me.btnCerrar.UseVisualStyleBackColor = True
        '
        'grpLogImportacion
        '
        Me.grpLogImportacion.Controls.Add(Me.txtLogImportacion)
        Me.grpLogImportacion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grpLogImportacion.Location = New System.Drawing.Point(0, 0)
        Me.grpLogImportacion.Name = "grpLogImportacion"
        Me.grpLogImportacion.Padding = New System.Windows.Forms.Padding(8)
        Me.grpLogImportacion.Size = New System.Drawing.Size(200, 611)
        Me.grpLogImportacion.TabIndex = 0
        Me.grpLogImportacion.TabStop = False
        Me.grpLogImportacion.Text = "Log de importación (tiempo real)"
        '
        'txtLogImportacion
        '
        Me.txtLogImportacion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtLogImportacion.Font = New System.Drawing.Font("Consolas", 8.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtLogImportacion.Location = New System.Drawing.Point(8, 21)
        Me.txtLogImportacion.Name = "txtLogImportacion"
        Me.txtLogImportacion.ReadOnly = True
        Me.txtLogImportacion.DetectUrls = False
        Me.txtLogImportacion.Size = New System.Drawing.Size(184, 582)
        Me.txtLogImportacion.TabIndex = 0
        Me.txtLogImportacion.TabStop = False
        '
        'LorneRel_ResumenImportacionForm
        '
        Me.AcceptButton = Me.btnCerrar
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCerrar
        Me.ClientSize = New System.Drawing.Size(984, 611)
        Me.Controls.Add(Me.splitMain)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(700, 450)
        Me.Name = "LorneRel_ResumenImportacionForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Importación LorneRel (2 fases)"
        Me.splitMain.Panel1.ResumeLayout(False)
        Me.splitMain.Panel2.ResumeLayout(False)
        CType(Me.splitMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitMain.ResumeLayout(False)
        Me.tlpMain.ResumeLayout(False)
        Me.pnlAcciones.ResumeLayout(False)
        Me.pnlAcciones.PerformLayout()
        Me.pnlProgresoFase1.ResumeLayout(False)
        Me.flowAcciones.ResumeLayout(False)
        Me.flowAcciones.PerformLayout()
        Me.pnlGrid.ResumeLayout(False)
        Me.pnlGrid.PerformLayout()
        CType(Me.dgvOps, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlBottom.ResumeLayout(False)
        Me.grpLogImportacion.ResumeLayout(False)
        Me.grpLogImportacion.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents splitMain As SplitContainer
    Friend WithEvents tlpMain As TableLayoutPanel
    Friend WithEvents pnlAcciones As Panel
    Friend WithEvents pnlProgresoFase1 As Panel
    Friend WithEvents lblProgresoFilas As Label
    Friend WithEvents progressFilas As ProgressBar
    Friend WithEvents flowAcciones As FlowLayoutPanel
    Friend WithEvents btnFase1Cargar As Button
    Friend WithEvents btnFase2AplicarDml As Button
    Friend WithEvents chkLimpiarDesglose As CheckBox
    Friend WithEvents chkSoloGenerarSqlControlIds As CheckBox
    Friend WithEvents lblRutaFichero As Label
    Friend WithEvents txtResumen As TextBox
    Friend WithEvents pnlGrid As TableLayoutPanel
    Friend WithEvents lblFiltro As Label
    Friend WithEvents cmbFiltro As ComboBox
    Friend WithEvents dgvOps As DataGridView
    Friend WithEvents pnlBottom As FlowLayoutPanel
    Friend WithEvents btnCerrar As Button
    Friend WithEvents grpLogImportacion As GroupBox
    Friend WithEvents txtLogImportacion As RichTextBox
End Class
