' Assembles a circuit's composite quality dossier into one PDF. Emitir loads the subject's or
' client's index through DocumentoDosierIndice and walks its sections by Orden. For each section
' PdfSeccion gets either the latest document uploaded to the document manager or the output of the
' generator that Generador picks. The files are merged with PdfSharp into a fixed local folder,
' and the issue is recorded in DodoM_circuitos_dossier_emision and the action log. Problems are
' collected in Resultado.Avisos instead of being thrown, while EvaluarEstadoSecciones reports each
' section's readiness without generating anything.
Imports System.Globalization
Imports System.IO
Imports MySqlConnector
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO

''' <summary>
''' Dosier compuesto de un circuito (test pack): recorre el índice DOSSIER_CALIDAD del
''' cliente/obra (DocumentoDosierIndice), saca cada sección con su generador (portada,
''' line list, blind list, punch list, check list de DDCC) o el documento subido al gestor,
''' une los PDF en uno solo y deja la emisión registrada en DodoM_circuitos_dossier_emision.
''' </summary>
Public Class CircuitoDosierCompuesto

    ''' <summary>
    ''' Every merged dossier is written here. Emitir creates the folder when it is missing.
    ''' </summary>
    Private Const RutaSalida As String = "C:\Solvirel_dodom\Control_Calidad\Circuitos\Dosieres\"
    Private Const CodDosier As String = DocumentoDosierIndice.CodDosierCalidad

    Private ReadOnly _asunto As Integer
    Private ReadOnly _authId As Integer
    Private ReadOnly _idCliente As Integer

    Public Sub New(asunto As Integer, authId As Integer, idCliente As Integer)
        _asunto = asunto
        _authId = authId
        _idCliente = idCliente
    End Sub

    ''' <summary>
    ''' Outcome of Emitir. RutaPdf stays empty when nothing was merged, SeccionesOk counts the
    ''' sections that produced an existing PDF, and IdEmision stays 0 when the record could not be
    ''' written.
    ''' </summary>
    Public Class Resultado
        Public Property RutaPdf As String = ""
        Public Property SeccionesOk As Integer
        Public Property IdEmision As Integer
        Public Property Avisos As New List(Of String)
    End Class

    ''' <summary>Sección del índice con su estado para el circuito.</summary>
    Public Class DetalleSeccion
        Public Property Orden As Integer
        Public Property Cod As String = ""
        Public Property Titulo As String = ""
        Public Property Origen As String = ""
        Public Property Estado As String = ""
        Public Property Standalone As Boolean
        Public Property Obligatorio As Boolean
        Public Property IdTipoFichero As Integer?
        Public Property CodFormato As String = ""
        Public Property CodGenerador As String = ""
    End Class

    ''' <summary>
    ''' A new Funciones is built on every call from the three ids as invariant strings, so methods
    ''' share no helper instance.
    ''' </summary>
    Private Function Fn() As Funciones
        Return New Funciones(_asunto.ToString(CultureInfo.InvariantCulture), _authId.ToString(CultureInfo.InvariantCulture),
                             _idCliente.ToString(CultureInfo.InvariantCulture))
    End Function

    Private Function Indice(f As Funciones) As DocumentoDosierIndice
        Return DocumentoDosierIndice.Cargar(f, CodDosier, _asunto, _idCliente)
    End Function

    ''' <summary>True si el cliente u obra tiene índice de dosier compuesto con alguna sección.</summary>
    Public Function TienePlantilla() As Boolean
        Dim idx = Indice(Fn())
        Return idx IsNot Nothing AndAlso idx.Secciones.Count > 0
    End Function

    ''' <summary>Generador de una sección: el código de generador y, si no lo hay, el de sección o formato.</summary>
    Private Shared Function Generador(s As DocumentoDosierIndice.Seccion) As String
        ' The three codes are tried in this order and the first recognised one wins, ignoring case
        ' and surrounding spaces. INDEX maps to COVER, and DDCC or anything starting with
        ' CHECKLIST maps to CHECKLIST_DDCC. For example, CodGenerador Nothing and Cod " index "
        ' give "COVER".
        For Each c In {s.CodGenerador, s.Cod, s.CodFormato}
            Dim v As String = If(c, "").Trim().ToUpperInvariant()
            Select Case v
                Case "COVER", "INDEX", "LINELIST", "BLINDLIST", "PUNCHLIST", "CHECKLIST_DDCC", "CHECKLISTDDCC", "DDCC"
                    Return If(v = "INDEX", "COVER", If(v.StartsWith("CHECKLIST") OrElse v = "DDCC", "CHECKLIST_DDCC", v))
            End Select
        Next
        Return ""
    End Function

    ''' <summary>Id del documento subido al gestor para el circuito en el tipo de fichero de la sección (0 si no hay).</summary>
    Private Shared Function IdUploadSeccion(f As Funciones, idTipoFichero As Integer, idCircuito As Integer) As Integer
        ' 0 means no document: a missing type or circuit, a file type with no upload table, or a
        ' result that does not parse as an integer.
        If idTipoFichero <= 0 OrElse idCircuito <= 0 Then Return 0
        ' The upload table name is read for the file type. The newest live upload for the circuit
        ' is then taken as the highest id_upload in that table.
        Dim tabla As String = f.Consulta_string("SELECT tabla_upload FROM gestorDocumental_gestion_upload WHERE id_tipo_fichero = " &
                                                idTipoFichero.ToString(CultureInfo.InvariantCulture), "tabla_upload")
        If String.IsNullOrWhiteSpace(tabla) Then Return 0
        Dim id As Integer
        Integer.TryParse(f.Consulta_string("SELECT MAX(id_upload) AS id_upload FROM " & tabla.Trim() & " WHERE f_eliminar IS NULL AND id_circuito = " &
                                           idCircuito.ToString(CultureInfo.InvariantCulture), "id_upload"), id)
        Return id
    End Function

    Public Function EvaluarEstadoSecciones(idCircuito As Integer) As List(Of DetalleSeccion)
        Dim f = Fn()
        Dim lista As New List(Of DetalleSeccion)
        Dim idx = Indice(f)
        If idx Is Nothing Then Return lista
        For Each s In idx.Secciones
            Dim estado As String
            ' Origen is compared in upper case. UPLOAD needs a file type and an existing upload,
            ' VACIO is reported as "auto", and any other origin is "generable" only when Generador
            ' finds a code.
            Select Case If(s.Origen, "").ToUpperInvariant()
                Case "UPLOAD"
                    If Not s.IdTipoFichero.HasValue OrElse s.IdTipoFichero.Value <= 0 Then
                        estado = "sin tipo de fichero"
                    ElseIf IdUploadSeccion(f, s.IdTipoFichero.Value, idCircuito) > 0 Then
                        estado = "upload listo"
                    Else
                        estado = "falta upload"
                    End If
                Case "VACIO"
                    estado = "auto"
                Case Else
                    estado = If(Generador(s) <> "", "generable", "sin generador")
            End Select
            lista.Add(New DetalleSeccion With {
                .Orden = s.Orden, .Cod = s.Cod, .Titulo = s.Titulo, .Origen = s.Origen, .Estado = estado,
                .Standalone = s.Standalone, .Obligatorio = s.Obligatorio, .IdTipoFichero = s.IdTipoFichero,
                .CodFormato = s.CodFormato, .CodGenerador = s.CodGenerador})
        Next
        Return lista
    End Function

    ''' <summary>Emisiones registradas del circuito, de la más reciente a la más antigua.</summary>
    Public Function ListarEmisiones(idCircuito As Integer) As DataTable
        ' Newest first by creation time, with deleted issues left out. f_crear is returned as
        ' f_emision.
        Return Fn().Consulta_datatable_sin_aviso(
            "SELECT e.id_circ_dossier_emision, e.tipo, e.cod_emision, e.rev_circuito, e.f_crear AS f_emision, e.n_secciones, e.ruta_pdf " &
            "FROM DodoM_circuitos_dossier_emision e WHERE e.f_eliminar IS NULL AND e.id_circuito = " &
            idCircuito.ToString(CultureInfo.InvariantCulture) & " ORDER BY e.f_crear DESC", 60)
    End Function

    ''' <summary>Dosier completo de un circuito.</summary>
    Public Function Generar(idCircuito As Integer, soloClienteFaltas As Boolean) As Resultado
        ' Nothing as codes means every section. The issue type is stored as "COMPLETO", and
        ' soloClienteFaltas is passed on as incluirFaltasAcreditacion.
        Return Emitir(Nothing, "COMPLETO", idcircuito:=idCircuito, incluirFaltasAcreditacion:=soloClienteFaltas)
    End Function

    ''' <summary>
    ''' Emite el dosier del circuito: todas las secciones (codigos Nothing) o el Cover más las
    ''' secciones pedidas. incluirFaltasAcreditacion limita el punch list a las faltas del cliente.
    ''' overridePagina, si llega, sustituye la página de las secciones emitidas en esta emisión.
    ''' </summary>
    Public Function Emitir(codigos As List(Of String), tipo As String, Optional datap As Object = Nothing,
                           Optional efectopresentacion As Integer = 0, Optional idcircuito As Integer = 0,
                           Optional incluirFaltasAcreditacion As Boolean = True,
                           Optional overridePagina As DocumentoDosierPagina = Nothing) As Resultado
        Dim res As New Resultado()
        Dim f = Fn()
        ' Each early exit returns a Resultado holding only a message, so callers read Avisos to
        ' learn why no PDF exists.
        If idcircuito <= 0 Then res.Avisos.Add("Sin circuito.") : Return res
        Dim idx = Indice(f)
        If idx Is Nothing OrElse idx.Secciones.Count = 0 Then res.Avisos.Add("Sin plantilla de dosier compuesto.") : Return res

        ' The circuit reference names the output file and the issue code. An empty reference means
        ' the circuit was not found.
        Dim referencia As String = CircuitoReferencia.LeerReferencia(f, idcircuito)
        If String.IsNullOrWhiteSpace(referencia) Then res.Avisos.Add("No se ha encontrado el circuito.") : Return res

        Dim pedidas As HashSet(Of String) = Nothing
        ' Requested codes are trimmed and matched ignoring case. Nothing codes leave pedidas as
        ' Nothing, which lets every section through.
        If codigos IsNot Nothing Then pedidas = New HashSet(Of String)(codigos.Select(Function(c) If(c, "").Trim()), StringComparer.OrdinalIgnoreCase)

        Dim pdfs As New List(Of String)
        For Each s In idx.Secciones.OrderBy(Function(x) x.Orden)
            Dim esCover As Boolean = Generador(s) = "COVER"
            ' The cover is always included, even when only some codes are requested, and it keeps
            ' its place by Orden.
            If pedidas IsNot Nothing AndAlso Not esCover AndAlso Not pedidas.Contains(s.Cod) Then Continue For
            ' Each section runs in its own Try, so a failing generator or download adds a message
            ' and the remaining sections still run.
            Try
                Dim ruta As String = PdfSeccion(f, s, idcircuito, incluirFaltasAcreditacion, res.Avisos)
                ' A path counts only if the file exists. A missing PDF is reported here only for
                ' mandatory sections, and PdfSeccion may already have added its own reason.
                If ruta <> "" AndAlso File.Exists(ruta) Then
                    pdfs.Add(ruta)
                    res.SeccionesOk += 1
                ElseIf s.Obligatorio Then
                    res.Avisos.Add("Falta la sección obligatoria " & s.Titulo & ".")
                End If
            Catch ex As Exception
                res.Avisos.Add(s.Titulo & ": " & ex.Message)
            End Try
        Next
        ' With no PDF, the method stops before creating the folder, merging or recording anything.
        If pdfs.Count = 0 Then res.Avisos.Add("Ninguna sección ha dado PDF.") : Return res

        If Not Directory.Exists(RutaSalida) Then Directory.CreateDirectory(RutaSalida)
        Dim sello As String = Date.Now.ToString("yyyyMMdd_HHmmss", CultureInfo.InvariantCulture)
        ' The name is Dosier_, then the cleaned reference, the cleaned type and a yyyyMMdd_HHmmss
        ' stamp. For example, reference "C 01/A" becomes "C_01_A". The same stamp goes into
        ' cod_emision, so the file and the record match.
        Dim rutaPdf As String = Path.Combine(RutaSalida, "Dosier_" & LimpiarNombre(referencia) & "_" & LimpiarNombre(tipo) & "_" & sello & ".pdf")
        UnirPdfs(pdfs, rutaPdf, overridePagina)
        res.RutaPdf = rutaPdf

        ' Registro de la emisión.
        Dim rev As String = f.Consulta_string("SELECT IFNULL(MAX(ordinal),0) AS rev FROM DodoM_circuitos_revisiones WHERE f_eliminar IS NULL AND id_circuito = " &
                                              idcircuito.ToString(CultureInfo.InvariantCulture), "rev")
        ' The revision is the highest ordinal among the circuit's live revisions, or 0 when there
        ' is none. If(rev, "0") also covers a Nothing answer. Recording runs after the PDF is
        ' saved, so a failure here keeps RutaPdf and only adds a message.
        Try
            Dim cnl As New Conexion(Nothing)
            Try
                If Not cnl.IsOpen() Then cnl.AbrirConexion(True)
                ' The INSERT and SELECT LAST_INSERT_ID() run as one command on the same
                ' connection, so ExecuteScalar returns the new issue's id.
                Using cmd As New MySqlCommand("INSERT INTO DodoM_circuitos_dossier_emision (id_circuito, tipo, cod_emision, rev_circuito, n_secciones, ruta_pdf, e_crear, f_crear) " &
                                              "VALUES (@c, @t, @cod, @rev, @n, @ruta, @e, NOW()); SELECT LAST_INSERT_ID();", cnl.conexion)
                    cmd.Parameters.AddWithValue("@c", idcircuito)
                    cmd.Parameters.AddWithValue("@t", If(tipo, ""))
                    cmd.Parameters.AddWithValue("@cod", referencia & "-" & sello)
                    cmd.Parameters.AddWithValue("@rev", If(rev, "0"))
                    cmd.Parameters.AddWithValue("@n", res.SeccionesOk)
                    cmd.Parameters.AddWithValue("@ruta", rutaPdf)
                    cmd.Parameters.AddWithValue("@e", _authId)
                    res.IdEmision = Convert.ToInt32(cmd.ExecuteScalar(), CultureInfo.InvariantCulture)
                End Using
            Finally
                cnl.CerrarConexion()
            End Try
            ' The action log is written only after the insert succeeds, inside the same Try.
            CircuitoAccionLog.Registrar(f, _authId.ToString(CultureInfo.InvariantCulture), _asunto, {idcircuito}, "DOSIER", "DOSIER",
                                        "DodoM_circuitos_dossier_emision", tipo & " · " & res.SeccionesOk.ToString(CultureInfo.InvariantCulture) & " secciones")
        Catch ex As Exception
            res.Avisos.Add("PDF generado, pero no se pudo registrar la emisión: " & ex.Message)
        End Try
        Return res
    End Function

    ''' <summary>PDF de una sección, o "" si no lo hay (el motivo va a avisos).</summary>
    Private Function PdfSeccion(f As Funciones, s As DocumentoDosierIndice.Seccion, idCircuito As Integer,
                                soloClienteFaltas As Boolean, avisos As List(Of String)) As String
        Dim origen As String = If(s.Origen, "").ToUpperInvariant()
        If origen = "VACIO" Then Return ""
        If origen = "UPLOAD" Then
            ' A missing file type becomes 0, which IdUploadSeccion turns into "no document".
            Dim idTipo As Integer = s.IdTipoFichero.GetValueOrDefault()
            Dim idUpload As Integer = IdUploadSeccion(f, idTipo, idCircuito)
            If idUpload <= 0 Then avisos.Add(s.Titulo & ": no hay documento subido.") : Return ""
            ' The download folder comes from the rutas row linked to the file type's upload setup.
            ' Only the first match is used.
            Dim carpeta As String = f.Consulta_string("SELECT t.ruta FROM gestorDocumental_gestion_upload g INNER JOIN rutas t ON t.id_ruta = g.id_ruta WHERE g.id_tipo_fichero = " &
                                                      idTipo.ToString(CultureInfo.InvariantCulture) & " LIMIT 1", "ruta")
            Dim local As String = New GestorDocumental(_asunto.ToString(CultureInfo.InvariantCulture), _authId.ToString(CultureInfo.InvariantCulture),
                                                       _idCliente.ToString(CultureInfo.InvariantCulture), idTipo.ToString(CultureInfo.InvariantCulture)).
                                  descargar_documento_upload(idUpload, carpeta)
            If Not String.Equals(Path.GetExtension(local), ".pdf", StringComparison.OrdinalIgnoreCase) Then
                avisos.Add(s.Titulo & ": el documento subido no es PDF.") : Return ""
            End If
            Return local
        End If

        Dim ruta As String = ""
        Dim aviso As String = ""
        ' Each generator returns a path and an optional message. The cover also receives the
        ' section's CodPlantilla, and the punch list receives the client-faults flag.
        Select Case Generador(s)
            Case "COVER"
                Dim r = New CircuitoDosierCoverDoc(_asunto, _authId, _idCliente).Generar(idCircuito, s.CodPlantilla, True)
                ruta = r.RutaPdf : aviso = r.Aviso
            Case "LINELIST"
                Dim r = New CircuitoLineListDoc(_asunto, _authId, _idCliente).Generar(idCircuito, True)
                ruta = r.RutaPdf : aviso = r.Aviso
            Case "BLINDLIST"
                Dim r = New CircuitoBlindListDoc(_asunto, _authId, _idCliente).Generar(idCircuito, True)
                ruta = r.RutaPdf : aviso = r.Aviso
            Case "PUNCHLIST"
                Dim r = New CircuitoPunchListDoc(_asunto, _authId, _idCliente).Generar(idCircuito, True, soloClienteFaltas)
                ruta = r.RutaPdf : aviso = r.Aviso
            Case "CHECKLIST_DDCC"
                Dim r = New CircuitoChecklistDdccDoc(_asunto, _authId, _idCliente).Generar(idCircuito, True)
                ruta = r.RutaPdf : aviso = r.Aviso
            Case Else
                aviso = "sin generador para la sección."
        End Select
        ' A generator message is passed on, prefixed with the section title, even when a PDF was
        ' produced.
        If Not String.IsNullOrWhiteSpace(aviso) Then avisos.Add(s.Titulo & ": " & aviso)
        Return If(ruta, "")
    End Function

    ''' <summary>Une los PDF en orden; con overridePagina, cada página toma su formato y orientación.</summary>
    Private Shared Sub UnirPdfs(rutas As List(Of String), destino As String, overridePagina As DocumentoDosierPagina)
        Using salida As New PdfDocument()
            For Each ruta In rutas
                ' Sources are opened in Import mode, which PdfSharp requires for copying pages
                ' into another document. Each source is disposed before the next one opens.
                Using entrada As PdfDocument = PdfReader.Open(ruta, PdfDocumentOpenMode.Import)
                    For Each pagina As PdfPage In entrada.Pages
                        Dim nueva As PdfPage = salida.AddPage(pagina)
                        If overridePagina IsNot Nothing Then
                            ' Only the orientation is set. "LANDSCAPE" in any case gives
                            ' landscape, and any other value, Nothing included, gives portrait.
                            nueva.Orientation = If(String.Equals(overridePagina.Orientacion, "LANDSCAPE", StringComparison.OrdinalIgnoreCase),
                                                   PdfSharp.PageOrientation.Landscape, PdfSharp.PageOrientation.Portrait)
                        End If
                    Next
                End Using
            Next
            salida.Save(destino)
        End Using
    End Sub

    Private Shared Function LimpiarNombre(texto As String) As String
        ' Nothing becomes empty. Each character that Path.GetInvalidFileNameChars reports, and
        ' each space, becomes an underscore.
        Dim s As String = If(texto, "").Trim()
        For Each c In Path.GetInvalidFileNameChars()
            s = s.Replace(c, "_"c)
        Next
        Return s.Replace(" "c, "_"c)
    End Function

End Class
