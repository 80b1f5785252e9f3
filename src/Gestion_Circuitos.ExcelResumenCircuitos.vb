' Opens a circuit summary Excel template off the UI thread: the template download receives a byte
' array, which is then read as an xlsx workbook, and failures end in a message box.
Imports System.IO
Imports MySqlConnector
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel
Imports System.Net.Mail
Imports System.Math

Partial Public Class Gestion_Circuitos
    Inherits System.Windows.Forms.Form

    Private Async Sub generar_Excel_resumen_circuitos(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(CStr(_asunto), _auth_id, _id_cliente)
        ' 1 when ck_circ_area is checked, -1 otherwise, read on the UI thread before the
        ' background work starts.
        Dim mult_area = If(ck_circ_area.Checked, 1, -1)
        Try
            Await Task.Run(Async Function()
                               Dim workbook
                               Dim version_HSSF As Boolean 'false = xlsx
                               Dim file_array() As Byte
                               Await Task.Run(Function() funciones.descargar_plantilla_de_excel(file_array)).ConfigureAwait(False)

                               workbook = New XSSFWorkbook(New MemoryStream(file_array))
                               version_HSSF = False
                           End Function)
        Catch ex As Exception
            ' Exceptions from the awaited tasks land here, because an Async Sub has no caller to
            ' receive them.
            MessageBox.Show(ex.Message)
        End Try

    End Sub

End Class
