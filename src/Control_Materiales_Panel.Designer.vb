Partial Class Control_Materiales_Panel
    Inherits System.Windows.Forms.Form

    Private lblEstado As Label
    Private lblConteo As Label
    Private txtBuscar As TextBox
    Private btConsultar As Button
    Private btExcel As Button
    Private btCerrar As Button
    Private btReabrir As Button
    Private btAsignar As Button
    Private btPantallaAnterior As Button

    ' Fila de filtros
    Private _filaFiltros As TableLayoutPanel
    Private txtMaterial As TextBox
    Private dgvMateriales As DataGridView
    Private lblMaterialSel As Label
    Private clbTipoPieza As CheckedListBox
    Private clbClase As CheckedListBox
    Private clbUd As CheckedListBox
    Private clbEstado As CheckedListBox

    ' Pestañas
    Private dgvLineas As DataGridView
    Private dgvResumen As DataGridView
    Private dgvSoportes As DataGridView
    Private dgvImportaciones As DataGridView
    Private dgvExcepciones As DataGridView
    Private dgvAsignaciones As DataGridView
    Private tabs As TabControl

    ' Banda del resumen
    Private lblMetLineas As Label
    Private lblMetCompletas As Label
    Private lblMetParciales As Label
    Private lblMetPendientes As Label
    Private lblMetIsos As Label
    Private lblMetMateriales As Label
    Private lblMetNecesario As Label
    Private lblMetServido As Label
    Private lblMetAplicado As Label
    Private lblMetConsumido As Label
    Private lblAvance As Label
    Private pnlAvance As Panel

End Class
