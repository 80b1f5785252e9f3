' A Windows Forms window whose designer code lays out group boxes in a table docked to fill the
' form. The table has six columns and ten rows: five columns of equal percentage width and a last
' column fixed at 20 pixels. Callers either use the parameterless constructor or pass the asunto,
' authorization id and client id as text, and may set the public fields before showing the form.
' Two background workers and a thread field are declared for work off the UI thread, but none is
' started here.
Imports System.Threading

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Ensayos
    Inherits System.Windows.Forms.Form

    Public _auth_id As String
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    Public id_cliente_ As Integer
    ''' <summary>
    ''' Created empty together with the form, so code can add entries to it without first checking
    ''' for Nothing.
    ''' </summary>
    Public ids As Hashtable = New Hashtable
    Public asunto_ As Integer
    Public id_isometrico As Integer
    Public texto_asunto As String = ""
    Dim cargar_lineas As Thread
    Public _ruta As String = ""
    Public formllamador As Form
    Public repetir_produccion As Integer
    Public todosEmpleados As List(Of String)
    Public todos_datos As List(Of String)
    ''' <summary>
    ''' Both dictionaries start empty and are keyed by the control instance, so each TextBox or
    ''' ListBox can hold at most one action.
    ''' </summary>
    Dim TextBoxEnterActions As New Dictionary(Of TextBox, Action)
    Dim ListBoxLeaveActions As New Dictionary(Of ListBox, Action)

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes the base Dispose run even when disposing the components throws.
        Try
            ' components is never assigned in InitializeComponent, so this check is what lets
            ' Dispose run without a NullReferenceException.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.gb_isometricos = New System.Windows.Forms.GroupBox()
        Me.gb_tipos_end = New System.Windows.Forms.GroupBox()
        Me.gb_remesas = New System.Windows.Forms.GroupBox()
        Me.gb_informes = New System.Windows.Forms.GroupBox()
        Me.gb_uniones = New System.Windows.Forms.GroupBox()
        Me.gb_resultado = New System.Windows.Forms.GroupBox()
        Me.gb_tipos_union = New System.Windows.Forms.GroupBox()
        Me.tlp_ensayos = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_wb = New System.Windows.Forms.GroupBox()
        Me.gb_buscar = New System.Windows.Forms.GroupBox()
        Me.gb_circuitos = New System.Windows.Forms.GroupBox()
        Me.gb_tramos = New System.Windows.Forms.GroupBox()
        Me.gb_unidad_contrato = New System.Windows.Forms.GroupBox()
        Me.gb_taller_campo = New System.Windows.Forms.GroupBox()
        Me.gb_porcentaje_end = New System.Windows.Forms.GroupBox()
        Me.gb_union_seleccionada = New System.Windows.Forms.GroupBox()
        Me.gb_avances_union = New System.Windows.Forms.GroupBox()
        Me.gb_linea = New System.Windows.Forms.GroupBox()
        Me.BackgroundWorker_uniones = New System.ComponentModel.BackgroundWorker()
        Me.BackgroundWorker_resumen = New System.ComponentModel.BackgroundWorker()
        Me.tlp_ensayos.SuspendLayout()
        Me.SuspendLayout()
        '
        'gb_isometricos
        '
        Me.gb_isometricos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_isometricos.Location = New System.Drawing.Point(3, 147)
        Me.gb_isometricos.Name = "gb_isometricos"
        Me.tlp_ensayos.SetRowSpan(Me.gb_isometricos, 3)
        Me.gb_isometricos.Size = New System.Drawing.Size(306, 210)
        Me.gb_isometricos.TabIndex = 0
        Me.gb_isometricos.TabStop = False
        Me.gb_isometricos.Text = "Seleccionar Isométrico"
        '
        'gb_tipos_end
        '
        Me.gb_tipos_end.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_tipos_end.Location = New System.Drawing.Point(939, 3)
        Me.gb_tipos_end.Name = "gb_tipos_end"
        Me.tlp_ensayos.SetRowSpan(Me.gb_tipos_end, 2)
        Me.gb_tipos_end.Size = New System.Drawing.Size(306, 138)
        Me.gb_tipos_end.TabIndex = 1
        Me.gb_tipos_end.TabStop = False
        Me.gb_tipos_end.Text = "Seleccionar END´s"
        '
        'gb_remesas
        '
        Me.gb_remesas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_remesas.Location = New System.Drawing.Point(939, 147)
        Me.gb_remesas.Name = "gb_remesas"
        Me.tlp_ensayos.SetRowSpan(Me.gb_remesas, 2)
        Me.gb_remesas.Size = New System.Drawing.Size(306, 138)
        Me.gb_remesas.TabIndex = 2
        Me.gb_remesas.TabStop = False
        Me.gb_remesas.Text = "Remesas Laboratorio"
        '
        'gb_informes
        '
        Me.gb_informes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_informes.Location = New System.Drawing.Point(1251, 3)
        Me.gb_informes.Name = "gb_informes"
        Me.tlp_ensayos.SetRowSpan(Me.gb_informes, 2)
        Me.gb_informes.Size = New System.Drawing.Size(306, 138)
        Me.gb_informes.TabIndex = 3
        Me.gb_informes.TabStop = False
        Me.gb_informes.Text = "Informes END´s"
        '
        'gb_uniones
        '
        Me.gb_uniones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_uniones.Location = New System.Drawing.Point(627, 147)
        Me.gb_uniones.Name = "gb_uniones"
        Me.tlp_ensayos.SetRowSpan(Me.gb_uniones, 5)
        Me.gb_uniones.Size = New System.Drawing.Size(306, 354)
        Me.gb_uniones.TabIndex = 5
        Me.gb_uniones.TabStop = False
        Me.gb_uniones.Text = "Seleccionar Uniones"
        '
        'gb_resultado
        '
        Me.gb_resultado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_resultado.Location = New System.Drawing.Point(1251, 147)
        Me.gb_resultado.Name = "gb_resultado"
        Me.tlp_ensayos.SetRowSpan(Me.gb_resultado, 2)
        Me.gb_resultado.Size = New System.Drawing.Size(306, 138)
        Me.gb_resultado.TabIndex = 6
        Me.gb_resultado.TabStop = False
        Me.gb_resultado.Text = "Resultado Informe"
        '
        'gb_tipos_union
        '
        Me.gb_tipos_union.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_tipos_union.Location = New System.Drawing.Point(315, 147)
        Me.gb_tipos_union.Name = "gb_tipos_union"
        Me.tlp_ensayos.SetRowSpan(Me.gb_tipos_union, 2)
        Me.gb_tipos_union.Size = New System.Drawing.Size(306, 138)
        Me.gb_tipos_union.TabIndex = 7
        Me.gb_tipos_union.TabStop = False
        Me.gb_tipos_union.Text = "Tipos de Unión"
        '
        'tlp_ensayos
        '
        Me.tlp_ensayos.ColumnCount = 6
        Me.tlp_ensayos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_ensayos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_ensayos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_ensayos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_ensayos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_ensayos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_ensayos.Controls.Add(Me.gb_wb, 2, 0)
        Me.tlp_ensayos.Controls.Add(Me.gb_buscar, 1, 1)
        Me.tlp_ensayos.Controls.Add(Me.gb_circuitos, 1, 4)
        Me.tlp_ensayos.Controls.Add(Me.gb_tramos, 0, 5)
        Me.tlp_ensayos.Controls.Add(Me.gb_unidad_contrato, 0, 0)
        Me.tlp_ensayos.Controls.Add(Me.gb_taller_campo, 2, 1)
        Me.tlp_ensayos.Controls.Add(Me.gb_porcentaje_end, 5, 4)
        Me.tlp_ensayos.Controls.Add(Me.gb_tipos_union, 1, 2)
        Me.tlp_ensayos.Controls.Add(Me.gb_resultado, 4, 2)
        Me.tlp_ensayos.Controls.Add(Me.gb_uniones, 2, 2)
        Me.tlp_ensayos.Controls.Add(Me.gb_informes, 4, 0)
        Me.tlp_ensayos.Controls.Add(Me.gb_remesas, 3, 2)
        Me.tlp_ensayos.Controls.Add(Me.gb_tipos_end, 3, 0)
        Me.tlp_ensayos.Controls.Add(Me.gb_isometricos, 0, 2)
        Me.tlp_ensayos.Controls.Add(Me.gb_union_seleccionada, 3, 4)
        Me.tlp_ensayos.Controls.Add(Me.gb_avances_union, 0, 7)
        Me.tlp_ensayos.Controls.Add(Me.gb_linea, 1, 0)
        Me.tlp_ensayos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_ensayos.Location = New System.Drawing.Point(0, 0)
        Me.tlp_ensayos.Name = "tlp_ensayos"
        Me.tlp_ensayos.RowCount = 10
        Me.tlp_ensayos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_ensayos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_ensayos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_ensayos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_ensayos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_ensayos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_ensayos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_ensayos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_ensayos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_ensayos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_ensayos.Size = New System.Drawing.Size(1583, 723)
        Me.tlp_ensayos.TabIndex = 3
        '
        'gb_wb
        '
        Me.gb_wb.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_wb.Location = New System.Drawing.Point(627, 3)
        Me.gb_wb.Name = "gb_wb"
        Me.gb_wb.Size = New System.Drawing.Size(306, 66)
        Me.gb_wb.TabIndex = 17
        Me.gb_wb.TabStop = False
        Me.gb_wb.Text = "WeldingBook"
        '
        'gb_buscar
        '
        Me.gb_buscar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_buscar.Location = New System.Drawing.Point(315, 75)
        Me.gb_buscar.Name = "gb_buscar"
        Me.gb_buscar.Size = New System.Drawing.Size(306, 66)
        Me.gb_buscar.TabIndex = 16
        Me.gb_buscar.TabStop = False
        Me.gb_buscar.Text = "Buscar línea"
        '
        'gb_circuitos
        '
        Me.gb_circuitos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_circuitos.Location = New System.Drawing.Point(315, 291)
        Me.gb_circuitos.Name = "gb_circuitos"
        Me.tlp_ensayos.SetRowSpan(Me.gb_circuitos, 3)
        Me.gb_circuitos.Size = New System.Drawing.Size(306, 210)
        Me.gb_circuitos.TabIndex = 14
        Me.gb_circuitos.TabStop = False
        Me.gb_circuitos.Text = "Circuitos"
        '
        'gb_tramos
        '
        Me.gb_tramos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_tramos.Location = New System.Drawing.Point(3, 363)
        Me.gb_tramos.Name = "gb_tramos"
        Me.tlp_ensayos.SetRowSpan(Me.gb_tramos, 2)
        Me.gb_tramos.Size = New System.Drawing.Size(306, 138)
        Me.gb_tramos.TabIndex = 13
        Me.gb_tramos.TabStop = False
        Me.gb_tramos.Text = "Spool"
        '
        'gb_unidad_contrato
        '
        Me.gb_unidad_contrato.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_unidad_contrato.Location = New System.Drawing.Point(3, 3)
        Me.gb_unidad_contrato.Name = "gb_unidad_contrato"
        Me.tlp_ensayos.SetRowSpan(Me.gb_unidad_contrato, 2)
        Me.gb_unidad_contrato.Size = New System.Drawing.Size(306, 138)
        Me.gb_unidad_contrato.TabIndex = 12
        Me.gb_unidad_contrato.TabStop = False
        Me.gb_unidad_contrato.Text = "Seleccionar unidad"
        '
        'gb_taller_campo
        '
        Me.gb_taller_campo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_taller_campo.Location = New System.Drawing.Point(627, 75)
        Me.gb_taller_campo.Name = "gb_taller_campo"
        Me.gb_taller_campo.Size = New System.Drawing.Size(306, 66)
        Me.gb_taller_campo.TabIndex = 11
        Me.gb_taller_campo.TabStop = False
        Me.gb_taller_campo.Text = "Campo / Taller"
        '
        'gb_porcentaje_end
        '
        Me.gb_porcentaje_end.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_porcentaje_end.Location = New System.Drawing.Point(1563, 291)
        Me.gb_porcentaje_end.Name = "gb_porcentaje_end"
        Me.tlp_ensayos.SetRowSpan(Me.gb_porcentaje_end, 3)
        Me.gb_porcentaje_end.Size = New System.Drawing.Size(17, 210)
        Me.gb_porcentaje_end.TabIndex = 9
        Me.gb_porcentaje_end.TabStop = False
        Me.gb_porcentaje_end.Text = "Resumen Porcentajes requeridos por END's"
        Me.gb_porcentaje_end.Visible = False
        '
        'gb_union_seleccionada
        '
        Me.tlp_ensayos.SetColumnSpan(Me.gb_union_seleccionada, 2)
        Me.gb_union_seleccionada.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_union_seleccionada.Location = New System.Drawing.Point(939, 291)
        Me.gb_union_seleccionada.Name = "gb_union_seleccionada"
        Me.tlp_ensayos.SetRowSpan(Me.gb_union_seleccionada, 3)
        Me.gb_union_seleccionada.Size = New System.Drawing.Size(618, 210)
        Me.gb_union_seleccionada.TabIndex = 8
        Me.gb_union_seleccionada.TabStop = False
        Me.gb_union_seleccionada.Text = "Información Unión"
        '
        'gb_avances_union
        '
        Me.tlp_ensayos.SetColumnSpan(Me.gb_avances_union, 5)
        Me.gb_avances_union.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_avances_union.Location = New System.Drawing.Point(3, 507)
        Me.gb_avances_union.Name = "gb_avances_union"
        Me.tlp_ensayos.SetRowSpan(Me.gb_avances_union, 3)
        Me.gb_avances_union.Size = New System.Drawing.Size(1554, 213)
        Me.gb_avances_union.TabIndex = 10
        Me.gb_avances_union.TabStop = False
        Me.gb_avances_union.Text = "Uniones"
        '
        'gb_linea
        '
        Me.gb_linea.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_linea.Location = New System.Drawing.Point(315, 3)
        Me.gb_linea.Name = "gb_linea"
        Me.gb_linea.Size = New System.Drawing.Size(306, 66)
        Me.gb_linea.TabIndex = 15
        Me.gb_linea.TabStop = False
        Me.gb_linea.Text = "Seleccionar Línea"
        '
        'BackgroundWorker_uniones
        '
        '
        'BackgroundWorker_resumen
        '
        '
        'Ensayos
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1583, 723)
        Me.Controls.Add(Me.tlp_ensayos)
        Me.Name = "Ensayos"
        Me.Text = "Ensayos"
        Me.tlp_ensayos.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents gb_isometricos As GroupBox
    Friend WithEvents gb_tipos_end As GroupBox
    Friend WithEvents gb_remesas As GroupBox
    Friend WithEvents gb_informes As GroupBox
    Friend WithEvents gb_uniones As GroupBox
    Friend WithEvents tlp_ensayos As TableLayoutPanel
    Friend WithEvents gb_tipos_union As GroupBox
    Friend WithEvents gb_resultado As GroupBox
    Friend WithEvents BackgroundWorker_uniones As System.ComponentModel.BackgroundWorker
    Friend WithEvents BackgroundWorker_resumen As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Sits in the fixed 20-pixel sixth column and starts with Visible set to False, so it shows
    ''' nothing until code makes it visible.
    ''' </summary>
    Friend WithEvents gb_porcentaje_end As GroupBox
    Friend WithEvents gb_union_seleccionada As GroupBox
    Friend WithEvents gb_avances_union As GroupBox
    Friend WithEvents gb_taller_campo As GroupBox
    Friend WithEvents gb_circuitos As GroupBox
    Friend WithEvents gb_tramos As GroupBox
    Friend WithEvents gb_unidad_contrato As GroupBox
    Friend WithEvents gb_linea As GroupBox
    Friend WithEvents gb_buscar As GroupBox
    Friend WithEvents gb_wb As GroupBox
    ''' <summary>
    ''' Unlike the group boxes, this button is not created in InitializeComponent, so it stays
    ''' Nothing until something assigns it.
    ''' </summary>
    Public WithEvents bt_eventos As Button

    ''' <summary>
    ''' With this constructor asunto_ and id_cliente_ stay 0 and _auth_id stays Nothing.
    ''' </summary>
    Public Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
    End Sub
    ''' <summary>
    ''' asunto and id_cliente arrive as text but are stored in Integer fields, so each is converted
    ''' implicitly. They must hold a number within Integer range: other text throws
    ''' InvalidCastException, too large a value throws OverflowException, and fractions are rounded
    ''' to even, so "2.5" becomes 2.
    ''' </summary>
    Public Sub New(asunto As String, auth_id As String, id_cliente As String)

        ' Llamada necesaria para el diseñador.
        InitializeComponent()
        asunto_ = asunto
        _auth_id = auth_id
        id_cliente_ = id_cliente
        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
    End Sub

End Class
