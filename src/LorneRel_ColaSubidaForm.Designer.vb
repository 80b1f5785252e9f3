Partial Class LorneRel_ColaSubidaForm
    Inherits System.Windows.Forms.Form

    Private cboGestionSeguimientoECrear As ComboBox
    Private btnGestionVerCola As Button
    Private btnSincronizar As Button

    Private cboGestionEstado As ComboBox
    Private cboGestionEnd As ComboBox
    Private txtGestionBatch As TextBox
    Private chkGestionFechaDesde As CheckBox
    Private dtpGestionFechaDesde As DateTimePicker
    Private chkGestionFechaHasta As CheckBox
    Private dtpGestionFechaHasta As DateTimePicker
    Private chkGestionIncluirVisual As CheckBox
    Private cboGestionTipoError As ComboBox
    Private btnGestionRefrescar As Button
    Private btnAutorizarSeleccion As Button
    Private btnQuitarAutorizacion As Button
    Private btnAutorizarPrimeras As Button
    Private btnSobrescribir As Button
    Private btnLanzarEnd100 As Button
    Private nudAutorizarPrimeras As NumericUpDown
    Private chkAuto15Min As CheckBox
    Private btnCredencialesEp As Button
    Private btnLanzarRobot As Button
    Private lblGestionResumen As Label
    Private dgvGestion As DataGridView
    Private bsGestion As BindingSource
    Private pnlFiltroRapidoGestion As Panel

End Class
