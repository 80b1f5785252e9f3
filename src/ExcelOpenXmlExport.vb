' Writes DataTable contents to .xlsx workbooks through the Open XML SDK, building the package,
' stylesheet and worksheets directly. Each public entry point prepares the output folder and
' deletes any existing file. It then builds the stylesheet before appending one worksheet per
' table, because cells refer to style indices that must already exist. Optional background colors
' are gathered in a first pass over the data, deduplicated by ARGB value, turned into fills and
' cell formats, and looked up again by ARGB while cells are written. Every data cell goes through
' one converter that maps .NET values to numbers, date serials or inline strings, and errors
' raised while writing are shown in a message box and returned as False.
Imports System.Collections.Generic
Imports System.Data
Imports System.Globalization
Imports System.IO
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Color = System.Drawing.Color

''' <summary>
''' Exportaci&#243;n minimal y segura a .xlsx con DocumentFormat.OpenXml.
''' </summary>
Public NotInheritable Class ExcelOpenXmlExport

    ''' <summary>
    ''' Private constructor: the class is only used through its Shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Estilos predefinidos usados por todas las hojas.</summary>
    Private Const EstiloHeader As UInteger = 1UI
    ''' <summary>
    ''' Indices 1 to 6 point into the first seven cell formats, which AñadirEstilos and
    ''' AñadirEstilosConBordeGrupo both create in the same order, so these constants are valid in
    ''' either stylesheet: 1 header, 2 date with format 164, 3 number with format 165, 4 block
    ''' title, 5 zone label, 6 total row.
    ''' </summary>
    Private Const EstiloFecha As UInteger = 2UI
    Private Const EstiloNumero As UInteger = 3UI
    Private Const EstiloTitulo As UInteger = 4UI
    Private Const EstiloZona As UInteger = 5UI
    Private Const EstiloTotal As UInteger = 6UI

    ''' <summary>
    ''' Exporta un DataTable a una &#250;nica hoja de .xlsx.
    ''' </summary>
    Public Shared Function ExportarDataTable(dt As DataTable, rutaSalida As String,
                                              Optional nombreHoja As String = "Hoja1") As Boolean
        ' A null table returns False without touching the disk; otherwise the single table becomes
        ' a one-entry sheet list and ExportarHojas does the rest, including validation of the
        ' path.
        If dt Is Nothing Then Return False
        Dim hojas As New List(Of KeyValuePair(Of String, DataTable)) From {
            New KeyValuePair(Of String, DataTable)(nombreHoja, dt)
        }
        Return ExportarHojas(hojas, rutaSalida)
    End Function

    ''' <summary>
    ''' Exporta un DataSet a un &#250;nico .xlsx con una hoja por DataTable
    ''' (TableName se usa como nombre de hoja).
    ''' </summary>
    Public Shared Function ExportarDataSet(ds As DataSet, rutaSalida As String) As Boolean
        ' A null or table-less set returns False before any file is created or deleted.
        If ds Is Nothing OrElse ds.Tables.Count = 0 Then Return False
        Dim hojas As New List(Of KeyValuePair(Of String, DataTable))()
        For Each dt As DataTable In ds.Tables
            If dt Is Nothing Then Continue For
            ' Unnamed tables are named from the count of sheets already collected: if the first
            ' table is named and the second is blank, the second becomes Hoja2. Final cleanup and
            ' truncation of names happens later in SanitizarNombreHoja.
            Dim nombre As String = If(String.IsNullOrWhiteSpace(dt.TableName),
                                      "Hoja" & (hojas.Count + 1).ToString(CultureInfo.InvariantCulture),
                                      dt.TableName)
            hojas.Add(New KeyValuePair(Of String, DataTable)(nombre, dt))
        Next
        Return ExportarHojas(hojas, rutaSalida)
    End Function

    ''' <summary>
    ''' Exporta un DataSet con fondo por valor en la columna indicada.
    ''' En cada fila, el resolver mapea el valor de <paramref name="nombreColumnaColor"/> a un Color
    ''' que se aplica como RELLENO SOLID a la celda de esa columna, en TODAS las hojas que la contengan.
    ''' </summary>
    Public Shared Function ExportarDataSetConFondoPorValorColumna(ds As DataSet, rutaSalida As String,
                                                                   nombreColumnaColor As String,
                                                                   resolverColor As Func(Of String, Color)) As Boolean
        ' Only the first form of coloring is used; the column-name and per-cell resolvers go
        ' through as Nothing, so only the guide column's own cells get a fill.
        Return ExportarDataSetConFondos(ds, rutaSalida, nombreColumnaColor, resolverColor, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Exporta un DataSet con TRES formas de aplicar fondo a datos. Si varias marcan color,
    ''' manda el resolver por celda, luego el del valor y por &#250;ltimo el del nombre de columna.
    ''' </summary>
    ''' <param name="nombreColumnaValor">Columna cuyo VALOR determina el color.</param>
    ''' <param name="resolverPorValor">Mapea el valor de la celda de
    '''     <paramref name="nombreColumnaValor"/> al Color de esa celda.</param>
    ''' <param name="resolverPorNombreColumna">Mapea el NOMBRE de cada columna al Color de toda su
    '''     COLUMNA (o Nothing).</param>
    ''' <param name="resolverPorCelda">Mapea (nombreColumna, valor) al Color de la CELDA concreta (o Nothing).</param>
    Public Shared Function ExportarDataSetConFondos(ds As DataSet, rutaSalida As String,
                                                    Optional nombreColumnaValor As String = Nothing,
                                                    Optional resolverPorValor As Func(Of String, Color) = Nothing,
                                                    Optional resolverPorNombreColumna As Func(Of String, Color?) = Nothing,
                                                    Optional resolverPorCelda As Func(Of String, Object, Color?) = Nothing) As Boolean
        ' Same validation and sheet naming as ExportarDataSet, but all three resolvers are
        ' forwarded so ExportarHojas can precollect their colors and AñadirHojaDataTable can apply
        ' them.
        If ds Is Nothing OrElse ds.Tables.Count = 0 Then Return False
        Dim hojas As New List(Of KeyValuePair(Of String, DataTable))()
        For Each dt As DataTable In ds.Tables
            If dt Is Nothing Then Continue For
            Dim nombre As String = If(String.IsNullOrWhiteSpace(dt.TableName),
                                      "Hoja" & (hojas.Count + 1).ToString(CultureInfo.InvariantCulture),
                                      dt.TableName)
            hojas.Add(New KeyValuePair(Of String, DataTable)(nombre, dt))
        Next
        Return ExportarHojas(hojas, rutaSalida,
                             nombreColumnaValor, resolverPorValor, resolverPorNombreColumna, resolverPorCelda)
    End Function

    ''' <summary>
    ''' Igual que <see cref="ExportarDataSet"/> pero con formato especial para la hoja de ratios:
    '''   &#8226; Columna END con fondo seg&#250;n su valor
    '''   &#8226; Columnas TOTAL..CUMPL agrupadas bajo su concepto, con el t&#237;tulo combinado encima del bloque
    '''   &#8226; Celda de "RESTAN" con el tono oscuro del tipo de uni&#243;n si el valor es mayor que 0
    ''' El resto de hojas se exportan con el formato por defecto.
    ''' </summary>
    Public Shared Function ExportarDataSetConRatiosAgrupados(ds As DataSet, rutaSalida As String,
                                                             nombreHojaRatios As String,
                                                             resolverColorEnd As Func(Of String, Color),
                                                             resolverColorTu As Func(Of String, Color),
                                                             resolverColorTuOscuro As Func(Of String, Color)) As Boolean
        ' This method manages the package itself, unlike the methods that go through
        ' ExportarHojas, because the ratios sheet needs the bordered styles from
        ' AñadirEstilosConBordeGrupo. Plain sheets in the same workbook still use indices 0 to 6,
        ' which are identical in both stylesheets.
        If ds Is Nothing OrElse ds.Tables.Count = 0 OrElse String.IsNullOrWhiteSpace(rutaSalida) Then Return False
        Try
            Dim carpeta As String = Path.GetDirectoryName(rutaSalida)
            ' GetDirectoryName gives an empty value for a bare file name, in which case no folder
            ' is created and the file goes to the current directory.
            If Not String.IsNullOrWhiteSpace(carpeta) AndAlso Not Directory.Exists(carpeta) Then
                Directory.CreateDirectory(carpeta)
            End If
            ' An existing file is deleted first because SpreadsheetDocument.Create starts a fresh
            ' package at that path; if Delete throws, for example on a locked file, the Catch
            ' below returns False.
            If File.Exists(rutaSalida) Then File.Delete(rutaSalida)

            ' 1) Recolectar colores distintos de las hojas de ratios (relleno + borde grupo por tipo de uni&#243;n).
            Dim colores As New List(Of Color)()
            ' vistos holds ARGB keys so that each color is appended to colores once, which keeps
            ' fills and style-map entries one-to-one with distinct colors.
            Dim vistos As New HashSet(Of Integer)()
            For Each dt As DataTable In ds.Tables
                ' Colors are only gathered from tables whose TableName equals nombreHojaRatios,
                ' ignoring case.
                If dt IsNot Nothing AndAlso String.Equals(dt.TableName, nombreHojaRatios, StringComparison.OrdinalIgnoreCase) Then
                    RecolectarColoresRatios(dt, resolverColorEnd, resolverColorTu, resolverColorTuOscuro, colores, vistos)
                End If
            Next

            Using doc As SpreadsheetDocument = SpreadsheetDocument.Create(rutaSalida, SpreadsheetDocumentType.Workbook)
                Dim wbPart As WorkbookPart = doc.AddWorkbookPart()
                wbPart.Workbook = New Workbook()
                ' This must run before any worksheet is written, because it creates the style
                ' indices that AñadirHojaRatiosAgrupada later looks up by ARGB.
                Dim estilos As EstilosRatiosWorkbook = AñadirEstilosConBordeGrupo(wbPart, colores)
                Dim sheets As Sheets = wbPart.Workbook.AppendChild(New Sheets())
                ' sheetId starts at 1 and rises only for non-null tables, so ids stay consecutive;
                ' it also supplies the fallback name Hoja<n> for blank table names.
                Dim sheetId As UInteger = 1UI
                For Each dt As DataTable In ds.Tables
                    If dt IsNot Nothing Then
                        Dim nombre As String = If(String.IsNullOrWhiteSpace(dt.TableName),
                                                  "Hoja" & sheetId.ToString(CultureInfo.InvariantCulture),
                                                  dt.TableName)
                        ' A table whose name matches gets the grouped two-row layout. The rest get
                        ' the plain layout, with the header on row 1 and no background coloring.
                        If String.Equals(nombre, nombreHojaRatios, StringComparison.OrdinalIgnoreCase) Then
                            AñadirHojaRatiosAgrupada(wbPart, sheets, sheetId, nombre, dt, estilos,
                                                     resolverColorEnd, resolverColorTu, resolverColorTuOscuro)
                        Else
                            AñadirHojaDataTable(wbPart, sheets, sheetId, nombre, dt, 1UI)
                        End If
                        sheetId += 1UI
                    End If
                Next
                ' Saving the workbook part writes the Sheets list that the helper methods have
                ' filled in; the Using block then closes the package.
                wbPart.Workbook.Save()
            End Using
            Return True
        Catch ex As Exception
            ' The error is shown to the user and swallowed, so callers only see False.
            MessageBox.Show("Error al exportar a Excel (OpenXML): " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Describes one block of five ratio columns that share a concept. ColInicioDt is the DataTable
    ''' index of the block's TOTAL column. ExcelColInicio is the 1-based worksheet column where the
    ''' block starts: ParsearGruposRatio leaves it at 0 and AñadirHojaRatiosAgrupada fills it in.
    ''' </summary>
    Private NotInheritable Class GrupoRatioExcel
        Public Concepto As String
        Public TipoUnion As String
        Public ColInicioDt As Integer
        Public ExcelColInicio As Integer
    End Class

    ''' <summary>
    ''' Exportaci&#243;n de Producci&#243;n total: Detalle + Resumen + Desglose + No importables.
    ''' </summary>
    Public Shared Function ExportarProduccionTotal(dtDetalle As DataTable,
                                                   resumenPorZona As List(Of KeyValuePair(Of String, DataTable)),
                                                   desgloseBt2PorZona As List(Of KeyValuePair(Of String, DataTable)),
                                                   dtNoImportables As DataTable,
                                                   resumenNoImportablesPorZona As List(Of KeyValuePair(Of String, DataTable)),
                                                   rutaSalida As String) As Boolean
        ' Only the path is validated. Each table or list argument may be Nothing, and the matching
        ' sheet is then written empty or skipped.
        If String.IsNullOrWhiteSpace(rutaSalida) Then Return False
        Try
            Dim carpeta As String = Path.GetDirectoryName(rutaSalida)
            If Not String.IsNullOrWhiteSpace(carpeta) AndAlso Not Directory.Exists(carpeta) Then
                Directory.CreateDirectory(carpeta)
            End If
            If File.Exists(rutaSalida) Then File.Delete(rutaSalida)

            Using doc As SpreadsheetDocument = SpreadsheetDocument.Create(rutaSalida, SpreadsheetDocumentType.Workbook)
                Dim wbPart As WorkbookPart = doc.AddWorkbookPart()
                wbPart.Workbook = New Workbook()
                ' Passing Nothing builds only the seven base cell formats, so this workbook has no
                ' per-value fills and the returned map is not needed.
                AñadirEstilos(wbPart, Nothing)
                Dim sheets As Sheets = wbPart.Workbook.AppendChild(New Sheets())
                Dim sheetId As UInteger = 1UI

                ' A missing table becomes an empty DataTable, which yields a sheet with no
                ' columns, no rows and no autofilter.
                AñadirHojaDataTable(wbPart, sheets, sheetId, "Detalle", If(dtDetalle, New DataTable()), 1UI)
                sheetId += 1UI

                ' Both summaries go on one sheet, the second query first, each under its own title
                ' row.
                AñadirHojaResumenProduccion(wbPart, sheets, sheetId, "Resumen",
                                            "Producción total (consulta 2)", resumenPorZona,
                                            "Pendiente LorneRel · no importables (consulta 1)", resumenNoImportablesPorZona)
                sheetId += 1UI

                ' Desglose is the only optional sheet. When it is skipped, the next sheet takes
                ' its id, so the ids stay consecutive: Detalle 1, Resumen 2, No importables 3.
                If desgloseBt2PorZona IsNot Nothing AndAlso desgloseBt2PorZona.Count > 0 Then
                    AñadirHojaDesgloseProduccion(wbPart, sheets, sheetId, "Desglose", desgloseBt2PorZona)
                    sheetId += 1UI
                End If

                AñadirHojaDataTable(wbPart, sheets, sheetId, "No importables",
                                    If(dtNoImportables, New DataTable()), 1UI)

                wbPart.Workbook.Save()
            End Using
            Return True
        Catch ex As Exception
            MessageBox.Show("Error al exportar a Excel (OpenXML): " & ex.Message)
            Return False
        End Try
    End Function

#Region "Núcleo de exportación"

    ''' <param name="nombreColumnaColor">
    ''' Si se indica, en cada fila la celda de ESA columna se colorea seg&#250;n su valor (un relleno
    ''' por valor distinto devuelto por <paramref name="resolverColor"/>).
    ''' </param>
    ''' <param name="resolverColorNombreColumna">Colorea todas las celdas de una columna (por su
    ''' nombre) sea cual sea su valor.</param>
    ''' <param name="resolverPorCelda">Colorea celdas concretas: se le pasa el nombre de columna y
    ''' el valor de la celda (para dar tonos por valor) y puede devolver Nothing para no colorear.</param>
    Private Shared Function ExportarHojas(hojas As List(Of KeyValuePair(Of String, DataTable)),
                                          rutaSalida As String,
                                          Optional nombreColumnaColor As String = Nothing,
                                          Optional resolverColor As Func(Of String, Color) = Nothing,
                                          Optional resolverColorNombreColumna As Func(Of String, Color?) = Nothing,
                                          Optional resolverPorCelda As Func(Of String, Object, Color?) = Nothing) As Boolean
        ' Common path for ExportarDataTable, ExportarDataSet and the colored DataSet variants. An
        ' empty sheet list or a blank path is rejected before the file system is touched.
        If hojas Is Nothing OrElse hojas.Count = 0 OrElse String.IsNullOrWhiteSpace(rutaSalida) Then Return False
        Try
            Dim carpeta As String = Path.GetDirectoryName(rutaSalida)
            If Not String.IsNullOrWhiteSpace(carpeta) AndAlso Not Directory.Exists(carpeta) Then
                Directory.CreateDirectory(carpeta)
            End If
            If File.Exists(rutaSalida) Then File.Delete(rutaSalida)

            ' Colores de fondo que se van a necesitar (uno por valor distinto).
            Dim coloresFondo As List(Of Color) = RecolectarColoresColumna(hojas, nombreColumnaColor, resolverColor,
                                                                          resolverColorNombreColumna, resolverPorCelda)

            Using doc As SpreadsheetDocument = SpreadsheetDocument.Create(rutaSalida, SpreadsheetDocumentType.Workbook)
                Dim wbPart As WorkbookPart = doc.AddWorkbookPart()
                wbPart.Workbook = New Workbook()
                ' The returned map goes from Color.ToArgb() to a cell format index. An empty color
                ' list gives an empty map, and every lookup then leaves cells at style 0.
                Dim mapaEstiloFondo As Dictionary(Of Integer, UInteger) = AñadirEstilos(wbPart, coloresFondo)
                Dim sheets As Sheets = wbPart.Workbook.AppendChild(New Sheets())

                Dim sheetId As UInteger = 1UI
                For Each kvp As KeyValuePair(Of String, DataTable) In hojas
                    ' Every sheet starts its header at row 1 and receives the same resolvers and
                    ' map, so a color resolved on any sheet maps to the same style on all of them.
                    AñadirHojaDataTable(wbPart, sheets, sheetId, kvp.Key, If(kvp.Value, New DataTable()),
                                        1UI, nombreColumnaColor, resolverColor, mapaEstiloFondo,
                                        resolverColorNombreColumna, resolverPorCelda)
                    sheetId += 1UI
                Next

                wbPart.Workbook.Save()
            End Using
            Return True
        Catch ex As Exception
            MessageBox.Show("Error al exportar a Excel (OpenXML): " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Junta los colores DISTINTOS que se van a aplicar de cualquiera de las 3 formas
    ''' (valor de la columna de color / nombre de columna / celda), para declarar cada estilo UNA vez.
    ''' </summary>
    Private Shared Function RecolectarColoresColumna(hojas As List(Of KeyValuePair(Of String, DataTable)),
                                                     nombreColumnaColor As String,
                                                     resolverColor As Func(Of String, Color),
                                                     Optional resolverColorNombreColumna As Func(Of String, Color?) = Nothing,
                                                     Optional resolverPorCelda As Func(Of String, Object, Color?) = Nothing) As List(Of Color)
        ' lista keeps first-seen order, and that order fixes the numbering in AñadirEstilos: the
        ' i-th color gets fill 5+i and style 7+i. vistos holds ARGB keys, so a color returned by
        ' several forms or rows is listed once.
        Dim lista As New List(Of Color)()
        Dim vistos As New HashSet(Of Integer)()
        If hojas Is Nothing Then Return lista

        ' Forma 1: por valor de una columna-guía.
        If Not String.IsNullOrWhiteSpace(nombreColumnaColor) AndAlso resolverColor IsNot Nothing Then
            For Each kvp In hojas
                Dim dt As DataTable = kvp.Value
                ' Tables without the guide column are skipped. Each value is converted with the
                ' invariant culture, and DBNull becomes an empty string, so the resolver receives
                ' a string for every row.
                If dt IsNot Nothing AndAlso dt.Columns.Contains(nombreColumnaColor) Then
                    For Each row As DataRow In dt.Rows
                        Dim valor As String = Convert.ToString(row(nombreColumnaColor), CultureInfo.InvariantCulture)
                        Dim c As Color = resolverColor(If(valor, ""))
                        ' Every row contributes a color here because resolverColor returns a
                        ' non-nullable Color, so whatever it returns for an ordinary value also
                        ' gets a fill.
                        If vistos.Add(c.ToArgb()) Then lista.Add(c)
                    Next
                End If
            Next
        End If

        ' Forma 2: por NOMBRE de columna (color fijo para toda la columna, aunque esté vacía).
        If resolverColorNombreColumna IsNot Nothing Then
            For Each kvp In hojas
                Dim dt As DataTable = kvp.Value
                If dt Is Nothing Then Continue For
                For Each col As DataColumn In dt.Columns
                    ' Called once per column of each table whether or not the table has rows, so a
                    ' column keeps its fill even when it is empty; Nothing means no color.
                    Dim cNombre? As Color = resolverColorNombreColumna(col.ColumnName)
                    If cNombre.HasValue Then
                        If vistos.Add(cNombre.Value.ToArgb()) Then lista.Add(cNombre.Value)
                    End If
                Next
            Next
        End If

        ' Forma 3: por CELDA (color según columna + valor).
        If resolverPorCelda IsNot Nothing Then
            For Each kvp In hojas
                Dim dt As DataTable = kvp.Value
                If dt Is Nothing Then Continue For
                For Each row As DataRow In dt.Rows
                    For Each col As DataColumn In dt.Columns
                        ' Called once per cell, so a table of 1,000 rows by 10 columns means
                        ' 10,000 calls here and as many again when the sheet is written. It
                        ' receives the raw cell object, which may be DBNull. It must give the same
                        ' color in both passes for the lookup in AñadirHojaDataTable to succeed.
                        Dim cCelda? As Color = resolverPorCelda(col.ColumnName, row(col))
                        If cCelda.HasValue Then
                            If vistos.Add(cCelda.Value.ToArgb()) Then lista.Add(cCelda.Value)
                        End If
                    Next
                Next
            Next
        End If

        Return lista
    End Function

    ''' <summary>
    ''' Style indices produced by AñadirEstilosConBordeGrupo for the ratios sheet. The three
    ''' dictionaries are keyed by Color.ToArgb(): Fill gives a plain fill, FillBorde the same fill
    ''' inside the medium frame, and FillBordeTitulo adds bold, centered, wrapped text. The three
    ''' UInteger fields hold the fixed header (7), the sub-header (8) and the framed plain data
    ''' format (9).
    ''' </summary>
    Private NotInheritable Class EstilosRatiosWorkbook
        Public Fill As Dictionary(Of Integer, UInteger)
        Public FillBorde As Dictionary(Of Integer, UInteger)
        Public FillBordeTitulo As Dictionary(Of Integer, UInteger)
        Public HeaderFijo As UInteger
        Public SubHeaderSinFill As UInteger
        Public DatoBorde As UInteger
    End Class

    ''' <summary>
    ''' Gathers every color the ratios sheet can request: the END color of each row, plus, for each
    ''' 'concept|metric' column, the union-type color and its dark variant when that resolver is
    ''' given. All colors go into the shared colores list through vistos, so a color repeated across
    ''' rows and columns produces one fill.
    ''' </summary>
    Private Shared Sub RecolectarColoresRatios(dt As DataTable,
                                               resolverColorEnd As Func(Of String, Color),
                                               resolverColorTu As Func(Of String, Color),
                                               resolverColorTuOscuro As Func(Of String, Color),
                                               colores As List(Of Color),
                                               vistos As HashSet(Of Integer))
        If dt Is Nothing OrElse colores Is Nothing OrElse vistos Is Nothing Then Return
        ' IndexOf returns -1 when there is no END column, in which case no END colors are gathered
        ' here.
        Dim idxEnd As Integer = dt.Columns.IndexOf("END")
        If idxEnd >= 0 AndAlso resolverColorEnd IsNot Nothing Then
            For Each row As DataRow In dt.Rows
                Dim valorEnd As String = Convert.ToString(row(idxEnd), CultureInfo.InvariantCulture)
                AñadirColorUnico(resolverColorEnd(If(valorEnd, "")), colores, vistos)
            Next
        End If
        If resolverColorTu IsNot Nothing Then
            ' This walks every column that has a concept, not only the complete blocks that
            ' ParsearGruposRatio accepts, so colors can be added for columns that end up outside
            ' any block.
            For Each col As DataColumn In dt.Columns
                Dim concepto As String = ConceptoDeColumnaRatio(col.ColumnName)
                If concepto.Length = 0 Then Continue For
                Dim tipoUnion As String = TipoUnionDeConcepto(concepto)
                AñadirColorUnico(resolverColorTu(tipoUnion), colores, vistos)
                If resolverColorTuOscuro IsNot Nothing Then
                    AñadirColorUnico(resolverColorTuOscuro(tipoUnion), colores, vistos)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' ToArgb is the identity of a color here: two Color values with equal ARGB, such as a named
    ''' color and one built from the same components, count as one entry.
    ''' </summary>
    Private Shared Sub AñadirColorUnico(c As Color, colores As List(Of Color), vistos As HashSet(Of Integer))
        Dim k As Integer = c.ToArgb()
        If vistos.Add(k) Then colores.Add(c)
    End Sub

    ''' <summary>
    ''' Returns the trimmed text before the first '|', or an empty string when there is no bar or
    ''' the bar is the first character: 'ABC 1 | TOTAL' gives 'ABC 1' and '|TOTAL' gives ''. An
    ''' empty result marks the column as outside any block.
    ''' </summary>
    Private Shared Function ConceptoDeColumnaRatio(nombreCol As String) As String
        If String.IsNullOrEmpty(nombreCol) Then Return ""
        Dim i As Integer = nombreCol.IndexOf("|"c)
        If i <= 0 Then Return ""
        Return nombreCol.Substring(0, i).Trim()
    End Function

    ''' <summary>
    ''' Returns the text after the first '|', trimmed and upper-cased, or empty when there is no bar
    ''' or it is the last character: 'ABC 1|req' gives 'REQ' and 'ABC 1|' gives ''.
    ''' </summary>
    Private Shared Function MetricaDeColumnaRatio(nombreCol As String) As String
        If String.IsNullOrEmpty(nombreCol) Then Return ""
        Dim i As Integer = nombreCol.IndexOf("|"c)
        If i < 0 OrElse i >= nombreCol.Length - 1 Then Return ""
        Return nombreCol.Substring(i + 1).Trim().ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Takes the first space-separated word of the concept in upper case: 'abc 1' gives 'ABC', and
    ''' a concept with no space comes back whole in upper case. This is the key passed to the color
    ''' resolvers, so concepts sharing a first word share colors.
    ''' </summary>
    Private Shared Function TipoUnionDeConcepto(concepto As String) As String
        Dim c As String = If(concepto, "").Trim()
        If c.Length = 0 Then Return ""
        Dim i As Integer = c.IndexOf(" "c)
        Return If(i <= 0, c.ToUpperInvariant(), c.Substring(0, i).ToUpperInvariant())
    End Function

    ''' <summary>
    ''' Builds the ratios stylesheet with the same fonts, base fills and first seven cell formats as
    ''' AñadirEstilos. On top of these come a second border (a medium line on four sides), three
    ''' fixed framed formats at 7, 8 and 9, and three formats per extra color. Every index handed
    ''' out is counted, so each Count attribute matches its children.
    ''' </summary>
    Private Shared Function AñadirEstilosConBordeGrupo(wbPart As WorkbookPart,
                                                       coloresExtra As List(Of Color)) As EstilosRatiosWorkbook
        Dim mapaDato As New Dictionary(Of Integer, UInteger)()
        Dim mapaDatoBorde As New Dictionary(Of Integer, UInteger)()
        Dim mapaTituloBorde As New Dictionary(Of Integer, UInteger)()
        Dim stylePart As WorkbookStylesPart = wbPart.AddNewPart(Of WorkbookStylesPart)()
        Dim stylesheet As New Stylesheet()

        ' Font 0 is regular 11pt, 1 is bold 11pt with an explicit color, 2 is bold 12pt with that
        ' color, and 3 is bold 11pt without one; CellFormat.FontId refers to these positions.
        stylesheet.Fonts = New Fonts(
            New Font(New FontSize() With {.Val = 11}, New FontName() With {.Val = "Calibri"}),
            New Font(New Bold(), New FontSize() With {.Val = 11},
                     New Spreadsheet.Color() With {.Rgb = "FFFFFFFF"}, New FontName() With {.Val = "Calibri"}),
            New Font(New Bold(), New FontSize() With {.Val = 12},
                     New Spreadsheet.Color() With {.Rgb = "FFFFFFFF"}, New FontName() With {.Val = "Calibri"}),
            New Font(New Bold(), New FontSize() With {.Val = 11}, New FontName() With {.Val = "Calibri"}))
        stylesheet.Fonts.Count = 4

        ' Fills 0 and 1 are the None and Gray125 entries that spreadsheet readers expect in those
        ' two slots. Fills 2 to 4 are the fixed solid fills used by the header, title and zone
        ' formats, and extra colors start at 5.
        stylesheet.Fills = New Fills(
            New Fill(New PatternFill() With {.PatternType = PatternValues.None}),
            New Fill(New PatternFill() With {.PatternType = PatternValues.Gray125}),
            New Fill(New PatternFill(New ForegroundColor() With {.Rgb = "FF4472C4"}) With {.PatternType = PatternValues.Solid}),
            New Fill(New PatternFill(New ForegroundColor() With {.Rgb = "FF2F5496"}) With {.PatternType = PatternValues.Solid}),
            New Fill(New PatternFill(New ForegroundColor() With {.Rgb = "FFD9E1F2"}) With {.PatternType = PatternValues.Solid}))
        Dim proximoFill As UInteger = 5UI
        If coloresExtra IsNot Nothing Then
            For Each c As Color In coloresExtra
                ' Alpha is always written as FF, so only R, G and B reach the file: a color with
                ' ARGB 128,10,20,30 is stored as FF0A141E, while its lookup key stays the full
                ' ToArgb value.
                Dim s As String = "FF" & c.R.ToString("X2") & c.G.ToString("X2") & c.B.ToString("X2")
                stylesheet.Fills.Append(New Fill(
                    New PatternFill(New ForegroundColor() With {.Rgb = s}) With {.PatternType = PatternValues.Solid}))
                proximoFill += 1UI
            Next
        End If
        ' proximoFill ends at 5 plus the number of extra colors, matching the number of Fill
        ' children.
        stylesheet.Fills.Count = proximoFill

        Dim bordeGrupo As New Border(
            New LeftBorder(New Spreadsheet.Color() With {.Rgb = "FF000000"}) With {.Style = BorderStyleValues.Medium},
            New RightBorder(New Spreadsheet.Color() With {.Rgb = "FF000000"}) With {.Style = BorderStyleValues.Medium},
            New TopBorder(New Spreadsheet.Color() With {.Rgb = "FF000000"}) With {.Style = BorderStyleValues.Medium},
            New BottomBorder(New Spreadsheet.Color() With {.Rgb = "FF000000"}) With {.Style = BorderStyleValues.Medium},
            New DiagonalBorder())
        ' Border 0 is empty and border 1 is the medium frame; BorderId = 1 in the formats below
        ' selects the frame.
        stylesheet.Borders = New Borders(New Border(), bordeGrupo)
        stylesheet.Borders.Count = 2

        ' Custom number format ids start at 164 because lower ids are reserved for built-in
        ' formats; 164 is day/month/year and 165 shows two decimals.
        stylesheet.NumberingFormats = New NumberingFormats(
            New NumberingFormat() With {.NumberFormatId = 164UI, .FormatCode = "dd/mm/yyyy"},
            New NumberingFormat() With {.NumberFormatId = 165UI, .FormatCode = "0.00"})
        stylesheet.NumberingFormats.Count = 2

        ' These seven formats must stay in this order, because the EstiloHeader..EstiloTotal
        ' constants and the plain sheets written into this workbook refer to them by position.
        stylesheet.CellFormats = New CellFormats(
            New CellFormat() With {.FontId = 0UI, .FillId = 0UI, .BorderId = 0UI},
            New CellFormat() With {.FontId = 1UI, .FillId = 2UI, .BorderId = 0UI, .ApplyFont = True, .ApplyFill = True},
            New CellFormat() With {.FontId = 0UI, .FillId = 0UI, .BorderId = 0UI, .NumberFormatId = 164UI, .ApplyNumberFormat = True},
            New CellFormat() With {.FontId = 0UI, .FillId = 0UI, .BorderId = 0UI, .NumberFormatId = 165UI, .ApplyNumberFormat = True},
            New CellFormat() With {.FontId = 2UI, .FillId = 3UI, .BorderId = 0UI, .ApplyFont = True, .ApplyFill = True},
            New CellFormat() With {.FontId = 1UI, .FillId = 3UI, .BorderId = 0UI, .ApplyFont = True, .ApplyFill = True},
            New CellFormat() With {.FontId = 3UI, .FillId = 4UI, .BorderId = 0UI, .ApplyFont = True, .ApplyFill = True})
        ' headerFijo, subHeaderSinFill and datoBorde get 7, 8 and 9. Each Append is paired with
        ' one increment, so proximoStyle always equals the number of formats written.
        Dim proximoStyle As UInteger = 7UI
        Dim headerFijo As UInteger = proximoStyle
        stylesheet.CellFormats.Append(New CellFormat() With {
            .FontId = 1UI, .FillId = 2UI, .BorderId = 1UI,
            .ApplyFont = True, .ApplyFill = True, .ApplyBorder = True, .ApplyAlignment = True, .Alignment = AlignCentroCelda()})
        proximoStyle += 1UI
        Dim subHeaderSinFill As UInteger = proximoStyle
        stylesheet.CellFormats.Append(New CellFormat() With {
            .FontId = 3UI, .FillId = 4UI, .BorderId = 1UI,
            .ApplyFont = True, .ApplyFill = True, .ApplyBorder = True, .ApplyAlignment = True, .Alignment = AlignCentroCelda()})
        proximoStyle += 1UI
        Dim datoBorde As UInteger = proximoStyle
        stylesheet.CellFormats.Append(New CellFormat() With {.FontId = 0UI, .FillId = 0UI, .BorderId = 1UI, .ApplyBorder = True})
        proximoStyle += 1UI
        If coloresExtra IsNot Nothing Then
            ' Fill ids start again at 5 and advance with i, which relies on the fills above having
            ' been appended from the same list in the same order.
            Dim proximoFillIdx As UInteger = 5UI
            For i As Integer = 0 To coloresExtra.Count - 1
                Dim fillId As UInteger = proximoFillIdx + CType(i, UInteger)
                Dim c As Color = coloresExtra(i)
                Dim key As Integer = c.ToArgb()

                ' Each color gets three formats in a fixed order: plain fill (END cells), fill
                ' plus frame (block data) and bold centered fill plus frame (block titles). With
                ' two extra colors they occupy 10 to 15, and Count becomes 16.
                stylesheet.CellFormats.Append(New CellFormat() With {.FontId = 0UI, .FillId = fillId, .BorderId = 0UI, .ApplyFill = True})
                mapaDato(key) = proximoStyle
                proximoStyle += 1UI

                stylesheet.CellFormats.Append(New CellFormat() With {.FontId = 0UI, .FillId = fillId, .BorderId = 1UI, .ApplyFill = True, .ApplyBorder = True})
                mapaDatoBorde(key) = proximoStyle
                proximoStyle += 1UI

                stylesheet.CellFormats.Append(New CellFormat() With {.FontId = 3UI, .FillId = fillId, .BorderId = 1UI, .ApplyFont = True, .ApplyFill = True, .ApplyBorder = True, .ApplyAlignment = True, .Alignment = AlignCentroCelda()})
                mapaTituloBorde(key) = proximoStyle
                proximoStyle += 1UI
            Next
        End If
        stylesheet.CellFormats.Count = proximoStyle
        stylePart.Stylesheet = stylesheet
        stylePart.Stylesheet.Save()

        Dim estilos As New EstilosRatiosWorkbook()
        estilos.Fill = mapaDato
        estilos.FillBorde = mapaDatoBorde
        estilos.FillBordeTitulo = mapaTituloBorde
        estilos.HeaderFijo = headerFijo
        estilos.SubHeaderSinFill = subHeaderSinFill
        estilos.DatoBorde = datoBorde
        Return estilos
    End Function

    ''' <summary>
    ''' Scans from column 4 onward, since 0 to 3 are the fixed columns, for five consecutive columns
    ''' with the same concept and the metrics TOTAL, REQ, END, RESTAN, CUMPL in that order. A match
    ''' is recorded and skipped as a whole, and any mismatch advances one column, so stray columns
    ''' between blocks are ignored. With 14 columns laid out as 4 fixed columns plus two complete
    ''' blocks, the groups start at 4 and 9.
    ''' </summary>
    Private Shared Function ParsearGruposRatio(dt As DataTable) As List(Of GrupoRatioExcel)
        Dim grupos As New List(Of GrupoRatioExcel)()
        ' A table with four or fewer columns has no room for a block, so the list is empty.
        If dt Is Nothing OrElse dt.Columns.Count <= 4 Then Return grupos
        Dim sufijos() As String = {"TOTAL", "REQ", "END", "RESTAN", "CUMPL"}
        Dim i As Integer = 4
        ' The bound keeps i + 4 within the columns: with 14 columns, i can go up to 9.
        While i <= dt.Columns.Count - 5
            Dim concepto As String = ConceptoDeColumnaRatio(dt.Columns(i).ColumnName)
            If concepto.Length = 0 Then
                i += 1
                Continue While
            End If
            Dim ok As Boolean = True
            For k As Integer = 0 To 4
                Dim nombreK As String = dt.Columns(i + k).ColumnName
                ' Concept and metric are both compared ignoring case, so the five columns need not
                ' share the same capitalisation.
                If Not String.Equals(ConceptoDeColumnaRatio(nombreK), concepto, StringComparison.OrdinalIgnoreCase) OrElse
                   Not String.Equals(MetricaDeColumnaRatio(nombreK), sufijos(k), StringComparison.OrdinalIgnoreCase) Then
                    ok = False
                    Exit For
                End If
            Next
            If Not ok Then
                i += 1
                Continue While
            End If
            grupos.Add(New GrupoRatioExcel() With {
                .Concepto = concepto,
                .TipoUnion = TipoUnionDeConcepto(concepto),
                .ColInicioDt = i,
                .ExcelColInicio = 0
            })
            i += 5
        End While
        Return grupos
    End Function

    ''' <summary>
    ''' Writes the ratios sheet with a two-row header. Each fixed column spans rows 1 and 2; each
    ''' block shows its concept merged across row 1 and its five metric labels in row 2; data starts
    ''' on row 3. Blocks are separated by a narrow empty column, so DataTable and worksheet column
    ''' indices differ, and they are kept apart through ColInicioDt and ExcelColInicio.
    ''' </summary>
    Private Shared Sub AñadirHojaRatiosAgrupada(wbPart As WorkbookPart,
                                                sheets As Sheets,
                                                sheetId As UInteger,
                                                nombreHoja As String,
                                                dt As DataTable,
                                                estilos As EstilosRatiosWorkbook,
                                                resolverColorEnd As Func(Of String, Color),
                                                resolverColorTu As Func(Of String, Color),
                                                resolverColorTuOscuro As Func(Of String, Color))
        Dim wsPart As WorksheetPart = wbPart.AddNewPart(Of WorksheetPart)()
        Dim sheetData As New SheetData()
        Dim merges As New MergeCells()

        Dim grupos As List(Of GrupoRatioExcel) = ParsearGruposRatio(dt)
        Dim numRows As Integer = If(dt Is Nothing, 0, dt.Rows.Count)
        Dim datoInicioFijo As Integer = 4
        ' Worksheet columns are 1-based: block 0 starts at 5, and each later block leaves one free
        ' column before it. For two blocks the starts are 5 and 11, column 10 stays empty, and
        ' datoGroupExcel ends at 16.
        Dim datoGroupExcel As Integer = datoInicioFijo + 1
        For k As Integer = 0 To grupos.Count - 1
            If k > 0 Then datoGroupExcel += 1
            grupos(k).ExcelColInicio = datoGroupExcel
            datoGroupExcel += 5
        Next
        ' This is the last used worksheet column: 15 in the two-block case, and 4 when there are
        ' no blocks, since datoGroupExcel then stays at 5.
        Dim numColsMax As Integer = System.Math.Max(datoInicioFijo, datoGroupExcel - 1)

        Dim filaConcepto As New Row() With {.RowIndex = 1UI}
        Dim filaMetricas As New Row() With {.RowIndex = 2UI}

        Dim nombresFijos() As String = {"WELDER", "NOMBRE SOLDADOR", "ESPECIFICACION", "END"}
        ' Header text comes from the table's own first four column names, with the fixed list used
        ' only when the table has fewer columns. Each fixed header is merged vertically over rows
        ' 1 and 2.
        For col As Integer = 0 To datoInicioFijo - 1
            Dim excelCol As Integer = col + 1
            Dim texto As String = nombresFijos(col)
            If dt IsNot Nothing AndAlso col < dt.Columns.Count Then texto = dt.Columns(col).ColumnName
            filaConcepto.Append(CeldaTexto(texto, estilos.HeaderFijo, RefCelda(excelCol, 1)))
            filaMetricas.Append(CeldaTexto("", estilos.HeaderFijo, RefCelda(excelCol, 2)))
            merges.Append(New MergeCell() With {.Reference = RefCelda(excelCol, 1) & ":" & RefCelda(excelCol, 2)})
        Next

        Dim tituloMetricas() As String = {"TOTAL", "REQ", "END", "RESTAN", "CUMPL"}
        For Each g As GrupoRatioExcel In grupos
            Dim styleTitulo As UInteger = estilos.SubHeaderSinFill
            ' The title falls back to the unfilled sub-header style when there is no resolver or
            ' the union color has no entry in FillBordeTitulo.
            If resolverColorTu IsNot Nothing AndAlso estilos.FillBordeTitulo IsNot Nothing Then
                Dim clr As Color = resolverColorTu(g.TipoUnion)
                Dim sidT As UInteger = 0UI
                If estilos.FillBordeTitulo.TryGetValue(clr.ToArgb(), sidT) Then styleTitulo = sidT
            End If
            ' All five cells in row 1 carry the title style, not only the first, so the fill and
            ' frame are present on every cell of the merged range.
            For cK As Integer = 0 To 4
                Dim excelCol As Integer = g.ExcelColInicio + cK
                If cK = 0 Then
                    filaConcepto.Append(CeldaTexto(g.Concepto, styleTitulo, RefCelda(excelCol, 1)))
                Else
                    filaConcepto.Append(CeldaTexto("", styleTitulo, RefCelda(excelCol, 1)))
                End If
                ' Metric labels come from tituloMetricas rather than from the DataTable names, so
                ' row 2 always reads TOTAL, REQ, END, RESTAN, CUMPL whatever the source spelling.
                filaMetricas.Append(CeldaTexto(tituloMetricas(cK), styleTitulo, RefCelda(excelCol, 2)))
            Next
            ' For example, a block starting at column 5 merges E1:I1.
            merges.Append(New MergeCell() With {.Reference = RefCelda(g.ExcelColInicio, 1) & ":" & RefCelda(g.ExcelColInicio + 4, 1)})
        Next

        sheetData.Append(filaConcepto)
        sheetData.Append(filaMetricas)

        ' colEnd is the position of the column named END; a fixed cell is colored by value only
        ' when that position falls within the first four columns. Block columns named
        ' 'concept|END' have a different name and are not affected.
        Dim colEnd As Integer = If(dt Is Nothing, -1, dt.Columns.IndexOf("END"))
        For r As Integer = 0 To numRows - 1
            Dim excelRowIdx As Integer = 3 + r
            Dim fd As New Row() With {.RowIndex = CType(excelRowIdx, UInteger)}
            Dim row As DataRow = dt.Rows(r)

            For cF As Integer = 0 To datoInicioFijo - 1
                Dim styleCell As UInteger = 0UI
                ' TryGetValue leaves styleCell at 0 when the color is missing, and 0 lets
                ' CeldaDesdeValor pick a style from the column.
                If cF = colEnd AndAlso resolverColorEnd IsNot Nothing AndAlso estilos.Fill IsNot Nothing Then
                    Dim val As String = Convert.ToString(row(cF), CultureInfo.InvariantCulture)
                    Dim c As Color = resolverColorEnd(If(val, ""))
                    estilos.Fill.TryGetValue(c.ToArgb(), styleCell)
                End If
                fd.Append(CeldaDesdeValor(row(cF), dt.Columns(cF), RefCelda(cF + 1, excelRowIdx), styleCell))
            Next

            For Each g As GrupoRatioExcel In grupos
                ' Every cell of a block gets the block's framed fill, or the plain framed format
                ' when its color is unknown, so each block is outlined cell by cell.
                Dim styleBloque As UInteger = estilos.DatoBorde
                If resolverColorTu IsNot Nothing AndAlso estilos.FillBorde IsNot Nothing Then
                    Dim clr As Color = resolverColorTu(g.TipoUnion)
                    Dim sidFB As UInteger = 0UI
                    If estilos.FillBorde.TryGetValue(clr.ToArgb(), sidFB) Then styleBloque = sidFB
                End If
                For cK As Integer = 0 To 4
                    Dim iDt As Integer = g.ColInicioDt + cK
                    Dim excelCol As Integer = g.ExcelColInicio + cK

                    Dim styleCellRatio As UInteger = styleBloque
                    ' Only the RESTAN cell can switch to the dark tone, and only when its value
                    ' parses as an integer greater than 0; text, decimals such as '2.5', DBNull
                    ' and 0 keep the block style. The dark tone is looked up in FillBorde, so the
                    ' cell keeps its frame.
                    If String.Equals(tituloMetricas(cK), "RESTAN", StringComparison.OrdinalIgnoreCase) _
                       AndAlso resolverColorTuOscuro IsNot Nothing AndAlso estilos.FillBorde IsNot Nothing Then
                        Dim rVal As Integer = 0
                        Integer.TryParse(Convert.ToString(row(iDt), CultureInfo.InvariantCulture),
                                         NumberStyles.Integer, CultureInfo.InvariantCulture, rVal)
                        If rVal > 0 Then
                            Dim colorOscuro As Color = resolverColorTuOscuro(g.TipoUnion)
                            Dim sidOscuro As UInteger = 0UI
                            If estilos.FillBorde.TryGetValue(colorOscuro.ToArgb(), sidOscuro) Then
                                styleCellRatio = sidOscuro
                            End If
                        End If
                    End If

                    ' row(iDt) reads the DataTable column, while excelCol places the cell after
                    ' the spacer; using one index for both would shift every block after the first
                    ' by one column.
                    fd.Append(CeldaDesdeValor(row(iDt), dt.Columns(iDt), RefCelda(excelCol, excelRowIdx), styleCellRatio))
                Next
            Next
            sheetData.Append(fd)
        Next

        Dim worksheet As New Worksheet()
        Dim cols As New Columns()
        Dim maxXL As Integer = numColsMax
        For cXL As Integer = 1 To maxXL
            ' Widths are fixed by position: 12, 22, 16 and 10 for the four fixed columns and 11
            ' for block columns. The column just before each block after the first is narrowed to
            ' 1.5 as a separator, which is column 10 when there are two blocks.
            Dim w As Double = 11
            If cXL = 1 Then w = 12
            If cXL = 2 Then w = 22
            If cXL = 3 Then w = 16
            If cXL = 4 Then w = 10
            Dim isBloqueBorderCol As Boolean = False
            For gi As Integer = 1 To grupos.Count - 1
                If cXL = grupos(gi).ExcelColInicio - 1 Then
                    isBloqueBorderCol = True
                    Exit For
                End If
            Next
            If isBloqueBorderCol Then w = 1.5
            cols.Append(New Column() With {.Min = CType(cXL, UInteger), .Max = CType(cXL, UInteger),
                                           .Width = w, .CustomWidth = True})
        Next
        ' Columns must come before SheetData, and AutoFilter and MergeCells after it, because the
        ' worksheet schema fixes the order of its elements.
        worksheet.Append(cols)

        worksheet.Append(sheetData)

        ' The filter range starts at row 2, the metric label row, and ends at the last data row:
        ' 10 data rows over 15 columns give A2:O12.
        If numColsMax > 0 AndAlso numRows > 0 Then
            Dim lastExcelFila As Integer = 3 + numRows - 1
            worksheet.Append(New AutoFilter() With {
                .Reference = "A" & (2).ToString(CultureInfo.InvariantCulture) & ":" &
                             RefColumna(numColsMax) & lastExcelFila.ToString(CultureInfo.InvariantCulture)})
        End If

        ' The four fixed header merges always exist, so this block always runs; Count mirrors the
        ' number of merge children.
        If merges.ChildElements.Count > 0 Then
            merges.Count = CType(merges.ChildElements.Count, UInteger)
            worksheet.Append(merges)
        End If

        wsPart.Worksheet = worksheet

        ' The sheet is registered under the relationship id of its part, with a cleaned-up name
        ' that falls back on sheetId.
        sheets.Append(New Sheet() With {
            .Id = wbPart.GetIdOfPart(wsPart),
            .SheetId = sheetId,
            .Name = SanitizarNombreHoja(nombreHoja, sheetId)
        })
    End Sub

    ''' <summary>
    ''' Writes one table as a plain sheet: the header at filaInicio, one row per DataRow below it, a
    ''' width per column from the header length, and an autofilter over the whole range. Background
    ''' styles come from mapaEstiloFondo, which has to be built from colors gathered with the same
    ''' resolvers. A color missing from the map leaves the cell on its lower-priority or default
    ''' style.
    ''' </summary>
    Private Shared Sub AñadirHojaDataTable(wbPart As WorkbookPart, sheets As Sheets, sheetId As UInteger,
                                           nombreHoja As String, dt As DataTable,
                                           filaInicio As UInteger,
                                           Optional nombreColumnaColor As String = Nothing,
                                           Optional resolverColor As Func(Of String, Color) = Nothing,
                                           Optional mapaEstiloFondo As Dictionary(Of Integer, UInteger) = Nothing,
                                           Optional resolverColorNombreColumna As Func(Of String, Color?) = Nothing,
                                           Optional resolverPorCelda As Func(Of String, Object, Color?) = Nothing)
        Dim wsPart As WorksheetPart = wbPart.AddNewPart(Of WorksheetPart)()
        Dim sheetData As New SheetData()
        Dim numCols As Integer = If(dt Is Nothing, 0, dt.Columns.Count)
        Dim numRows As Integer = If(dt Is Nothing, 0, dt.Rows.Count)

        ' Índice de la columna que determina el color (si aplica).
        Dim idxColColor As Integer = -1
        ' The guide column is used only when its name, resolver and map are all present. IndexOf
        ' returns -1 when this table lacks the column, which turns the feature off for this sheet.
        If dt IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(nombreColumnaColor) _
           AndAlso resolverColor IsNot Nothing AndAlso mapaEstiloFondo IsNot Nothing Then
            idxColColor = dt.Columns.IndexOf(nombreColumnaColor)
        End If

        ' Estilo de fondo fijo por NOMBRE de columna (toda la columna en ese color).
        Dim estiloFondoPorNombre() As UInteger = Nothing
        ' Each column's style is resolved once per sheet instead of per cell. 0 means no fill,
        ' which is unambiguous because extra-color styles start at 7.
        If numCols > 0 AndAlso resolverColorNombreColumna IsNot Nothing AndAlso mapaEstiloFondo IsNot Nothing Then
            ReDim estiloFondoPorNombre(numCols - 1)
            For c As Integer = 0 To numCols - 1
                Dim coloresC? As Color = resolverColorNombreColumna(dt.Columns(c).ColumnName)
                If coloresC.HasValue Then
                    Dim sid As UInteger = 0UI
                    If mapaEstiloFondo.TryGetValue(coloresC.Value.ToArgb(), sid) Then
                        estiloFondoPorNombre(c) = sid
                    End If
                End If
            Next
        End If

        ' Cabecera con negrita y fondo propio, o el fondo fijo de su columna.
        If numCols > 0 Then
            Dim fh As New Row() With {.RowIndex = filaInicio}
            For c As Integer = 0 To numCols - 1
                Dim sid As UInteger = EstiloHeader
                ' A column with a name-based fill also gets that plain fill on its header, in
                ' place of the header style.
                If estiloFondoPorNombre IsNot Nothing AndAlso estiloFondoPorNombre(c) > 0UI Then
                    sid = estiloFondoPorNombre(c)
                End If
                fh.Append(CeldaTexto(dt.Columns(c).ColumnName, sid, RefCelda(c + 1, CInt(filaInicio))))
            Next
            sheetData.Append(fh)

            For r As Integer = 0 To numRows - 1
                ' Data rows follow the header directly: with filaInicio 1, DataRow 0 goes to row
                ' 2.
                Dim excelRowIdx As UInteger = filaInicio + 1UI + CType(r, UInteger)
                Dim fd As New Row() With {.RowIndex = excelRowIdx}
                Dim row As DataRow = dt.Rows(r)

                ' Fondo según el valor de la columna-guía.
                Dim estiloFila As UInteger = 0UI
                ' estiloFila is resolved once per row but applied only to the guide column's own
                ' cell below.
                If idxColColor >= 0 Then
                    Dim valorColor As String = Convert.ToString(row(idxColColor), CultureInfo.InvariantCulture)
                    Dim c As Color = resolverColor(If(valorColor, ""))
                    mapaEstiloFondo.TryGetValue(c.ToArgb(), estiloFila)
                End If

                For c As Integer = 0 To numCols - 1
                    ' Prioridad: resolver por celda > fondo de la columna-guía > fondo por nombre de columna.
                    Dim sid As UInteger = 0UI
                    ' The guide value beats the column name, and the per-cell resolver then
                    ' overrides both whenever it returns a color present in the map. A style of 0
                    ' lets CeldaDesdeValor choose date or number formatting, while any fill style
                    ' is used as is, without a number format.
                    If estiloFila > 0UI AndAlso c = idxColColor Then
                        sid = estiloFila
                    ElseIf estiloFondoPorNombre IsNot Nothing AndAlso estiloFondoPorNombre(c) > 0UI Then
                        sid = estiloFondoPorNombre(c)
                    End If
                    ' Resolución por celda (tonos por valor, según columna y valor).
                    If resolverPorCelda IsNot Nothing AndAlso mapaEstiloFondo IsNot Nothing Then
                        Dim colorC? As Color = resolverPorCelda(dt.Columns(c).ColumnName, row(c))
                        If colorC.HasValue Then
                            Dim sidC As UInteger = 0UI
                            If mapaEstiloFondo.TryGetValue(colorC.Value.ToArgb(), sidC) Then sid = sidC
                        End If
                    End If
                    fd.Append(CeldaDesdeValor(row(c), dt.Columns(c), RefCelda(c + 1, CInt(excelRowIdx)), sid))
                Next
                sheetData.Append(fd)
            Next
        End If

        Dim worksheet As New Worksheet()
        If numCols > 0 Then
            Dim cols As New Columns()
            For c As Integer = 0 To numCols - 1
                ' Width is the header length plus 3, clamped to 10..36: 'Id' gives 10 and a
                ' 40-character name gives 36.
                Dim w As Double = System.Math.Min(36.0, System.Math.Max(10.0, dt.Columns(c).ColumnName.Length + 3.0))
                cols.Append(New Column() With {.Min = CType(c + 1, UInteger), .Max = CType(c + 1, UInteger),
                                               .Width = w, .CustomWidth = True})
            Next
            worksheet.Append(cols)
        End If
        worksheet.Append(sheetData)

        ' The autofilter covers the header and the data: 5 columns and 3 rows from row 1 give
        ' A1:E4. A table with no rows gets no filter.
        If numCols > 0 AndAlso numRows > 0 Then
            Dim lastColLetter As String = RefColumna(numCols)
            Dim lastRowIdx As Integer = CInt(filaInicio) + numRows
            worksheet.Append(New AutoFilter() With {
                .Reference = "A" & filaInicio.ToString(CultureInfo.InvariantCulture) & ":" &
                             lastColLetter & lastRowIdx.ToString(CultureInfo.InvariantCulture)
            })
        End If

        wsPart.Worksheet = worksheet

        sheets.Append(New Sheet() With {
            .Id = wbPart.GetIdOfPart(wsPart),
            .SheetId = sheetId,
            .Name = SanitizarNombreHoja(nombreHoja, sheetId)
        })
    End Sub

    ''' <summary>
    ''' Stacks two titled sections on one sheet. Each helper returns the next free row, and one
    ''' extra row separates the sections.
    ''' </summary>
    Private Shared Sub AñadirHojaResumenProduccion(wbPart As WorkbookPart, sheets As Sheets,
                                                   sheetId As UInteger, nombreHoja As String,
                                                   tituloBt2 As String,
                                                   resumenBt2 As List(Of KeyValuePair(Of String, DataTable)),
                                                   tituloBt1 As String,
                                                   resumenBt1 As List(Of KeyValuePair(Of String, DataTable)))
        Dim wsPart As WorksheetPart = wbPart.AddNewPart(Of WorksheetPart)()
        Dim sheetData As New SheetData()

        Dim fila As UInteger = 1UI
        fila = EscribirBloqueTitulo(sheetData, fila, tituloBt2, EstiloTitulo)
        fila = EscribirResumenZonas(sheetData, fila, resumenBt2)

        ' With an empty first section the second title still moves down: the first title is on row
        ' 1, fila comes back as 3, and this increment puts the second title on row 4.
        fila += 1UI
        fila = EscribirBloqueTitulo(sheetData, fila, tituloBt1, EstiloTitulo)
        fila = EscribirResumenZonas(sheetData, fila, resumenBt1)

        Dim worksheet As New Worksheet()
        Dim cols As New Columns()
        ' Only the first four columns are widened to 22; any columns beyond them keep the default
        ' width.
        For c As Integer = 1 To 4
            cols.Append(New Column() With {.Min = CType(c, UInteger), .Max = CType(c, UInteger),
                                           .Width = 22, .CustomWidth = True})
        Next
        worksheet.Append(cols)
        worksheet.Append(sheetData)

        wsPart.Worksheet = worksheet

        sheets.Append(New Sheet() With {
            .Id = wbPart.GetIdOfPart(wsPart),
            .SheetId = sheetId,
            .Name = SanitizarNombreHoja(nombreHoja, sheetId)
        })
    End Sub

    ''' <summary>
    ''' Writes one section per zone: a zone label row, a header row of visible columns, the data
    ''' rows and a blank row. A zone with no table or no rows is skipped entirely, including its
    ''' label.
    ''' </summary>
    Private Shared Sub AñadirHojaDesgloseProduccion(wbPart As WorkbookPart, sheets As Sheets,
                                                    sheetId As UInteger, nombreHoja As String,
                                                    desglose As List(Of KeyValuePair(Of String, DataTable)))
        Dim wsPart As WorksheetPart = wbPart.AddNewPart(Of WorksheetPart)()
        Dim sheetData As New SheetData()

        Dim fila As UInteger = 1UI
        fila = EscribirBloqueTitulo(sheetData, fila, "Desglose producción (consulta 2)", EstiloTitulo)

        If desglose IsNot Nothing Then
            For Each kvp As KeyValuePair(Of String, DataTable) In desglose
                If kvp.Value Is Nothing OrElse kvp.Value.Rows.Count = 0 Then Continue For

                Dim fzona As New Row() With {.RowIndex = fila}
                fzona.Append(CeldaTexto("Zona de trabajo: " & kvp.Key, EstiloZona,
                                        RefCelda(1, CInt(fila))))
                sheetData.Append(fzona)
                fila += 1UI

                Dim dt As DataTable = kvp.Value
                ' The helper column _nivel is left out of the header and the cells but is still
                ' read for row styling.
                Dim colsVisibles As List(Of DataColumn) = dt.Columns.Cast(Of DataColumn)().
                    Where(Function(c) c IsNot Nothing AndAlso Not String.Equals(c.ColumnName, "_nivel", StringComparison.OrdinalIgnoreCase)).
                    ToList()

                Dim fh As New Row() With {.RowIndex = fila}
                For hc As Integer = 0 To colsVisibles.Count - 1
                    fh.Append(CeldaTexto(colsVisibles(hc).ColumnName, EstiloHeader,
                                         RefCelda(hc + 1, CInt(fila))))
                Next
                sheetData.Append(fh)
                fila += 1UI

                For Each row As DataRow In dt.Rows
                    Dim nivel As Integer = 0
                    ' A row whose _nivel is -1 is a total. A missing column, DBNull or unparsable
                    ' text gives 0, and the row then uses per-column formatting.
                    If dt.Columns.Contains("_nivel") AndAlso Not row.IsNull("_nivel") Then
                        Integer.TryParse(Convert.ToString(row("_nivel"), CultureInfo.InvariantCulture),
                                         NumberStyles.Integer, CultureInfo.InvariantCulture, nivel)
                    End If
                    Dim styleFila As UInteger = If(nivel = -1, EstiloTotal, 0UI)
                    Dim fr As New Row() With {.RowIndex = fila}
                    For c As Integer = 0 To colsVisibles.Count - 1
                        ' A total row's style replaces the per-column date or number style for
                        ' every cell in that row.
                        Dim sid As UInteger = If(styleFila <= 0UI, EstiloPorColumna(colsVisibles(c)), styleFila)
                        fr.Append(CeldaDesdeValor(row(colsVisibles(c)), colsVisibles(c),
                                                  RefCelda(c + 1, CInt(fila)), sid))
                    Next
                    sheetData.Append(fr)
                    fila += 1UI
                Next

                fila += 1UI
            Next
        End If

        Dim worksheet As New Worksheet()
        Dim cols As New Columns()
        ' Only the first three columns are widened, to 28.
        For c As Integer = 1 To 3
            cols.Append(New Column() With {.Min = CType(c, UInteger), .Max = CType(c, UInteger),
                                           .Width = 28, .CustomWidth = True})
        Next
        worksheet.Append(cols)
        worksheet.Append(sheetData)

        wsPart.Worksheet = worksheet

        sheets.Append(New Sheet() With {
            .Id = wbPart.GetIdOfPart(wsPart),
            .SheetId = sheetId,
            .Name = SanitizarNombreHoja(nombreHoja, sheetId)
        })
    End Sub

    ''' <summary>
    ''' Writes a single title cell in column A with a fixed row height of 22 and returns fila + 2,
    ''' which leaves one empty row: for a title on row 1, the next content starts on row 3.
    ''' </summary>
    Private Shared Function EscribirBloqueTitulo(sheetData As SheetData, fila As UInteger,
                                                 titulo As String, estilo As UInteger) As UInteger
        Dim f As New Row() With {.RowIndex = fila, .Height = 22, .CustomHeight = True}
        f.Append(CeldaTexto(If(titulo, ""), estilo, RefCelda(1, CInt(fila))))
        sheetData.Append(f)
        Return fila + 2UI
    End Function

    ''' <summary>
    ''' For each zone with data, writes a label row, a header row and the data rows, then leaves one
    ''' blank row, and returns the next free row; a null list or empty zones leave fila unchanged. A
    ''' zone with 3 rows starting at row 3 uses rows 3 to 7, leaves row 8 blank and returns 9.
    ''' </summary>
    Private Shared Function EscribirResumenZonas(sheetData As SheetData, fila As UInteger,
                                                 resumen As List(Of KeyValuePair(Of String, DataTable))) As UInteger
        If resumen Is Nothing Then Return fila
        For Each kvp As KeyValuePair(Of String, DataTable) In resumen
            If kvp.Value Is Nothing OrElse kvp.Value.Rows.Count = 0 Then Continue For
            Dim fzona As New Row() With {.RowIndex = fila}
            fzona.Append(CeldaTexto("Zona de trabajo: " & kvp.Key, EstiloZona,
                                    RefCelda(1, CInt(fila))))
            sheetData.Append(fzona)
            fila += 1UI

            Dim dt As DataTable = kvp.Value
            Dim fh As New Row() With {.RowIndex = fila}
            For hc As Integer = 0 To dt.Columns.Count - 1
                fh.Append(CeldaTexto(dt.Columns(hc).ColumnName, EstiloHeader,
                                     RefCelda(hc + 1, CInt(fila))))
            Next
            sheetData.Append(fh)
            fila += 1UI

            For r As Integer = 0 To dt.Rows.Count - 1
                Dim row As DataRow = dt.Rows(r)
                Dim esTotal As Boolean = False
                ' A row counts as a total when its first column's text contains 'TOTAL' in any
                ' case, for example 'Total zona' or 'SUBTOTAL'; the whole row then uses
                ' EstiloTotal.
                If dt.Columns.Count > 0 AndAlso Not row.IsNull(0) Then
                    Dim primera As String = Convert.ToString(row(0), CultureInfo.InvariantCulture)
                    esTotal = (primera IsNot Nothing AndAlso primera.IndexOf("TOTAL",
                                   StringComparison.OrdinalIgnoreCase) >= 0)
                End If
                Dim fr As New Row() With {.RowIndex = fila}
                For c As Integer = 0 To dt.Columns.Count - 1
                    Dim sid As UInteger = If(esTotal, EstiloTotal, EstiloPorColumna(dt.Columns(c)))
                    fr.Append(CeldaDesdeValor(row(c), dt.Columns(c),
                                              RefCelda(c + 1, CInt(fila)), sid))
                Next
                sheetData.Append(fr)
                fila += 1UI
            Next

            fila += 1UI
        Next
        Return fila
    End Function

    ''' <summary>
    ''' Builds the stylesheet for plain exports: four fonts, five base fills plus one solid fill per
    ''' extra color, one empty border, two custom number formats and the seven base cell formats.
    ''' Each extra color i gets fill 5 + i and cell format 7 + i, and the returned map goes from its
    ''' ARGB to that format. With three colors the formats are 7, 8 and 9, and Count is 10.
    ''' </summary>
    Private Shared Function AñadirEstilos(wbPart As WorkbookPart,
                                          coloresExtra As List(Of Color)) As Dictionary(Of Integer, UInteger)
        Dim mapaColorEstilo As New Dictionary(Of Integer, UInteger)()
        Dim stylePart As WorkbookStylesPart = wbPart.AddNewPart(Of WorkbookStylesPart)()
        Dim stylesheet As New Stylesheet()

        stylesheet.Fonts = New Fonts(
            New Font(New FontSize() With {.Val = 11}, New FontName() With {.Val = "Calibri"}),
            New Font(New Bold(), New FontSize() With {.Val = 11},
                     New Spreadsheet.Color() With {.Rgb = "FFFFFFFF"}, New FontName() With {.Val = "Calibri"}),
            New Font(New Bold(), New FontSize() With {.Val = 12},
                     New Spreadsheet.Color() With {.Rgb = "FFFFFFFF"}, New FontName() With {.Val = "Calibri"}),
            New Font(New Bold(), New FontSize() With {.Val = 11}, New FontName() With {.Val = "Calibri"}))
        stylesheet.Fonts.Count = 4

        stylesheet.Fills = New Fills(
            New Fill(New PatternFill() With {.PatternType = PatternValues.None}),
            New Fill(New PatternFill() With {.PatternType = PatternValues.Gray125}),
            New Fill(New PatternFill(New ForegroundColor() With {.Rgb = "FF4472C4"}) With {.PatternType = PatternValues.Solid}),
            New Fill(New PatternFill(New ForegroundColor() With {.Rgb = "FF2F5496"}) With {.PatternType = PatternValues.Solid}),
            New Fill(New PatternFill(New ForegroundColor() With {.Rgb = "FFD9E1F2"}) With {.PatternType = PatternValues.Solid}))
        Dim proximoFill As UInteger = 5UI
        If coloresExtra IsNot Nothing Then
            For Each c As Color In coloresExtra
                Dim s As String = "FF" & c.R.ToString("X2") & c.G.ToString("X2") & c.B.ToString("X2")
                stylesheet.Fills.Append(New Fill(
                    New PatternFill(New ForegroundColor() With {.Rgb = s}) With {.PatternType = PatternValues.Solid}))
                proximoFill += 1UI
            Next
        End If
        stylesheet.Fills.Count = proximoFill

        ' Only the empty border exists in this stylesheet, so none of its formats draws a border.
        stylesheet.Borders = New Borders(New Border())
        stylesheet.Borders.Count = 1

        stylesheet.NumberingFormats = New NumberingFormats(
            New NumberingFormat() With {.NumberFormatId = 164UI, .FormatCode = "dd/mm/yyyy"},
            New NumberingFormat() With {.NumberFormatId = 165UI, .FormatCode = "0.00"})
        stylesheet.NumberingFormats.Count = 2

        stylesheet.CellFormats = New CellFormats(
            New CellFormat() With {.FontId = 0UI, .FillId = 0UI, .BorderId = 0UI},
            New CellFormat() With {.FontId = 1UI, .FillId = 2UI, .BorderId = 0UI, .ApplyFont = True, .ApplyFill = True},
            New CellFormat() With {.FontId = 0UI, .FillId = 0UI, .BorderId = 0UI, .NumberFormatId = 164UI, .ApplyNumberFormat = True},
            New CellFormat() With {.FontId = 0UI, .FillId = 0UI, .BorderId = 0UI, .NumberFormatId = 165UI, .ApplyNumberFormat = True},
            New CellFormat() With {.FontId = 2UI, .FillId = 3UI, .BorderId = 0UI, .ApplyFont = True, .ApplyFill = True},
            New CellFormat() With {.FontId = 1UI, .FillId = 3UI, .BorderId = 0UI, .ApplyFont = True, .ApplyFill = True},
            New CellFormat() With {.FontId = 3UI, .FillId = 4UI, .BorderId = 0UI, .ApplyFont = True, .ApplyFill = True})
        Dim proximoStyle As UInteger = 7UI
        If coloresExtra IsNot Nothing Then
            Dim proximoFillIdx As UInteger = 5UI
            For i As Integer = 0 To coloresExtra.Count - 1
                Dim fillId As UInteger = proximoFillIdx + CType(i, UInteger)
                stylesheet.CellFormats.Append(New CellFormat() With {
                    .FontId = 0UI, .FillId = fillId, .BorderId = 0UI, .ApplyFill = True})
                Dim c As Color = coloresExtra(i)
                mapaColorEstilo(c.ToArgb()) = proximoStyle
                proximoStyle += 1UI
            Next
        End If
        stylesheet.CellFormats.Count = proximoStyle
        stylePart.Stylesheet = stylesheet
        stylePart.Stylesheet.Save()

        Return mapaColorEstilo
    End Function

    ''' <summary>
    ''' Centered both ways with wrapping, so long concept titles in merged header cells break onto
    ''' several lines instead of spilling over.
    ''' </summary>
    Private Shared Function AlignCentroCelda() As Alignment
        Return New Alignment() With {
            .Horizontal = HorizontalAlignmentValues.Center,
            .Vertical = VerticalAlignmentValues.Center,
            .WrapText = True
        }
    End Function

    ''' <summary>
    ''' A date column takes precedence over a pulg/diam column; 0 means the default format.
    ''' </summary>
    Private Shared Function EstiloPorColumna(col As DataColumn) As UInteger
        If EsColumnaFecha(col) Then Return EstiloFecha
        If EsColumnaPulgODiam(col) Then Return EstiloNumero
        Return 0UI
    End Function

    ''' <summary>
    ''' Converts one DataRow value into a cell. A non-zero estiloForzado is used as is; otherwise
    ''' the style comes from the column, and the date and number branches substitute EstiloFecha or
    ''' EstiloNumero while the style is still 0. Dates before 1900 and invalid dates become empty
    ''' text cells.
    ''' </summary>
    Private Shared Function CeldaDesdeValor(valor As Object, col As DataColumn,
                                            Optional referencia As String = Nothing,
                                            Optional estiloForzado As UInteger = 0UI) As Cell
        ' Null and DBNull give an empty text cell that keeps the forced style, so a colored column
        ' has no gaps.
        If valor Is Nothing OrElse TypeOf valor Is DBNull Then
            Return CeldaTexto("", If(estiloForzado > 0UI, estiloForzado, 0UI), referencia)
        End If
        Dim style As UInteger = If(estiloForzado > 0UI, estiloForzado, EstiloPorColumna(col))

        If TypeOf valor Is DateTime Then
            Dim dt As DateTime = CDate(valor)
            ' Only the date part is kept and is stored as an OLE Automation serial; years before
            ' 1900 become empty text instead of a number.
            If dt.Year >= 1900 Then
                Return CeldaNumero(dt.Date.ToOADate(), If(style = 0UI, EstiloFecha, style), referencia)
            End If
            Return CeldaTexto("", style, referencia)
        End If

        If TypeOf valor Is Boolean Then
            ' Booleans are stored as the numbers 1 and 0, not as the spreadsheet boolean type.
            Return CeldaNumero(If(CBool(valor), 1.0, 0.0), style, referencia)
        End If

        If TypeOf valor Is Byte OrElse TypeOf valor Is SByte OrElse TypeOf valor Is Short OrElse
           TypeOf valor Is UShort OrElse TypeOf valor Is Integer OrElse TypeOf valor Is UInteger OrElse
           TypeOf valor Is Long OrElse TypeOf valor Is ULong OrElse TypeOf valor Is Decimal OrElse
           TypeOf valor Is Single OrElse TypeOf valor Is Double Then
            ' All numeric types go through Double. In a column whose name contains 'pulg' or
            ' 'diam', the 0.00 format is added when no style is set. In a date column, the style
            ' taken from EstiloPorColumna is already EstiloFecha.
            Return CeldaNumero(Convert.ToDouble(valor, CultureInfo.InvariantCulture),
                               If(style = 0UI AndAlso EsColumnaPulgODiam(col), EstiloNumero, style), referencia)
        End If

        Dim t As Type = valor.GetType()
        ' The MySqlDateTime type is recognised by its name and read through reflection, so no
        ' compile-time reference to its library is needed. An invalid value, a missing member or
        ' any reflection error gives an empty text cell.
        If String.Equals(t.Name, "MySqlDateTime", StringComparison.Ordinal) Then
            Try
                Dim pValido = t.GetProperty("IsValidDateTime")
                If pValido IsNot Nothing AndAlso Not CBool(pValido.GetValue(valor, Nothing)) Then
                    Return CeldaTexto("", style, referencia)
                End If
                Dim mGet = t.GetMethod("GetDateTime", Type.EmptyTypes)
                If mGet IsNot Nothing Then
                    Dim fechaObj As Object = mGet.Invoke(valor, Nothing)
                    If TypeOf fechaObj Is DateTime Then
                        Dim d As DateTime = CDate(fechaObj)
                        If d.Year >= 1900 Then
                            Return CeldaNumero(d.Date.ToOADate(), If(style = 0UI, EstiloFecha, style), referencia)
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
            Return CeldaTexto("", style, referencia)
        End If

        ' Any other value is turned into its current-culture string, and the column then decides
        ' whether date or number parsing is attempted.
        Dim s As String = If(Convert.ToString(valor, CultureInfo.CurrentCulture), "")
        If EsColumnaFecha(col) Then
            Dim sCand As String = s.Trim()
            ' Blank text and text starting with '0000' give an empty cell without any attempt to
            ' parse them.
            If sCand.Length = 0 OrElse sCand.StartsWith("0000", StringComparison.Ordinal) Then
                Return CeldaTexto("", style, referencia)
            End If
            Dim dFecha As DateTime
            ' The current culture is tried first and then the invariant one. Text that parses in
            ' neither, or that gives a year before 1900, is kept as the original text.
            If DateTime.TryParse(sCand, CultureInfo.CurrentCulture, DateTimeStyles.None, dFecha) OrElse
               DateTime.TryParse(sCand, CultureInfo.InvariantCulture, DateTimeStyles.None, dFecha) Then
                If dFecha.Year >= 1900 Then
                    Return CeldaNumero(dFecha.Date.ToOADate(), If(style = 0UI, EstiloFecha, style), referencia)
                End If
            End If
            Return CeldaTexto(s, style, referencia)
        End If

        Dim dNum As Double
        ' Commas become dots before an invariant parse, so '12,5' turns into 12.5 with the 0.00
        ' format; text that still fails stays text.
        If EsColumnaPulgODiam(col) AndAlso
           Double.TryParse(s.Trim().Replace(","c, "."c), NumberStyles.Any, CultureInfo.InvariantCulture, dNum) Then
            Return CeldaNumero(dNum, If(style = 0UI, EstiloNumero, style), referencia)
        End If

        Return CeldaTexto(s, style, referencia)
    End Function

    Private Shared Function CeldaTexto(valor As String, estilo As UInteger, Optional referencia As String = Nothing) As Cell
        ' Inline strings keep the text inside the cell itself, so no shared string table part is
        ' needed.
        Dim c As New Cell() With {.DataType = CellValues.InlineString, .StyleIndex = estilo}
        If Not String.IsNullOrEmpty(referencia) Then c.CellReference = referencia
        ' Preserve keeps leading and trailing spaces that spreadsheet readers would otherwise
        ' trim.
        c.InlineString = New InlineString(New Text(If(valor, "")) With {.Space = SpaceProcessingModeValues.Preserve})
        Return c
    End Function

    Private Shared Function CeldaNumero(valor As Double, estilo As UInteger, Optional referencia As String = Nothing) As Cell
        ' The value is written with the invariant culture, so the decimal separator is always a
        ' dot, as the file format requires.
        Dim c As New Cell() With {
            .DataType = CellValues.Number,
            .CellValue = New CellValue(valor.ToString(CultureInfo.InvariantCulture)),
            .StyleIndex = estilo
        }
        If Not String.IsNullOrEmpty(referencia) Then c.CellReference = referencia
        Return c
    End Function

    ''' <summary>
    ''' A column counts as a date column when its DataType is DateTime or its name contains 'fecha'
    ''' in any case.
    ''' </summary>
    Private Shared Function EsColumnaFecha(col As DataColumn) As Boolean
        If col Is Nothing Then Return False
        If col.DataType Is GetType(DateTime) OrElse col.DataType Is GetType(DateTime) Then Return True
        Return col.ColumnName.IndexOf("fecha", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Matches 'pulg' or 'diam' anywhere in the column name, ignoring case.
    ''' </summary>
    Private Shared Function EsColumnaPulgODiam(col As DataColumn) As Boolean
        If col Is Nothing OrElse String.IsNullOrEmpty(col.ColumnName) Then Return False
        Return col.ColumnName.IndexOf("pulg", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               col.ColumnName.IndexOf("diam", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Trims the name, replaces each of : \ / ? * [ ] with '_', cuts the result to 31 characters
    ''' and falls back to Hoja&lt;sheetId&gt; when it is blank; 'A/B: C' becomes 'A_B_ C'.
    ''' </summary>
    Private Shared Function SanitizarNombreHoja(nombre As String, sheetId As UInteger) As String
        Dim s As String = If(String.IsNullOrWhiteSpace(nombre),
                             "Hoja" & sheetId.ToString(CultureInfo.InvariantCulture),
                             nombre.Trim())
        For Each invalido As Char In ":\/?*[]"
            s = s.Replace(invalido, "_"c)
        Next
        ' 31 characters is the sheet name limit of spreadsheet applications.
        If s.Length > 31 Then s = s.Substring(0, 31)
        If s.Length = 0 Then s = "Hoja" & sheetId.ToString(CultureInfo.InvariantCulture)
        Return s
    End Function

    ''' <summary>
    ''' Converts a 1-based column number to letters in bijective base 26, where subtracting 1 before
    ''' each digit makes 26 give 'Z' and 27 give 'AA'. For 28: 27 mod 26 = 1 gives 'B', then 0 gives
    ''' 'A', so the result is 'AB'. Zero or a negative number gives an empty string.
    ''' </summary>
    Private Shared Function RefColumna(col1Based As Integer) As String
        Dim c As Integer = col1Based
        Dim letras As New System.Text.StringBuilder()
        While c > 0
            c -= 1
            letras.Insert(0, ChrW(65 + (c Mod 26)))
            c \= 26
        End While
        Return letras.ToString()
    End Function

    ''' <summary>
    ''' RefCelda(3, 12) gives 'C12'.
    ''' </summary>
    Private Shared Function RefCelda(col1Based As Integer, fila1Based As Integer) As String
        Return RefColumna(col1Based) & fila1Based.ToString(CultureInfo.InvariantCulture)
    End Function

#End Region

End Class
