Imports NPOI.HSSF.UserModel
Imports NPOI.HSSF.Util
Imports NPOI.SS.UserModel

''' <summary>
''' Lectura del fichero de LorneRel «NDE listing» y generación del mismo fichero con columnas añadidas.
''' Se localizan las cabeceras por nombre (porque cambian al reordenar / desplazar columnas) y se
''' recorren las filas de tipo NDE.
'''
''' El ámbito de cada hoja (taller/campo) se deduce del nombre de la hoja, de una etiqueta de filtro
''' encima de la cabecera ("Area", "Work location"...) o del nombre del fichero.
'''
''' Las columnas que no provienen de LorneRel se escriben al final, con cabecera propia, sin tocar las
''' que vienen.
''' </summary>
Public Module NdeFieldFichero

    ''' <summary>
    ''' A row counts as the header only if it also maps at least this many known columns. This
    ''' keeps a filter label row above the listing from being taken as the header.
    ''' </summary>
    Private Const MinColumnasCabecera As Integer = 6

    ''' <summary>Columnas que se escriben al final del listado.</summary>
    Public ReadOnly TitulosSelrira() As String = {"NDE PENDING REPORT", "NDE PENDING LORNEREL", "NDE PENDING ACCESS", "NDE PENDING"}

    ' Cabeceras del listado de LorneRel, normalizadas.
    Private ReadOnly MapaColumnas As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
       {"NDETYPE", "CodNde"},
       {"TOTALNOOFJOINTS", "TotalJoints"},
       {"TOTALJOINTSREQDTONDE", "ReqNdeTotal"},
       {"NOOFJOINTSWELDED", "JointsWelded"},
       {"NOOFJOINTSREQUIREDNDE", "RequiredNde"},
       {"NOOFJOINTSTESTED", "Tested"},
       {"NOOFJOINTSTOTEST", "ToTest"},
       {"NOOFJOINTSACCEPTED", "Accepted"},
       {"NOOFJOINTSREJECTED", "Rejected"},
       {"NOOFJOINTSREPAIRDONE", "RepairDone"},
       {"NOOFJOINTSTOREPAIR", "ToRepair"},
       {"NOOFTRACERSSELECTED", "TracersSelected"},
       {"NOOFTRACERSTOSELECT", "TracersToSelect"},
       {"REMARKS", "Remarks"}
   }

    ''' <summary>Resultado de leer un fichero de LorneRel.</summary>
    Public Class ResultadoLectura
        Public Property Ok As Boolean
        Public Property Error_ As String
        Public Property Fichero As NdeFieldConsultas.FicheroNde
        Public Property FilaCabecera As Integer
        Public Property UltimaColumnaEp As Integer
        ''' <summary>Hoja que ha aportado los datos (índice físico del libro).</summary>
        Public Property Hoja As Integer
        ''' <summary>Hojas del fichero que tienen la cabecera de los listados, para que el usuario elija.</summary>
        Public Property Hojas As New List(Of HojaCandidata)
    End Class

    ''' <summary>Hoja del fichero que trae el listado de LorneRel, con su ámbito.</summary>
    Public Class HojaCandidata
        Public Property Indice As Integer
        Public Property Nombre As String
        ''' <summary>"T" o "C", o vacío si no se puede saber.</summary>
        Public Property Ambito As String
        Public Property FilaCabecera As Integer
        Public Property Columnas As Dictionary(Of String, Integer)
        Public Property FilasNde As Integer

        Public ReadOnly Property Descripcion As String
            Get
                ' An empty scope shows as unidentified; otherwise the scope name is
                ' lower-cased for the description.
                Dim a = If(Ambito = "", "ámbito sin identificar", NdeFieldConsultas.NombreAmbito(Ambito).ToLowerInvariant())
                Return Nombre & "  (" & a & ", " & FilasNde.ToString(Globalization.CultureInfo.InvariantCulture) & " tipos NDE)"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Lee el fichero de LorneRel. Localiza la cabecera del listado, toma los valores de las filas NDE
    ''' y devuelve el contenido para crear el fichero en campo.
    ''' El ámbito se deduce de la hoja o de la etiqueta del filtro del listado; si el fichero trae varias
    ''' hojas con datos se puede forzar la deseada.
    ''' </summary>
    Public Function Leer(ByVal ruta As String, ByVal idAsunto As Integer, Optional ByVal indiceHoja As Integer = -1) As ResultadoLectura
        ' Ok stays False on every early return. Only the last block sets it together with
        ' Fichero and the header data.
        Dim res As New ResultadoLectura With {.Ok = False, .Error_ = ""}

        If String.IsNullOrWhiteSpace(ruta) OrElse Not IO.File.Exists(ruta) Then
            res.Error_ = "No se encuentra el fichero."
            Return res
        End If

        ' The bytes are read once. The same array is parsed, hashed and measured, so the hash
        ' and size match exactly what was read.
        Dim contenido As Byte() = IO.File.ReadAllBytes(ruta)
        Dim wb As HSSFWorkbook
        Try
            Using ms As New IO.MemoryStream(contenido)
                wb = New HSSFWorkbook(ms)
            End Using
        Catch ex As Exception
            res.Error_ = "No se pudo abrir el fichero como Excel de LorneRel: " & ex.Message
            Return res
        End Try

        res.Hojas = LocalizarHojas(wb, IO.Path.GetFileName(ruta))

        If res.Hojas.Count = 0 Then
            res.Error_ = "Ninguna hoja del fichero tiene la cabecera del listado (fila con «NDE Type» y «No of Joints to Test»)."
            Return res
        End If

        ' LocalizarHojas returns the sheets already ranked, so the first one is the default
        ' choice.
        Dim hoja As HojaCandidata = res.Hojas(0)
        If indiceHoja >= 0 Then
            ' indiceHoja is the physical sheet index in the workbook, not the position in
            ' Hojas.
            hoja = res.Hojas.FirstOrDefault(Function(h) h.Indice = indiceHoja)
            If hoja Is Nothing Then
                res.Error_ = "La hoja seleccionada no tiene el listado de LorneRel."
                Return res
            End If
        End If

        Dim sh = wb.GetSheetAt(hoja.Indice)
        Dim filaCab = hoja.FilaCabecera
        Dim cols = hoja.Columnas

        Dim fic As New NdeFieldConsultas.FicheroNde With {
        .IdAsunto = idAsunto,
        .NombreFichero = IO.Path.GetFileName(ruta),
        .HashFichero = If(hoja.Indice = 0, HashSha256(contenido), HashSha256(contenido, hoja.Nombre)),
        .Tamano = contenido.Length,
        .Proyecto = BuscarValorEtiqueta(sh, filaCab, "PROJECTNAME"),
        .SubConCode = BuscarValorEtiqueta(sh, filaCab, "SUBCONCODE"),
        .FechaDatos = LeerFechaImpresion(sh, filaCab),
        .Ambito = hoja.Ambito
    }

        ' Las filas por debajo de la cabecera son las del listado; sólo interesan las de tipo NDE.
        Dim colModelo As Integer = cols("CodNde")
        ' Orden is 1-based and counts only rows with a code, so blank rows leave no gaps.
        Dim orden As Integer = 0
        For r As Integer = filaCab + 1 To sh.LastRowNum
            ' A blank code skips the row but does not end the loop. Rows after a gap are still
            ' read.
            Dim cod As String = Texto(sh, r, colModelo).Trim()
            If cod = "" Then Continue For

            orden += 1
            Dim fila As New NdeFieldConsultas.FilaEp With {
            .CodNde = cod,
            .Orden = orden,
            .TotalJoints = Numero(sh, r, cols, "TotalJoints"),
            .ReqNdeTotal = Numero(sh, r, cols, "ReqNdeTotal"),
            .JointsWelded = Numero(sh, r, cols, "JointsWelded"),
            .RequiredNde = Numero(sh, r, cols, "RequiredNde"),
            .Tested = Numero(sh, r, cols, "Tested"),
            .ToTest = Numero(sh, r, cols, "ToTest"),
            .Accepted = Numero(sh, r, cols, "Accepted"),
            .Rejected = Numero(sh, r, cols, "Rejected"),
            .RepairDone = Numero(sh, r, cols, "RepairDone"),
            .ToRepair = Numero(sh, r, cols, "ToRepair"),
            .TracersSelected = Numero(sh, r, cols, "TracersSelected"),
            .TracersToSelect = Numero(sh, r, cols, "TracersToSelect")
        }
            ' Remarks is optional. Missing numeric columns already come back as Nothing from
            ' Numero.
            If cols.ContainsKey("Remarks") Then fila.Remarks = Texto(sh, r, cols("Remarks")).Trim()
            fic.Filas.Add(fila)
        Next

        If fic.Filas.Count = 0 Then
            res.Error_ = "La cabecera se ha localizado pero no hay filas de tipo NDE debajo."
            Return res
        End If

        res.Ok = True
        res.Fichero = fic
        res.FilaCabecera = filaCab
        ' This is the highest mapped column index. Generar writes its own columns starting one
        ' to the right of it.
        res.UltimaColumnaEp = cols.Values.Max
        res.Hoja = hoja.Indice
        Return res
    End Function

    ' ----------------------------------------------------------------------
    '  Localización de hojas
    ' ----------------------------------------------------------------------

    ' RECORRE todas las hojas y devuelve las que tienen la cabecera de los listados con filas NDE,
    ' etiquetándolas por su ámbito.
    Private Function LocalizarHojas(ByVal wb As HSSFWorkbook, ByVal nombreFichero As String) As List(Of HojaCandidata)
        Dim hojas As New List(Of HojaCandidata)

        For i As Integer = 0 To wb.NumberOfSheets - 1
            Dim sh = wb.GetSheetAt(i)
            If sh Is Nothing Then Continue For

            ' Buscamos la cabecera (primeras filas) del listado.
            Dim filaCab As Integer = -1
            Dim cols As Dictionary(Of String, Integer) = Nothing

            ' Only rows 0 to 40 are searched for the header.
            For r As Integer = 0 To Math.Min(sh.LastRowNum, 40)
                Dim row = sh.GetRow(r)
                If row Is Nothing Then Continue For

                Dim encontradas As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
                ' LastCellNum is one past the last cell. An empty row gives negative bounds,
                ' and Texto returns "" for a negative column.
                For c As Integer = row.FirstCellNum To row.LastCellNum - 1
                    Dim txt = Normalizar(Texto(sh, r, c))
                    Dim destino As String = Nothing
                    ' When a header appears twice, the first (leftmost) occurrence is kept.
                    If txt <> "" AndAlso MapaColumnas.TryGetValue(txt, destino) AndAlso Not encontradas.ContainsKey(destino) Then
                        encontradas(destino) = c
                    End If
                Next

                ' CodNde and ToTest are required because Leer and Generar index cols("CodNde")
                ' directly.
                If encontradas.ContainsKey("CodNde") AndAlso encontradas.ContainsKey("ToTest") _
                AndAlso encontradas.Count >= MinColumnasCabecera Then
                    filaCab = r
                    cols = encontradas
                    Exit For
                End If
            Next

            If filaCab < 0 Then Continue For

            ' La hoja sólo interesa si trae alguna fila NDE por debajo de la cabecera.
            Dim nFilas As Integer = 0
            ' This uses the same non-blank code test as Leer, so FilasNde matches the number
            ' of rows Leer will read.
            For r As Integer = filaCab + 1 To sh.LastRowNum
                If Texto(sh, r, cols("CodNde")).Trim() <> "" Then nFilas += 1
            Next
            If nFilas = 0 Then Continue For

            Dim nombre = wb.GetSheetName(i)
            ' The scope is taken from the sheet name first, then the labels above the header,
            ' then the file name. Generar passes an empty file name, so there only the first
            ' two apply.
            Dim ambito = AmbitoDeTexto(nombre)
            If ambito = "" Then ambito = DetectarAmbito(sh, filaCab, nombreFichero)

            hojas.Add(New HojaCandidata With {
            .Indice = i,
            .Nombre = nombre,
            .Ambito = ambito,
            .FilaCabecera = filaCab,
            .Columnas = cols,
            .FilasNde = nFilas
        })
        Next

        ' Primero las más completas; a igualdad, las del listado actual y no las anteriores.
        Return hojas.OrderByDescending(Function(h) h.Columnas.Count) _
                .ThenBy(Function(h) If(EsHojaAnterior(h.Nombre), 1, 0)) _
                .ThenBy(Function(h) h.Indice) _
                .ToList()
    End Function

    Private Function EsHojaAnterior(ByVal nombre As String) As Boolean
        Dim txt = Normalizar(nombre)
        ' Normalizar removes spaces and punctuation, so names like "NDE Ayer" or "Yesterday's"
        ' both match.
        Return txt.Contains("AYER") OrElse txt.Contains("YESTERDAY") OrElse txt.Contains("ANTERIOR")
    End Function

    ' ----------------------------------------------------------------------
    '  Generación del fichero con las columnas propias
    ' ----------------------------------------------------------------------

    ''' <summary>Escribe en el fichero original las columnas que no provienen de LorneRel.</summary>
    Public Function Generar(ByVal contenidoOriginal As Byte(), ByVal rutaDestino As String,
                        ByVal valores As Dictionary(Of String, Decimal?()),
                        ByVal ambito As String,
                        ByRef mensajeError As String) As Boolean
        mensajeError = ""

        If contenidoOriginal Is Nothing OrElse contenidoOriginal.Length = 0 Then
            mensajeError = "No se ha guardado el fichero original de LorneRel de ese día."
            Return False
        End If

        Try
            Dim wb As HSSFWorkbook
            Using ms As New IO.MemoryStream(contenidoOriginal)
                wb = New HSSFWorkbook(ms)
            End Using

            Dim hojas = LocalizarHojas(wb, "")
            If hojas.Count = 0 Then
                mensajeError = "El fichero original no tiene la cabecera esperada."
                Return False
            End If

            ' The sheet whose scope matches is preferred, with the best-ranked sheet as
            ' fallback. An empty scope matches a sheet whose scope could not be identified.
            Dim hoja As HojaCandidata = hojas.FirstOrDefault(Function(h) h.Ambito = ambito)
            If hoja Is Nothing Then hoja = hojas(0)

            Dim sh = wb.GetSheetAt(hoja.Indice)
            Dim filaCab = hoja.FilaCabecera
            Dim colModelo As Integer = hoja.Columnas("CodNde")

            ' Example: if the mapped columns end at index 13, the four extra columns go in 14
            ' to 17.
            Dim primRes As Integer = hoja.Columnas.Values.Max + 1

            ' The style is based on the last mapped header cell, so the new headers keep its
            ' borders and format before the colours are overridden.
            Dim styleCab As ICellStyle = EstiloCabeceraSelrira(wb, sh.GetRow(filaCab), hoja.Columnas.Values.Max)
            Dim filaCabecera = sh.GetRow(filaCab)
            For k As Integer = 0 To TitulosSelrira.Length - 1
                Dim celda = filaCabecera.GetCell(primRes + k)
                If celda Is Nothing Then celda = filaCabecera.CreateCell(primRes + k)
                celda.SetCellValue(TitulosSelrira(k))
                celda.CellStyle = styleCab
                ' The width is in 1/256 of a character, so 4200 is about 16 characters.
                sh.SetColumnWidth(primRes + k, 4200)
            Next

            For r As Integer = filaCab + 1 To sh.LastRowNum
                Dim row = sh.GetRow(r)
                If row Is Nothing Then Continue For

                Dim cod As String = Texto(sh, r, colModelo).Trim()
                If cod = "" Then Continue For

                Dim vals As Decimal?() = Nothing
                ' Rows whose code is not in valores are left as they were.
                If valores.TryGetValue(cod, vals) Then
                    For k As Integer = 0 To TitulosSelrira.Length - 1
                        Dim celda = row.GetCell(primRes + k)
                        If celda Is Nothing Then celda = row.CreateCell(primRes + k)

                        ' Values line up with TitulosSelrira by position. A short array or a null
                        ' entry writes an empty string, which clears any earlier value in that
                        ' cell.
                        If vals IsNot Nothing AndAlso k < vals.Length AndAlso vals(k).HasValue Then
                            ' Cells hold doubles, so the Decimal is converted.
                            celda.SetCellValue(Convert.ToDouble(vals(k).Value))
                        Else
                            celda.SetCellValue("")
                        End If
                    Next
                End If
            Next

            ' File.Create overwrites any existing file at rutaDestino.
            Using fs As IO.FileStream = IO.File.Create(rutaDestino)
                wb.Write(fs, False)
            End Using

            Return True
        Catch ex As Exception
            ' Any failure, including a sheet or row that cannot be read, ends as False with
            ' the exception message.
            mensajeError = ex.Message
            Return False
        End Try
    End Function

    Private Function EstiloCabeceraSelrira(ByVal wb As HSSFWorkbook, ByVal filaCab As IRow, ByVal colModelo As Integer) As ICellStyle
        Dim style = wb.CreateCellStyle()
        ' The parameter is the column whose header cell is cloned. A negative value or a
        ' missing cell leaves a fresh style.
        If filaCab IsNot Nothing AndAlso colModelo >= 0 Then
            Dim celda = filaCab.GetCell(colModelo)
            If celda IsNot Nothing AndAlso celda.CellStyle IsNot Nothing Then style.CloneStyleFrom(celda.CellStyle)
        End If
        Dim font = wb.CreateFont()
        font.IsBold = True
        font.Color = HSSFColor.White.Index
        style.SetFont(font)
        style.FillForegroundColor = HSSFColor.Blue.Index
        style.FillPattern = FillPattern.SolidForeground
        style.Alignment = NPOI.SS.UserModel.HorizontalAlignment.Center
        style.VerticalAlignment = NPOI.SS.UserModel.VerticalAlignment.Center
        style.WrapText = True
        Return style
    End Function

    ' ----------------------------------------------------------------------
    '  Ámbito
    ' ----------------------------------------------------------------------

    ' El ámbito no se calcula por el código sino que se deduce del propio fichero:
    ' etiquetas de filtro encima de la cabecera o, si no hay, el nombre del fichero.
    Private Function DetectarAmbito(ByVal sh As ISheet, ByVal filaCabecera As Integer, ByVal nombreFichero As String) As String
        Dim etiquetas = New String() {"AREA", "LOCATION", "WORKLOCATION", "SHOPFIELD", "FIELDSHOP",
        "SHOPORFIELD", "FIELDORSHOP", "ERECTIONFABRICATION", "CATEGORY", "ZONE"}
        ' The labels are tried in this order, and the first one that yields a clear scope
        ' wins.
        For Each et In etiquetas
            Dim a = AmbitoDeTexto(BuscarValorEtiqueta(sh, filaCabecera, et))
            If a <> "" Then Return a
        Next

        Return AmbitoDeTexto(nombreFichero)
    End Function

    ' Ambito "T" para los talleres (SHOP y prefabricaciones), "C" para los que siguen en campo (FIELD).
    Private Function AmbitoDeTexto(ByVal texto As String) As String
        Dim t = Normalizar(texto)
        If t = "" Then Return ""

        ' Matching is by substring on the normalised text, so "PRE-FAB" becomes "PREFAB" and
        ' still matches.
        Dim taller As Boolean = t.Contains("SHOP") OrElse t.Contains("TALLER") OrElse t.Contains("FABRICATION") OrElse t.Contains("PREFAB")
        Dim campo As Boolean = t.Contains("FIELD") OrElse t.Contains("CAMPO") OrElse t.Contains("ERECTION") OrElse t.Contains("SITE")

        ' Text with both kinds of word, such as "Shop and Field", or with neither, gives ""
        ' and the next source is tried.
        If taller AndAlso Not campo Then Return "T"
        If campo AndAlso Not taller Then Return "C"
        Return ""
    End Function

    Private Function BuscarValorEtiqueta(ByVal sh As ISheet, ByVal filaCabecera As Integer, ByVal claveNormalizada As String) As String
        ' Only rows above the header are searched. If the header is row 0, row 0 itself is
        ' scanned.
        For r As Integer = 0 To Math.Max(0, filaCabecera - 1)
            Dim row = sh.GetRow(r)
            If row Is Nothing Then Continue For
            For c As Integer = row.FirstCellNum To row.LastCellNum - 1
                If Normalizar(Texto(sh, r, c)) = claveNormalizada Then
                    ' The value is the first non-blank cell to the right of the label in the
                    ' same row.
                    For cc As Integer = c + 1 To row.LastCellNum - 1
                        Dim v = Texto(sh, r, cc).Trim()
                        If v <> "" Then Return v
                    Next
                End If
            Next
        Next
        Return ""
    End Function

    Private Function LeerFechaImpresion(ByVal sh As ISheet, ByVal filaCabecera As Integer) As Date
        For r As Integer = 0 To Math.Max(0, filaCabecera - 1)
            Dim row = sh.GetRow(r)
            If row Is Nothing Then Continue For
            For c As Integer = row.FirstCellNum To row.LastCellNum - 1
                If Normalizar(Texto(sh, r, c)) = "PRINTEDDATE" Then
                    For cc As Integer = c + 1 To row.LastCellNum - 1
                        Dim cel = row.GetCell(cc)
                        If cel Is Nothing Then Continue For
                        ' A date-formatted numeric cell is used directly. Any other cell is
                        ' parsed as text.
                        If cel.CellType = CellType.Numeric AndAlso DateUtil.IsCellDateFormatted(cel) Then
                            Return cel.DateCellValue.Value.Date
                        End If
                        Dim txt = Texto(sh, r, cc).Trim()
                        Dim d As Date
                        If txt <> "" Then
                            Dim formatos = {"dd-MMM-yy", "dd-MMM-yyyy", "dd/MM/yyyy", "yyyy-MM-dd", "d-MMM-yy"}
                            ' Parsing tries the listed formats first, then invariant culture,
                            ' then the current culture.
                            If Date.TryParseExact(txt, formatos, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) _
                           OrElse Date.TryParse(txt, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) _
                           OrElse Date.TryParse(txt, d) Then
                                Return d.Date
                            End If
                        End If
                    Next
                End If
            Next
        Next
        ' Without a printed-date label or a parseable value, the data date falls back to
        ' today.
        Return Date.Today
    End Function

    ' ----------------------------------------------------------------------
    '  Utilidades de lectura
    ' ----------------------------------------------------------------------

    Private Function Numero(ByVal sh As ISheet, ByVal fila As Integer, ByVal cols As Dictionary(Of String, Integer), ByVal prop As String) As Decimal?
        Dim col As Integer
        If Not cols.TryGetValue(prop, col) Then Return Nothing

        Dim cel = sh.GetRow(fila)?.GetCell(col)
        If cel Is Nothing Then Return Nothing

        Select Case cel.CellType
            Case CellType.Numeric
                Return Convert.ToDecimal(cel.NumericCellValue)
            ' Reading the cached result of a formula throws when it is not numeric, which is
            ' treated as no value.
            Case CellType.Formula
                Try
                    Return Convert.ToDecimal(cel.NumericCellValue)
                Catch
                    Return Nothing
                End Try
        End Select

        Dim txt = cel.ToString().Trim()
        ' Empty text gives Nothing, not zero, so a blank count stays distinct from a zero
        ' count.
        If txt = "" Then Return Nothing

        Dim d As Decimal
        ' Text is parsed in invariant culture first, then in the current culture.
        If Decimal.TryParse(txt, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, d) Then Return d
        If Decimal.TryParse(txt, Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, d) Then Return d
        Return Nothing
    End Function

    Private Function Texto(ByVal sh As ISheet, ByVal fila As Integer, ByVal col As Integer) As String
        If col < 0 Then Return ""
        Dim cel = sh.GetRow(fila)?.GetCell(col)
        If cel Is Nothing Then Return ""

        Select Case cel.CellType
            Case CellType.String
                Return cel.StringCellValue
            Case CellType.Numeric
                If DateUtil.IsCellDateFormatted(cel) Then
                    ' Date cells become invariant dd-MMM-yy text, so codes and labels compare
                    ' the same on any machine culture.
                    Return cel.DateCellValue.Value.ToString("dd-MMM-yy", Globalization.CultureInfo.InvariantCulture)
                End If
                Return cel.NumericCellValue.ToString(Globalization.CultureInfo.InvariantCulture)
            Case CellType.Blank
                Return ""
            Case Else
                Try
                    Return cel.ToString()
                Catch
                    Return ""
                End Try
        End Select
    End Function

    ' Texto en mayúsculas y sin espacios ni signos: las cabeceras y las etiquetas del
    ' fichero de LorneRel ("NDE Type", "NDE Type:", "No. of Joints to Test") se reconocen igual.
    Private Function Normalizar(ByVal texto As String) As String
        If String.IsNullOrWhiteSpace(texto) Then Return ""
        Dim sb As New Text.StringBuilder
        ' Example: "No. of Joints to Test" becomes "NOOFJOINTSTOTEST", a MapaColumnas key.
        For Each c In texto.ToUpperInvariant()
            If Char.IsLetterOrDigit(c) Then sb.Append(c)
        Next
        Return sb.ToString()
    End Function

    Private Function HashSha256(ByVal bytes As Byte()) As String
        Using sha = Security.Cryptography.SHA256.Create()
            ' The result is 64 lowercase hex characters.
            Return BitConverter.ToString(sha.ComputeHash(bytes)).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    ''' <summary>Hash para las hojas distintas de la principal, que comparten los bytes del fichero.</summary>
    Private Function HashSha256(ByVal bytes As Byte(), ByVal hoja As String) As String
        ' The sheet name is appended to the bytes as UTF-8 after a "|" separator.
        Dim sufijo = Text.Encoding.UTF8.GetBytes("|" & hoja)
        Dim mezcla(bytes.Length + sufijo.Length - 1) As Byte
        Array.Copy(bytes, mezcla, bytes.Length)
        Array.Copy(sufijo, 0, mezcla, bytes.Length, sufijo.Length)
        Return HashSha256(mezcla)
    End Function

End Module
