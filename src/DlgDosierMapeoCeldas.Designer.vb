Partial Class DlgDosierMapeoCeldas
    Inherits System.Windows.Forms.Form

    Private _dgv As DataGridView
    Private _lbl As Label
    Private _txtHojaPdf As TextBox
    Private _txtRuta As TextBox
    Private _lblTipoFichero As Label

End Class
