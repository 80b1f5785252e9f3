' Stand-in for iTextSharp.text.pdf.parser.PdfTextExtractor, which the LGPL port of iTextSharp
' (iTextSharp.LGPLv2.Core) lacks: the page is copied out of the iTextSharp reader into a one-page
' PDF and its text is read with PdfPig.
Imports System.Text
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports UglyToad.PdfPig.DocumentLayoutAnalysis.TextExtractor

Namespace iTextSharp.text.pdf.parser

    Public NotInheritable Class PdfTextExtractor

        Private Sub New()
        End Sub

        ''' <summary>Texto de la página (desde 1), en orden de lectura y con saltos de línea.</summary>
        Public Shared Function GetTextFromPage(reader As PdfReader, pageNumber As Integer) As String
            Dim bytes As Byte()
            Using ms As New MemoryStream()
                Dim doc As New Document()
                Dim copia As New PdfCopy(doc, ms)
                doc.Open()
                copia.AddPage(copia.GetImportedPage(reader, pageNumber))
                doc.Close()
                bytes = ms.ToArray()
            End Using
            Using pdf = UglyToad.PdfPig.PdfDocument.Open(bytes)
                Return ContentOrderTextExtractor.GetText(pdf.GetPage(1))
            End Using
        End Function

    End Class

End Namespace
