' Fills Excel workbooks through COM automation and also passes other exports to
' ExcelOpenXmlExport. The test-protocol routine writes an embedded template to disk and opens it.
' It fills a header from the first circuit row and prints lines and DDCC codes over as many copies
' of the template sheet as needed. It then exports every sheet to one PDF. The area-summary
' routine builds a three-sheet workbook and saves it. The private helpers write merged title rows
' and per-zone tables, returning the next free row so callers can chain them down one sheet.
Imports System.Runtime.InteropServices
Imports System.IO
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel

Partial Public Class Formatos_Excel
    ' Formatos Genéricos

#Region "Excel con Interop"

    ''' <summary>
    ''' Returns a string in both outcomes: the PDF file name on success, or text starting with
    ''' "Error: " when anything inside the Try fails.
    ''' </summary>
    Public Function excel_protocolo_entrega_norravex(ByVal dt_datos_circuito As Data.DataTable, ByVal dt_datos_lineas_circuito As Data.DataTable, ByVal dt_datos_ddcc_circuito As Data.DataTable, ByVal cod_circuito As String) As String
        '------------------------------------------------------------------------

        'Declarar variables control excel
        Dim xlAplicacion As Excel.Application = Nothing
        Dim xlLibro As Workbook = Nothing
        Dim xlHoja As Worksheet = Nothing
        Dim mensaje_error As String = ""
        ' Used both to find the template's sheet and as the base name for the extra page copies,
        ' which get "_2", "_3" and so on appended.
        Dim nombre_hoja_original As String = "P. PRESIÓN -Pressure T."

        '------------------------------------------------------------------------

        'Declarar rutas archivos generales
        Dim ruta_plantilla As String = "C:\Solvirel_dodom\Control_Calidad\Circuitos\Protocolo_de_prueba_norravex.xls"
        ' The full path is built from cod_circuito, but only the file-name part is handed back to
        ' the caller.
        Dim ruta_destino_excel As String = "C:\Gestor_Documental\Descargas\" + "Protocolo_de_prueba_norravex" + "_" + cod_circuito + ".pdf"
        '------------------------------------------------------------------------

        'Escribir la plantilla desde los recursos en la ruta
        Dim plantilla_excel As Byte() = My.Resources.Protocolo_de_prueba_norravex
        ' Runs before the Try, so a failure writing the template throws out to the caller instead
        ' of coming back as "Error: " text. Each call overwrites the template on disk.
        System.IO.File.WriteAllBytes(ruta_plantilla, plantilla_excel)
        '------------------------------------------------------------------------

        Try
            'Creamos el libro de excel
            xlAplicacion = CreateObject("Excel.Application")
            xlLibro = xlAplicacion.Workbooks.Open(ruta_plantilla)

            'Cargamos la hoja del protocolo
            xlHoja = xlLibro.Sheets(nombre_hoja_original)

            'TABLA PRINCIPAL

            For Each fila_circuito In dt_datos_circuito.Rows

                ' Only the first circuit row is ever used: both paths at the end of this body
                ' leave the loop. With an empty table these header cells keep the template's
                ' contents.
                xlHoja.Cells(6, "C") = fila_circuito("cod_circuito")
                xlHoja.Cells(6, "O") = fila_circuito("cod_contrato")
                xlHoja.Cells(7, "C") = fila_circuito("sistema")
                xlHoja.Cells(7, "O") = fila_circuito("subsistema")
                xlHoja.Cells(8, "D") = "SOLVIREL"
                xlHoja.Cells(8, "O") = fila_circuito("area")
                ' Codes 1 and 3 both mark L25 and code 2 marks L27. Any other value, or DBNull,
                ' marks neither.
                If Not IsDBNull(fila_circuito("id_prueba")) Then
                    Select Case fila_circuito("id_prueba")
                        Case 1, 3
                            xlHoja.Cells(25, "L") = "X" 'Si
                        Case 2
                            xlHoja.Cells(27, "L") = "X" 'No
                    End Select
                End If

                ' Codes 1–3 put an X in E25, E27 or E26. Codes 4 and 5 write the fluid name into
                ' E28 instead. Other codes write nothing.
                If Not IsDBNull(fila_circuito("id_tipo_fluido_prueba_circuito")) Then
                    Select Case fila_circuito("id_tipo_fluido_prueba_circuito")
                        Case 1
                            xlHoja.Cells(25, "E") = "X" 'Agua
                        Case 2
                            xlHoja.Cells(27, "E") = "X" 'Aire
                        Case 3
                            xlHoja.Cells(26, "E") = "X" 'Otro Especificar
                        Case 4
                            xlHoja.Cells(28, "E") = "Nitrogeno" 'Otro Especificar
                        Case 5
                            xlHoja.Cells(28, "E") = "Elio" 'Otro Especificar
                    End Select
                End If

                ' A null test pressure only skips R25; the loop is left either way.
                If IsDBNull(fila_circuito("presion_prueba")) Then Exit For
                xlHoja.Cells(25, "R") = fila_circuito("presion_prueba")
                Exit For
            Next

            ' MAX ignores nulls and yields DBNull when there are no rows or all are null, and the
            ' cell is then blanked. For example, design pressures 10, 16 and null give 16.
            Dim valor_Dato As Object = dt_datos_lineas_circuito.Compute("MAX(presion_diseño)", "")

            If Not IsDBNull(valor_Dato) AndAlso IsNumeric(valor_Dato) Then
                xlHoja.Cells(24, "R") = valor_Dato
            Else
                xlHoja.Cells(24, "R") = ""
            End If


            ' Same rule for the highest design temperature, written into R26.
            valor_Dato = dt_datos_lineas_circuito.Compute("MAX(temp_diseño)", "")

            If Not IsDBNull(valor_Dato) AndAlso IsNumeric(valor_Dato) Then
                xlHoja.Cells(26, "R") = valor_Dato
            Else
                xlHoja.Cells(26, "R") = ""
            End If

            xlHoja.Cells(27, "R") = "1 Hora"


            '' Crear la lista de DataTable, cada uno con 12 filas máximo dt_datos_lineas_circuito
            Dim dataTableList As New List(Of Data.DataTable)
            ' Chunks hold HvoRemesaColsGrid + 1 rows. The Step equals that size, so chunks never
            ' overlap, and Math.Min cuts the last chunk short. An empty table gives no chunks.
            For i As Integer = 0 To dt_datos_lineas_circuito.Rows.Count - 1 Step HvoRemesaColsGrid + 1
                Dim chunk As Data.DataTable = dt_datos_lineas_circuito.Clone() ' Copia la estructura
                Dim startRow = i
                Dim endRow = Math.Min(i + HvoRemesaColsGrid, dt_datos_lineas_circuito.Rows.Count - 1)
                For j As Integer = startRow To endRow
                    chunk.ImportRow(dt_datos_lineas_circuito.Rows(j)) ' Importa las filas al chunk
                Next
                dataTableList.Add(chunk)
            Next

            '' Crear la lista de DataTable, cada uno con 8 filas máximo dt_datos_ddcc_circuito
            Dim dataTableList_ddcc As New List(Of Data.DataTable)
            ' For example, 20 DDCC rows give chunks of rows 0–7, 8–15 and 16–19.
            For i As Integer = 0 To dt_datos_ddcc_circuito.Rows.Count - 1 Step 8
                Dim chunk As Data.DataTable = dt_datos_ddcc_circuito.Clone() ' Copia la estructura
                Dim startRow = i
                Dim endRow = Math.Min(i + 7, dt_datos_ddcc_circuito.Rows.Count - 1)
                For j As Integer = startRow To endRow
                    chunk.ImportRow(dt_datos_ddcc_circuito.Rows(j)) ' Importa las filas al chunk
                Next
                dataTableList_ddcc.Add(chunk)
            Next


            ' Each sheet takes two line chunks and one DDCC chunk, so the page count is the larger
            ' need. "/" is floating division: 5 line chunks give Ceiling(2.5) = 3 sheets. If both
            ' lists are empty the loop never runs, and the PDF shows only the header.
            For i As Integer = 1 To Math.Max(Math.Ceiling(dataTableList.Count / 2), dataTableList_ddcc.Count)
                Dim xlHojaActual As Worksheet
                If i = 1 Then
                    xlHojaActual = xlHoja
                Else
                    ' The copy is taken from the first sheet, which already holds the header plus
                    ' page 1's lines and codes. Clearing those two ranges keeps the header but
                    ' stops page 1's data repeating. The copy goes after the last sheet so pages
                    ' stay in order, and it is picked back up as that last sheet.
                    xlHoja.Copy(After:=xlLibro.Sheets(xlLibro.Sheets.Count))
                    xlHojaActual = xlLibro.Sheets(xlLibro.Sheets.Count)
                    xlHojaActual.Name = nombre_hoja_original & "_" & i
                    xlHojaActual.Range("A12:S22").ClearContents()
                    xlHojaActual.Range("F44:I51").ClearContents()
                End If
                ' Sheet i takes chunks 2(i-1) and 2(i-1)+1, so sheet 2 gets chunks 2 and 3. On the
                ' last sheet the second chunk may not exist.
                Dim pos1 = (i - 1) * 2  ' Índice basado en 0
                Dim pos2 = pos1 + 1
                If pos1 < dataTableList.Count Then
                    ' The left block starts at row 12 in columns A, H and K.
                    Dim fila_list_codigos_control As Integer = 12
                    For Each fila In dataTableList(pos1).Rows

                        xlHojaActual.Cells(fila_list_codigos_control, "A") = fila("linea")
                        xlHojaActual.Cells(fila_list_codigos_control, "H") = fila("material")
                        xlHojaActual.Cells(fila_list_codigos_control, "K") = fila("hojas")
                        fila_list_codigos_control = fila_list_codigos_control + 1
                    Next
                End If


                ' The right block uses the same rows in columns M, Q and S.
                If pos2 < dataTableList.Count Then
                    Dim fila_list_codigos_control As Integer = 12
                    For Each fila In dataTableList(pos2).Rows
                        xlHojaActual.Cells(fila_list_codigos_control, "M") = fila("linea")
                        xlHojaActual.Cells(fila_list_codigos_control, "Q") = fila("material")
                        xlHojaActual.Cells(fila_list_codigos_control, "S") = fila("hojas")
                        fila_list_codigos_control = fila_list_codigos_control + 1
                    Next
                End If

                ' One DDCC chunk per sheet, written down column F from row
                ' HvoRemesaFilasGridPorPagina.
                If i - 1 < dataTableList_ddcc.Count Then
                    Dim fila_list_ddcc As Integer = HvoRemesaFilasGridPorPagina
                    For Each fila In dataTableList_ddcc(i - 1).Rows
                        xlHojaActual.Cells(fila_list_ddcc, "F") = fila("cod_circ_ddcc")
                        fila_list_ddcc = fila_list_ddcc + 1
                    Next
                End If
            Next



            ' Exporting the workbook rather than one sheet puts every page copy into the same PDF.
            xlLibro.ExportAsFixedFormat(XlFixedFormatType.xlTypePDF, ruta_destino_excel)
            mensaje_error = "Protocolo_de_prueba_norravex_" + cod_circuito + ".pdf"
        Catch ex As Exception
            mensaje_error = "Error: " & ex.Message
        Finally
            ' Closing without saving leaves the template file exactly as written from resources.
            If xlLibro IsNot Nothing Then
                xlLibro.Close(False)
                If Marshal.IsComObject(xlLibro) Then Marshal.ReleaseComObject(xlLibro)
            End If

            If xlHoja IsNot Nothing Then
                If Marshal.IsComObject(xlHoja) Then Marshal.ReleaseComObject(xlHoja)
            End If

            If xlAplicacion IsNot Nothing Then
                xlAplicacion.Quit()
                If Marshal.IsComObject(xlAplicacion) Then Marshal.ReleaseComObject(xlAplicacion)
            End If

            xlLibro = Nothing
            xlHoja = Nothing
            xlAplicacion = Nothing

            ' Collecting after the releases lets the finalizers run for COM wrappers that were
            ' never released one by one, such as the copied sheets and cell ranges.
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try

        Return mensaje_error
    End Function


#End Region

#Region "Excel DocumentFormat.OpenXml"

    Public Function ExportarDataTableAExcel(ByVal dt As Data.DataTable, ByVal rutaSalida As String, ByVal nombreHoja As String, ByVal nombreTabla As String) As Boolean
        ' _ultimoIdentificador changes only when the exporter reports success, so a failed export
        ' keeps the previous path.
        Dim ok As Boolean = ExcelOpenXmlExport.ExportarDataTable(dt, rutaSalida, nombreHoja)
        If ok Then _ultimoIdentificador = rutaSalida
        Return ok
    End Function

    Public Function ExportarDataSetAExcel(ByVal ds As Data.DataSet, ByVal rutaSalida As String) As Boolean
        ' Plain pass-through. Unlike the DataTable variant, it records no path.
        Return ExcelOpenXmlExport.ExportarDataSet(ds, rutaSalida)
    End Function

    ''' <summary>
    ''' Exporta la producción total con DocumentFormat.OpenXml.
    ''' </summary>
    Public Function ExportarConsultaMandoProduccionTotal(ByVal dtDetalle As Data.DataTable,
                                                         ByVal resumenPorZona As List(Of KeyValuePair(Of String, Data.DataTable)),
                                                         ByVal desgloseBt2PorZona As List(Of KeyValuePair(Of String, Data.DataTable)),
                                                         ByVal dtNoImportables As Data.DataTable,
                                                         ByVal resumenNoImportablesPorZona As List(Of KeyValuePair(Of String, Data.DataTable)),
                                                         ByVal rutaSalida As String) As Boolean
        ' Passes every argument through unchanged and returns the exporter's result.
        Return ExcelOpenXmlExport.ExportarProduccionTotal(dtDetalle, resumenPorZona, desgloseBt2PorZona, dtNoImportables, resumenNoImportablesPorZona, rutaSalida)
    End Function

    ''' <summary>
    ''' Exporta la consulta 8 (resumen por áreas y zona): hoja Resumen, hoja Detalle uniones y hoja Filtros.
    ''' </summary>
    Public Function ExportarConsultaMandoResumenAreas(ByVal dtResumen As Data.DataTable,
                                                      ByVal dtDetalle As Data.DataTable,
                                                      ByVal descripcionFiltros As String,
                                                      ByVal rutaSalida As String,
                                                      ByVal zonas As ResumenProyectoConsultas.ZonasPulgadasAsunto) As Boolean
        ' Builds a new workbook with sheets Resumen, Detalle uniones and Filtros, in that order.
        ' Returns True only after SaveAs succeeds.
        Dim xlAplicacion As Excel.Application = Nothing
        Dim xlLibro As Workbook = Nothing
        Dim xlHojaResumen As Worksheet = Nothing
        Dim xlHojaDetalle As Worksheet = Nothing
        Dim xlHojaFiltros As Worksheet = Nothing
        Try
            xlAplicacion = New Excel.Application()
            xlLibro = xlAplicacion.Workbooks.Add()
            xlHojaResumen = CType(xlLibro.Sheets(1), Worksheet)
            xlHojaResumen.Name = "Resumen"
            Dim filaActual As Integer = 1
            ' With a description, it goes italic in row 1 and the table starts at row 3, leaving
            ' row 2 blank. Otherwise the table starts at row 1.
            If Not String.IsNullOrWhiteSpace(descripcionFiltros) Then
                xlHojaResumen.Cells(filaActual, 1).Value = descripcionFiltros
                xlHojaResumen.Cells(filaActual, 1).Font.Italic = True
                filaActual += 2
            End If
            If dtResumen IsNot Nothing AndAlso dtResumen.Columns.Count > 0 Then
                ' Copiar tabla para renombrar columnas a títulos fijos por zona
                Dim dtParaExcel As Data.DataTable = dtResumen.Copy()
                Dim titulos As String() = ResumenProyectoConsultas.TitulosColumnasResumenMandoConsulta8(zonas)
                ' Only the first min(columns, titles) columns are renamed. For example, 6 columns
                ' and 4 titles rename columns 0–3, while columns 4–5 keep their names.
                For col As Integer = 0 To Math.Min(dtParaExcel.Columns.Count, titulos.Length) - 1
                    dtParaExcel.Columns(col).ColumnName = titulos(col)
                Next
                EscribirDataTableComoTablaExcel(xlHojaResumen, dtParaExcel, filaActual, "resumen_areas", 4000)
            End If
            xlHojaResumen.Columns.AutoFit()

            ' Adding after the current last sheet keeps the sheets in creation order.
            xlHojaDetalle = CType(xlLibro.Sheets.Add(After:=xlLibro.Sheets(xlLibro.Sheets.Count)), Worksheet)
            xlHojaDetalle.Name = "Detalle uniones"
            If dtDetalle IsNot Nothing AndAlso dtDetalle.Columns.Count > 0 Then
                EscribirDataTableComoTablaExcel(xlHojaDetalle, dtDetalle, 1, "detalle_union", 4000)
            End If
            xlHojaDetalle.Columns.AutoFit()

            xlHojaFiltros = CType(xlLibro.Sheets.Add(After:=xlLibro.Sheets(xlLibro.Sheets.Count)), Worksheet)
            xlHojaFiltros.Name = "Filtros"
            xlHojaFiltros.Cells(1, 1).Value = "Filtros aplicados (consulta 8)"
            ' Writes an empty cell when no description was given.
            xlHojaFiltros.Cells(2, 1).Value = If(descripcionFiltros, "")
            xlHojaFiltros.Columns.AutoFit()

            ' Deleting first means SaveAs never meets an existing file, where Excel would ask
            ' whether to replace it.
            If IO.File.Exists(rutaSalida) Then IO.File.Delete(rutaSalida)
            xlLibro.SaveAs(rutaSalida)
            Return True
        Catch ex As Exception
            ' The user sees the error here; the caller only gets False.
            MessageBox.Show("Error al exportar a Excel: " & ex.Message)
            Return False
        Finally
            ' This block also runs after Return True. The workbook is already saved, so closing
            ' without saving loses nothing.
            If xlLibro IsNot Nothing Then xlLibro.Close(False)
            If xlHojaFiltros IsNot Nothing Then If Marshal.IsComObject(xlHojaFiltros) Then Marshal.ReleaseComObject(xlHojaFiltros)
            If xlHojaDetalle IsNot Nothing Then If Marshal.IsComObject(xlHojaDetalle) Then Marshal.ReleaseComObject(xlHojaDetalle)
            If xlHojaResumen IsNot Nothing Then If Marshal.IsComObject(xlHojaResumen) Then Marshal.ReleaseComObject(xlHojaResumen)
            If xlLibro IsNot Nothing Then If Marshal.IsComObject(xlLibro) Then Marshal.ReleaseComObject(xlLibro)
            If xlAplicacion IsNot Nothing Then
                xlAplicacion.Quit()
                If Marshal.IsComObject(xlAplicacion) Then Marshal.ReleaseComObject(xlAplicacion)
            End If
            xlHojaFiltros = Nothing
            xlHojaDetalle = Nothing
            xlHojaResumen = Nothing
            xlLibro = Nothing
            xlAplicacion = Nothing
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Function

    ''' <summary> Escribe un título de bloque (zona o resumen) combinado en las cuatro primeras columnas. Devuelve la fila siguiente. </summary>
    Private Function EscribirTituloBloqueResumen(ByVal xlHoja As Worksheet, ByVal filaInicio As Integer, ByVal titulo As String, ByVal colorFondo As Integer) As Integer
        ' For example, filaInicio 5 merges A5:D5 and returns 7, leaving row 6 blank. colorFondo is
        ' an Excel color integer of the kind RGB() returns.
        xlHoja.Cells(filaInicio, 1) = titulo
        Dim rangoTitulo As Range = xlHoja.Range(xlHoja.Cells(filaInicio, 1), xlHoja.Cells(filaInicio, 4))
        rangoTitulo.Merge()
        rangoTitulo.Font.Bold = True
        rangoTitulo.Font.Size = 12
        rangoTitulo.Font.Color = RGB(255, 255, 255)
        rangoTitulo.Interior.Color = colorFondo
        rangoTitulo.HorizontalAlignment = XlHAlign.xlHAlignLeft
        rangoTitulo.VerticalAlignment = XlVAlign.xlVAlignCenter
        rangoTitulo.RowHeight = 24
        Return filaInicio + 2
    End Function

    ''' <summary> Recorre una lista de pares (título, DataTable) y escribe cada resumen como tabla enlazada. Devuelve la primera fila no escrita. </summary>
    Private Function EscribirResumenPorZonaEnHoja(ByVal xlHoja As Worksheet, ByVal filaInicio As Integer, ByVal resumenPorZona As List(Of KeyValuePair(Of String, Data.DataTable)), ByRef indiceTabla As Integer, ByVal prefijoNombreTabla As String) As Integer
        Dim filaActual As Integer = filaInicio
        ' A Nothing list writes nothing and returns filaInicio unchanged.
        If resumenPorZona Is Nothing Then Return filaActual
        For Each entrada As KeyValuePair(Of String, Data.DataTable) In resumenPorZona
            ' Zones without a table or without rows are skipped and use up no table number.
            If entrada.Value Is Nothing OrElse entrada.Value.Rows.Count = 0 Then Continue For
            ' indiceTabla is ByRef, so when callers pass the same variable to several calls the
            ' table names keep counting (prefix1, prefix2, …) and never repeat.
            indiceTabla += 1
            xlHoja.Cells(filaActual, 1) = "Zona de trabajo: " & entrada.Key
            Dim rangoTituloZona As Range = xlHoja.Range(xlHoja.Cells(filaActual, 1), xlHoja.Cells(filaActual, 4))
            rangoTituloZona.Merge()
            rangoTituloZona.Font.Bold = True
            rangoTituloZona.Font.Size = HvoRemesaColsGrid
            rangoTituloZona.Font.Color = RGB(255, 255, 255)
            rangoTituloZona.Interior.Color = RGB(47, 84, 150)
            rangoTituloZona.HorizontalAlignment = XlHAlign.xlHAlignLeft
            rangoTituloZona.VerticalAlignment = XlVAlign.xlVAlignCenter
            rangoTituloZona.RowHeight = 22
            Dim filaResumen As Integer = filaActual + 1
            ' The table starts on the row just under the zone title. The next zone's title goes
            ' two rows past the row the helper returns.
            filaActual = EscribirTablaResumenZonaExcel(xlHoja, entrada.Value, filaResumen, prefijoNombreTabla & indiceTabla.ToString()) + 2
        Next
        Return filaActual
    End Function

#End Region

End Class
