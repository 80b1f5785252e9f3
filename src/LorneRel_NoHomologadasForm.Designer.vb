Partial Class LorneRel_NoHomologadasForm
    Inherits Form

    Private dgv As DataGridView
    Private txtMotivo As TextBox
    Private lblResumen As Label
    Private btnRefrescar As Button
    Private btnMarcarResuelta As Button
    Private btnMarcarCasablesLote As Button
    Private btnSoloPendientes As Button
    Private btnSoloCasables As Button
    Private btnSoloOtroProceso As Button
End Class
