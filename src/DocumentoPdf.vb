Imports System.Runtime.InteropServices
Imports System.Threading
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
'''     Exporta libros de Excel a PDF mediante la interop COM de Microsoft Excel
'''     (<c>XlFixedFormatType.xlTypePDF</c>).
''' </summary>
Public NotInheritable Class DocumentoPdf

    Private Sub New()
    End Sub

    ''' <summary>
    '''     Exporta el libro de trabajo a PDF completo (todas sus hojas).
    '''     Crea la instancia de Excel.
    ''' </summary>
    Public Shared Function Exportar(rutaXlsx As String, rutaPdf As String) As Boolean
        Return ExportarInterno(rutaXlsx, rutaPdf, Nothing)
    End Function

    ''' <summary>
    '''     Exporta a PDF solo la hoja del libro indicada por nombre (no distingue
    '''     mayúsculas y recorta espacios); si <paramref name="nombreHoja" /> está
    '''     en blanco exporta el libro completo.
    ''' </summary>
    Public Shared Function ExportarHoja(rutaXlsx As String, nombreHoja As String, rutaPdf As String) As Boolean
        If String.IsNullOrWhiteSpace(nombreHoja) Then
            Return Exportar(rutaXlsx, rutaPdf)
        End If
        Return ExportarInterno(rutaXlsx, rutaPdf, nombreHoja.Trim())
    End Function

    Private Shared Function ExportarInterno(rutaXlsx As String, rutaPdf As String,
                                            nombreHoja As String) As Boolean
        Dim aplicacion As Excel.Application = Nothing
        Dim libro As Excel.Workbook = Nothing
        Dim libros As Excel.Workbooks = Nothing
        Try
            aplicacion = New Excel.Application()
            ' Without alerts, Close(False) and Quit never wait on a dialog nobody can see.
            aplicacion.DisplayAlerts = False
            aplicacion.Visible = False

            ' Opened read-only, with link updates off and the read-only recommendation ignored, so
            ' no prompt blocks the hidden instance.
            Reintentar(Sub() libros = aplicacion.Workbooks)
            Reintentar(Sub() libro = libros.Open(rutaXlsx, 0, True, , , , True))
            If nombreHoja Is Nothing Then
                Reintentar(Sub() libro.ExportAsFixedFormat(Excel.XlFixedFormatType.xlTypePDF, rutaPdf))
            Else
                Dim hoja As Excel.Worksheet = Nothing
                For Each candidata As Excel.Worksheet In libro.Worksheets
                    ' Sheet names are trimmed to match the trimmed argument. The first match wins.
                    If String.Equals(candidata.Name.Trim(), nombreHoja,
                                     StringComparison.OrdinalIgnoreCase) Then
                        hoja = candidata
                        Exit For
                    End If
                Next
                ' Returning here still runs Finally, so the workbook closes and Excel quits. No
                ' PDF is written.
                If hoja Is Nothing Then Return False
                Reintentar(Sub() hoja.ExportAsFixedFormat(Excel.XlFixedFormatType.xlTypePDF, rutaPdf))
            End If
            Reintentar(Sub() libro.Close(False))
            ' Cleared so the Finally block does not close the workbook a second time.
            If Marshal.IsComObject(libro) Then Marshal.ReleaseComObject(libro)
            libro = Nothing
            Return True
        Catch
            Return False
        Finally
            If libro IsNot Nothing Then
                Try
                    libro.Close(False)
                Catch
                End Try
                If Marshal.IsComObject(libro) Then Marshal.ReleaseComObject(libro)
            End If
            If libros IsNot Nothing AndAlso Marshal.IsComObject(libros) Then
                Marshal.ReleaseComObject(libros)
            End If
            If aplicacion IsNot Nothing Then
                Try
                    aplicacion.Quit()
                    Marshal.ReleaseComObject(aplicacion)
                Catch
                End Try
            End If
        End Try
    End Function

    ''' <summary>
    '''     Repite la acción cuando Excel rechaza la llamada o pide reintentarla
    '''     más tarde, habitual en procesos de exportación encadenados.
    ''' </summary>
    Public Shared Sub Reintentar(accion As Action)
        Const reintentosMaximos As Integer = 12
        For intento As Integer = 1 To reintentosMaximos
            Try
                accion()
                Exit For
            Catch ex As COMException When intento < reintentosMaximos AndAlso
                                          (ex.ErrorCode = &H800AC472 OrElse
                                           ex.ErrorCode = &H80010001 OrElse
                                           ex.ErrorCode = &H8001010A)
                ' Backoff waits 250, 500, 750, then 1000 ms per retry, so the eleven waits before
                ' the twelfth attempt total 9500 ms. The final failure, or any other error,
                ' propagates.
                Thread.Sleep(250 * Math.Min(intento, 4))
            End Try
        Next
    End Sub

End Class
