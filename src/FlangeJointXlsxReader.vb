Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports ICSharpCode.SharpZipLib.Zip

''' <summary>Lectura minimalista del fichero Excel FlangeJointProgress: abre el .xlsx con
''' SharpZipLib y parsea hoja/sharedStrings con XDocument (LINQ to XML). Extrae el mapa de
''' columnas de la cabecera y los identificadores ISO Number y BT No. con su número de fila.
''' No permite editar/escribir el Excel.</summary>
Public Module FlangeJointXlsxReader

    ''' <summary>
    ''' Worksheet, workbook and sharedStrings elements all live in this SpreadsheetML namespace, so
    ''' lookups by bare local name would find nothing.
    ''' </summary>
    Private ReadOnly SpreadsheetNs As XNamespace =
        "http://schemas.openxmlformats.org/spreadsheetml/2006/main"

    ' Nombres canónicos (ya normalizados) de los identificadores (comparación por título normalizado).
    Public Const TituloIso As String = "ISO NUMBER"
    Public Const TituloBt As String = "BT NO"
    Public Const TituloJointDate As String = "JOINT DATE"
    Public Const TituloReportNbr As String = "REPORT NBR"
    Public Const TituloJointer As String = "JOINTER"
    Public Const TituloTagNbr As String = "TAG NBR"
    Public Const TituloTighteningToolId As String = "TIGHTENING TOOL ID"

    ''' <summary>Una fila de datos leída del Excel: ISO Number, BT No. y número de fila en el fichero.</summary>
    Public NotInheritable Class FilaFlangeJoint
        Public Property FilaExcel As Integer
        Public Property IsoNumber As String
        Public Property BtNo As String
    End Class

    ''' <summary>Resultado de leer una plantilla FlangeJointProgress: la fila de cabecera, el
    ''' mapa de columnas por identificador y las filas de datos con ISO Number y BT No.</summary>
    Public NotInheritable Class PlantillaFlangeJointLeida
        Public Property FilaCabecera As Integer
        ''' <summary>
        ''' Keys are normalized titles compared case-insensitively. A title repeated in the header
        ''' row keeps a single column, and later copies are ignored.
        ''' </summary>
        Public Property MapaColumnas As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Public Property Filas As New List(Of FilaFlangeJoint)

        ''' <summary>Columna (A=1...) de un identificador por título normalizado, o 0 si no existe.</summary>
        Public Function Columna(tituloNormalizado As String) As Integer
            Dim col As Integer = 0
            ' Zero doubles as "not found" because real columns start at 1 (A=1).
            If MapaColumnas.TryGetValue(tituloNormalizado, col) Then Return col
            Return 0
        End Function
    End Class

    ''' <summary>Lee el fichero FlangeJointProgress: localiza la primera hoja, detecta la fila de
    ''' cabecera (la que contiene 'ISO Number' y 'BT No.') y devuelve su mapa de columnas y todas
    ''' las filas de datos con los identificadores de trazabilidad.</summary>
    Public Function LeerPlantilla(rutaXlsx As String) As PlantillaFlangeJointLeida
        If String.IsNullOrWhiteSpace(rutaXlsx) OrElse Not File.Exists(rutaXlsx) Then
            Throw New FileNotFoundException("No se encuentra el fichero FlangeJointProgress.", rutaXlsx)
        End If

        Using zf As New ZipFile(rutaXlsx, Nothing)
            ' Shared strings are loaded first because string cells store only an index into this
            ' list. If the part is absent the list is empty, and such cells return their raw index
            ' text.
            Dim sharedStrings = CargarSharedStrings(zf)
            ' Buscar el XML de la primera hoja.
            Dim sheetDoc = CargarXmlZip(zf, ResolverRutaPrimeraHoja(zf))
            ' Nothing here means the resolved sheet path is not an entry in the archive.
            If sheetDoc Is Nothing Then Throw New InvalidOperationException("No se pudo leer la hoja Excel del fichero.")

            Dim sheetData = sheetDoc.Root?.Element(SpreadsheetNs + "sheetData")
            If sheetData Is Nothing Then Throw New InvalidOperationException("El fichero no contiene datos de hoja (sheetData).")

            Dim resultado As New PlantillaFlangeJointLeida()
            ' Zero means unset. Data rows are only scanned after the header sets both columns.
            Dim colIso As Integer = 0, colBt As Integer = 0

            For Each fila As XElement In sheetData.Elements(SpreadsheetNs + "row")
                Dim refAttr As XAttribute = fila.Attribute("r")
                Dim filaNum As Integer
                ' Rows without a numeric r attribute are skipped. FilaExcel therefore mirrors the
                ' spreadsheet's own row number, not the element position, since empty rows are
                ' absent from the XML.
                If refAttr Is Nothing OrElse Not Integer.TryParse(refAttr.Value, NumberStyles.Integer, CultureInfo.InvariantCulture, filaNum) Then Continue For

                If resultado.FilaCabecera <= 0 Then
                    ' Detección de la cabecera: la primera fila (buscada dentro de las 60
                    ' primeras filas) en la que aparezcan los dos identificadores obligatorios.
                    If filaNum > 60 Then Exit For
                    Dim celdasCab = LeerCeldasFila(fila, sharedStrings)
                    If EsFilaCabecera(celdasCab) Then
                        resultado.FilaCabecera = filaNum
                        ' Se guarda TODO el mapa de columnas (título normalizado -> columna) para
                        ' poder ubicar cualquier identificador (Joint Date, Report Nbr, Jointer...).
                        For Each kv In celdasCab
                            ' Storing normalized titles lets callers look up columns with the
                            ' Titulo constants. For example, a header of 'BT No.' is stored under
                            ' 'BT NO'.
                            Dim clave = NormalizarTitulo(kv.Value)
                            If clave.Length > 0 AndAlso Not resultado.MapaColumnas.ContainsKey(clave) Then
                                resultado.MapaColumnas(clave) = kv.Key
                            End If
                        Next
                        ' Neither is ever 0 here: EsFilaCabecera has just matched both normalized
                        ' titles, and LeerCeldasFila keeps only columns above 0.
                        colIso = resultado.Columna(TituloIso)
                        colBt = resultado.Columna(TituloBt)
                    End If
                Else
                    ' Filas de datos: columnas ISO y BT No. de la plantilla.
                    Dim iso As String = "", bt As String = ""
                    For Each celda As XElement In fila.Elements(SpreadsheetNs + "c")
                        ' A reference without letters gives column 0, which never matches colIso
                        ' or colBt, so the cell is ignored.
                        Dim col = ColumnaLetraANumero(ExtraerLetrasColumna(celda.Attribute("r")?.Value))
                        If col = colIso Then
                            iso = LeerValorCelda(celda, sharedStrings)
                        ElseIf col = colBt Then
                            bt = LeerValorCelda(celda, sharedStrings)
                        End If
                    Next
                    ' Rows lacking either identifier are dropped silently. Both stored values are
                    ' trimmed.
                    If iso.Trim().Length > 0 AndAlso bt.Trim().Length > 0 Then
                        resultado.Filas.Add(New FilaFlangeJoint With {
                            .FilaExcel = filaNum,
                            .IsoNumber = iso.Trim(),
                            .BtNo = bt.Trim()
                        })
                    End If
                End If
            Next

            ' This is reached when no header appears within the first 60 rows or the sheet has no
            ' rows.
            If resultado.FilaCabecera <= 0 Then
                Throw New InvalidOperationException("No se encontró la fila de cabecera con columnas 'Iso Number' y 'BT No.' (suele ser la fila 6 en el fichero FlangeJointProgress).")
            End If
            Return resultado
        End Using
    End Function

    ''' <summary>Clave de matching entre la fila Excel y las uniones procesadas.</summary>
    Public Function ClaveIsoBt(iso As String, bt As String) As String
        ' For example, (" ab-cd-12 ", "bt 7") gives "AB-CD_12|BT 7". Nothing becomes an empty
        ' part.
        Return NormalizarCodIso(iso) & "|" & If(bt, "").Trim().ToUpperInvariant()
    End Function

    ''' <summary>Normaliza el Cod_Iso en mayúsculas, sustituyendo el guion previo al número final (1-3 cifras) por un guion bajo.</summary>
    Friend Function NormalizarCodIso(iso As String) As String
        Dim valor = If(iso, "").Trim().ToUpperInvariant()
        ' Only a final hyphen followed by 1 to 3 digits is rewritten. "X-1234" stays unchanged,
        ' and the greedy (.*) means only the last hyphen changes.
        Dim m = Regex.Match(valor, "^(.*)-(\d{1,3})$")
        If m.Success Then
            valor = m.Groups(1).Value & "_" & m.Groups(2).Value
        End If
        Return valor
    End Function

    Private Function LeerCeldasFila(row As XElement, sharedStrings As List(Of String)) As Dictionary(Of Integer, String)
        Dim celdas As New Dictionary(Of Integer, String)

        For Each celda As XElement In row.Elements(SpreadsheetNs + "c")
            Dim column = ColumnaLetraANumero(ExtraerLetrasColumna(celda.Attribute("r")?.Value))
            If column <= 0 Then Continue For

            Dim valor = LeerValorCelda(celda, sharedStrings)
            ' Empty cells are left out so the header test and the column map see only titled
            ' columns.
            If Not String.IsNullOrEmpty(valor) Then
                celdas(column) = valor
            End If
        Next

        Return celdas
    End Function

    Private Function EsFilaCabecera(celdas As Dictionary(Of Integer, String)) As Boolean
        Dim tieneIso As Boolean = False
        Dim tieneBt As Boolean = False

        For Each valor In celdas.Values
            Dim normalizado = NormalizarTitulo(valor)
            If normalizado = TituloIso Then tieneIso = True
            If normalizado = TituloBt Then tieneBt = True
        Next

        Return tieneIso AndAlso tieneBt
    End Function

    ''' <summary>Normaliza un título de cabecera a una clave estable: en mayúsculas, con puntos y
    ''' guiones bajos convertidos en espacios, espacios colapsados y recortado.</summary>
    Friend Function NormalizarTitulo(titulo As String) As String
        If String.IsNullOrWhiteSpace(titulo) Then Return ""
        Dim t = titulo.Trim()
        ' For example, "  BT_No.  " becomes "BT NO".
        t = t.Replace("_"c, " "c).Replace("."c, " "c)
        ' The loop repeats because a single Replace pass turns three spaces into two.
        While t.Contains("  ")
            t = t.Replace("  ", " ")
        End While
        Return t.Trim().ToUpperInvariant()
    End Function

    Private Function CargarSharedStrings(zf As ZipFile) As List(Of String)
        Dim lista As New List(Of String)()
        Dim doc = CargarXmlZip(zf, "xl/sharedStrings.xml")
        If doc Is Nothing OrElse doc.Root Is Nothing Then Return lista
        ' The list position is the index that s-type cells store, so every si must be added, even
        ' one with empty text.
        For Each si As XElement In doc.Root.Elements(SpreadsheetNs + "si")
            lista.Add(LeerTextoSharedString(si))
        Next
        Return lista
    End Function

    Private Function ResolverRutaPrimeraHoja(zf As ZipFile) As String
        Const rutaPorDefecto As String = "xl/worksheets/sheet1.xml"
        Dim workbook = CargarXmlZip(zf, "xl/workbook.xml")
        Dim rels = CargarXmlZip(zf, "xl/_rels/workbook.xml.rels")
        If workbook Is Nothing OrElse rels Is Nothing OrElse workbook.Root Is Nothing OrElse rels.Root Is Nothing Then
            Return rutaPorDefecto
        End If

        Dim relNs As XNamespace = XNamespace.Get("http://schemas.openxmlformats.org/package/2006/relationships")
        Dim docNs As XNamespace = XNamespace.Get("http://schemas.openxmlformats.org/officeDocument/2006/relationships")

        ' The first sheet element in workbook.xml is the first tab, which is not necessarily the
        ' part named sheet1.xml.
        Dim firstSheet = workbook.Root.Element(SpreadsheetNs + "sheets")?.Elements(SpreadsheetNs + "sheet").FirstOrDefault()
        Dim rId = firstSheet?.Attribute(docNs + "id")?.Value
        If String.IsNullOrEmpty(rId) Then Return rutaPorDefecto

        Dim target = rels.Root.Elements(relNs + "Relationship").FirstOrDefault(Function(r) r.Attribute("Id")?.Value = rId)?.Attribute("Target")?.Value
        If String.IsNullOrEmpty(target) Then Return rutaPorDefecto

        ' A leading slash marks a package-absolute target. Otherwise the target is relative to xl,
        ' so "worksheets/sheet2.xml" becomes "xl/worksheets/sheet2.xml".
        If target.StartsWith("/", StringComparison.Ordinal) Then
            Return target.TrimStart("/"c)
        End If
        Return "xl/" & target.Replace("\"c, "/"c)
    End Function

    Private Function CargarXmlZip(zf As ZipFile, rutaInterna As String) As XDocument
        Dim entrada = zf.GetEntry(rutaInterna)
        If entrada Is Nothing Then Return Nothing
        Using stream = zf.GetInputStream(entrada)
            ' The document is fully loaded before the stream is disposed on return.
            Return XDocument.Load(stream)
        End Using
    End Function

    Private Function LeerValorCelda(celda As XElement, sharedStrings As List(Of String)) As String
        If celda Is Nothing Then Return ""
        Dim tipo = celda.Attribute("t")?.Value
        Dim valorElem = celda.Element(SpreadsheetNs + "v")
        If valorElem Is Nothing Then
            Dim valorInline = celda.Element(SpreadsheetNs + "is")
            ' The Value of the is element joins the text of any rich-text runs it holds.
            If valorInline IsNot Nothing Then Return If(valorInline.Value, "").Trim()
            Return ""
        End If

        Dim valor = If(valorElem.Value, "")
        Dim indice As Integer
        ' Only s-type cells are resolved through shared strings. Numbers and formula results
        ' return their raw v text, as does an out-of-range index.
        If tipo = "s" AndAlso Integer.TryParse(valor, NumberStyles.Integer, CultureInfo.InvariantCulture, indice) AndAlso indice >= 0 AndAlso indice < sharedStrings.Count Then
            Return If(sharedStrings(indice), "").Trim()
        End If
        Return valor.Trim()
    End Function

    Private Function LeerTextoSharedString(si As XElement) As String
        If si Is Nothing Then Return ""
        Dim t = si.Element(SpreadsheetNs + "t")
        ' A plain si holds one t element. Rich text splits it into r runs, which are concatenated.
        If t IsNot Nothing Then Return If(t.Value, "").Trim()
        Dim partes As New List(Of String)()
        For Each r As XElement In si.Elements(SpreadsheetNs + "r")
            Dim rt = r.Element(SpreadsheetNs + "t")
            If rt IsNot Nothing AndAlso rt.Value IsNot Nothing Then partes.Add(rt.Value)
        Next
        If partes.Count > 0 Then Return String.Concat(partes).Trim()
        Return If(si.Value, "").Trim()
    End Function

    Private Function ExtraerLetrasColumna(cellRef As String) As String
        If String.IsNullOrEmpty(cellRef) Then Return ""
        ' Takes the leading letters of a reference, e.g. "AB12" gives "AB".
        Dim m = Regex.Match(cellRef, "^[A-Za-z]+")
        Return If(m.Success, m.Value.ToUpperInvariant(), "")
    End Function

    Private Function ColumnaLetraANumero(letras As String) As Integer
        If String.IsNullOrEmpty(letras) Then Return 0
        Dim resultado As Integer = 0, t As String = letras.ToUpperInvariant()
        For Each ch As Char In t
            If ch < "A"c OrElse ch > "Z"c Then Return 0
            ' This is base 26 without a zero digit: A=1, Z=26, AA=27, AB=28. Any character outside
            ' A-Z gives 0.
            resultado = resultado * 26 + (AscW(ch) - AscW("A"c) + 1)
        Next
        Return resultado
    End Function

End Module
