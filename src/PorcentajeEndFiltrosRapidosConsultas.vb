' Supports quick filters on END marking of unions. Counts and rows come from
' PorcentajeEndLiberacionConsultas and are reshaped into a fixed grid schema. That grid table
' feeds ExportarDataTableExcel for an .xlsx file. It also feeds LeerFilasUnionDesdeDataTable,
' whose records ConstruirCuerpoEmailUniones turns into text that AbrirEmailProduccion opens as a
' mailto message. FiltrarNotasRapido separately narrows operational notes to the open ones that
' fit the same END filter.
Imports System.Globalization
Imports System.Text
Imports Excel = Microsoft.Office.Interop.Excel
Imports Reflection = System.Reflection

Public Module PorcentajeEndFiltrosRapidosConsultas

    Public Const EstadoOkSinInforme As String = "ok_sin_informe"
    Public Const EstadoNaSinInforme As String = "n_a_sin_informe"

    ''' <summary>
    ''' Returns 0 without querying when the helper object is Nothing, the matter id is not positive,
    ''' or the END code is blank; otherwise it passes the trimmed code and the state unchanged.
    ''' </summary>
    Public Function ContarUnionesEstado(funciones As Funciones, idAsunto As Integer, f As PorcentajeEndLiberacionConsultas.FiltroMarcajeEnd, codEnd As String, estadoEnd As String) As Integer
        If funciones Is Nothing OrElse idAsunto <= 0 OrElse String.IsNullOrWhiteSpace(codEnd) Then Return 0
        Return PorcentajeEndLiberacionConsultas.ContarFiltroRapidoMarcajeEnd(idAsunto, f, codEnd.Trim(), estadoEnd)
    End Function

    ''' <summary>
    ''' This guard is looser than the count's: only a Nothing code short-circuits, while a blank
    ''' code is trimmed to "" and still sent to the loader. The fallback table has no columns, but
    ''' DataTableParaGridUniones still gives it the grid schema.
    ''' </summary>
    Public Function CargarUnionesEstado(funciones As Funciones, idAsunto As Integer, f As PorcentajeEndLiberacionConsultas.FiltroMarcajeEnd, codEnd As String, estadoEnd As String) As DataTable
        If funciones Is Nothing OrElse idAsunto <= 0 OrElse codEnd Is Nothing Then Return New DataTable()
        Return PorcentajeEndLiberacionConsultas.CargarFiltroRapidoMarcajeEnd(idAsunto, f, codEnd.Trim(), estadoEnd)
    End Function

    ''' <summary>
    ''' Copies by column name into a fixed schema; source columns missing from it are dropped, and
    ''' grid columns absent or null in the source stay DBNull. For example, a source holding only
    ''' cod_union and id_union yields rows with just those two set. id_union and id_end must hold
    ''' values convertible to Integer, or the assignment throws.
    ''' </summary>
    Public Function DataTableParaGridUniones(dt As DataTable) As DataTable
        Dim salida As New DataTable()
        salida.Columns.Add("cod_isometrico", GetType(String))
        salida.Columns.Add("cod_linea", GetType(String))
        salida.Columns.Add("cod_union", GetType(String))
        salida.Columns.Add("cod_end", GetType(String))
        salida.Columns.Add("confirmado", GetType(String))
        salida.Columns.Add("estado_visible", GetType(String))
        salida.Columns.Add("remesa", GetType(String))
        salida.Columns.Add("informe", GetType(String))
        salida.Columns.Add("especificacion", GetType(String))
        salida.Columns.Add("tipo_union", GetType(String))
        salida.Columns.Add("zona", GetType(String))
        salida.Columns.Add("diametro", GetType(String))
        salida.Columns.Add("cod_soldado", GetType(String))
        salida.Columns.Add("id_union", GetType(Integer))
        salida.Columns.Add("id_end", GetType(Integer))
        salida.Columns.Add("estado_end", GetType(String))
        ' A Nothing input still returns the full empty schema, so a bound grid keeps its columns.
        If dt Is Nothing Then Return salida
        For Each row As DataRow In dt.Rows
            Dim nr As DataRow = salida.NewRow()
            For Each col As DataColumn In salida.Columns
                If dt.Columns.Contains(col.ColumnName) AndAlso Not row.IsNull(col.ColumnName) Then
                    nr(col.ColumnName) = row(col.ColumnName)
                End If
            Next
            salida.Rows.Add(nr)
        Next
        Return salida
    End Function

    Public Function LeerFilasUnionDesdeDataTable(dt As DataTable) As List(Of FilaUnionFiltroRapido)
        Dim lista As New List(Of FilaUnionFiltroRapido)()
        If dt Is Nothing Then Return lista
        For Each row As DataRow In dt.Rows
            ' Unlike TextoCelda, these reads need the id_union and id_end columns to exist. Rows
            ' whose id is null or not positive are skipped; id_union 12 with a null id_end gives
            ' idE = 0 and the row is dropped.
            Dim idU As Integer = If(row.IsNull("id_union"), 0, Convert.ToInt32(row("id_union"), CultureInfo.InvariantCulture))
            Dim idE As Integer = If(row.IsNull("id_end"), 0, Convert.ToInt32(row("id_end"), CultureInfo.InvariantCulture))
            If idU <= 0 OrElse idE <= 0 Then Continue For
            lista.Add(New FilaUnionFiltroRapido() With {
                .IdUnion = idU,
                .IdEnd = idE,
                .CodEnd = TextoCelda(row, "cod_end"),
                .EstadoEnd = TextoCelda(row, "estado_end"),
                .CodIsometrico = TextoCelda(row, "cod_isometrico"),
                .CodUnion = TextoCelda(row, "cod_union")
            })
        Next
        Return lista
    End Function

    ''' <summary>
    ''' Holds one selected union for the email body; the string properties default to "" so
    ''' formatting never meets Nothing here.
    ''' </summary>
    Public NotInheritable Class FilaUnionFiltroRapido
        Public Property IdUnion As Integer
        Public Property IdEnd As Integer
        Public Property CodEnd As String = ""
        Public Property EstadoEnd As String = ""
        Public Property CodIsometrico As String = ""
        Public Property CodUnion As String = ""
    End Class

    ''' <summary>
    ''' Filters in a fixed order: open notes only, then the optional marking context, then the END
    ''' code, then the exact note text.
    ''' </summary>
    Public Function FiltrarNotasRapido(notas As IList(Of PorcentajeEndNotaOperativaConsultas.NotaOperativaItem), codEnd As String, textoNota As String, Optional ctx As PorcentajeEndNotaOperativaConsultas.ContextoNotasMarcaje = Nothing) As List(Of PorcentajeEndNotaOperativaConsultas.NotaOperativaItem)
        Dim lista As IList(Of PorcentajeEndNotaOperativaConsultas.NotaOperativaItem) = notas
        If lista Is Nothing Then lista = New List(Of PorcentajeEndNotaOperativaConsultas.NotaOperativaItem)()
        Dim out As List(Of PorcentajeEndNotaOperativaConsultas.NotaOperativaItem) = lista.Where(Function(n) n IsNot Nothing AndAlso n.Abierta).ToList()
        If ctx IsNot Nothing Then
            out = PorcentajeEndNotaOperativaConsultas.FiltrarPorContexto(out, ctx)
        End If
        Dim codFiltro As String = If(codEnd, "").Trim()
        If codFiltro.Length > 0 Then
            ' Keeps notes whose END code matches case-insensitively, plus notes with no END code
            ' whose normalized scope is not "UNION", so general notes show under any END filter.
            ' With filter "RX", a note coded "rx" stays, an uncoded note of another scope stays,
            ' and an uncoded UNION note is dropped. A Nothing CodEnd also equals "" in VB
            ' comparison.
            out = out.Where(Function(n) String.Equals(n.CodEnd, codFiltro, StringComparison.OrdinalIgnoreCase) OrElse (n.CodEnd = "" AndAlso PorcentajeEndNotaOperativaConsultas.NormalizarAmbito(n.AmbitoTipo) <> "UNION")).ToList()
        End If
        Dim coincidenciaExacta As String = If(textoNota, "").Trim()
        ' "—" acts as a no-text placeholder; otherwise the whole trimmed text must match ignoring
        ' case, not as a substring.
        If coincidenciaExacta.Length > 0 AndAlso Not String.Equals(coincidenciaExacta, "—", StringComparison.Ordinal) Then
            out = out.Where(Function(n) String.Equals(n.Texto.Trim(), coincidenciaExacta, StringComparison.OrdinalIgnoreCase)).ToList()
        End If
        Return out
    End Function

    ''' <summary>
    ''' Returns "" on success and a message on any failure, so callers test for an empty result.
    ''' </summary>
    Public Function ExportarDataTableExcel(dt As DataTable, tituloHoja As String, rutaDestino As String) As String
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return "No hay filas para exportar."
        If String.IsNullOrWhiteSpace(rutaDestino) Then Return "Ruta de destino no válida."

        Dim xlApp As Excel.Application = Nothing
        Dim xlBooks As Excel.Workbooks = Nothing
        Dim xlBook As Excel.Workbook = Nothing
        Dim xlSheets As Excel.Sheets = Nothing
        Dim hoja As Excel.Worksheet = Nothing
        Try
            xlApp = New Excel.Application() With {.DisplayAlerts = False, .Visible = False}
            xlBooks = xlApp.Workbooks
            xlBook = xlBooks.Add(Reflection.Missing.Value)
            xlSheets = xlBook.Worksheets
            hoja = CType(xlSheets(1), Excel.Worksheet)
            Dim nombre As String = If(String.IsNullOrWhiteSpace(tituloHoja), "Lista", tituloHoja)
            ' Excel rejects sheet names longer than 31 characters.
            If nombre.Length > 31 Then nombre = nombre.Substring(0, 31)
            hoja.Name = nombre

            ' Internal ids and the raw state code are left out; the visible state column is still
            ' exported.
            Dim cols = dt.Columns.Cast(Of DataColumn)() _
                .Where(Function(c) Not String.Equals(c.ColumnName, "id_union", StringComparison.OrdinalIgnoreCase) _
                             AndAlso Not String.Equals(c.ColumnName, "id_end", StringComparison.OrdinalIgnoreCase) _
                             AndAlso Not String.Equals(c.ColumnName, "estado_end", StringComparison.OrdinalIgnoreCase)) _
                .ToList()

            For i As Integer = 0 To cols.Count - 1
                ' Headers go in row 1 and data starts in row 2, with +1 offsets because Excel
                ' cells are 1-based.
                hoja.Cells(1, i + 1).Value2 = EtiquetaColumnaExport(cols(i).ColumnName)
                hoja.Cells(1, i + 1).Font.Bold = True
            Next

            For r As Integer = 0 To dt.Rows.Count - 1
                For c As Integer = 0 To cols.Count - 1
                    Dim v As Object = dt.Rows(r)(cols(c).ColumnName)
                    If v Is Nothing OrElse IsDBNull(v) Then Continue For
                    ' Each value is written as text from ToString, so numbers and dates land as
                    ' strings; null cells stay blank.
                    hoja.Cells(r + 2, c + 1).Value2 = v.ToString()
                Next
            Next

            hoja.Columns.AutoFit()
            ' An existing file is removed first so SaveAs does not need to overwrite it.
            If IO.File.Exists(rutaDestino) Then IO.File.Delete(rutaDestino)
            xlBook.SaveAs(rutaDestino, Excel.XlFileFormat.xlOpenXMLWorkbook, Reflection.Missing.Value, Reflection.Missing.Value,
                          Reflection.Missing.Value, Reflection.Missing.Value, Excel.XlSaveAsAccessMode.xlNoChange,
                          Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value,
                          Reflection.Missing.Value, Reflection.Missing.Value)
            Return ""
        Catch ex As System.Exception
            Return ex.Message
        Finally
            ' Finally also runs after the Catch return. COM objects are released from innermost to
            ' outermost; the book is closed unsaved and Excel quits, and the repeated
            ' collect/finalize pass clears leftover interop wrappers so no hidden Excel process
            ' stays open.
            If hoja IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(hoja)
            If xlSheets IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(xlSheets)
            If xlBook IsNot Nothing Then
                xlBook.Close(False)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(xlBook)
            End If
            If xlBooks IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(xlBooks)
            If xlApp IsNot Nothing Then
                xlApp.Quit()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(xlApp)
            End If
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Function

    ''' <summary>
    ''' Writes the title, a blank line, then one "- isometric / union / END (state)" line per row up
    ''' to maxLineas, and a remainder count. With 100 rows and the default 80, there are 80 lines
    ''' then "... y 20 más." A maxLineas of 0 lists no rows and reports all of them as remaining.
    ''' </summary>
    Public Function ConstruirCuerpoEmailUniones(titulo As String, filas As IList(Of FilaUnionFiltroRapido), Optional maxLineas As Integer = 80) As String
        Dim sb As New StringBuilder()
        sb.AppendLine(If(titulo, "").Trim())
        sb.AppendLine()
        If filas Is Nothing OrElse filas.Count = 0 Then
            sb.AppendLine("(sin uniones)")
            Return sb.ToString()
        End If
        For i As Integer = 0 To Math.Min(filas.Count, maxLineas) - 1
            Dim f = filas(i)
            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "- {0} / {1} / {2} ({3})", f.CodIsometrico, f.CodUnion, f.CodEnd, f.EstadoEnd))
        Next
        If filas.Count > maxLineas Then
            sb.AppendLine("... y " & (filas.Count - maxLineas).ToString(CultureInfo.InvariantCulture) & " más.")
        End If
        Return sb.ToString()
    End Function

    Public Sub AbrirEmailProduccion(asuntoEmail As String, cuerpo As String)
        ' The subject is trimmed but the body is not; both are percent-escaped so line breaks and
        ' "&" survive in the URI. No recipient is set, and Process.Start hands the link to the
        ' default mail handler.
        Dim mailto As String = "mailto:?subject=" & Uri.EscapeDataString(If(asuntoEmail, "").Trim()) &
            "&body=" & Uri.EscapeDataString(If(cuerpo, ""))
        Process.Start(mailto)
    End Sub

    Private Function TextoCelda(row As DataRow, col As String) As String
        ' A missing column, a null value or a Nothing row all give "", so optional columns never
        ' throw here.
        If row Is Nothing OrElse Not row.Table.Columns.Contains(col) OrElse row.IsNull(col) Then Return ""
        Return Convert.ToString(row(col), CultureInfo.InvariantCulture).Trim()
    End Function

    Private Function EtiquetaColumnaExport(col As String) As String
        ' Matching ignores case and surrounding spaces; unknown names come back unchanged, not
        ' lowercased.
        Select Case If(col, "").Trim().ToLowerInvariant()
            Case "cod_isometrico" : Return "Isométrico"
            Case "cod_linea" : Return "Línea"
            Case "cod_union" : Return "Unión"
            Case "cod_end" : Return "END"
            Case "confirmado" : Return "Conf."
            Case "estado_visible" : Return "Estado"
            Case "remesa" : Return "Remesa"
            Case "informe" : Return "Informe"
            Case "especificacion" : Return "Esp."
            Case "tipo_union" : Return "TU"
            Case "zona" : Return "Zona"
            Case "diametro" : Return "Ø"
            Case "cod_soldado" : Return "Soldador"
            Case Else : Return col
        End Select
    End Function

End Module
