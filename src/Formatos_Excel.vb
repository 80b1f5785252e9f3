' Holds per-request values and fixed worksheet layout for Excel formats: the constructor converts
' asunto and id_cliente to integers and keeps auth_id, while constants fix template rows, columns,
' A3 paper and the output folder.
Partial Public Class Formatos_Excel

    Public _auth_id As String
    Public _permisos As ArrayList
    Public _asunto As Integer
    Public _id_cliente As Integer

    Private Const RutaDirRemesas As String = "C:\Solvirel_dodom\Control_Calidad\Remesas\"

    Private Const HvoRemesaFilaCabeceraFin As Integer = 18
    ''' <summary>
    ''' Data rows 19 to 62 inclusive give 44 rows, matching HvoRemesaFilasGridPorPagina.
    ''' </summary>
    Private Const HvoRemesaFilaInicioDatos As Integer = 19

    Private Const HvoRemesaFilaFinGrid As Integer = 62

    Private Const HvoRemesaFilaPieInicio As Integer = 63
    Private Const HvoRemesaFilaPieFin As Integer = 66
    Private Const HvoRemesaFilaFinPagina As Integer = 66
    Private Const HvoRemesaFilasGridPorPagina As Integer = 44
    Private Const HvoRemesaFilasPie As Integer = 4
    ''' <summary>
    ''' Equals the 44 grid rows plus the 4 footer rows 63 to 66.
    ''' </summary>
    Private Const HvoRemesaFilasBloqueContinuacion As Integer = 48

    Private Const HvoRemesaPapelPorDefecto As Microsoft.Office.Interop.Excel.XlPaperSize = Microsoft.Office.Interop.Excel.XlPaperSize.xlPaperA3

    Private Const HvoRemesaColFinGrid As String = "K"
    Private Const HvoRemesaColsGrid As Integer = 11

    Private Const HvoRemesaColIniFiltro As String = "B"
    Private Const HvoRemesaColSpool As String = "C"
    Private Const HvoRemesaColDiametro As String = "F"
    Private Const HvoRemesaColFinGridPlantilla As String = "J"
    Private Const HvoRemesaColFinMarcoPlantilla As String = "I"

    Private Const HvoRemesaFilaMarcoInicio As Integer = 1
    Private Const HvoRemesaFilaMarcoFin As Integer = 16

    Friend Const HvoRemesaTextoPendiente As String = "PENDIENTE"

    Friend Const HvoRemesaColInforme As String = "L"

    ''' <summary>
    ''' CInt throws on empty or non-numeric text and rounds fractional values, so asunto and
    ''' id_cliente must hold whole numbers.
    ''' </summary>
    Public Sub New(asunto As String, auth_id As String, id_cliente As String)
        _asunto = CInt(asunto)
        _auth_id = auth_id
        _id_cliente = CInt(id_cliente)
    End Sub

End Class
