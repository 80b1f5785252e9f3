Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports Excel = Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop.Word
Imports System.Runtime.Serialization.Formatters.Binary
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO
Imports System.Collections.Generic

''' <summary>
''' Builds circuit dossiers by Word mail merge and assembles PDFs with documents inserted after
''' chosen pages.
''' </summary>
Public Class Formatos_Word
    Public _auth_id As String
    Public _permisos As ArrayList
    Public _asunto As Int32
    Public _id_cliente As Int32
    ''' <summary>
    ''' The arguments are strings stored in Int32 fields, so each must hold a number or the implicit
    ''' conversion throws.
    ''' </summary>
    Public Sub New(asunto As String, auth_id As String, id_cliente As String)
        _asunto = asunto
        _auth_id = auth_id
        _id_cliente = id_cliente
    End Sub
    ''' <summary>
    ''' Keys are 1-based page numbers of the base PDF, and the inserted pages go right after that
    ''' page. Keys below 1 or above the page count are never reached and are ignored.
    ''' </summary>
    Public Sub InsertarPDFs(basePdfPath As String, inserciones As Dictionary(Of Integer, String), outputPdfPath As String)
        ' basePdfPath: ruta del PDF base
        ' inserciones: diccionario con clave = número de página (int) y valor = ruta del PDF que se insertará después de esa página
        ' outputPdfPath: ruta del nuevo PDF

        ' Abrir el documento base
        Dim baseDoc As PdfDocument = PdfReader.Open(basePdfPath, PdfDocumentOpenMode.Import)

        ' Crear un nuevo documento PDF
        Dim outputDoc As New PdfDocument()

        ' Recorrer las páginas del documento base
        For i As Integer = 0 To baseDoc.PageCount - 1
            ' Agregar la página actual del documento base
            outputDoc.AddPage(baseDoc.Pages(i))

            'pasamos la ruta al para nombre del documento si procede
            Dim pdf_descargado As String = ""

            ' Verificar si hay un PDF para insertar después de la página actual (i+1 porque el índice comienza en 0)
            If inserciones.ContainsKey(i + 1) Then
                'pasamos la ruta al para nombre del documento si procede
                Dim gestor_doc As New GestorDocumental(_asunto, _auth_id, _id_cliente, 4)
                Dim carpeta_destino As String = "C:\Gestor_Documental\Descargas\"
                ' The value is a bare file name, which is later joined to the download folder or
                ' the local folder.
                Dim nombre_fichero_a_insertar As String = inserciones(i + 1)
                Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
                Dim ruta_fichero As String = funciones.Consulta_string("SELECT ruta FROM rutas WHERE id_ruta = 15", "ruta")
                'si son los contratos capturamos la ruta al escritorio porque ellos los guardan ahí y no en una ruta
                If i + 1 = 10 Then
                    pdf_descargado = "C:\Solvirel_dodom\Control_Calidad\Circuitos\" & nombre_fichero_a_insertar
                Else
                    'es cualquier otro 
                    pdf_descargado = gestor_doc.DescargarArchivoDesdeSFTP(ruta_fichero, nombre_fichero_a_insertar, carpeta_destino)
                    ' If the download returns Nothing, the expected local copy is used. If that
                    ' copy is missing too, PdfReader.Open throws.
                    If IsNothing(pdf_descargado) Then
                        pdf_descargado = carpeta_destino & nombre_fichero_a_insertar
                    End If
                End If

                ' Abrir el PDF a insertar
                Dim insertDoc As PdfDocument = PdfReader.Open(pdf_descargado, PdfDocumentOpenMode.Import)

                ' Agregar las páginas del PDF a insertar
                For j As Integer = 0 To insertDoc.PageCount - 1
                    ' PdfSharp only lets pages be copied into another document when the source is
                    ' opened in Import mode.
                    outputDoc.AddPage(insertDoc.Pages(j))
                Next
            End If
        Next

        ' Guardar el documento nuevo con las inserciones
        outputDoc.Save(outputPdfPath)
    End Sub
    ''' <summary>
    ''' The result always has "msgbox" and has "ruta_destino" only on success. Errors inside the Try
    ''' are shown and not rethrown, but failures while writing or finding the template reach the
    ''' caller.
    ''' </summary>
    Public Function Generar_Dosier_circuito_base(dosier As Dictionary(Of String, String), guardarComoPdf As Boolean) As Hashtable

        'ruta tabla
        Dim r_t As New Hashtable
        Dim c As String = ""
        ' Ref. de plantilla
        Dim plantillaBytes As Byte() = My.Resources.dosier_circuitos
        Dim rutaPlantilla As String = "C:\Solvirel_dodom\Control_Calidad\Circuitos\dosier_circuitos.docx"
        ' Every call overwrites the template on disk with the embedded resource, so edits to that
        ' file are lost.
        System.IO.File.WriteAllBytes(rutaPlantilla, plantillaBytes)

        Dim plantilla As String = "C:\Solvirel_dodom\Control_Calidad\Circuitos\dosier_circuitos.docx"
        Dim carpetaSalida As String = "C:\Solvirel_dodom\Control_Calidad\Circuitos\Dosieres\"

        ' Validar que existan las rutas necesarias
        If Not File.Exists(plantilla) Then Throw New FileNotFoundException("No se encontró la plantilla", plantilla)
        Directory.CreateDirectory(carpetaSalida)

        ' Word is started before the Try so that the Finally can always quit and release it.
        Dim wordApp As New Microsoft.Office.Interop.Word.Application
        wordApp.Visible = False

        Try

            ' 1. Verificar si el diccionario contiene la clave "Nombre_fichero"
            If Not dosier.ContainsKey("Nombre_fichero") Then
                Throw New ArgumentException("Cada diccionario debe traer la clave 'Nombre_fichero'.")
            End If

            ' 2. Definir la ruta de salida para cada certificado con la extensión adecuada
            Dim filePathBase As String = Path.Combine(carpetaSalida, dosier("Nombre_fichero"))
            ' Nombre_fichero must come without an extension, because one is added here according
            ' to the chosen format.
            Dim salidaPath As String = If(guardarComoPdf, filePathBase & ".pdf", filePathBase & ".docx")
            ' This stays empty if the error happens before this line, so the error message then
            ' carries no name.
            c = dosier("Nombre_fichero").Replace("_base", "")

            ' 3. excepcion esfm  Convertir el diccionario a un nuevo diccionario excluyendo la clave "Nombre_fichero"
            Dim grupoData As Dictionary(Of String, String) = dosier.
                Where(Function(kv) kv.Key <> "Nombre_fichero").
                ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value)

            ' 3. Exportar el grupo de datos a CSV para el Mail Merge
            Dim csvPath As String = Path.ChangeExtension(Path.GetTempFileName(), ".csv")
            ' The file has one header row and one data row, so the merge yields a single document.
            ' The keys become the merge field names.
            EscribirDictionaryComoCsv(grupoData, csvPath)

            ' Abrir documento plantilla
            Dim doc As Microsoft.Office.Interop.Word.Document =
                wordApp.Documents.Open(Filename:=plantilla,
                                         ReadOnly:=True,
                                         Visible:=False)
            Try
                ' 1) coger los csv html pdf...
                doc.MailMerge.MainDocumentType = WdMailMergeMainDocType.wdFormLetters

                doc.MailMerge.OpenDataSource(csvPath, Format:=WdOpenFormat.wdOpenFormatAuto,
                                ConfirmConversions:=False,
                                ReadOnly:=True, LinkToSource:=True)
                ' 1) marcamos que el destino sea el Nuevo documento
                ' Fijar destino
                doc.MailMerge.Destination = WdMailMergeDestination.wdSendToNewDocument

                ' Ejecutar sin pausas (Pause=False)
                doc.MailMerge.Execute(False)

                ' 4. Obtener el documento combinado resultante
                Dim docCombinado As Microsoft.Office.Interop.Word.Document = wordApp.ActiveDocument

                ' After Execute, the merged result is the active document.
                Try
                    ' 5. Guardar el documento combinado en la ruta y formato indicados
                    If guardarComoPdf Then
                        docCombinado.SaveAs2(FileName:=salidaPath,
                                             FileFormat:=WdSaveFormat.wdFormatPDF)
                    Else
                        docCombinado.SaveAs2(FileName:=salidaPath,
                                             FileFormat:=WdSaveFormat.wdFormatDocumentDefault)
                    End If

                Finally
                    ' Cerrar el documento combinado
                    docCombinado.Close(False)
                End Try

            Finally
                ' Cerrar documento plantilla
                doc.Close(False)
                ' Liberar conexión y borrar CSV o verificar si se debe borrar el csv llega de plantilla
                Try
                    ' Deletion waits until the template is closed, because Word keeps its data
                    ' source open. A failed delete is ignored.
                    If System.IO.File.Exists(csvPath) Then
                        System.IO.File.Delete(csvPath)
                    End If
                Catch
                End Try
            End Try

            ' Retornar la ruta de salida para actualizar la DB
            r_t.Add("ruta_destino", salidaPath)

            r_t.Add("msgbox", "guardado circuito " & c)


            Return r_t

        Catch ex As Exception

            MsgBox("Error al generar dosieres: " & ex.Message)
            r_t.Add("msgbox", "error en circuito " & c)
            Return r_t
        Finally
            ' Cerrar Word
            wordApp.Quit(False)

            ReleaseComObjectSafe(wordApp)
        End Try

    End Function
    ' Función de escape para CSV (evita problemas de formato en Mail Merge)
    Private Sub EscribirDictionaryComoCsv(datos As Dictionary(Of String, String), rutaCsv As String)
        Dim sb As New Text.StringBuilder()

        ' 2. Crear fila de cabeceras (nombres de columna)
        sb.AppendLine(String.Join(",", datos.Keys.Select(Function(k) CsvEscape(k))))

        ' 3. Crear fila de datos
        sb.AppendLine(String.Join(",", datos.Values.Select(Function(v) CsvEscape(v))))

        ' 4. Guardar archivo
        System.IO.File.WriteAllText(rutaCsv, sb.ToString(), Text.Encoding.UTF8)
    End Sub
    ''' <summary>
    ''' Inner quotes are doubled and the field is wrapped only when needed, e.g. a"b,c becomes
    ''' "a""b,c". Nothing becomes an empty field.
    ''' </summary>
    Private Function CsvEscape(text As String) As String
        If text Is Nothing Then text = ""
        Dim contieneSaltoOComillas As Boolean =
        text.Contains("""") OrElse
        text.Contains(",") OrElse
        text.Contains(vbCr) OrElse
        text.Contains(vbLf)
        ' Duplicar comillas internas
        text = text.Replace("""", """""")
        Return If(contieneSaltoOComillas, """" & text & """", text)
    End Function

    ' Función auxiliar (puede estar definida como fuera estática)
    Private Sub ReleaseComObjectSafe(o As Object)
        Try
            If o IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(o)
        Catch
            ' Ignora si no es un COM o ya fue liberado
        Finally
            ' This clears only the local parameter, and the caller's variable keeps its reference.
            o = Nothing
        End Try
    End Sub

End Class
