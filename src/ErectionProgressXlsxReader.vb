' Reads an .xlsx file as a plain zip archive with SharpZipLib and LINQ to XML, without a
' spreadsheet library, and returns the first worksheet's header map plus every later row that has
' both an ISO and a spool value. LeerPlantilla loads the shared-string table, resolves the first
' sheet's part path through the workbook relationships, and gathers the non-empty cells into a
' dictionary sorted by row number and keyed by column number. It then finds the header row, maps
' normalized titles to columns and builds one record per data row.
Imports System.IO
Imports System.Text.RegularExpressions
Imports ICSharpCode.SharpZipLib.Zip

''' <summary>
''' Lee plantillas Erection Progress (.xlsx) con Spool No e ISO Number.
''' </summary>
Public Module ErectionProgressXlsxReader
    ''' <summary>
    ''' Every sheet element lookup must be qualified with this namespace; an unqualified name would
    ''' match nothing and Element would return Nothing.
    ''' </summary>
    Private ReadOnly SpreadsheetNs As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"

    ''' <summary>
    ''' A header row of 0 with empty collections means no header was found or the ISO or spool
    ''' column is missing; these cases return an empty result instead of throwing.
    ''' </summary>
    Public NotInheritable Class PlantillaErectionLeida
        Public Property FilaCabecera As Integer = 0
        ''' <summary>
        ''' Keys are compared case-insensitively, and when two header cells normalize to the same
        ''' title the first one met keeps its column.
        ''' </summary>
        Public Property MapaColumnas As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Public Property Filas As New List(Of FilaPlantillaErectionDatos)
    End Class

    ''' <summary>
    ''' The Col properties are 1-based column numbers taken from the header map, so they are
    ''' identical in every row and are 0 when the header lacks that title.
    ''' </summary>
    Public NotInheritable Class FilaPlantillaErectionDatos
        Public Property FilaExcel As Integer
        Public Property IsoNumber As String
        Public Property SpoolNo As String
        Public Property ColToSite As Integer
        Public Property ColErected As Integer
        Public Property ColWeldedBolt As Integer
        Public Property ColSupported As Integer
        Public Property ColFabricated As Integer
        Public Property ColShipmentDate As Integer
    End Class

    ''' <summary>
    ''' Throws FileNotFoundException for a blank or missing path and InvalidOperationException when
    ''' the sheet part or its sheetData cannot be read.
    ''' </summary>
    Public Function LeerPlantilla(rutaXlsx As String) As PlantillaErectionLeida
        If String.IsNullOrWhiteSpace(rutaXlsx) OrElse Not File.Exists(rutaXlsx) Then
            Throw New FileNotFoundException("No se encuentra la plantilla Erection Progress.", rutaXlsx)
        End If

        Using zf As New ZipFile(rutaXlsx)
            Dim sharedStrings = CargarSharedStrings(zf)
            Dim rutaSheet = ResolverRutaPrimeraHoja(zf)
            Dim sheet = CargarXmlZip(zf, rutaSheet)
            If sheet Is Nothing Then Throw New InvalidOperationException("No se pudo leer la hoja Excel de la plantilla.")

            Dim sheetData = sheet.Root?.Element(SpreadsheetNs + "sheetData")
            If sheetData Is Nothing Then Throw New InvalidOperationException("La plantilla no contiene datos de hoja (sheetData).")

            ' The sorted dictionary makes later loops visit rows in ascending number, which the
            ' header scan and its row-60 cutoff depend on.
            Dim filas As New SortedDictionary(Of Integer, Dictionary(Of Integer, String))
            For Each rowEl In sheetData.Elements(SpreadsheetNs + "row")
                Dim attrR = rowEl.Attribute("r")
                Dim filaIdx As Integer
                ' Row numbers come from the r attribute rather than element position, so a row
                ' without a parseable r is skipped.
                If attrR Is Nothing OrElse Not Integer.TryParse(attrR.Value, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, filaIdx) Then Continue For
                Dim celdasDict As New Dictionary(Of Integer, String)
                For Each c In rowEl.Elements(SpreadsheetNs + "c")
                    Dim attrRef = c.Attribute("r")
                    If attrRef Is Nothing Then Continue For
                    ' For example, "AB12" gives "AB" and then 28; a reference with no leading
                    ' letters maps to 0 and the cell is dropped.
                    Dim colIdx = ColumnaLetraANumero(ExtraerLetrasColumna(attrRef.Value))
                    If colIdx <= 0 Then Continue For
                    Dim cellVal = LeerValorCelda(c, sharedStrings)
                    ' Empty values are never stored, so an empty cell and an absent cell look the
                    ' same later, and a row with no values is not kept at all.
                    If Not String.IsNullOrEmpty(cellVal) Then celdasDict(colIdx) = cellVal
                Next
                If celdasDict.Count > 0 Then filas(filaIdx) = celdasDict
            Next

            Dim resultado As New PlantillaErectionLeida()
            Dim filaCabecera = DetectarFilaCabecera(filas)
            If filaCabecera <= 0 Then Return resultado
            resultado.FilaCabecera = filaCabecera

            ' The lookup cannot fail because DetectarFilaCabecera only returns 0 or a key that
            ' exists in filas.
            Dim headerCells = filas(filaCabecera)
            For Each kv In headerCells
                Dim norm = NormalizarTitulo(kv.Value)
                If norm.Length = 0 Then Continue For
                If Not resultado.MapaColumnas.ContainsKey(norm) Then resultado.MapaColumnas(norm) = kv.Key
            Next

            Dim colIso = ObtenerColumna(resultado.MapaColumnas, "ISO NUMBER")
            If colIso <= 0 Then colIso = ObtenerColumna(resultado.MapaColumnas, "ISO NO")
            Dim colSpool = ObtenerColumna(resultado.MapaColumnas, "SPOOL NO")
            If colSpool <= 0 Then colSpool = ObtenerColumna(resultado.MapaColumnas, "SPOOL NUMBER")
            If colIso <= 0 OrElse colSpool <= 0 Then Return resultado

            For Each filaKv As KeyValuePair(Of Integer, Dictionary(Of Integer, String)) In filas
                ' Rows at or above the header are skipped, so titles and any banner rows never
                ' become data.
                If filaKv.Key <= filaCabecera Then Continue For
                Dim iso = ValorCeldaSeguro(filaKv.Value, colIso)
                Dim spool = ValorCeldaSeguro(filaKv.Value, colSpool)
                If iso.Length = 0 AndAlso spool.Length = 0 Then Continue For
                ' A row is kept only when both values are present; a row with just one of them is
                ' silently dropped.
                If iso.Length = 0 OrElse spool.Length = 0 Then Continue For

                resultado.Filas.Add(New FilaPlantillaErectionDatos() With {
                    .FilaExcel = filaKv.Key,
                    .IsoNumber = iso,
                    .SpoolNo = spool,
                    .ColToSite = ObtenerColumna(resultado.MapaColumnas, "TO SITE"),
                    .ColErected = ObtenerColumna(resultado.MapaColumnas, "ERECTED"),
                    .ColWeldedBolt = ObtenerColumna(resultado.MapaColumnas, "WELDED BOLT"),
                    .ColSupported = ObtenerColumna(resultado.MapaColumnas, "SUPPORTED"),
                    .ColFabricated = ObtenerColumna(resultado.MapaColumnas, "FABRICATED"),
                    .ColShipmentDate = ObtenerColumna(resultado.MapaColumnas, "SHIPMENT DATE")
                })
            Next

            Return resultado
        End Using
    End Function

    ''' <summary>
    ''' Row 8 wins when it holds both the ISO and spool titles; otherwise the first such row
    ''' numbered up to 60 is used, and 0 means none was found.
    ''' </summary>
    Private Function DetectarFilaCabecera(filas As SortedDictionary(Of Integer, Dictionary(Of Integer, String))) As Integer
        ' Plantilla Erection: cabeceras en fila 8; no confundir con filas de datos (9+).
        If filas.ContainsKey(8) AndAlso FilaEsCabecera(filas(8)) Then
            Return 8
        End If
        For Each kv In filas
            ' Because rows arrive in ascending order, leaving the loop here skips every row past
            ' 60.
            If kv.Key > 60 Then Exit For
            If FilaEsCabecera(kv.Value) Then Return kv.Key
        Next
        Return 0
    End Function

    ''' <summary>
    ''' A row counts as a header only when some cell matches an ISO title and some cell matches a
    ''' spool title.
    ''' </summary>
    Private Function FilaEsCabecera(celdas As Dictionary(Of Integer, String)) As Boolean
        Dim tieneIso = False
        Dim tieneSpool = False
        For Each v In celdas.Values
            Dim n = NormalizarTitulo(v)
            If EsTituloIso(n) Then tieneIso = True
            If EsTituloSpool(n) Then tieneSpool = True
        Next
        Return tieneIso AndAlso tieneSpool
    End Function

    ''' <summary>
    ''' Example: " Spool_No. " becomes "Spool No " after replacement, then "SPOOL NO" after trimming
    ''' and upper-casing; the loop collapses runs of spaces to one.
    ''' </summary>
    Friend Function NormalizarTitulo(titulo As String) As String
        If String.IsNullOrWhiteSpace(titulo) Then Return ""
        Dim t = titulo.Trim().Replace("_"c, " "c).Replace("."c, " "c)
        While t.Contains("  ")
            t = t.Replace("  ", " ")
        End While
        Return t.Trim().ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Returns the trimmed value, or "" for a missing dictionary, a non-positive column or an
    ''' absent cell.
    ''' </summary>
    Private Function ValorCeldaSeguro(celdas As Dictionary(Of Integer, String), col As Integer) As String
        If celdas Is Nothing OrElse col <= 0 Then Return ""
        Dim v As String = Nothing
        If Not celdas.TryGetValue(col, v) Then Return ""
        Return If(v, "").Trim()
    End Function

    ''' <summary>
    ''' Input must already be normalized; the match is exact against the two accepted titles.
    ''' </summary>
    Private Function EsTituloIso(norm As String) As Boolean
        Dim n = If(norm, "").Trim()
        Return n = "ISO NUMBER" OrElse n = "ISO NO"
    End Function

    Private Function EsTituloSpool(norm As String) As Boolean
        Dim n = If(norm, "").Trim()
        Return n = "SPOOL NO" OrElse n = "SPOOL NUMBER"
    End Function

    ''' <summary>
    ''' Returns 0 both for a missing title and a missing map, which callers treat as "column not
    ''' present".
    ''' </summary>
    Private Function ObtenerColumna(mapa As Dictionary(Of String, Integer), clave As String) As Integer
        Dim v As Integer = 0
        If mapa IsNot Nothing AndAlso mapa.TryGetValue(clave, v) Then Return v
        Return 0
    End Function

    ''' <summary>
    ''' List order must match the si order because cell values of type "s" are indexes into it; if
    ''' the part is missing the list is empty and such cells keep their raw index text.
    ''' </summary>
    Private Function CargarSharedStrings(zf As ZipFile) As List(Of String)
        Dim list As New List(Of String)
        Dim doc = CargarXmlZip(zf, "xl/sharedStrings.xml")
        If doc Is Nothing OrElse doc.Root Is Nothing Then Return list

        For Each si In doc.Root.Elements(SpreadsheetNs + "si")
            list.Add(LeerTextoSharedString(si))
        Next
        Return list
    End Function

    ''' <summary>
    ''' Any missing part or attribute falls back to xl/worksheets/sheet1.xml. A relative Target is
    ''' resolved against xl/, for example "worksheets/sheet1.xml" becomes
    ''' "xl/worksheets/sheet1.xml", while "/xl/worksheets/sheet2.xml" only loses its leading slash.
    ''' </summary>
    Private Function ResolverRutaPrimeraHoja(zf As ZipFile) As String
        Dim wb = CargarXmlZip(zf, "xl/workbook.xml")
        Dim rels = CargarXmlZip(zf, "xl/_rels/workbook.xml.rels")
        If wb Is Nothing OrElse rels Is Nothing OrElse wb.Root Is Nothing OrElse rels.Root Is Nothing Then
            Return "xl/worksheets/sheet1.xml"
        End If

        Dim ns = XNamespace.Get("http://schemas.openxmlformats.org/package/2006/relationships")
        Dim nsR = XNamespace.Get("http://schemas.openxmlformats.org/officeDocument/2006/relationships")
        Dim sheets = wb.Root.Element(SpreadsheetNs + "sheets")
        Dim sheet1 = If(sheets IsNot Nothing, sheets.Elements(SpreadsheetNs + "sheet").FirstOrDefault(), Nothing)
        Dim rId = sheet1?.Attribute(nsR + "id")?.Value
        If String.IsNullOrEmpty(rId) Then Return "xl/worksheets/sheet1.xml"

        ' The first sheet's r:id attribute selects the relationship whose Id equals it.
        Dim rel = rels.Root.Elements(ns + "Relationship").FirstOrDefault(Function(r) r.Attribute("Id")?.Value = rId)
        Dim target = rel?.Attribute("Target")?.Value
        If String.IsNullOrEmpty(target) Then Return "xl/worksheets/sheet1.xml"
        If target.StartsWith("/", StringComparison.Ordinal) Then Return target.TrimStart("/"c)
        Return "xl/" & target.Replace("\"c, "/"c)
    End Function

    ''' <summary>
    ''' Returns Nothing when the entry is absent; the entry stream is disposed once the document has
    ''' been loaded.
    ''' </summary>
    Private Function CargarXmlZip(zf As ZipFile, rutaInterna As String) As XDocument
        Dim entry = zf.GetEntry(rutaInterna)
        If entry Is Nothing Then Return Nothing

        Using stream = zf.GetInputStream(entry)
            Return XDocument.Load(stream)
        End Using
    End Function

    ''' <summary>
    ''' Without a v element only an inline string is read; with type "s" and an index in range the
    ''' shared string is returned; every other case, such as numbers or an out-of-range index,
    ''' returns the raw v text trimmed.
    ''' </summary>
    Private Function LeerValorCelda(celda As XElement, sharedStrings As List(Of String)) As String
        If celda Is Nothing Then Return ""
        Dim tipo = celda.Attribute("t")?.Value
        Dim v = celda.Element(SpreadsheetNs + "v")
        If v Is Nothing Then
            Dim isEl = celda.Element(SpreadsheetNs + "is")
            If isEl IsNot Nothing Then Return If(isEl.Value, "").Trim()
            Return ""
        End If
        Dim strVal = If(v.Value, "")
        If tipo = "s" Then
            Dim idx As Integer
            If Integer.TryParse(strVal, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, idx) AndAlso idx >= 0 AndAlso idx < sharedStrings.Count Then
                Return If(sharedStrings(idx), "").Trim()
            End If
        End If
        Return strVal.Trim()
    End Function

    ''' <summary>
    ''' A plain t element wins; otherwise the t text of each rich-text run is joined, and as a last
    ''' resort all text under the item is used.
    ''' </summary>
    Private Function LeerTextoSharedString(si As XElement) As String
        If si Is Nothing Then Return ""
        Dim t = si.Element(SpreadsheetNs + "t")
        If t IsNot Nothing Then Return If(t.Value, "").Trim()
        Dim parts As New List(Of String)
        For Each r In si.Elements(SpreadsheetNs + "r")
            Dim tr = r.Element(SpreadsheetNs + "t")
            If tr IsNot Nothing AndAlso tr.Value IsNot Nothing Then parts.Add(tr.Value)
        Next
        If parts.Count > 0 Then Return String.Concat(parts).Trim()
        Return If(si.Value, "").Trim()
    End Function

    Private Function ExtraerLetrasColumna(cellRef As String) As String
        If String.IsNullOrEmpty(cellRef) Then Return ""
        Dim m = Regex.Match(cellRef, "^[A-Za-z]+")
        If m.Success Then Return m.Value.ToUpperInvariant()
        Return ""
    End Function

    ''' <summary>
    ''' Letters form a base-26 number without a zero digit: "A" is 1, "Z" is 26, "AA" is 1*26+1 = 27
    ''' and "AB" is 28; any non-letter yields 0.
    ''' </summary>
    Private Function ColumnaLetraANumero(letras As String) As Integer
        If String.IsNullOrEmpty(letras) Then Return 0
        Dim n As Integer = 0
        For Each ch In letras.ToUpperInvariant()
            If ch < "A"c OrElse ch > "Z"c Then Return 0
            n = n * 26 + (AscW(ch) - AscW("A"c) + 1)
        Next
        Return n
    End Function
End Module
