' Stand-in for Microsoft.Office.Interop.Word (no registry serves the Office PIA): opening a .docx
' template, mail merge from a CSV data source into a new document (MERGEFIELDs filled with
' DocumentFormat.OpenXml) and SaveAs2 to .docx or to PDF (PDFsharp).
Imports System.Text
Imports System.Text.RegularExpressions
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing

Namespace Microsoft.Office.Interop.Word

    Public Enum WdMailMergeDestination
        wdSendToNewDocument = 0
    End Enum

    Public Enum WdMailMergeMainDocType
        wdFormLetters = 0
    End Enum

    Public Enum WdOpenFormat
        wdOpenFormatAuto = 0
    End Enum

    Public Enum WdSaveFormat
        wdFormatDocumentDefault = 16
        wdFormatPDF = 17
    End Enum

    Public Class Application
        Friend ReadOnly Abiertos As New List(Of Document)

        Public Sub New()
            Documents = New Documents(Me)
        End Sub

        ''' <summary>
        ''' Visible is only stored here and no window is shown, whereas Word shows or hides its
        ''' application window.
        ''' </summary>
        Public Property Visible As Boolean
        Public ReadOnly Property Documents As Documents

        Public ReadOnly Property ActiveDocument As Document
            Get
                ' This stub returns null when no document is open, whereas Word raises an error.
                ' The most recently opened or merged document counts as active.
                Return Abiertos.LastOrDefault()
            End Get
        End Property

        ''' <summary>Cierra todos los documentos (sin guardar salvo que se pida).</summary>
        Public Sub Quit(Optional SaveChanges As Object = Nothing, Optional OriginalFormat As Object = Nothing, Optional RouteDocument As Object = Nothing)
            ' If SaveChanges is omitted, each document closes without saving, whereas Word prompts
            ' the user. OriginalFormat and RouteDocument are ignored.
            For Each d In Abiertos.ToList()
                d.Close(SaveChanges)
            Next
        End Sub
    End Class

    Public Class Documents
        Private ReadOnly _app As Application

        Friend Sub New(app As Application)
            _app = app
        End Sub

        Public Function Open(FileName As Object, Optional ConfirmConversions As Object = Nothing, Optional [ReadOnly] As Object = Nothing,
                             Optional AddToRecentFiles As Object = Nothing, Optional PasswordDocument As Object = Nothing, Optional PasswordTemplate As Object = Nothing,
                             Optional Revert As Object = Nothing, Optional WritePasswordDocument As Object = Nothing, Optional WritePasswordTemplate As Object = Nothing,
                             Optional Format As Object = Nothing, Optional Encoding As Object = Nothing, Optional Visible As Object = Nothing,
                             Optional OpenAndRepair As Object = Nothing, Optional DocumentDirection As Object = Nothing, Optional NoEncodingDialog As Object = Nothing,
                             Optional XMLTransform As Object = Nothing) As Document
            ' Only FileName is used. ReadOnly, Visible, the passwords and Format are ignored,
            ' unlike in Word.
            Dim ruta = CStr(FileName)
            Dim d As New Document(_app, File.ReadAllBytes(ruta), ruta)
            _app.Abiertos.Add(d)
            Return d
        End Function
    End Class

    Public Class Document
        Friend ReadOnly App As Application
        Friend Contenido As Byte()
        Friend Ruta As String

        Friend Sub New(app As Application, contenido As Byte(), ruta As String)
            Me.App = app
            Me.Contenido = contenido
            Me.Ruta = ruta
            MailMerge = New MailMerge(Me)
        End Sub

        Public ReadOnly Property MailMerge As MailMerge

        ''' <summary>Guarda como .docx, o como PDF con wdFormatPDF.</summary>
        Public Sub SaveAs2(Optional FileName As Object = Nothing, Optional FileFormat As Object = Nothing, Optional LockComments As Object = Nothing,
                           Optional Password As Object = Nothing, Optional AddToRecentFiles As Object = Nothing, Optional WritePassword As Object = Nothing,
                           Optional ReadOnlyRecommended As Object = Nothing, Optional EmbedTrueTypeFonts As Object = Nothing, Optional SaveNativePictureFormat As Object = Nothing,
                           Optional SaveFormsData As Object = Nothing, Optional SaveAsAOCELetter As Object = Nothing, Optional Encoding As Object = Nothing,
                           Optional InsertLineBreaks As Object = Nothing, Optional AllowSubstitutions As Object = Nothing, Optional LineEnding As Object = Nothing,
                           Optional AddBiDiMarks As Object = Nothing, Optional CompatibilityMode As Object = Nothing)
            Dim destino = CStr(If(FileName, Ruta))
            ' Any FileFormat other than wdFormatPDF writes the stored .docx bytes unchanged. The
            ' PDF holds only paragraph text, bold and size, not Word's page layout.
            If FileFormat IsNot Nothing AndAlso Not TypeOf FileFormat Is System.Reflection.Missing AndAlso CInt(FileFormat) = WdSaveFormat.wdFormatPDF Then
                Microsoft.Office.Interop.PdfTexto.Escribir(Parrafos(), destino)
            Else
                File.WriteAllBytes(destino, Contenido)
                Ruta = destino
            End If
        End Sub

        Public Sub Close(Optional SaveChanges As Object = Nothing, Optional OriginalFormat As Object = Nothing, Optional RouteDocument As Object = Nothing)
            ' If SaveChanges is omitted, changes are discarded instead of Word's prompt. A merged
            ' document with no path is not saved at all, whereas Word asks for a file name.
            If SaveChanges IsNot Nothing AndAlso Not TypeOf SaveChanges Is System.Reflection.Missing AndAlso CBool(SaveChanges) AndAlso Ruta IsNot Nothing Then
                File.WriteAllBytes(Ruta, Contenido)
            End If
            App.Abiertos.Remove(Me)
        End Sub

        ''' <summary>Párrafos del cuerpo (las filas de tabla, con las celdas separadas) con negrita y tamaño del primer texto.</summary>
        Private Function Parrafos() As List(Of Tuple(Of String, Boolean, Double))
            Dim l As New List(Of Tuple(Of String, Boolean, Double))
            Using ms As New MemoryStream(Contenido), doc = WordprocessingDocument.Open(ms, False)
                For Each el In doc.MainDocumentPart.Document.Body.ChildElements
                    If TypeOf el Is W.Table Then
                        For Each fila In el.Elements(Of W.TableRow)()
                            l.Add(Tuple.Create(String.Join("   ", fila.Elements(Of W.TableCell)().Select(Function(c) String.Join(" ", c.Elements(Of W.Paragraph)().Select(Function(p) TextoParrafo(p))))), False, 0.0))
                        Next
                    ElseIf TypeOf el Is W.Paragraph Then
                        Dim p = DirectCast(el, W.Paragraph)
                        Dim rp = p.Descendants(Of W.RunProperties)().FirstOrDefault()
                        Dim tam = 0.0
                        If rp?.FontSize?.Val IsNot Nothing Then tam = CDbl(rp.FontSize.Val.Value) / 2
                        l.Add(Tuple.Create(TextoParrafo(p), rp?.Bold IsNot Nothing, tam))
                    End If
                Next
            End Using
            Return l
        End Function

        Private Shared Function TextoParrafo(p As W.Paragraph) As String
            Dim sb As New StringBuilder()
            For Each x In p.Descendants()
                If TypeOf x Is W.Text Then
                    sb.Append(DirectCast(x, W.Text).Text)
                ElseIf TypeOf x Is W.Break Then
                    ' Un salto de página de Word pasa como salto de página (FF) al PDF.
                    Dim salto = DirectCast(x, W.Break)
                    sb.Append(If(salto.Type IsNot Nothing AndAlso salto.Type.Value = W.BreakValues.Page, vbFormFeed, vbLf))
                ElseIf TypeOf x Is W.TabChar Then
                    sb.Append("    ")
                End If
            Next
            Return sb.ToString()
        End Function
    End Class

    Public Class MailMerge
        Private ReadOnly _doc As Document
        Private _datos As String

        Friend Sub New(doc As Document)
            _doc = doc
        End Sub

        ''' <summary>
        ''' These are only stored. Execute always merges form letters into a new document, whereas
        ''' Word honours other destinations such as a printer or email.
        ''' </summary>
        Public Property MainDocumentType As WdMailMergeMainDocType
        Public Property Destination As WdMailMergeDestination

        Public Sub OpenDataSource(Name As String, Optional Format As Object = Nothing, Optional ConfirmConversions As Object = Nothing,
                                  Optional [ReadOnly] As Object = Nothing, Optional LinkToSource As Object = Nothing, Optional AddToRecentFiles As Object = Nothing,
                                  Optional PasswordDocument As Object = Nothing, Optional PasswordTemplate As Object = Nothing, Optional Revert As Object = Nothing,
                                  Optional WritePasswordDocument As Object = Nothing, Optional WritePasswordTemplate As Object = Nothing, Optional Connection As Object = Nothing,
                                  Optional SQLStatement As Object = Nothing, Optional SQLStatement1 As Object = Nothing, Optional OpenExclusive As Object = Nothing,
                                  Optional SubType As Object = Nothing)
            ' Only a CSV file whose first row names the fields is used. Connection, SQLStatement
            ' and Format are ignored.
            If Not File.Exists(Name) Then Throw New FileNotFoundException("No se encuentra el origen de datos", Name)
            _datos = Name
        End Sub

        ''' <summary>Combina cada registro del CSV en una copia del documento; el resultado es un documento nuevo y activo.</summary>
        Public Sub Execute(Optional Pause As Object = Nothing)
            If _datos Is Nothing Then Throw New InvalidOperationException("La combinación no tiene origen de datos.")
            Dim filas = LeerCsv(File.ReadAllText(_datos, System.Text.Encoding.UTF8))
            If filas.Count < 2 Then Throw New InvalidOperationException("El origen de datos no tiene registros.")
            Dim cabecera = filas(0)
            Dim resultado As Byte() = Nothing
            Using salida As New MemoryStream()
                salida.Write(_doc.Contenido, 0, _doc.Contenido.Length)
                Using doc = WordprocessingDocument.Open(salida, True)
                    Dim cuerpo = doc.MainDocumentPart.Document.Body
                    Dim plantilla = cuerpo.ChildElements.Where(Function(e) Not TypeOf e Is W.SectionProperties).Select(Function(e) e.CloneNode(True)).ToList()
                    For i = 1 To filas.Count - 1
                        Dim valores As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                        For c = 0 To cabecera.Count - 1
                            valores(cabecera(c).Trim()) = If(c < filas(i).Count, filas(i)(c), "")
                        Next
                        If i = 1 Then
                            Rellenar(cuerpo, valores)
                            For Each parte In doc.MainDocumentPart.HeaderParts : Rellenar(parte.Header, valores) : Next
                            For Each parte In doc.MainDocumentPart.FooterParts : Rellenar(parte.Footer, valores) : Next
                        Else
                            ' Cada registro siguiente va en página nueva.
                            Dim fin = cuerpo.GetFirstChild(Of W.SectionProperties)()
                            Dim salto As New W.Paragraph(New W.Run(New W.Break() With {.Type = W.BreakValues.Page}))
                            Dim bloque As New List(Of OpenXmlElement) From {salto}
                            bloque.AddRange(plantilla.Select(Function(e) e.CloneNode(True)))
                            For Each e In bloque
                                If fin IsNot Nothing Then cuerpo.InsertBefore(e, fin) Else cuerpo.AppendChild(e)
                                Rellenar(e, valores)
                            Next
                        End If
                    Next
                    doc.MainDocumentPart.Document.Save()
                End Using
                resultado = salida.ToArray()
            End Using
            _doc.App.Abiertos.Add(New Document(_doc.App, resultado, Nothing))
        End Sub

        ''' <summary>
        ''' Only the field name is read, so switches such as \@ or \# are not applied. Fields other
        ''' than MERGEFIELD, such as IF or NEXT, are left untouched, whereas Word evaluates them.
        ''' </summary>
        Private Shared ReadOnly ReCampo As New Regex("MERGEFIELD\s+(?:""([^""]+)""|(\S+))", RegexOptions.IgnoreCase)

        Private Shared Function Valor(instruccion As String, valores As Dictionary(Of String, String), ByRef v As String) As Boolean
            Dim m = ReCampo.Match(instruccion)
            If Not m.Success Then Return False
            Dim nombre = If(m.Groups(1).Success, m.Groups(1).Value, m.Groups(2).Value)
            If Not valores.TryGetValue(nombre, v) Then v = ""
            Return True
        End Function

        Private Shared Function RunConTexto(texto As String, rp As W.RunProperties) As W.Run
            Dim r As New W.Run()
            If rp IsNot Nothing Then r.AppendChild(rp.CloneNode(True))
            Dim partes = texto.Replace(vbCrLf, vbLf).Split(ControlChars.Lf)
            For i = 0 To partes.Length - 1
                If i > 0 Then r.AppendChild(New W.Break())
                r.AppendChild(New W.Text(partes(i)) With {.Space = SpaceProcessingModeValues.Preserve})
            Next
            Return r
        End Function

        ''' <summary>Sustituye los campos MERGEFIELD (simples y compuestos) por los valores del registro.</summary>
        Private Shared Sub Rellenar(raiz As OpenXmlElement, valores As Dictionary(Of String, String))
            Dim v As String = Nothing
            For Each campo In raiz.Descendants(Of W.SimpleField)().ToList()
                If Valor(campo.Instruction?.Value, valores, v) Then
                    campo.InsertBeforeSelf(RunConTexto(v, campo.Descendants(Of W.RunProperties)().FirstOrDefault()))
                    campo.Remove()
                End If
            Next
            Dim runs = raiz.Descendants(Of W.Run)().ToList()
            Dim i = 0
            Do While i < runs.Count
                Dim fc = runs(i).GetFirstChild(Of W.FieldChar)()
                If fc Is Nothing OrElse fc.FieldCharType?.Value <> W.FieldCharValues.Begin Then i += 1 : Continue Do
                Dim instr As New StringBuilder()
                Dim nivel = 0, separa = -1, fin = -1
                For j = i To runs.Count - 1
                    Dim f = runs(j).GetFirstChild(Of W.FieldChar)()
                    If f IsNot Nothing Then
                        If f.FieldCharType.Value = W.FieldCharValues.Begin Then nivel += 1
                        If f.FieldCharType.Value = W.FieldCharValues.Separate AndAlso nivel = 1 Then separa = j
                        If f.FieldCharType.Value = W.FieldCharValues.End Then
                            nivel -= 1
                            If nivel = 0 Then fin = j : Exit For
                        End If
                    ElseIf separa < 0 Then
                        For Each fcod In runs(j).Elements(Of W.FieldCode)() : instr.Append(fcod.Text) : Next
                    End If
                Next
                If fin < 0 OrElse Not Valor(instr.ToString(), valores, v) Then i += 1 : Continue Do
                Dim modelo = If(separa >= 0 AndAlso separa + 1 < fin, runs(separa + 1), runs(i)).RunProperties
                runs(i).InsertBeforeSelf(RunConTexto(v, modelo))
                For k = i To fin
                    runs(k).Remove()
                Next
                i = fin + 1
            Loop
        End Sub

        Private Shared Function LeerCsv(texto As String) As List(Of List(Of String))
            Dim filas As New List(Of List(Of String))
            Dim fila As New List(Of String), campo As New StringBuilder()
            Dim comillas = False
            Dim i = 0
            Do While i < texto.Length
                Dim ch = texto(i)
                If comillas Then
                    If ch = """"c AndAlso i + 1 < texto.Length AndAlso texto(i + 1) = """"c Then
                        campo.Append(""""c) : i += 1
                    ElseIf ch = """"c Then
                        comillas = False
                    Else
                        campo.Append(ch)
                    End If
                ElseIf ch = """"c Then
                    comillas = True
                ElseIf ch = ","c Then
                    fila.Add(campo.ToString()) : campo.Clear()
                ElseIf ch = ControlChars.Lf OrElse ch = ControlChars.Cr Then
                    If ch = ControlChars.Cr AndAlso i + 1 < texto.Length AndAlso texto(i + 1) = ControlChars.Lf Then i += 1
                    fila.Add(campo.ToString()) : campo.Clear()
                    filas.Add(fila) : fila = New List(Of String)
                Else
                    campo.Append(ch)
                End If
                i += 1
            Loop
            If campo.Length > 0 OrElse fila.Count > 0 Then fila.Add(campo.ToString()) : filas.Add(fila)
            Return filas.Where(Function(f) f.Any(Function(x) x <> "")).ToList()
        End Function
    End Class

End Namespace
