Partial Class NdeFieldForm
    Inherits System.Windows.Forms.Form

    Private grid As DataGridView
    Private dtpFecha As DateTimePicker
    Private lbFichero As Label
    Private lbEstado As Label
    Private btCalcular As Button, btDesglose As Button
    Private btExcel As Button, btHistorico As Button, btLaboratorios As Button
    Private btOutstanding As Button
    Private btAudDodo As Button, btAudWdump As Button
    Private rbCampo As RadioButton, rbTaller As RadioButton, rbTodos As RadioButton

End Class
