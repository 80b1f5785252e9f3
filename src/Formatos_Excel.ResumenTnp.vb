' Fills a stored Excel template with the rows of the DataSet's first table and saves the result as
' a dated workbook. The embedded template is written to a fixed folder and opened through Excel
' automation. Rows are written from row 3 down, the sheet is stamped with the time, and the
' workbook is saved and closed. Errors are shown to the user instead of being raised, and the
' Finally block closes Excel.
Imports Microsoft.Office.Interop
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices.Marshal

Partial Public Class Formatos_Excel

    ''' <summary>
    ''' Genera un Excel con los datos del dataset.
    ''' </summary>
    Sub generar_resumen_tnp(ByVal ds_ As DataSet)

        Dim rs As System.Data.DataTable = ds_.Tables(0)

        Dim oConsultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim xlApp As Excel.Application = Nothing
        Dim xlBk As Excel.Workbook = Nothing
        Dim xlSht As Excel.Worksheet = Nothing

        Try

            xlApp = New Excel.Application
            ' Keeps Excel from prompting, so the later SaveAs replaces an existing file of the
            ' same name without asking.
            xlApp.DisplayAlerts = False

            Dim My_Excel_resources As Byte() = My.Resources.Listado_tnp
            ' The template is copied to disk on each run, so edits to the earlier copy are lost.
            System.IO.File.WriteAllBytes("C:\Solvirel_dodom\Tnp\Listado_tnp.xls", My_Excel_resources)
            xlBk = xlApp.Workbooks.Open("C:\Solvirel_dodom\Tnp\Listado_tnp.xls")

            xlSht = xlBk.Worksheets.Item("Listado")
            xlSht.Activate()

            ' Rows 1 and 2 are left for the template's own content, so data starts at row 3.
            Dim irow As Integer = 3, icol = 1

            For Each rw_ In rs.Rows
                With xlSht
                    .Cells(irow, icol).value = rw_("asunto")
                    .Cells(irow, icol + 1).value = rw_("cod_contrato")
                    .Cells(irow, icol + 2).value = rw_("numero_tnp")
                    .Cells(irow, icol + 3).value = rw_("cod_ot")
                    .Cells(irow, icol + 4).value = rw_("indice")
                    .Cells(irow, icol + 5).value = rw_("nombre")
                    .Cells(irow, icol + 6).value = rw_("descripcion")
                    ' Offset 7 is skipped, so the eighth column keeps whatever the template holds.
                    .Cells(irow, icol + 8).value = rw_("importe tnp")
                    .Cells(irow, icol + 9).value = rw_("cod_supervisor")
                    .Cells(irow, icol + 10).value = rw_("estado_tnp")
                    .Cells(irow, icol + HvoRemesaColsGrid).value = rw_("estado_ot")
                    .Cells(irow, icol + 12).value = rw_("observaciones")
                    irow += 1
                End With
            Next

            xlSht.Cells(1, 13).value = Now.ToString("yyyy-MM-dd HH:mm")

            If Not xlBk Is Nothing Then
                ' The name carries only the day, so a second run on the same day writes over the
                ' first file.
                Dim _nombre_fichero As String = "Listado_tnp_" & Now.ToString("yyyy-MM-dd")

                xlBk.SaveAs("C:\Solvirel_dodom\Tnp\" & _nombre_fichero, Excel.XlFileFormat.xlOpenXMLWorkbook, Type.Missing, Type.Missing, False, False,
                          Excel.XlSaveAsAccessMode.xlNoChange, Excel.XlSaveConflictResolution.xlLocalSessionChanges, Type.Missing, Type.Missing, Reflection.Missing.Value, Reflection.Missing.Value)
                xlBk.Close()
                ' Clearing the reference here stops the Finally block from closing the workbook a
                ' second time.
                xlBk = Nothing
            End If

            MsgBox("Excel generado correctamente")

        Catch ex As Exception
            Console.WriteLine("Excepcion: " & ex.Message)
            MsgBox("Excepcion: " & ex.Message)
        Finally

            xlSht = Nothing

            If Not xlBk Is Nothing Then
                xlBk.Close()
                xlBk = Nothing
            End If

            If Not xlApp Is Nothing Then
                xlApp.DisplayAlerts = True
                xlApp.Quit()
                ' Quit alone may leave the Excel process running while the COM reference is still
                ' held.
                If IsComObject(xlApp) Then ReleaseComObject(xlApp)
                xlApp = Nothing

            End If

        End Try

    End Sub

End Class
