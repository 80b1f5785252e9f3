Imports System.Globalization
Imports System.IO
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

''' <summary>
''' Documentos tabulares: exportación a XLSX (OpenXML).
''' Genera un libro de Excel listo para imprimir a partir de la definición
''' de columnas del formato (cabeceras con grupos, alineación…).
''' </summary>
Public NotInheritable Class DocumentoTabular

    '// Filas del libro generado
    Private Const FilaTitulo As Integer = 1
    Private Const FilaSubtitulo As Integer = 2
    ''' <summary>
    ''' Row 3 is never written, which leaves a blank row between the subtitle and the headers.
    ''' </summary>
    Private Const FilaGrupo As Integer = 4
    Private Const FilaRotulo As Integer = 5
    Private Const FilaPrimerDato As Integer = 6

    '// Índices de los estilos de celda (definidos en la hoja)
    Private Const EstiloTitulo As UInteger = 1
    ''' <summary>
    ''' These values are positions in the CellFormats list built by AnadirEstilos. Reordering
    ''' that list without updating them changes every cell's look.
    ''' </summary>
    Private Const EstiloSubtitulo As UInteger = 2
    Private Const EstiloGrupo As UInteger = 3
    Private Const EstiloRotulo As UInteger = 4
    Private Const EstiloPrimerDato As UInteger = 5

    ''' <summary>
    ''' The class exposes only shared members and cannot be instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

#Region "Generación de XLSX"

    ''' <summary>
    ''' Genera un libro XLSX imprimible a partir de un formato de tabla.
    ''' Incluye una fila de grupo sobre cabeceras de varias líneas (fusionadas
    ''' verticalmente cuando el grupo es vacío), datos con bordes finos, valores
    ''' alineados según <c>formato.alineacion</c>, decimales volcados como valor
    ''' numérico, cabeceras que se repiten en cada página (filas 4-5) y configuración
    ''' de página (orientación, papel y ajuste al ancho).
    ''' </summary>
    ''' <param name="formato">Definición cargada mediante <see cref="DocumentoFormato"/>.</param>
    ''' <param name="datos">Filas a volcar (el DataTable de datos de la consulta).</param>
    ''' <param name="subtitulo">Información adicional (fecha, número, referencia...).</param>
    ''' <param name="rutaXlsx">Ruta destino del libro (se crea carpeta y se sobrescribe).</param>
    Public Shared Sub Generar(formato As DocumentoFormato, datos As DataTable,
                              subtitulo As String, rutaXlsx As String)
        If formato Is Nothing Then Throw New ArgumentNullException("formato")
        If formato.Columnas.Count = 0 Then _
            Throw New InvalidOperationException("El formato '" & formato.Cod & "' no tiene columnas definidas.")

        Dim dirDestino As String = IO.Path.GetDirectoryName(rutaXlsx)
        ' A bare file name yields an empty directory, and in that case nothing is created.
        If Not String.IsNullOrWhiteSpace(dirDestino) AndAlso (Not Directory.Exists(dirDestino)) Then _
            Directory.CreateDirectory(dirDestino)
        ' A locked or open destination file throws here, before any part is written.
        If File.Exists(rutaXlsx) Then File.Delete(rutaXlsx)

        Dim cols As List(Of DocumentoFormato.Columna) = formato.Columnas
        Dim nombreHoja As String = SanitizarHoja(formato.Hoja)

        Using doc As SpreadsheetDocument = SpreadsheetDocument.Create(rutaXlsx, SpreadsheetDocumentType.Workbook)
            '// Parte del libro y la hoja
            Dim wbPart As WorkbookPart = doc.AddWorkbookPart()
            wbPart.Workbook = New Workbook()
            AnadirEstilos(wbPart)

            Dim wsPart As WorksheetPart = wbPart.AddNewPart(Of WorksheetPart)()
            wsPart.Worksheet = ConstruirHoja(formato, cols, datos, subtitulo)

            ' Sheets must be appended before DefinedNames to follow the workbook schema order.
            Dim hojas As Sheets = wbPart.Workbook.AppendChild(New Sheets())
            hojas.Append(New OpenXmlElement() {New Sheet() With {
                .Id = wbPart.GetIdOfPart(wsPart),
                .SheetId = 1UI,
                .Name = nombreHoja
            }})

            '// Filas 4-5 (cabeceras) repetidas en cada página impresa
            wbPart.Workbook.AppendChild(New DefinedNames(
                New OpenXmlElement() {New DefinedName("'" & nombreHoja.Replace("'", "''") & "'!$" &
                    FilaGrupo.ToString(CultureInfo.InvariantCulture) & ":$" &
                    FilaRotulo.ToString(CultureInfo.InvariantCulture)) With {
                    .Name = "_xlnm.Print_Titles",
                    .LocalSheetId = 0UI
                }}))

            wbPart.Workbook.Save()
        End Using
    End Sub

    Private Shared Function ConstruirHoja(formato As DocumentoFormato, cols As List(Of DocumentoFormato.Columna),
                                          datos As DataTable, subtitulo As String) As Worksheet
        Dim data As New SheetData()

        '// Fila 1: título
        Dim rowTitulo As New Row() With {.RowIndex = 1UI, .Height = 20.0R, .CustomHeight = True}
        rowTitulo.Append(CeldaTexto(If(formato.Titulo, ""), EstiloTitulo, Ref(1, FilaTitulo)))
        data.Append(rowTitulo)

        '// Fila 2: subtítulo con la información adicional
        Dim subt As String = subtitulo
        If Not String.IsNullOrWhiteSpace(formato.Subtitulo) Then
            ' Both parts are joined only when both exist. For example, "Ventas" and "Norte"
            ' give "Ventas  ·  Norte".
            subt = If(String.IsNullOrWhiteSpace(subt), formato.Subtitulo, formato.Subtitulo & "  ·  " & subt)
        End If
        Dim rowSubtitulo As New Row() With {.RowIndex = 2UI}
        rowSubtitulo.Append(CeldaTexto(If(subt, ""), EstiloSubtitulo, Ref(1, FilaSubtitulo)))
        data.Append(rowSubtitulo)

        '// Filas 4-5: cabeceras (grupo + rótulo)
        Dim rowGrupo As New Row() With {.RowIndex = CUInt(FilaGrupo), .Height = 16.0R, .CustomHeight = True}
        ' Row 5 is taller and its style wraps, so two-line labels fit.
        Dim rowRotulo As New Row() With {.RowIndex = CUInt(FilaRotulo), .Height = 30.0R, .CustomHeight = True}
        For i As Integer = 0 To cols.Count - 1
            Dim c = cols(i)
            ' A column with no group puts its label in the group row and leaves the label row
            ' empty. Fusiones then merges rows 4-5 so the label spans both. A Nothing group
            ' equals "" under VB's = operator.
            Dim grupo As String = If(c.Grupo = "", c.RotuloCompleto, c.Grupo)
            rowGrupo.Append(CeldaTexto(If(EsPrimeraDelGrupo(cols, i), grupo, ""), EstiloGrupo, Ref(i + 1, FilaGrupo)))
            rowRotulo.Append(CeldaTexto(If(c.Grupo = "", "", c.RotuloCompleto), EstiloRotulo, Ref(i + 1, FilaRotulo)))
        Next
        data.Append(rowGrupo)
        data.Append(rowRotulo)

        '// Filas de datos
        Dim fila As Integer = FilaPrimerDato
        If datos IsNot Nothing Then
            For Each dr As DataRow In datos.Rows
                Dim filaDatos As New Row() With {.RowIndex = CUInt(fila)}
                For j As Integer = 0 To cols.Count - 1
                    filaDatos.Append(CeldaDato(dr, cols(j), Ref(j + 1, fila)))
                Next
                data.Append(filaDatos)
                fila += 1
            Next
        End If

        Dim hoja As New Worksheet()

        '// Filas 1-5 fijadas arriba (solo de pantalla; la impresión se parte por
        '// el defined name _xlnm.Print_Titles)
        Dim refTopLeft As String = "A" & FilaPrimerDato.ToString(CultureInfo.InvariantCulture)
        hoja.Append(New SheetViews(
            New OpenXmlElement() {New SheetView(New OpenXmlElement() {New Pane() With {
                     .HorizontalSplit = 0R,
                     .VerticalSplit = FilaRotulo,   'filas 1-5 fijadas (título … rótulos)
                     .TopLeftCell = refTopLeft,
                     .ActivePane = PaneValues.BottomLeft,
                     .State = PaneStateValues.Frozen
                 }, New Selection() With {
                     .Pane = PaneValues.BottomLeft,
                     .ActiveCell = refTopLeft
                 }}) With {.WorkbookViewId = 0UI}}))

        '// Anchos de columna
        Dim columnas As New Columns()
        For i As Integer = 0 To cols.Count - 1
            Dim ancho As Double = If(cols(i).Ancho > 0, cols(i).Ancho, AnchoPorContenido(cols(i), datos))
            columnas.Append(New Column() With {.Min = CUInt(i + 1), .Max = CUInt(i + 1), .Width = ancho, .CustomWidth = True})
        Next

        ' Appends follow the worksheet schema order: views, columns, data, merges, margins and
        ' page setup. Moving one can make the file unreadable.
        hoja.Append(columnas)
        hoja.Append(data)

        Dim rangosGrupo = Fusiones(cols)
        If rangosGrupo.Count > 0 Then
            ' Excel rejects an empty mergeCells element, so the element is added only when
            ' there is at least one range.
            Dim celdasFusionadas As New MergeCells() With {.Count = CUInt(rangosGrupo.Count)}
            For Each rango As String In rangosGrupo
                celdasFusionadas.Append(New MergeCell() With {.Reference = rango})
            Next
            hoja.Append(celdasFusionadas)
        End If

        '// Márgenes y orientación
        hoja.Append(New PageMargins() With {.Left = 0.25R, .Right = 0.25R, .Top = 0.4R, .Bottom = 0.4R, .Header = 0.2R, .Footer = 0.2R})

        Dim setup As New PageSetup() With {
            .Orientation = If(formato.EsApaisado, OrientationValues.Landscape, OrientationValues.Portrait),
            .PaperSize = CodigoPapel(formato.Papel)
        }
        If formato.AjustarAncho Then
            setup.FitToWidth = 1UI
            setup.FitToHeight = 0UI  ' 0 = sin límite de alto: una página de ancho, el alto que haga falta
            ' Excel applies FitToWidth only when FitToPage is set. The property setter places
            ' sheetPr first, whatever the order of the appends.
            hoja.SheetProperties = New SheetProperties(New OpenXmlElement() {
                New PageSetupProperties() With {.FitToPage = True}})
        End If
        hoja.Append(setup)

        Return hoja
    End Function

    ''' <summary>
    ''' Genera la lista de rangos a fusionar para no repetir el texto del grupo.
    ''' Solo se incluyen grupos contiguos; los grupos no contiguos repiten el texto.
    ''' Cuando el grupo es vacío, la cabecera ocupa las filas 4-5 fusionadas.
    ''' </summary>
    Private Shared Function Fusiones(cols As List(Of DocumentoFormato.Columna)) As List(Of String)
        Dim resultado As New List(Of String)
        Dim i As Integer = 0
        Do While i < cols.Count
            Dim j As Integer
            If cols(i).Grupo = "" Then
                '// Cabecera en una sola fila (filas 4-5 fusionadas verticalmente)
                resultado.Add(Ref(i + 1, FilaGrupo) & ":" & Ref(i + 1, FilaRotulo))
                i += 1
            Else
                '// Bloque contiguo del mismo grupo
                j = i
                Do While j + 1 < cols.Count AndAlso String.Equals(cols(j + 1).Grupo, cols(i).Grupo, StringComparison.Ordinal)
                    j += 1
                Loop
                ' A group with a single column produces no merge. A group name that reappears
                ' later starts a new run, and its text is repeated there.
                If j > i Then resultado.Add(Ref(i + 1, FilaGrupo) & ":" & Ref(j + 1, FilaGrupo))
                i = j + 1
            End If
        Loop
        Return resultado
    End Function

    '// Una columna toma el texto del grupo si es la primera de un bloque contiguo
    Private Shared Function EsPrimeraDelGrupo(cols As List(Of DocumentoFormato.Columna), ByVal i As Integer) As Boolean
        ' Ungrouped columns always show their own text. Grouped ones show it only at the start
        ' of a run, which is the top-left cell of the merge Fusiones builds with the same
        ' ordinal comparison.
        If cols(i).Grupo = "" Then Return True
        If i = 0 Then Return True
        Return Not String.Equals(cols(i - 1).Grupo, cols(i).Grupo, StringComparison.Ordinal)
    End Function

    '// Ancho estimado a partir del rótulo y el contenido (en caracteres, tope 40)
    Private Shared Function AnchoPorContenido(col As DocumentoFormato.Columna, datos As DataTable) As Double
        Dim chars As Integer = 8
        ' Multi-line labels are sized by their longest line. Every value adds 2 characters of
        ' padding, the minimum is 8 and the maximum is 40. For example, "Importe" + LF +
        ' "neto" gives 9.
        For Each parte As String In col.RotuloCompleto.Split(Chr(10))
            chars = System.Math.Max(chars, parte.Trim().Length + 2)
        Next
        ' Every data row is scanned, so the cost grows with the row count. This runs only for
        ' columns whose Ancho is 0 or less.
        If datos IsNot Nothing AndAlso datos.Columns.Contains(col.Campo) Then
            For Each fi As DataRow In datos.Rows
                If Not IsDBNull(fi(col.Campo)) Then chars = System.Math.Max(chars, Convert.ToString(fi(col.Campo)).Length + 2)
            Next
        End If
        Return System.Math.Min(40.0R, chars)
    End Function

    Private Shared Function CeldaDato(dr As DataRow, col As DocumentoFormato.Columna, referencia As String) As Cell
        Dim estilo As UInteger = EstiloDato(col)
        ' A missing field or a DBNull still gets an empty cell with the data style, so borders
        ' stay continuous.
        If Not dr.Table.Columns.Contains(col.Campo) OrElse IsDBNull(dr(col.Campo)) Then Return CeldaTexto("", estilo, referencia)
        Dim valor As Object = dr(col.Campo)
        If col.Decimales.HasValue Then
            '// Se vuelca como número para que quede bien calculado y el formato numérico aplique
            Dim numero As Double
            If TypeOf valor Is String Then
                ' A comma is read as the decimal separator, so "12,5" becomes 12.5. Text that
                ' still fails to parse, such as "1.234,5", is written as text.
                If Double.TryParse(CStr(valor).Replace(","c, "."c), NumberStyles.Any, CultureInfo.InvariantCulture, numero) Then
                    Return CeldaNumero(numero, estilo, referencia)
                End If
                Return CeldaTexto(Convert.ToString(valor), estilo, referencia)
            Else
                Try
                    ' Any type that Convert cannot turn into a Double falls back to text
                    ' instead of aborting the export.
                    numero = Convert.ToDouble(valor, CultureInfo.InvariantCulture)
                Catch
                    Return CeldaTexto(Convert.ToString(valor), estilo, referencia)
                End Try
                Return CeldaNumero(numero, estilo, referencia)
            End If
        End If
        ' Without Decimales the value is always written as text, even when it is numeric.
        Return CeldaTexto(Convert.ToString(valor), estilo, referencia)
    End Function

    '// Estilo de dato (5..22): idx = 5 + (horizontal*6 + decimales), donde horizontal
    '// 0=izquierda, 1=centro (alineación C), 2=derecha (D) y decimales 0 = sin formato / 1..5 = 0..4 decimales
    Private Shared Function EstiloDato(col As DocumentoFormato.Columna) As UInteger
        Dim horizontal As Integer
        Select Case If(col.Alineacion, "I").ToUpperInvariant()
            Case "C" : horizontal = 1
            Case "D" : horizontal = 2
            Case Else : horizontal = 0
        End Select
        ' Decimals are clamped to 0..4 and shifted by one, so 0 can mean "no number format".
        ' For example, alignment "D" with 2 decimals gives 5 + (2*6 + 3) = style 20. A missing
        ' alignment, or any letter other than C or D, gives left.
        Dim decimales As Integer = If(col.Decimales.HasValue, System.Math.Max(0, System.Math.Min(4, col.Decimales.Value)) + 1, 0)
        Return 5UI + CUInt(horizontal * 6 + decimales)
    End Function

    Private Shared Sub AnadirEstilos(wbPart As WorkbookPart)
        Dim estilosPart As WorkbookStylesPart = wbPart.AddNewPart(Of WorkbookStylesPart)()
        Dim hojaEstilos As New Stylesheet()

        '// Fuentes
        hojaEstilos.Fonts = New Fonts(
            New Font(New FontSize() With {.Val = 8.0R}, New FontName() With {.Val = "Calibri"}),                                  '0 normal
            New Font(New Bold(), New FontSize() With {.Val = 8.0R}, New Color() With {.Rgb = "FFFFFFFF"}, New FontName() With {.Val = "Calibri"}), '1 cabecera
            New Font(New Bold(), New FontSize() With {.Val = 14.0R}, New FontName() With {.Val = "Calibri"}),                     '2 título
            New Font(New Italic(), New FontSize() With {.Val = 9.0R}, New Color() With {.Rgb = "FF595959"}, New FontName() With {.Val = "Calibri"}) '3 subtítulo
        )
        ' Each Count must match the number of children actually added.
        hojaEstilos.Fonts.Count = 4UI

        '// Rellenos
        hojaEstilos.Fills = New Fills(
            New Fill(New PatternFill() With {.PatternType = PatternValues.None}),
            New Fill(New PatternFill() With {.PatternType = PatternValues.Gray125}),
            New Fill(New PatternFill(New ForegroundColor() With {.Rgb = "FF1F3864"}) With {.PatternType = PatternValues.Solid}),
            New Fill(New PatternFill(New ForegroundColor() With {.Rgb = "FF2F5496"}) With {.PatternType = PatternValues.Solid})
        )
        hojaEstilos.Fills.Count = 4UI

        '// Bordes (0=ninguno, 1=fino en todo el rectángulo)
        hojaEstilos.Borders = New Borders(
            New Border(),
            New Border(
                New LeftBorder(New Color() With {.Auto = True}) With {.Style = BorderStyleValues.Thin},
                New RightBorder(New Color() With {.Auto = True}) With {.Style = BorderStyleValues.Thin},
                New TopBorder(New Color() With {.Auto = True}) With {.Style = BorderStyleValues.Thin},
                New BottomBorder(New Color() With {.Auto = True}) With {.Style = BorderStyleValues.Thin},
                New DiagonalBorder())
        )
        hojaEstilos.Borders.Count = 2UI

        '// Formatos numéricos personalizados para los decimales (ids ≥ 164)
        hojaEstilos.NumberingFormats = New NumberingFormats(
            New NumberingFormat() With {.NumberFormatId = 166UI, .FormatCode = "0"},
            New NumberingFormat() With {.NumberFormatId = 167UI, .FormatCode = "0.0"},
            New NumberingFormat() With {.NumberFormatId = 168UI, .FormatCode = "0.00"},
            New NumberingFormat() With {.NumberFormatId = 169UI, .FormatCode = "0.000"},
            New NumberingFormat() With {.NumberFormatId = 170UI, .FormatCode = "0.0000"})
        hojaEstilos.NumberingFormats.Count = 5UI

        '// Formatos de celda. Índices usados en SheetData:
        '// 0 normal · 1 título · 2 subtítulo · 3 grupo · 4 rótulo
        '// 5..22 dato: idx = 5 + (horizontal*6 + decimales),
        '//   horizontal = 0 izq · 1 centro · 2 der ; decimales = 0 sin formato · 1..5 → 0..4 decimales.
        Dim formatos As New CellFormats()
        ' Each index here is a StyleIndex used by the cells, so formats 0..4 must stay in the
        ' order of EstiloTitulo..EstiloRotulo.
        formatos.Append(New CellFormat() With {.FontId = 0UI, .FillId = 0UI, .BorderId = 0UI})
        formatos.Append(New CellFormat() With {.FontId = 2UI, .FillId = 0UI, .BorderId = 0UI, .ApplyFont = True})
        formatos.Append(New CellFormat() With {.FontId = 3UI, .FillId = 0UI, .BorderId = 0UI, .ApplyFont = True})
        formatos.Append(New CellFormat(New Alignment() With {.Horizontal = HorizontalAlignmentValues.Center,
                                                             .Vertical = VerticalAlignmentValues.Center,
                                                             .WrapText = True}) With {.FontId = 1UI, .FillId = 2UI, .BorderId = 1UI,
                                                                                      .ApplyFont = True, .ApplyFill = True, .ApplyBorder = True, .ApplyAlignment = True})
        formatos.Append(New CellFormat(New Alignment() With {.Horizontal = HorizontalAlignmentValues.Center,
                                                             .Vertical = VerticalAlignmentValues.Center,
                                                             .WrapText = True}) With {.FontId = 1UI, .FillId = 3UI, .BorderId = 1UI,
                                                                                      .ApplyFont = True, .ApplyFill = True, .ApplyBorder = True, .ApplyAlignment = True})
        ' The append order must match EstiloDato: alignment is the outer loop and nm -1..4 the
        ' inner one, giving 6 formats per alignment. Styles 5..10 are left, 11..16 centre and
        ' 17..22 right.
        For Each h In {HorizontalAlignmentValues.Left, HorizontalAlignmentValues.Center, HorizontalAlignmentValues.Right}
            For nm As Integer = -1 To 4
                Dim cf As New CellFormat(New Alignment With {.Horizontal = h, .Vertical = VerticalAlignmentValues.Center}) With {
                    .FontId = 0UI,
                    .FillId = 0UI,
                    .BorderId = 1UI,
                    .ApplyBorder = True,
                    .ApplyAlignment = True
                }
                If nm >= 0 Then
                    ' nm 0..4 maps to the custom ids 166..170 declared above, so both lists
                    ' must grow together.
                    cf.NumberFormatId = CUInt(166 + nm)
                    cf.ApplyNumberFormat = True
                End If
                formatos.Append(cf)
            Next
        Next
        ' The count is taken from the list itself, so it stays right when formats are added or
        ' removed.
        formatos.Count = CUInt(formatos.ChildElements.Count)
        hojaEstilos.CellFormats = formatos

        estilosPart.Stylesheet = hojaEstilos
        estilosPart.Stylesheet.Save()
    End Sub

#Region "Utilidades de hoja y celdas"

    Private Shared Function CodigoPapel(papel As String) As UInt32Value
        '// Códigos de papel de Excel: A4 = 9, A3 = 8
        If String.Equals(papel, "A3", StringComparison.OrdinalIgnoreCase) Then Return 8UI
        ' Any value other than A3, including Nothing, gives A4.
        Return 9UI
    End Function

    Private Shared Function CeldaTexto(valor As String, estilo As UInteger, referencia As String) As Cell
        Dim celda As New Cell() With {.DataType = CellValues.InlineString, .StyleIndex = estilo, .CellReference = referencia}
        ' Inline strings avoid a shared string table. Preserve keeps leading and trailing
        ' spaces.
        celda.InlineString = New InlineString(New Text(If(valor, "")) With {.Space = SpaceProcessingModeValues.Preserve})
        Return celda
    End Function

    Private Shared Function CeldaNumero(valor As Double, estilo As UInteger, referencia As String) As Cell
        Return New Cell() With {.DataType = CellValues.Number,
                                                .CellValue = New CellValue(valor.ToString(System.Globalization.CultureInfo.InvariantCulture)),
                                                .StyleIndex = estilo,
                                                .CellReference = referencia}
    End Function

    '// Excel no admite : \ / ? * [ ] y limita el nombre a 31 caracteres
    Private Shared Function SanitizarHoja(nombre As String) As String
        ' The apostrophe is not replaced, which is why the Print_Titles reference escapes it.
        ' Names longer than 31 characters are cut, so two long names can end up equal.
        Dim limpio As String = If(String.IsNullOrWhiteSpace(nombre), "Datos", nombre.Trim())
        For Each ilegal As Char In ":\/?*[]"
            limpio = limpio.Replace(ilegal, "_"c)
        Next
        If limpio.Length > 31 Then limpio = limpio.Substring(0, 31)
        Return limpio
    End Function

    '// Referencia de celda ("C5") a partir de columna y fila (1..n, columnas en letras)
    Private Shared Function Ref(col1 As Integer, fila1 As Integer) As String
        Dim c As Integer = col1
        Dim letras As New System.Text.StringBuilder()
        While c > 0
            ' Column letters are bijective base 26 with no zero digit, so one is subtracted
            ' before each Mod. For example, 1 gives "A", 26 gives "Z", 27 gives "AA" and 28
            ' gives "AB".
            c -= 1
            letras.Insert(0, ChrW(Asc("A"c) + c Mod 26))
            c \= 26
        End While
        Return letras.ToString() & fila1.ToString(CultureInfo.InvariantCulture)
    End Function

#End Region

#End Region

End Class
