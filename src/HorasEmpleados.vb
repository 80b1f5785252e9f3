' Designer-generated half of a Windows Forms window: it declares the window's controls and
' releases its component container when the form is disposed. The controls are WithEvents fields
' so that event handlers elsewhere in the class can attach with Handles clauses. The public fields
' at the end hold values for other code to fill in, such as _id_cliente, _asunto, _auth_id,
' permission lists, orden_trabajo, the calling form and employee and part data lists.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class HorasEmpleados
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally guarantees MyBase.Dispose still runs even if disposing the container throws,
        ' so the form's own handle is always released.
        Try
            ' components is released only on explicit disposal, not from the finalizer path, and
            ' stays Nothing if the designer never created a container.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Because these are WithEvents fields, assigning a different control to one moves its
    ''' Handles-bound handlers to the new instance.
    ''' </summary>
    Friend WithEvents cb_tipo_hora_cliente As ComboBox
    Friend WithEvents gb_hcl As GroupBox
    Friend WithEvents tlp_hcl As TableLayoutPanel
    Friend WithEvents nud_e_hcl As NumericUpDown
    Friend WithEvents bt_e_hcl As Button
    Friend WithEvents bt_n_hcl As Button
    Friend WithEvents nud_n_hcl As NumericUpDown
    Friend WithEvents gb_firma_permisos As GroupBox
    Friend WithEvents tlp_resumen_hr_hcl As TableLayoutPanel
    Friend WithEvents gb_tipos_especiales As GroupBox
    Friend WithEvents tlp_tipos_especiales As TableLayoutPanel
    Friend WithEvents bt_festiva As Button
    Friend WithEvents bt_reten As Button
    Friend WithEvents bt_nocturna As Button
    Friend WithEvents bt_taller As Button
    Friend WithEvents bt_administracion As Button
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents tb_observaciones As TextBox
    Friend WithEvents bt_id_parte As Button
    Friend WithEvents bt_plus As Button
    Friend WithEvents bt_ver_parte As Button
    Friend WithEvents gb_cambio_asunto As GroupBox
    Friend WithEvents bt_aprobar_cerrar As Button
    Friend WithEvents bt_duplicar_parte As Button
    Friend WithEvents bt_empleado_parte_seleccionado As Button
    Friend WithEvents bt_añadir_empleado_a_parte_existente As Button
    Friend WithEvents tb_cambio_asunto As TextBox
    Friend WithEvents bt_eliminar_parte As Button
    Friend WithEvents bt_cambiar_fecha_parte As Button
    Friend WithEvents gb_botones_modificar As GroupBox
    Friend WithEvents tlp_botones_modificar As TableLayoutPanel
    Friend WithEvents bt_modificar_subasunto As Button
    Friend WithEvents bt_modificar_horas As Button
    Friend WithEvents bt_modificar_tipo_hora As Button
    Friend WithEvents bt_modificar_ot As Button
    Friend WithEvents bt_modificar_tipo_hora_cliente As Button
    Friend WithEvents lb_precio_hr_comprometido As Label
    Friend WithEvents lb_precio_hr_ejecutado As Label
    Friend WithEvents lb_hr As Label
    Friend WithEvents lb_precio_hcl_comprometido As Label
    Friend WithEvents lb_hcl As Label
    Friend WithEvents lb_precio_hcl_ejecutado As Label
    Friend WithEvents bt_desglose_ot As Button

    ''' <summary>
    ''' Plain public fields start at Nothing or 0 until a caller assigns them; nothing here checks
    ''' them, so readers must handle unset values.
    ''' </summary>
    Public _id_cliente As String
    Public _asunto As Integer
    Public _auth_id As String
    Public id_acceso As Integer
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    Public orden_trabajo As String
    Public formllamador As Form
    Public todosEmpleados As List(Of String)
    Public todos_datos As List(Of String) 'Todos los datos de los partes para buscarlos

End Class
