Partial Public Class MaterialAporteColadaVigenciaForm
    Inherits System.Windows.Forms.Form

    Private dgv As DataGridView
    Private txtBuscarMaterial As TextBox
    Private txtIdMaterial As TextBox
    Private txtMaterial As TextBox
    Private txtFNumber As TextBox
    Private txtColada As TextBox
    Private dtpInicio As DateTimePicker
    Private chkSoloVigentes As CheckBox
    Private lblEstado As Label
End Class
