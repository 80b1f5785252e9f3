' Declares helper types nested in importacion_datos_cliente: two private structures that group
' related values, and two public enums whose zero members act as their defaults.
Imports System.Data.DataTableExtensions
Imports DataGridViewAutoFilter
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Office2013.Excel
Imports DocumentFormat.OpenXml.Wordprocessing
Imports itextsharp.text.pdf
Imports MySqlConnector
Imports JalnoVio.importacion_datos_cliente
Imports JalnoVio.modulo_rastreo_ot_utility
Imports JalnoVio.modulo_rastreo_ot_utility.DocumentoOT
Imports JalnoVio.revision
Partial Public Class importacion_datos_cliente
    Private Structure ConfigResolucionFkValores
        Public CampoCatalogo As String
        Public ColMysql As String
        Public Orden As Integer
        Public Dest As LorneRelMapeoCampoDestino
    End Structure

    ''' <summary>
    ''' Ambiguo is 0, so an unassigned variable of this enum reads as Ambiguo.
    ''' </summary>
    Public Enum ResultadoInferenciaTipoFicheroImportacion
        Ambiguo = 0
        Wdump = 1
        Sdump = 2
        Fjdump = 3
    End Enum

    ''' <summary>
    ''' Completo is 0, so a default value selects Completo.
    ''' </summary>
    Public Enum ControlIdsSegmentoEjecucion
        Completo = 0
        SoloCasamiento = 1
        SoloInsertMaestros = 2
    End Enum
    ''' <summary>
    ''' Copying this structure copies NumLinea, but the copy shares the same Valores array.
    ''' </summary>
    Private Structure FilaStagingPreparada
        Public NumLinea As Integer
        Public Valores() As Object
    End Structure
End Class
