Partial Public NotInheritable Class EmpleadoAltaTecnicoDlg
  Inherits Form

  Private ReadOnly txtNombre As New TextBox
  Private ReadOnly txtApellidos As New TextBox
  Private ReadOnly cboNacionalidad As New ComboBox
  Private ReadOnly cboPrefNie As New ComboBox
  Private ReadOnly txtNumero As New TextBox
  Private ReadOnly txtLetra As New TextBox
  Private ReadOnly txtDocumentoExtranjero As New TextBox
  Private ReadOnly chkLetraManual As New CheckBox
  Private ReadOnly lblNumero As New Label
  Private ReadOnly lblLetra As New Label
  Private ReadOnly lblPref As New Label
  Private ReadOnly lblDocExt As New Label

End Class
