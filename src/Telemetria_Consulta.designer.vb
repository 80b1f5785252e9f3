Partial Public Class Telemetria_Consulta
    Inherits System.Windows.Forms.Form

    ' Controles de la consulta (configurados por código en ConstruirUi).
    Private ReadOnly dtpDesde As New DateTimePicker()
    Private ReadOnly dtpHasta As New DateTimePicker()
    Private ReadOnly cboAccion As New ComboBox()
    Private ReadOnly txtUsuario As New TextBox()
    Private ReadOnly txtAsunto As New TextBox()
    Private ReadOnly btnActualizar As New Button()
    Private ReadOnly btnExportar As New Button()
    Private ReadOnly lblEstado As New Label()

    Private ReadOnly dgvResumen As New DataGridView()
    Private ReadOnly dgvDetalle As New DataGridView()

End Class
