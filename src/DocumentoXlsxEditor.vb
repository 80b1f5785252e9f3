Imports System.IO
Imports System.IO.Compression

''' <summary>
''' Editor minimalista de .xlsx por fuera de Excel: abre el paquete OOXML
''' (zip de XML), escribe valores en las partes sheet*.xml conservando el
''' estilo de celda, duplica hojas y guarda el zip reescribiendo solo las
''' partes tocadas. Sin dependencias externas: usa System.IO.Compression y
''' System.Xml.Linq.
''' </summary>
Public Class DocumentoXlsxEditor
    Implements IDisposable

    ' tipos de relación y de contenido que necesitamos para crecer un libro
    ' (las que usa DuplicarHoja para agregar una hoja nueva por fuera de Excel)
    Private Const TipoRelWorksheet As String =
        "http://schemas.openxmlformats.org/officeDocument/2006/relationships/worksheet"
    Private Const TipoContenidoWorksheet As String =
        "application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml"

    Private Shared ReadOnly nsMain As XNamespace =
        "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
    Private Shared ReadOnly nsRelPkg As XNamespace =
        "http://schemas.openxmlformats.org/package/2006/relationships"
    Private Shared ReadOnly nsRelDoc As XNamespace =
        "http://schemas.openxmlformats.org/officeDocument/2006/relationships"

    Private ReadOnly _zip As ZipArchive
    Private ReadOnly _rutaHojas As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _docs As New Dictionary(Of String, XDocument)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Abre el xlsx para edición.</summary>
    Public Sub New(ruta As String)
        ' Update mode keeps the archive open and writable until Dispose.
        _zip = ZipFile.Open(ruta, ZipArchiveMode.Update)
        Try
            ' mapeo hoja -> ruta de su XML: workbook.xml (nombre) + workbook.xml.rels (ruta)
            Dim wb As XDocument = CargarParte("xl/workbook.xml")
            Dim rels As XDocument = CargarParte("xl/_rels/workbook.xml.rels")

            Dim rutasPorId As New Dictionary(Of String, String)
            For Each rel In rels.Root.Elements(nsRelPkg + "Relationship")
                rutasPorId(rel.Attribute("Id").Value) = rel.Attribute("Target").Value
            Next

            For Each sh In wb.Root.Element(nsMain + "sheets").Elements(nsMain + "sheet")
                Dim rid As String = sh.Attribute(nsRelDoc + "id").Value
                If rutasPorId.ContainsKey(rid) Then
                    ' Relationship targets may be absolute ("/xl/worksheets/sheet1.xml") or
                    ' relative to xl/ ("worksheets/sheet1.xml"); both become
                    ' "xl/worksheets/sheet1.xml".
                    Dim r As String = rutasPorId(rid).Replace("\", "/")
                    If r.StartsWith("/") Then
                        r = r.TrimStart("/"c)
                    ElseIf Not r.StartsWith("xl/") Then
                        r = "xl/" & r
                    End If
                    ' Sheet names are stored trimmed, and the dictionary ignores case.
                    _rutaHojas(sh.Attribute("name").Value.Trim()) = r
                End If
            Next
        Catch
            _zip.Dispose()
            Throw
        End Try
    End Sub

    ''' <summary>Escribe un valor en una celda conservando su estilo. No-op si la hoja no existe.</summary>
    Public Sub Escribir(hoja As String, celda As String, valor As Object)
        Dim ruta As String = Nothing
        If _rutaHojas.TryGetValue(hoja.Trim(), ruta) Then
            EscribirCelda(CargarParte(ruta), celda, valor)
        End If
    End Sub

    ''' <summary>Indica si la hoja existe en la plantilla.</summary>
    Default Public ReadOnly Property ExisteHoja(hoja As String) As Boolean
        Get
            ' Null is treated as an empty name.
            Return _rutaHojas.ContainsKey(If(hoja, "").Trim())
        End Get
    End Property

    ''' <summary>
    ''' Iguala el estilo de las filas [filaDesde..filaHasta] con el de la fila
    ''' modelo: copia el estilo (atributo s) celda a celda, y también el alto
    ''' de la fila si la fila modelo lo tiene.
    ''' </summary>
    Public Sub IgualarEstiloFilas(hoja As String, filaModelo As Integer,
                                  filaDesde As Integer, filaHasta As Integer)
        Dim ruta As String = Nothing
        If Not _rutaHojas.TryGetValue(If(hoja, "").Trim(), ruta) OrElse
           filaModelo <= 0 OrElse filaHasta < filaDesde Then Exit Sub

        Dim sheetData As XElement = CargarParte(ruta).Root.Element(nsMain + "sheetData")
        If sheetData Is Nothing Then Exit Sub

        Dim filaFuente As XElement = sheetData.Elements(nsMain + "row").
            FirstOrDefault(Function(x) CInt(x.Attribute("r").Value) = filaModelo)
        If filaFuente Is Nothing Then Exit Sub

        ' estilo (s) de cada columna que la fila fuente tenga escrita
        Dim estilos As New Dictionary(Of Integer, String)
        For Each c In filaFuente.Elements(nsMain + "c")
            Dim s As XAttribute = c.Attribute("s")
            If s IsNot Nothing Then estilos(IndiceColumna(c.Attribute("r").Value)) = s.Value
        Next
        ' If the model row has no styled cells, nothing changes, and its height is not copied
        ' either.
        If estilos.Count = 0 Then Exit Sub

        ' alto de la fila fuente (para igualarlo también)
        Dim htFuente As XAttribute = filaFuente.Attribute("ht")

        For Each fila In sheetData.Elements(nsMain + "row")
            Dim num As Integer = CInt(fila.Attribute("r").Value)
            ' Only rows that already exist are changed, and the model row is skipped. Cells whose
            ' column is missing from the model row keep their style.
            If num < filaDesde OrElse num > filaHasta OrElse num = filaModelo Then Continue For
            For Each c In fila.Elements(nsMain + "c")
                Dim s As String = Nothing
                If estilos.TryGetValue(IndiceColumna(c.Attribute("r").Value), s) Then
                    c.SetAttributeValue("s", s)
                End If
            Next
            If htFuente IsNot Nothing Then
                fila.SetAttributeValue("ht", htFuente.Value)
                ' Excel uses ht only when customHeight is set.
                fila.SetAttributeValue("customHeight", "1")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clona una hoja de la plantilla como hoja NUEVA del mismo libro, sin
    ''' perder los estilos ni lo estático que cuelgue de sus rels: el XML de
    ''' la hoja se duplica entero. Devuelve el nombre real asignado (puede
    ''' recibir sufijo si choca).
    ''' </summary>
    Public Function DuplicarHoja(nombreOrigen As String, nombreNuevo As String) As String
        Dim rutaOrigen As String = Nothing
        If Not _rutaHojas.TryGetValue(If(nombreOrigen, "").Trim(), rutaOrigen) Then
            Throw New InvalidOperationException(
                "No existe la hoja '" & nombreOrigen & "' en la plantilla.")
        End If
        Dim nombre As String = NombreHojaLibre(nombreNuevo)
        Dim wb As XDocument = CargarParte("xl/workbook.xml")
        Dim rels As XDocument = CargarParte("xl/_rels/workbook.xml.rels")

        ' 1) la parte nueva = clon exacto de la hoja origen
        Dim rutaNueva As String = RutaHojaLibre()
        Dim partHoja As XDocument = CargarParte(rutaOrigen)
        ' The XDocument copy constructor makes a deep copy, so later writes to either sheet do not
        ' affect the other.
        CrearParte(rutaNueva, New XDocument(partHoja))

        ' 2) si la hoja origen tiene rels propios, se clonan
        '    (referencian el mismo archivo de media)
        Dim relsOrigen As String = RutaRelsDeHoja(rutaOrigen)
        If _zip.GetEntry(relsOrigen) IsNot Nothing Then
            ' The copied rels keep the same targets, so both sheets point to the same media parts.
            CrearParte(RutaRelsDeHoja(rutaNueva), New XDocument(CargarParte(relsOrigen)))
        End If

        ' 3) content type de la parte nueva
        RegistrarContentType(rutaNueva)

        ' 4) relación en workbook.xml.rels
        Dim rid As String = IdRelacionLibre(rels)
        rels.Root.Add(New XElement(nsRelPkg + "Relationship",
                                   New XAttribute("Id", rid),
                                   New XAttribute("Type", TipoRelWorksheet),
                                   New XAttribute("Target", rutaNueva.Substring("xl/".Length))))

        ' 5) la hoja nueva al final de <sheets>
        Dim sheets As XElement = wb.Root.Element(nsMain + "sheets")
        Dim idHoja As Integer = 1
        For Each s In sheets.Elements(nsMain + "sheet")
            Dim n As Integer
            ' The new sheetId is the highest existing one plus one, so it never repeats an
            ' existing id.
            If Integer.TryParse(Convert.ToString(s.Attribute("sheetId").Value), n) AndAlso n >= idHoja Then
                idHoja = n + 1
            End If
        Next
        sheets.Add(New XElement(nsMain + "sheet",
                                New XAttribute("name", nombre),
                                New XAttribute("sheetId", idHoja.ToString(Globalization.CultureInfo.InvariantCulture)),
                                New XAttribute(nsRelDoc + "id", rid)))

        _rutaHojas(nombre) = rutaNueva
        Return nombre
    End Function

    ''' <summary>Deja la parte en el zip vacía (entrada nueva) y en la caché para guardarla.</summary>
    Private Sub CrearParte(ruta As String, doc As XDocument)
        ' A new entry stays empty until Guardar writes the cached document into it.
        If _zip.GetEntry(ruta) Is Nothing Then _zip.CreateEntry(ruta)
        _docs(ruta) = doc
    End Sub

    ''' <summary>Agrega la entrada de content type para una hoja nueva, si falta.</summary>
    Private Sub RegistrarContentType(rutaParte As String)
        Dim nsCT As XNamespace = "http://schemas.openxmlformats.org/package/2006/content-types"
        Dim ct As XDocument = CargarParte("[Content_Types].xml")
        Dim partName As String = "/" & rutaParte
        If ct.Root.Elements(nsCT + "Override").Any(
            Function(el) String.Equals(Convert.ToString(el.Attribute("PartName").Value), partName,
                                       StringComparison.OrdinalIgnoreCase)) Then Exit Sub
        ct.Root.Add(New XElement(nsCT + "Override",
                                 New XAttribute("PartName", partName),
                                 New XAttribute("ContentType", TipoContenidoWorksheet)))
    End Sub

    Private Shared Function RutaRelsDeHoja(rutaHoja As String) As String
        Dim i As Integer = rutaHoja.LastIndexOf("/"c)
        ' For example, xl/worksheets/sheet2.xml maps to xl/worksheets/_rels/sheet2.xml.rels.
        Return rutaHoja.Substring(0, i) & "/_rels/" & rutaHoja.Substring(i + 1) & ".rels"
    End Function

    ''' <summary>Primer sheetN.xml libre por nombre de parte.</summary>
    Private Function RutaHojaLibre() As String
        Dim n As Integer = 1
        Do
            Dim cand As String = "xl/worksheets/sheet" & n.ToString(Globalization.CultureInfo.InvariantCulture) & ".xml"
            ' Parts created in this session exist in both the archive and the cache, so both are
            ' checked.
            If _zip.GetEntry(cand) Is Nothing AndAlso Not _docs.ContainsKey(cand) Then Return cand
            n += 1
        Loop
    End Function

    Private Shared Function IdRelacionLibre(relsDoc As XDocument) As String
        Dim usados As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each r In relsDoc.Root.Elements(nsRelPkg + "Relationship")
            usados.Add(Convert.ToString(r.Attribute("Id").Value))
        Next
        ' Counting starts past the number of used ids and skips collisions: with rId1..rId3 used,
        ' the result is rId4.
        Dim n As Integer = usados.Count + 1
        While usados.Contains("rId" & n.ToString(Globalization.CultureInfo.InvariantCulture))
            n += 1
        End While
        Return "rId" & n.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Function NombreHojaLibre(propuesto As String) As String
        Dim nombre As String = If(propuesto, "Hoja").Trim()
        ' These characters are not allowed in sheet names and become spaces.
        For Each prohibido In {"\"c, "/"c, "?"c, "*"c, "["c, "]"c, ":"c}
            nombre = nombre.Replace(prohibido, " "c)
        Next
        If nombre = "" Then nombre = "Hoja"
        ' Sheet names are limited to 31 characters.
        If nombre.Length > 31 Then nombre = nombre.Substring(0, 31).Trim()
        If Not _rutaHojas.ContainsKey(nombre) Then Return nombre
        Dim n As Integer = 2
        While True
            Dim sufijo As String = " (" & n.ToString(Globalization.CultureInfo.InvariantCulture) & ")"
            ' The base is shortened so the suffix still fits within 31 characters: with " (2)" (4
            ' characters), the base keeps at most 27.
            Dim base As String = nombre.Substring(0, Math.Min(nombre.Length, 31 - sufijo.Length)).Trim()
            Dim cand As String = base & sufijo
            If Not _rutaHojas.ContainsKey(cand) Then Return cand
            n += 1
        End While
    End Function

    Public Sub Guardar()
        ' al abrir, que Excel recalcule todas las fórmulas
        Dim wb As XDocument = CargarParte("xl/workbook.xml")
        Dim calcPr As XElement = wb.Root.Element(nsMain + "calcPr")
        If calcPr Is Nothing Then
            calcPr = New XElement(nsMain + "calcPr")
            ' calcPr must come after sheets, externalReferences and definedNames in workbook.xml,
            ' so it is inserted after the last of those that exists: definedNames if present,
            ' otherwise externalReferences, otherwise sheets.
            Call If(If(wb.Root.Element(nsMain + "definedNames"), wb.Root.Element(nsMain + "externalReferences")), wb.Root.Element(nsMain + "sheets")).AddAfterSelf(calcPr)
        End If
        calcPr.SetAttributeValue("fullCalcOnLoad", "1")

        ' reescribir solo las partes tocadas
        For Each par In _docs
            Using st As Stream = _zip.GetEntry(par.Key).Open()
                ' The entry stream holds the old content, so it is truncated first; writing
                ' shorter XML without this would leave the tail of the previous part behind.
                st.SetLength(0)
                par.Value.Save(st)
            End Using
        Next
        ' The cache is emptied after writing, so later reads load the parts again from the
        ' archive.
        _docs.Clear()
    End Sub

    ''' <summary>
    ''' Disposing the archive writes the Update-mode changes to the file; Guardar only fills the
    ''' entries.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _zip.Dispose()
    End Sub

    Private Function CargarParte(rutaParte As String) As XDocument
        Dim doc As XDocument = Nothing
        If _docs.TryGetValue(rutaParte, doc) Then Return doc
        Dim entrada = _zip.GetEntry(rutaParte)
        If entrada Is Nothing Then Throw New InvalidOperationException("No existe la parte " & rutaParte & " en el xlsx.")
        Using st As Stream = entrada.Open()
            doc = XDocument.Load(st)
        End Using
        _docs(rutaParte) = doc
        Return doc
    End Function

    Private Sub EscribirCelda(doc As XDocument, celda As String, valor As Object)
        Dim numFila As Integer = NumeroFila(celda)
        Dim colCelda As Integer = IndiceColumna(celda)
        Dim sheetData As XElement = doc.Root.Element(nsMain + "sheetData")
        Dim fila As XElement = sheetData.Elements(nsMain + "row").
            FirstOrDefault(Function(x) CInt(x.Attribute("r").Value) = numFila)
        If fila Is Nothing Then
            fila = New XElement(nsMain + "row", New XAttribute("r", numFila))
            ' Rows stay in ascending r order; a new row goes before the first row with a higher
            ' number.
            Dim siguiente As XElement = sheetData.Elements(nsMain + "row").
                FirstOrDefault(Function(x) CInt(x.Attribute("r").Value) > numFila)
            If siguiente Is Nothing Then
                sheetData.Add(fila)
            Else
                siguiente.AddBeforeSelf(fila)
            End If
        End If

        Dim nodo As XElement = fila.Elements(nsMain + "c").
            FirstOrDefault(Function(x) String.Equals(x.Attribute("r").Value, celda, StringComparison.OrdinalIgnoreCase))
        If nodo Is Nothing Then
            ' An empty value for a cell that does not exist adds no cell.
            If EsValorVacio(valor) Then Return
            nodo = New XElement(nsMain + "c", New XAttribute("r", celda.ToUpperInvariant()))
            ' Cells stay in column order within the row.
            Dim siguiente As XElement = fila.Elements(nsMain + "c").
                FirstOrDefault(Function(x) IndiceColumna(x.Attribute("r").Value) > colCelda)
            If siguiente Is Nothing Then
                fila.Add(nodo)
            Else
                siguiente.AddBeforeSelf(nodo)
            End If
        End If

        ' vaciar preservando posición y atributos de estilo
        If nodo.Attribute("t") IsNot Nothing Then nodo.Attribute("t").Remove()
        nodo.RemoveNodes()

        If Not EsValorVacio(valor) Then
            ' Only these numeric types are written as numbers; any other type, including dates, is
            ' written as inline text.
            If TypeOf valor Is Double OrElse TypeOf valor Is Integer OrElse TypeOf valor Is Long OrElse TypeOf valor Is Decimal Then
                Dim numero As Double = Convert.ToDouble(valor)
                ' Invariant culture always gives '.' as the decimal separator.
                nodo.Add(New XElement(nsMain + "v", numero.ToString(Globalization.CultureInfo.InvariantCulture)))
            Else
                nodo.SetAttributeValue("t", "inlineStr")
                Dim t As New XElement(nsMain + "t", Convert.ToString(valor))
                ' xml:space="preserve" keeps leading and trailing spaces in the text.
                t.SetAttributeValue(XNamespace.Xml + "space", "preserve")
                nodo.Add(New XElement(nsMain + "is", t))
            End If
        End If
    End Sub

    Private Shared Function EsValorVacio(valor As Object) As Boolean
        Return valor Is Nothing OrElse (TypeOf valor Is String AndAlso CStr(valor) = "")
    End Function

    Private Shared Function NumeroFila(celda As String) As Integer
        Dim i As Integer = 0
        While i < celda.Length AndAlso Char.IsLetter(celda(i))
            i += 1
        End While
        ' This throws if the reference has no digits after the letters.
        Return Integer.Parse(celda.Substring(i))
    End Function

    Private Shared Function IndiceColumna(celda As String) As Integer
        Dim i As Integer = 0
        For Each c In celda
            If Not Char.IsLetter(c) Then Exit For
            ' Letters are read as base 26 with A=1 and stop at the first non-letter: "AB12" gives
            ' 1*26+2 = 28.
            i = i * 26 + (Asc(Char.ToUpperInvariant(c)) - Asc("A"c) + 1)
        Next
        Return i
    End Function
End Class
