' Fills the tightening columns (JOINT DATE, REPORT NBR, JOINTER, TAG NBR, TIGHTENING TOOL ID) of a
' Flange Joint Progress workbook with data read from the database for the current matter. Database
' rows are loaded from a stored procedure and indexed by a key built from iso number and BT
' number, with duplicate keys mapped to Nothing. The spreadsheet rows are then classified against
' that index into a preview table, shown for confirmation, and written through Excel automation
' into a copy of the workbook. The preview and the writer read the same dictionary, so the rows
' marked MATCH are exactly the rows that get written.
Imports System.Data.Common
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices

Partial Public Class LorneRel_ResumenImportacionForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Item shown in a list through ToString, which returns only the label; null arguments become
    ''' empty strings so the properties are never Nothing.
    ''' </summary>
    Private NotInheritable Class ItemFicheroImportacionSesion
        Public ReadOnly Property IdFichero As Long
        Public ReadOnly Property Etiqueta As String
        Public ReadOnly Property TipoFichero As String
        Public ReadOnly Property NombreFichero As String

        Public Sub New(idFichero As Long, etiqueta As String, Optional tipoFichero As String = "", Optional nombreFichero As String = "")
            _IdFichero = idFichero
            _Etiqueta = If(etiqueta, "")
            ' The file type is trimmed and upper-cased invariantly, so " xlsx " is stored as
            ' "XLSX" and comparisons against it need no further normalisation.
            _TipoFichero = If(tipoFichero, "").Trim().ToUpperInvariant()
            _NombreFichero = If(nombreFichero, "")
        End Sub

        Public Overrides Function ToString() As String
            Return Etiqueta
        End Function
    End Class

    Private NotInheritable Class SqlPreviewResultado
        Public Property SqlConsolidado As String
        Public Property SqlDetallado As String
        Public Property RutaConsolidado As String
        Public Property RutaDetallado As String
        Public Property RutaValidacion As String
    End Class

    ''' <summary>
    ''' One validation finding for the SQL preview, pairing a severity with its message text.
    ''' </summary>
    Private NotInheritable Class IncidenciaValidacionSqlPreview
        Public Property Severidad As SeveridadValidacionSqlPreview
        Public Property Mensaje As String
    End Class

    ''' <summary>
    ''' Result bundle for the per-date client production run: the generated tables, DWIR numbering
    ''' values, batch id, counts of rows lacking a heat number per trace, and the file name.
    ''' </summary>
    Private Class ProduccionClientePorFechaResult
        Public Property Tablas As List(Of DataTable)
        Public Property DwirPrefijo As String
        Public Property DwirPropuesto As String
        Public Property DwirUltimoUsado As String
        Public Property IdEnvioLote As Long
        Public Property TotalSinColadaTrace1 As Integer
        Public Property TotalSinColadaTrace2 As Integer
        Public Property NombreFichero As String
    End Class

    Private Class ProduccionClientePreviewOpciones
    End Class

    Partial Private NotInheritable Class ResultadoFase1SegundoPlano
        Public Property Ok As Boolean
        Public Property UsuarioYaAvisado As Boolean
        Public Property MensajeError As String
    End Class

    ''' <summary>
    ''' Collects every missing header before throwing, so one error names all absent columns;
    ''' Columna returning zero or less is treated as absent.
    ''' </summary>
    Private Shared Sub ValidarColumnasRellenoFlangeJoint(plantilla As FlangeJointXlsxReader.PlantillaFlangeJointLeida)
        Dim faltantes As New List(Of String)
        For Each columna As String In {"JOINT DATE", "REPORT NBR", "JOINTER", "TAG NBR", "TIGHTENING TOOL ID"}
            If plantilla.Columna(columna) <= 0 Then faltantes.Add(columna)
        Next
        If faltantes.Count > 0 Then
            Throw New InvalidOperationException("El fichero no contiene las columnas de relleno esperadas: " & String.Join(", ", faltantes) & ".")
        End If
    End Sub

    ''' <summary>
    ''' Returns an empty list when no result set has both id_union and bt_no; otherwise only that
    ''' first qualifying table is read.
    ''' </summary>
    Private Function CargarDatasetRellenoBridadas() As List(Of DatoRellenoBridada)
        Dim datos As New List(Of DatoRellenoBridada)()
        Dim cnx As New Conexion(Nothing)
        Try
            AbrirConexionConsultaLarga(cnx)
            Using cmd As New MySqlConnector.MySqlCommand("CALL sp_cliente_bridadas_dataset_relleno_fichero(@p_id_asunto)", cnx.conexion)
                ' Long timeout (240 seconds) because the procedure builds the whole dataset for
                ' the matter in one call.
                cmd.CommandTimeout = 240
                cmd.Parameters.AddWithValue("@p_id_asunto", _imp._asunto)
                Dim ds As New DataSet()
                Using da As New MySqlConnector.MySqlDataAdapter(cmd)
                    da.Fill(ds)
                End Using
                For Each table As DataTable In ds.Tables
                    ' The procedure can return several result sets, so the data table is
                    ' recognised by its columns rather than by position.
                    If Not table.Columns.Contains("id_union") OrElse Not table.Columns.Contains("bt_no") Then Continue For
                    For Each dr As DataRow In table.Rows
                        ' Convert.ToString turns DBNull into an empty string, so null text fields
                        ' become "" after Trim; a null id_union would make Convert.ToInt32 throw
                        ' and abort the load.
                        datos.Add(New DatoRellenoBridada() With {
                            .IdUnion = Convert.ToInt32(dr("id_union"), CultureInfo.InvariantCulture),
                            .IsoNumber = Convert.ToString(dr("iso_number"), CultureInfo.InvariantCulture).Trim(),
                            .BtNo = Convert.ToString(dr("bt_no"), CultureInfo.InvariantCulture).Trim(),
                            .JointDate = Convert.ToString(dr("joint_date"), CultureInfo.InvariantCulture).Trim(),
                            .ReportNbr = Convert.ToString(dr("report_nbr"), CultureInfo.InvariantCulture).Trim(),
                            .Jointer = Convert.ToString(dr("jointer"), CultureInfo.InvariantCulture).Trim(),
                            .TagNbr = Convert.ToString(dr("tag_nbr"), CultureInfo.InvariantCulture).Trim(),
                            .TighteningToolId = Convert.ToString(dr("tightening_tool_id"), CultureInfo.InvariantCulture).Trim()
                        })
                    Next
                    ' Stops after the first matching table so rows are never taken from two result
                    ' sets.
                    Exit For
                Next
            End Using
        Finally
            ' The connection is closed in Finally so a failing query or fill does not leave it
            ' open.
            CerrarConexionConsultaLarga(cnx)
        End Try
        Return datos
    End Function

    ''' <summary>
    ''' Keys compare case-insensitively, so "ISO-1"/"bt2" and "iso-1"/"BT2" collide. A key seen
    ''' twice is set to Nothing and stays Nothing for any later repeats, which marks it ambiguous:
    ''' two database rows with the same iso and BT give one entry whose value is Nothing.
    ''' </summary>
    Private Shared Function ConstruirDiccionarioRellenoBridadas(datos As List(Of DatoRellenoBridada)) As Dictionary(Of String, DatoRellenoBridada)
        Dim claves As New Dictionary(Of String, DatoRellenoBridada)(StringComparer.OrdinalIgnoreCase)
        For Each dato As DatoRellenoBridada In datos
            Dim clave As String = FlangeJointXlsxReader.ClaveIsoBt(dato.IsoNumber, dato.BtNo)
            If claves.ContainsKey(clave) Then
                claves(clave) = Nothing
            Else
                claves(clave) = dato
            End If
        Next
        Return claves
    End Function

    ''' <summary>
    ''' Builds one preview row per spreadsheet row, in file order, so fila_excel lets the user find
    ''' each row in the workbook.
    ''' </summary>
    Private Shared Function ConstruirPreviewRellenoFlangeJoint(
        plantilla As FlangeJointXlsxReader.PlantillaFlangeJointLeida,
        claves As Dictionary(Of String, DatoRellenoBridada),
        datosBd As List(Of DatoRellenoBridada)) As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("fila_excel", GetType(Integer))
        dt.Columns.Add("iso_number", GetType(String))
        dt.Columns.Add("bt_no", GetType(String))
        dt.Columns.Add("estado", GetType(String))
        dt.Columns.Add("joint_date", GetType(String))
        dt.Columns.Add("report_nbr", GetType(String))
        dt.Columns.Add("jointer", GetType(String))
        dt.Columns.Add("tag_nbr", GetType(String))
        dt.Columns.Add("tightening_tool_id", GetType(String))
        dt.Columns.Add("id_union", GetType(Integer))
        For Each fila As FlangeJointXlsxReader.FilaFlangeJoint In plantilla.Filas
            Dim clave As String = FlangeJointXlsxReader.ClaveIsoBt(fila.IsoNumber, fila.BtNo)
            Dim dato As DatoRellenoBridada = Nothing
            ' TryGetValue distinguishes three cases: key absent (no match), key present with
            ' Nothing (ambiguous), key present with data (match).
            Dim match As Boolean = claves.TryGetValue(clave, dato)
            Dim row As DataRow = dt.NewRow()
            row("fila_excel") = fila.FilaExcel
            row("iso_number") = fila.IsoNumber
            row("bt_no") = fila.BtNo
            ' Unmatched and ambiguous rows keep id_union 0 and leave the five tightening columns
            ' as DBNull, which the grid shows blank.
            If Not match Then
                row("estado") = "SIN_MATCH_BD"
                row("id_union") = 0
            ElseIf dato Is Nothing Then
                row("estado") = "AMBIGUA"
                row("id_union") = 0
            Else
                row("estado") = "MATCH"
                row("joint_date") = dato.JointDate
                row("report_nbr") = dato.ReportNbr
                row("jointer") = dato.Jointer
                row("tag_nbr") = dato.TagNbr
                row("tightening_tool_id") = dato.TighteningToolId
                row("id_union") = dato.IdUnion
            End If
            dt.Rows.Add(row)
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Shows a maximized modal dialog with the summary counts and the read-only preview grid;
    ''' returns True only when the dialog closes with OK, so closing the window counts as
    ''' cancelling.
    ''' </summary>
    Private Function MostrarPreviewRellenoFlangeJoint(dtPreview As DataTable,
                                                      totalFichero As Integer,
                                                      conMatch As Integer,
                                                      sinMatchBd As Integer,
                                                      ambiguas As Integer,
                                                      bdSinFila As Integer) As Boolean
        Dim confirmado As Boolean = False
        Using frm As New Form()
            frm.Text = "Control cliente · Rellenar Flange Joint Progress"
            frm.StartPosition = FormStartPosition.CenterParent
            frm.WindowState = FormWindowState.Maximized

            Dim root As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 1,
                .RowCount = 3
            }
            root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
            ' The button row has a fixed 44-pixel height while the grid takes all remaining space.
            root.RowStyles.Add(New RowStyle(SizeType.Absolute, 44.0F))

            ' The ambiguous count is appended to the summary only when it is above zero.
            Dim lbl As New Label() With {
                .AutoSize = True,
                .Font = New Font("Tahoma", 9.0F, FontStyle.Bold),
                .Margin = New Padding(8, 8, 12, 6),
                .Text = $"Filas fichero: {totalFichero.ToString(CultureInfo.InvariantCulture)}  |  Emparejadas (se escriben AA-AE): {conMatch.ToString(CultureInfo.InvariantCulture)}  |  Sin match en BD: {sinMatchBd.ToString(CultureInfo.InvariantCulture)}{If(ambiguas > 0, "  |  Ambiguas (no se rellenan): " & ambiguas.ToString(CultureInfo.InvariantCulture), "")}  |  Uniones BD con apriete sin fila en fichero: {bdSinFila.ToString(CultureInfo.InvariantCulture)}"
            }

            Dim dg As New DataGridView() With {
                .Dock = DockStyle.Fill,
                .ReadOnly = True,
                .AllowUserToAddRows = False,
                .AllowUserToDeleteRows = False,
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells,
                .DataSource = dtPreview
            }

            Dim pnl As New FlowLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .FlowDirection = FlowDirection.RightToLeft,
                .Padding = New Padding(8)
            }
            ' With RightToLeft flow the first button added (Cancelar) sits at the far right, and
            ' Rellenar fichero to its left.
            Dim btnCancelar As New Button() With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel, .AutoSize = True}
            Dim btnRellenar As New Button() With {.Text = "Rellenar fichero", .DialogResult = DialogResult.OK, .AutoSize = True}
            pnl.Controls.Add(btnCancelar)
            pnl.Controls.Add(btnRellenar)

            root.Controls.Add(lbl, 0, 0)
            root.Controls.Add(dg, 0, 1)
            root.Controls.Add(pnl, 0, 2)
            frm.Controls.Add(root)

            ' Enter confirms and Escape cancels.
            frm.AcceptButton = btnRellenar
            frm.CancelButton = btnCancelar
            confirmado = frm.ShowDialog(Me) = DialogResult.OK
        End Using
        Return confirmado
    End Function

    ''' <summary>
    ''' Writes matched values into a copy of the template and returns the output path and the number
    ''' of rows written; the template file itself is opened but not saved.
    ''' </summary>
    Private Function EscribirRellenoFlangeJoint(
        rutaPlantilla As String,
        plantilla As FlangeJointXlsxReader.PlantillaFlangeJointLeida,
        claves As Dictionary(Of String, DatoRellenoBridada)) As ResultadoRellenoFlangeJoint

        Dim resultado As New ResultadoRellenoFlangeJoint()
        Dim carpeta As String = Path.GetDirectoryName(rutaPlantilla)
        ' A path without a directory part (a bare file name) falls back to the Flange Joint
        ' Progress folder.
        If String.IsNullOrWhiteSpace(carpeta) Then carpeta = ObtenerCarpetaFlangeJointProgress()
        ' Example: "C:\datos\progreso.xlsx" produces "C:\datos\progreso_relleno.xlsx".
        resultado.RutaSalida = Path.Combine(carpeta, Path.GetFileNameWithoutExtension(rutaPlantilla) & "_relleno.xlsx")

        ' Column numbers are looked up once by header; ValidarColumnasRellenoFlangeJoint rejects
        ' templates where any of these would be zero or less.
        Dim colJointDate As Integer = plantilla.Columna("JOINT DATE")
        Dim colReportNbr As Integer = plantilla.Columna("REPORT NBR")
        Dim colJointer As Integer = plantilla.Columna("JOINTER")
        Dim colTagNbr As Integer = plantilla.Columna("TAG NBR")
        Dim colTightening As Integer = plantilla.Columna("TIGHTENING TOOL ID")

        Dim excelApp As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim ws As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Try
            excelApp = New Microsoft.Office.Interop.Excel.Application()
            ' Suppressing alerts keeps Excel from showing prompts such as replacing an existing
            ' output file, which would block an invisible instance.
            excelApp.DisplayAlerts = False
            wb = excelApp.Workbooks.Open(rutaPlantilla)
            ' Only the first worksheet is filled; FilaExcel is used directly as the sheet row
            ' number.
            ws = CType(wb.Worksheets(1), Microsoft.Office.Interop.Excel.Worksheet)

            For Each fila As FlangeJointXlsxReader.FilaFlangeJoint In plantilla.Filas
                Dim dato As DatoRellenoBridada = Nothing
                ' Same skip rules as the preview: unmatched keys and ambiguous keys (value
                ' Nothing) are left untouched in the sheet.
                If Not claves.TryGetValue(FlangeJointXlsxReader.ClaveIsoBt(fila.IsoNumber, fila.BtNo), dato) Then Continue For
                If dato Is Nothing Then Continue For
                ws.Cells(fila.FilaExcel, colJointDate).Value = dato.JointDate
                ws.Cells(fila.FilaExcel, colReportNbr).Value = dato.ReportNbr
                ws.Cells(fila.FilaExcel, colJointer).Value = dato.Jointer
                ws.Cells(fila.FilaExcel, colTagNbr).Value = dato.TagNbr
                ws.Cells(fila.FilaExcel, colTightening).Value = dato.TighteningToolId
                ' Counts spreadsheet rows, not distinct unions; two sheet rows sharing a key would
                ' each be written and counted.
                resultado.FilasEscritas += 1
            Next

            ' Saving under the new name in the xlsx format leaves the template unmodified on disk.
            wb.SaveAs(resultado.RutaSalida,
                      Microsoft.Office.Interop.Excel.XlFileFormat.xlOpenXMLWorkbook,
                      Type.Missing,
                      Type.Missing,
                      Type.Missing,
                      Type.Missing,
                      Microsoft.Office.Interop.Excel.XlSaveAsAccessMode.xlNoChange,
                      Type.Missing,
                      Type.Missing,
                      Type.Missing,
                      Type.Missing,
                      Type.Missing)
        Finally
            ' Closing without saving discards the in-memory changes to the template. The order is
            ' close, then quit, then release the COM references, so Excel can shut down instead of
            ' remaining as a background process.
            If wb IsNot Nothing Then wb.Close(False)
            If excelApp IsNot Nothing Then excelApp.Quit()
            LiberarComObject(ws)
            LiberarComObject(wb)
            LiberarComObject(excelApp)
        End Try

        Return resultado
    End Function

End Class
