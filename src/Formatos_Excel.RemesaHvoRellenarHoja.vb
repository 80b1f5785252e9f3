Imports Microsoft.Office.Interop

Partial Public Class Formatos_Excel
    ' =============================================================
    ' === EXCEL HVO/PT — plantilla PT_HVO_Plantilla ===============
    ' =============================================================
    ' Excel "Remesa HVO/PT" sobre la plantilla PT_HVO_Plantilla:
    '   - título "NDT REQUEST (<abreviatura>)" en D1;
    '   - obra, fecha y código de remesa en las filas 1, 3 y 7 de la
    '     columna de valor del encabezado;
    '   - pie "Requested By: <nombre del técnico>" en A65 y en cada
    '     bloque de continuación;
    '   - tabla con 11 columnas: item, iso, spool, unión, tipo,
    '     diámetro, schedule, especificación, material, soldador y
    '     observaciones; el grid llega hasta la 'K' y las columnas
    '     extra (REPORT, INSPECTOR) van a su derecha.
    ' =============================================================

    ''' <summary>
    ''' Rellena la hoja de Remesa HVO/PT a partir de un DataTable con
    ''' las uniones de la remesa: encabezado (título, obra, fecha,
    ''' código de remesa, inspectores y ubicación), una fila por unión
    ''' en bloques de 44 filas por página, columnas extra REPORT (si se
    ''' reciben los informes por unión) e INSPECTOR (si hay varios
    ''' inspectores distintos), pie "Requested By", AutoFilter e
    ''' impresión en A3.
    ''' </summary>
    Friend Shared Sub HvoRemesaRellenarHoja(ByVal xlWorkSheet1 As Excel.Worksheet, ByVal dt As DataTable, ByVal codRemesaSiFalta As String, Optional ByVal informesPorUnion As Dictionary(Of Integer, String) = Nothing)

        ' The filtered table must keep at least one row, because header data is read from
        ' dt.Rows(0) below. excel_remesa_end_hvo_pt checks this before it calls.
        dt = FiltrarUnionesUnicasHvo(dt)

        ' Datos de cabecera desde la primera fila.
        Dim obra As String = CeldaDt(dt.Rows(0), "asunto")
        Dim fecha_end As String = CeldaDt(dt.Rows(0), "fecha_end")
        Dim fechaFecha As Date = Date.Today
        ' Date.TryParse uses the current culture. An empty or unreadable date falls back to today.
        If Date.TryParse(fecha_end, fechaFecha) = False Then fechaFecha = Date.Today
        Dim cod_end_remesa As String = CeldaDt(dt.Rows(0), "cod_end_remesa")
        If cod_end_remesa = "" Then cod_end_remesa = codRemesaSiFalta
        ' Título del encabezado con la abreviatura de la remesa.
        Dim abrevRemesa As String = AbrevEndRemesa(dt)
        ' Sólo hay columna REPORT si se reciben los informes por unión.
        Dim hayColReport As Boolean = (informesPorUnion IsNot Nothing)
        xlWorkSheet1.Range("D1").Value2 = "NDT REQUEST (" & abrevRemesa & ")"

        Dim nombres_inspectores_remesa As String = CeldaDt(dt.Rows(0), "nombres_inspectores_remesa")
        If nombres_inspectores_remesa = "" Then
            Dim id_end_remesa_env As Integer
            ' The id is parsed with the invariant culture. A missing, non-numeric or non-positive
            ' id leaves the names empty.
            If Integer.TryParse(CeldaDt(dt.Rows(0), "id_end_remesa"), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, id_end_remesa_env) AndAlso id_end_remesa_env > 0 Then
                nombres_inspectores_remesa = PorcentajeEndRemesaInspectores.NombresInspectoresDeRemesa(id_end_remesa_env)
            End If
        End If
        ' cod_ubicacion en B15.
        Dim cod_ubicacion As String = CeldaDt(dt.Rows(0), "cod_ubicacion")
        If cod_ubicacion <> "" Then
            xlWorkSheet1.Range("B15").Value2 = cod_ubicacion
        End If

        ' Cabecera ITEM en A18.
        xlWorkSheet1.Range("A18").Value2 = "ITEM"
        ' Inserta la columna SPOOL en el grid.
        HvoRemesaInsertarColumnaSpool(xlWorkSheet1)

        ' ¿Hay más de un inspector distinto? Si es así el nombre va en la
        ' columna extra 'INSPECTOR'; si no, los nombres van en la etiqueta
        ' del encabezado (fila 15).
        Dim inspector_por_union_hvo As Boolean = HvoRemesaTieneVariosInspectores(dt, nombres_inspectores_remesa)

        ' Columnas extra a la derecha del grid (11 columnas), en el orden
        ' REPORT, INSPECTOR.
        Dim col_informe As String = ""
        Dim col_inspector As String = ""
        ' colSig only moves forward for columns that exist. Without REPORT, INSPECTOR takes the
        ' first slot after the grid.
        Dim colSig As Integer = HvoRemesaColsGrid
        If hayColReport Then
            col_informe = HvoColLetter(colSig)
            colSig += 1
        End If
        If inspector_por_union_hvo Then
            col_inspector = HvoColLetter(colSig)
            colSig += 1
        End If

        ' Última columna del encabezado: K por defecto; si hay columnas
        ' extra, la última de ellas.
        Dim col_ultima_fila18 As String = "K"
        ' INSPECTOR is checked first because, when both extra columns exist, it is the rightmost
        ' one.
        If col_inspector <> "" Then
            col_ultima_fila18 = col_inspector
        ElseIf col_informe <> "" Then
            col_ultima_fila18 = col_informe
        End If

        ' Copiar el formato de K18 a las columnas extra y poner el texto de
        ' cabecera.
        Dim celda_k18 As String = "K18"
        If col_informe <> "" Then
            ' Copy brings over both format and text from K18, and the header text is replaced on
            ' the next line.
            xlWorkSheet1.Range(celda_k18).Copy(xlWorkSheet1.Range(col_informe & "18"))
            xlWorkSheet1.Range(col_informe & "18").Value2 = "REPORT"
            xlWorkSheet1.Columns(col_informe).ColumnWidth = Formatos_Excel.HvoRemesaFilaCabeceraFin
        End If
        If col_inspector <> "" Then
            xlWorkSheet1.Range(celda_k18).Copy(xlWorkSheet1.Range(col_inspector & "18"))
            xlWorkSheet1.Range(col_inspector & "18").Value2 = "INSPECTOR"
            xlWorkSheet1.Columns(col_inspector).ColumnWidth = Formatos_Excel.HvoRemesaFilaCabeceraFin
        End If

        ' Cuadra el encabezado con la última columna de la tabla.
        HvoRemesaCuadrarEncabezadoConCuerpo(xlWorkSheet1, col_ultima_fila18)

        ' Columnas de valor y de etiqueta del encabezado según la última
        ' columna.
        Dim col_valor_enc As String = HvoRemesaColValorEncabezado(col_ultima_fila18)
        Dim col_etiqueta_enc As String = HvoRemesaColEtiquetaEncabezado(col_ultima_fila18)

        ' Obra (fila 1) y fecha (fila 3) del encabezado.
        xlWorkSheet1.Range(col_valor_enc & "1").Value2 = obra
        With xlWorkSheet1.Range(col_valor_enc & "3")
            .NumberFormat = "dd/MM/yyyy"
            .Value2 = fechaFecha
        End With
        ' Si la columna de valor es estrecha, se amplía al menos a 12.
        Try
            If CDbl(xlWorkSheet1.Columns(col_valor_enc).ColumnWidth) < 12 Then
                xlWorkSheet1.Columns(col_valor_enc).ColumnWidth = 12
            End If
        Catch
            ' Sin medida legible; se deja el ancho como está.
        End Try
        xlWorkSheet1.Range(col_valor_enc & "7").Value2 = cod_end_remesa
        ' With several inspectors the names go in the INSPECTOR column, and the row 15 label keeps
        ' its template text.
        If inspector_por_union_hvo = False AndAlso nombres_inspectores_remesa <> "" Then
            xlWorkSheet1.Range(col_etiqueta_enc & "15").Value2 = nombres_inspectores_remesa
        End If

        ' Pie con el nombre del técnico en A65.
        ' Prioridad: técnico real → técnico de remesa → técnico.
        Dim tecnicoPie As String = CeldaDt(dt.Rows(0), "nombre_tecnico_solvirel")
        ' Each later source is used only when the earlier one is empty.
        If tecnicoPie = "" Then tecnicoPie = CeldaDt(dt.Rows(0), "nombre_tecnico_remesa")
        If tecnicoPie = "" Then tecnicoPie = CeldaDt(dt.Rows(0), "nombre_tecnico")
        If tecnicoPie <> "" Then
            xlWorkSheet1.Range("A65").Value2 = "Requested By: " & tecnicoPie
        End If

        Dim filasTotales As Integer = dt.Rows.Count
        ' For example, 45 joints give Ceiling(45 / 44) = 2 blocks. An empty table gives 0, which
        ' is raised to 1 so the first page is still prepared.
        Dim numBloques As Integer = CInt(Math.Ceiling(filasTotales / CDbl(HvoRemesaFilasGridPorPagina)))
        If numBloques < 1 Then numBloques = 1

        ' Bloques de continuación (hasta la última columna del encabezado)
        ' para cada página del grid.
        HvoRemesaPrepararBloquesContinuacion(xlWorkSheet1, numBloques, col_ultima_fila18)

        Dim idxFila As Integer = 0
        For numBloque As Integer = 1 To numBloques
            ' For example, with 89 joints the blocks take 44, 44 and then 1 row.
            Dim filas_bloque As Integer = Math.Min(HvoRemesaFilasGridPorPagina, filasTotales - idxFila)
            If filas_bloque <= 0 Then Exit For
            Dim row1 As Integer = HvoRemesaFilaInicioDatosPagina(numBloque)

            ' The arrays have the same size as the target ranges (filas_bloque rows by 11 columns,
            ' A to K), so one Value2 assignment writes the whole block in a single call.
            Dim datos(filas_bloque - 1, HvoRemesaColsGrid - 1) As Object
            Dim informesBloque(filas_bloque - 1, 0) As Object
            Dim inspectoresBloque(filas_bloque - 1, 0) As Object
            ' Filas de REPORT pendientes del bloque; se marcan en rojo al
            ' escribir la columna.
            Dim pendientes As New List(Of Integer)

            For fila_bloque As Integer = 0 To filas_bloque - 1
                Dim dr As DataRow = dt.Rows(idxFila)

                ' col 0 (A) - ITEM
                Dim item_union As String = CeldaDt(dr, "item")
                ' A joint with no item falls back to its label.
                If item_union = "" Then item_union = CeldaDt(dr, "etiqueta")
                datos(fila_bloque, 0) = item_union
                datos(fila_bloque, 1) = CeldaDt(dr, "cod_isometrico")
                datos(fila_bloque, 2) = CeldaDt(dr, "cod_spool")
                datos(fila_bloque, 3) = CeldaDt(dr, "cod_union")
                datos(fila_bloque, 4) = CeldaDt(dr, "tipo_union")
                ' Diametro en pulgadas numéricas en col 5
                datos(fila_bloque, 5) = DiametroPulgadasValorExcelHvo(CeldaDt(dr, "diametro"))
                ' Schedule en col 6
                datos(fila_bloque, 6) = CeldaDt(dr, "schedule")
                datos(fila_bloque, 7) = CeldaDt(dr, "cod_especificacion")
                datos(fila_bloque, 8) = CeldaDt(dr, "material")
                datos(fila_bloque, 9) = CeldaDt(dr, "Soldador")
                ' Observaciones en col 10
                datos(fila_bloque, 10) = TruncObsHvoRemesa(CeldaDt(dr, "observaciones"))

                ' REPORT de la unión en la columna extra.
                If hayColReport Then
                    Dim informeUnion As String = InformeDeFilaHvo(dr, informesPorUnion)
                    informesBloque(fila_bloque, 0) = informeUnion
                    ' This compares against the constant, so a report whose text is literally
                    ' "PENDIENTE" is also shown in red.
                    If informeUnion = Formatos_Excel.HvoRemesaTextoPendiente Then
                        ' This stores sheet row numbers, not offsets in the block, because
                        ' HvoRemesaEscribirColumnaExtra addresses the cells by these numbers.
                        pendientes.Add(row1 + fila_bloque)
                    End If
                End If
                ' Inspector de la unión, sólo cuando hay varios inspectores
                ' distintos.
                If inspector_por_union_hvo Then
                    inspectoresBloque(fila_bloque, 0) = CeldaDt(dr, "nombre_inspector_union")
                End If

                idxFila += 1
            Next

            ' Escribir los datos del bloque
            Dim rango_datos_bloque As String = $"A{row1}:K{row1 + filas_bloque - 1}"
            xlWorkSheet1.Range(rango_datos_bloque).Value2 = datos
            ' Diámetro como fracción (col F).
            xlWorkSheet1.Range($"F{row1}:F{row1 + filas_bloque - 1}").NumberFormat = "# ?/?"

            ' Si la última página es parcial, limpiar sólo el contenido de las
            ' filas sobrantes del bloque.
            If filas_bloque < HvoRemesaFilasGridPorPagina Then
                Dim fila_limpiar_desde As Integer = row1 + filas_bloque
                Dim fila_limpiar_hasta As Integer = row1 + HvoRemesaFilasGridPorPagina - 1
                ' ClearContents keeps the template's borders and formats. The range runs to the
                ' last header column, so the extra columns are cleared as well.
                xlWorkSheet1.Range($"A{fila_limpiar_desde}:{col_ultima_fila18}{fila_limpiar_hasta}").ClearContents()
            End If

            ' Columnas extra del bloque.
            If col_informe <> "" Then
                HvoRemesaEscribirColumnaExtra(xlWorkSheet1, col_informe, row1, filas_bloque, informesBloque, pendientes)
            End If
            If col_inspector <> "" Then
                HvoRemesaEscribirColumnaExtra(xlWorkSheet1, col_inspector, row1, filas_bloque, inspectoresBloque, Nothing)
            End If
        Next

        ' Rellenar el pie 'Requested By' de cada uno de los bloques.
        If tecnicoPie <> "" Then
            For b As Integer = 1 To numBloques
                Dim r65 As Integer = HvoRemesaFilaInicioPiePagina(b)
                xlWorkSheet1.Range("A" & (r65 + 2).ToString).Value2 = "Requested By: " & tecnicoPie
            Next
        End If

        ' AutoFilter sobre la cabecera hasta la última columna.
        HvoRemesaExtenderFiltro(xlWorkSheet1, col_ultima_fila18)

        ' Configuración de impresión en A3.
        HvoRemesaConfigurarImpresion(xlWorkSheet1, numBloques, cod_end_remesa, Excel.XlPaperSize.xlPaperA3, col_ultima_fila18)
    End Sub

    ''' <summary>
    ''' El informe de la fila de una unión; "PENDIENTE" si la unión no
    ''' tiene id o no tiene informe en el diccionario.
    ''' </summary>
    Private Shared Function InformeDeFilaHvo(ByVal dr As DataRow, ByVal informesPorUnion As Dictionary(Of Integer, String)) As String
        Dim id_union As Integer
        ' The id is parsed with the current culture. An empty or non-numeric id counts as pending.
        If Integer.TryParse(CeldaDt(dr, "id_union"), id_union) = False Then
            Return Formatos_Excel.HvoRemesaTextoPendiente
        End If
        Dim deUnion As String = Nothing
        ' A missing entry and an entry that is empty or only whitespace are both treated as
        ' pending.
        If informesPorUnion.TryGetValue(id_union, deUnion) AndAlso String.IsNullOrWhiteSpace(deUnion) = False Then
            Return deUnion
        End If
        Return Formatos_Excel.HvoRemesaTextoPendiente
    End Function

    ''' <summary>
    ''' Escribe una columna extra (REPORT o INSPECTOR) en el bloque de una
    ''' página: limpia la columna, le pone bordes y formato, vuelca los
    ''' valores y marca en rojo y negrita las filas pendientes.
    ''' </summary>
    Private Shared Sub HvoRemesaEscribirColumnaExtra(ByVal xlHoja As Excel.Worksheet, ByVal col As String, ByVal startFila As Integer, ByVal filasPagina As Integer, ByVal valores As Object(,), ByVal pendientes As List(Of Integer))
        ' Última fila del bloque de datos de la página.
        Dim endFilaBloque As Integer = startFila + Formatos_Excel.HvoRemesaFilasGridPorPagina - 1
        ' Toda la columna del bloque: contenido limpio, bordes continuos,
        ' centrado y fuente negra normal.
        Dim bloqueCol As Excel.Range = xlHoja.Range($"{col}{startFila}:{col}{endFilaBloque}")
        ' The full 44-row column is reset before writing. This stops red or bold text left in the
        ' template from staying on rows that are no longer pending.
        bloqueCol.ClearContents()
        bloqueCol.Borders.LineStyle = Excel.XlLineStyle.xlContinuous
        bloqueCol.HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
        bloqueCol.Font.Color = RGB(0, 0, 0)
        bloqueCol.Font.Bold = False

        ' valores must have exactly filasPagina rows and one column to match this range.
        xlHoja.Range($"{col}{startFila}:{col}{startFila + filasPagina - 1}").Value2 = valores
        ' Filas pendientes: en rojo y bold.
        If pendientes IsNot Nothing Then
            For Each rowPend As Integer In pendientes
                Dim rng As Excel.Range = xlHoja.Range(col & rowPend.ToString)
                rng.Font.Color = RGB(192, 0, 0)
                rng.Font.Bold = True
            Next
        End If
    End Sub

    ''' <summary>
    ''' Vuelve a aplicar el AutoFilter sobre la fila de cabecera (18), de
    ''' la columna B a colFin. Si la hoja no lo admite, no pasa nada.
    ''' </summary>
    Private Shared Sub HvoRemesaExtenderFiltro(ByVal xlHoja As Excel.Worksheet, ByVal colFin As String)
        Try
            xlHoja.Activate()
            ' Any existing filter is removed first, because AutoFilter on a range would otherwise
            ' toggle the current filter rather than extend it.
            If xlHoja.AutoFilterMode Then
                xlHoja.AutoFilterMode = False
            End If
            ' Field 1 is column B, the first column of the filtered range.
            xlHoja.Range($"B{HvoRemesaFilaCabeceraFin}:{colFin}{HvoRemesaFilaCabeceraFin}").AutoFilter(1)
        Catch
            ' Sin AutoFilter accesible en la plantilla actual; se deja tal cual.
        End Try
    End Sub

    ''' <summary>
    ''' Genera el Excel de la remesa HVO/PT sobre la plantilla
    ''' PT_HVO_Plantilla y lo exporta también a PDF.
    ''' </summary>
    Private Sub excel_remesa_end_hvo_pt(ByVal nombre_archivo As String, ByVal dt As DataTable)

        ' The empty check runs on the filtered table, so a remesa whose rows are all removed by
        ' the filter is also rejected.
        dt = FiltrarUnionesUnicasHvo(dt)

        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            MsgBox("La remesa no tiene uniones para exportar.")
            Exit Sub
        End If

        Dim xlApp As Excel.Application = Nothing
        Dim xlWorkBook As Excel.Workbook = Nothing
        ' The PDF name is the full workbook name with ".pdf" appended. For example, "R1" gives
        ' "R1.pdf".
        Dim pasoCops As String = System.IO.Path.Combine(EndRemesaPlantillaConsultas.AsegurarDirectorioRemesas(), nombre_archivo)
        Dim pasoPDF As String = pasoCops & ".pdf"

        Try
            Dim pasoTemplateLocal As String = EndRemesaPlantillaConsultas.DesplegarPlantillaHvoPt()
            xlApp = New Excel.Application()
            ' With alerts off, SaveAs replaces an existing file of the same name without asking.
            xlApp.DisplayAlerts = False
            xlWorkBook = xlApp.Workbooks.Open(pasoTemplateLocal)
            Dim xlWorkSheet1 As Excel.Worksheet = CType(xlWorkBook.Worksheets.Item("Hoja1"), Excel.Worksheet)
            xlWorkSheet1.Activate()

            ' Sin diccionario de informes: no se añade la columna REPORT.
            HvoRemesaRellenarHoja(xlWorkSheet1, dt, nombre_archivo, Nothing)

            xlWorkBook.SaveAs(pasoCops, Excel.XlFileFormat.xlOpenXMLWorkbook, Type.Missing, Type.Missing, False, False, Excel.XlSaveAsAccessMode.xlNoChange, Excel.XlSaveConflictResolution.xlLocalSessionChanges, Type.Missing, Type.Missing)
            xlWorkSheet1.ExportAsFixedFormat(Excel.XlFixedFormatType.xlTypePDF, pasoPDF)
            xlWorkBook.Close(False)
            ' Clearing the reference stops Finally from closing the workbook a second time.
            xlWorkBook = Nothing
            MsgBox("Excel generado correctamente")

        Catch ex As Exception
            MsgBox("Excepcion: " & ex.Message)
        Finally
            If Not (xlWorkBook Is Nothing) Then
                xlWorkBook.Close(SaveChanges:=False)
                xlWorkBook = Nothing
            End If
            If Not (xlApp Is Nothing) Then
                ' Alerts are turned back on before Quit, the same setting they had before this
                ' routine turned them off.
                xlApp.DisplayAlerts = True
                xlApp.Quit()
                ' The application reference is released so the Excel process can end after Quit.
                If System.Runtime.InteropServices.Marshal.IsComObject(xlApp) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(xlApp)
                xlApp = Nothing
            End If
        End Try
    End Sub

End Class
