Partial Class DlgDosierPagina
    Inherits Form

    Private _cbPapel, _cbOri As ComboBox
    Private _ckEnc As CheckBox
    Private _tbEnc As TextBox
    Private _ckPie As CheckBox
    Private _tbPie As TextBox
    Private _cbNum As ComboBox
End Class
