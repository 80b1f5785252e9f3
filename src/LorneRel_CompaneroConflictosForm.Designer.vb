Partial Class LorneRel_CompaneroConflictosForm
    Inherits System.Windows.Forms.Form

    Private _tabRevision As TabControl
    Private _dgvFase2 As DataGridView
    Private lblEstado As Label
    Private lblAviso As Label
    Private dgv As DataGridView
    Private btnCargarExcel As Button
    Private btnDetectar As Button
    Private btnConfirmar As Button
    Private btnRevisarSql As Button
    Private btnExportar As Button
    Private btnCerrar As Button
    Private cboFiltroTipo As ComboBox

End Class
