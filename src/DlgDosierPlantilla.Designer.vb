Partial Class DlgDosierPlantilla

    Private _dgv As DataGridView
    Private _lbl As Label

End Class
