Partial Class NdeFieldLaboratoriosForm
    Inherits System.Windows.Forms.Form

    ' Las dos pivotes viven a la izquierda, una justo debajo de otra (taller arriba, campo abajo).
    ' Los dos desgloses, remesas y uniones, se apilan a la derecha.
    Private split As SplitContainer
    Private splitDer As SplitContainer
    Private gridLabTaller As DataGridView
    Private gridLabCampo As DataGridView
    Private lbTaller As Label
    Private lbCampo As Label

    ' corte temporal de la tabla pivote
    Private dtpHasta As DateTimePicker
    Private chkHasta As CheckBox

    Private _splitPivotes As SplitContainer
    Private _temporizadorFecha As Timer

    Private gridRemesas As DataGridView
    Private gridUniones As DataGridView
    Private lbEstado As Label
    Private lbRemesas As Label
    Private lbUniones As Label

    ' hay dos libros: el del laboratorio completo y el de la técnica pura
    Private btExcelLab As Button
    Private btExcelEnd As Button

End Class
