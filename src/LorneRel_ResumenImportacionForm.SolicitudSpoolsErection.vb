' Drives two client steps for spools: generating a spool request from the database, previewing and
' exporting it, and later filling an Erection Progress template with dates taken from the
' database. Request generation calls a stored procedure, copies every result set, and then picks
' the data table and the summary table by their column signatures; the summary supplies the spool
' count and the lot id. The fill path resolves the template (a workbook, or the first workbook
' inside a ZIP), reads its rows, builds the table of lot spools missing from the template, then
' opens the template in Excel through COM, writes dates row by row and saves a copy. Each database
' query here opens its own long-query connection and closes it in a Finally block. Output files go
' to one fixed folder, created on demand, and the field _ultimoIdEnvioLoteSpool is shared as the
' remembered lot id.
Imports System.Data
Imports System.Globalization
Imports System.IO
Imports System.Windows.Forms
Imports MySqlConnector

Partial Public Class LorneRel_ResumenImportacionForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Appends a titled bullet list followed by a blank line; a null list counts as zero. For
    ''' example, title "Errores" with items {"a","b"} gives "Errores (2):", "  • a", "  • b", while
    ''' a null or empty list gives "Errores (0):" and "  (ninguno)".
    ''' </summary>
    Private Shared Sub AppendLineLista(sb As System.Text.StringBuilder, titulo As String, items As IList(Of String))
        sb.AppendLine(titulo & " (" & (If(items Is Nothing, 0, items.Count)).ToString(CultureInfo.InvariantCulture) & "):")
        If items Is Nothing OrElse items.Count = 0 Then
            sb.AppendLine("  (ninguno)")
        Else
            For Each elemento As String In items
                sb.AppendLine("  • " & elemento)
            Next
        End If
        sb.AppendLine()
    End Sub
    Private Sub InicializarBotonesSpoolsErectionProgress(host As Control)
        ' Both buttons are created here as form fields and added to the host in step order,
        ' request first and Erection Progress fill second, so they must be built before any code
        ' refers to them.
        btnClienteGenerarSolicitudSpools = New Button() With {
            .AutoSize = True, .Name = "btnClienteGenerarSolicitudSpools",
            .Padding = New Padding(4, 0, 4, 0),
            .Text = "1) Generar solicitud spools (fichero 1)"
        }
        btnClienteRellenarErectionProgress = New Button() With {
            .AutoSize = True, .Name = "btnClienteRellenarErectionProgress",
            .Padding = New Padding(4, 0, 4, 0),
            .Text = "2) Rellenar Erection Progress (fichero 2)"
        }
        host.Controls.Add(btnClienteGenerarSolicitudSpools)
        host.Controls.Add(btnClienteRellenarErectionProgress)
    End Sub

    ''' <summary>
    ''' Asks the user for a lot id, pre-filled with the last remembered id when it is positive, and
    ''' returns 0 for anything unusable. A cancelled box or blank text gives 0; " 42 " gives 42
    ''' after trimming; "-3", "0" or "abc" give 0, so callers treat 0 as "no lot".
    ''' </summary>
    Private Function SolicitarIdEnvioLoteSpoolManual() As Long
        Dim entrada As String = InputBox(
            "Indique id_envio_lote_spool de la solicitud generada:",
            "Lote spools",
            If(_ultimoIdEnvioLoteSpool > 0, _ultimoIdEnvioLoteSpool.ToString(CultureInfo.InvariantCulture), ""))
        Dim idLote As Long = 0
        ' Guards the Trim call below against a null reply.
        If entrada Is Nothing Then entrada = ""
        If Long.TryParse(entrada.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, idLote) AndAlso idLote > 0 Then
            Return idLote
        End If
        Return 0
    End Function

    Private Function ObtenerCarpetaErectionProgress() As String
        Return ObtenerCarpetaErectionProgressStatic()
    End Function

    ''' <summary>
    ''' Turns the user's pick into a path to an Excel workbook. An .xlsx or .xls path is returned
    ''' unchanged; a .zip is scanned and its first Excel entry is written out next to the ZIP; any
    ''' other extension, a blank path or a missing file throws.
    ''' </summary>
    Private Shared Function ResolverRutaPlantillaErectionProgress(rutaEntrada As String) As String
        If String.IsNullOrWhiteSpace(rutaEntrada) Then Throw New ArgumentException("Ruta de plantilla vacía.")
        If Not File.Exists(rutaEntrada) Then Throw New FileNotFoundException("No se encuentra el fichero de plantilla.", rutaEntrada)
        Dim ext As String = Path.GetExtension(rutaEntrada).ToLowerInvariant()

        ' Plantilla Excel directa (xlsx/xls) -> se usa tal cual
        If ext = ".xlsx" OrElse ext = ".xls" Then Return rutaEntrada

        ' ZIP de LorneRel -> extraer el fichero Excel interno junto al ZIP
        If ext = ".zip" Then
            ' When the path has no directory part, the fixed Erection Progress folder is used as
            ' the extraction target instead.
            Dim carpetaDestino As String = Path.GetDirectoryName(rutaEntrada)
            If String.IsNullOrWhiteSpace(carpetaDestino) Then
                carpetaDestino = ObtenerCarpetaErectionProgressStatic()
            End If
            Dim rutaExcel As String = Nothing
            Using zin As New ICSharpCode.SharpZipLib.Zip.ZipInputStream(File.OpenRead(rutaEntrada))
                Dim entry As ICSharpCode.SharpZipLib.Zip.ZipEntry = zin.GetNextEntry()
                Do While entry IsNot Nothing
                    If Not entry.IsDirectory Then
                        ' Keeps only the entry's file name, so folders inside the archive are
                        ' flattened and the workbook always lands directly in the target folder.
                        Dim nombre As String = Path.GetFileName(entry.Name.Replace("/"c, "\"c))
                        If nombre.Length > 0 Then
                            Dim extEntry As String = Path.GetExtension(nombre).ToLowerInvariant()
                            If extEntry = ".xlsx" OrElse extEntry = ".xls" Then
                                Dim rutaSalida As String = Path.Combine(carpetaDestino, nombre)
                                ' File.Create overwrites an existing file of the same name, so
                                ' re-extracting the same ZIP replaces the earlier copy.
                                Using fs As FileStream = File.Create(rutaSalida)
                                    Dim buf(8191) As Byte, leidos As Integer
                                    Do
                                        ' Read on the ZIP stream returns bytes of the current
                                        ' entry only and 0 at its end, which ends the copy loop;
                                        ' the buffer holds 8 KB.
                                        leidos = zin.Read(buf, 0, buf.Length)
                                        If leidos > 0 Then fs.Write(buf, 0, leidos)
                                    Loop While leidos > 0
                                End Using
                                rutaExcel = rutaSalida
                                ' Stops at the first Excel entry; any later workbooks in the
                                ' archive are ignored.
                                Exit Do
                            End If
                        End If
                    End If
                    entry = zin.GetNextEntry()
                Loop
            End Using
            ' Reached when the archive held no .xlsx or .xls entry, including when it is empty.
            If String.IsNullOrWhiteSpace(rutaExcel) Then Throw New InvalidOperationException("El ZIP de LorneRel no contiene ningún fichero Excel (.xlsx / .xls).")
            Return rutaExcel
        End If

        Throw New InvalidOperationException("Formato no soportado (" & ext & "). Seleccione el .zip o .xlsx de LorneRel.")
    End Function

    Private Shared Function ObtenerCarpetaErectionProgressStatic() As String
        ' CreateDirectory does nothing when the folder already exists, so every caller gets an
        ' existing folder back.
        Dim carpeta As String = "C:\Solvirel_dodom\importacion_cliente\Erection Progress"
        Directory.CreateDirectory(carpeta)
        Return carpeta
    End Function

    ''' <summary>
    ''' Runs the request procedure and returns its result sets plus the spool count and lot id read
    ''' from the summary. The file name is the reference date as yyyyMMdd followed by
    ''' "-GenerateTemplateThroughExcel.xlsx", the same pattern GuardarSolicitudSpoolsEnExcel uses,
    ''' so the name and path sent to the procedure match the file that export writes.
    ''' </summary>
    Private Function EjecutarSolicitudSpoolsCliente(fechaRef As Date, confirmar As Boolean) As ResultadoSolicitudSpools
        Dim resultado As New ResultadoSolicitudSpools()
        Dim nombreFichero As String = $"{fechaRef.ToString("yyyyMMdd", CultureInfo.InvariantCulture)}-GenerateTemplateThroughExcel.xlsx"
        Dim rutaFichero As String = Path.Combine(ObtenerCarpetaErectionProgress(), nombreFichero)
        Dim consulta As New Conexion(Nothing)

        Try
            AbrirConexionConsultaLarga(consulta)

            Using cmd As New MySqlCommand("CALL sp_cliente_spools_generar_dataset_solicitud(@p_id_asunto, @p_fecha_referencia, @p_nombre_fichero, @p_ruta_fichero, @p_e_crear, @p_confirmar)", consulta.conexion)
                cmd.CommandType = CommandType.Text
                ' Allows up to 180 seconds, since the procedure builds the whole dataset in one
                ' call.
                cmd.CommandTimeout = 180
                cmd.Parameters.AddWithValue("@p_id_asunto", _imp._asunto)
                cmd.Parameters.AddWithValue("@p_fecha_referencia", fechaRef.Date)
                cmd.Parameters.AddWithValue("@p_nombre_fichero", nombreFichero)
                cmd.Parameters.AddWithValue("@p_ruta_fichero", rutaFichero)
                ' Falls back to "sistema" as the creating user when no authenticated id is set.
                cmd.Parameters.AddWithValue("@p_e_crear", If(_imp._auth_id IsNot Nothing, _imp._auth_id, "sistema"))
                ' The procedure receives the confirm flag as 1 or 0.
                cmd.Parameters.AddWithValue("@p_confirmar", If(confirmar, 1, 0))

                Dim ds As New DataSet()
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(ds)
                End Using

                For Each tabla As DataTable In ds.Tables
                    ' Copies each table so the result holds tables independent of the local
                    ' DataSet.
                    resultado.Tablas.Add(tabla.Copy())
                Next
            End Using

            ' The summary table is located by its columns, not by position, so the order of result
            ' sets does not matter.
            Dim resumen As DataTable = ObtenerTablaResumenSolicitudSpools(resultado.Tablas)
            If resumen IsNot Nothing AndAlso resumen.Rows.Count > 0 Then
                Dim fila As DataRow = resumen.Rows(0)
                If resumen.Columns.Contains("total_spools") Then
                    ' A missing or non-numeric value makes TryParse leave 0, so the count and the
                    ' lot id default to 0 instead of throwing.
                    Integer.TryParse(Convert.ToString(fila("total_spools"), CultureInfo.InvariantCulture), resultado.TotalSpools)
                End If
                If resumen.Columns.Contains("id_envio_lote_spool") Then
                    Long.TryParse(Convert.ToString(fila("id_envio_lote_spool"), CultureInfo.InvariantCulture), resultado.IdEnvioLoteSpool)
                End If
            End If
        Finally
            ' Runs even when the procedure or Fill throws, so the connection is never left open.
            CerrarConexionConsultaLarga(consulta)
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Returns the first table that has both "ISO NUMBER" and "SPOOL NO" columns, or Nothing when
    ''' no table matches or the list is null.
    ''' </summary>
    Private Shared Function ObtenerTablaSolicitudSpools(tablas As IList(Of DataTable)) As DataTable
        If tablas Is Nothing Then Return Nothing

        For Each tabla As DataTable In tablas
            If tabla IsNot Nothing AndAlso tabla.Columns.Contains("ISO NUMBER") AndAlso tabla.Columns.Contains("SPOOL NO") Then
                Return tabla
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first table carrying both "fecha_referencia" and "total_spools", which marks the
    ''' summary result set; Nothing otherwise.
    ''' </summary>
    Private Shared Function ObtenerTablaResumenSolicitudSpools(tablas As IList(Of DataTable)) As DataTable
        If tablas Is Nothing Then Return Nothing

        For Each tabla As DataTable In tablas
            If tabla IsNot Nothing AndAlso tabla.Columns.Contains("fecha_referencia") AndAlso tabla.Columns.Contains("total_spools") Then
                Return tabla
            End If
        Next

        Return Nothing
    End Function

    Private Function GuardarSolicitudSpoolsEnExcel(dataset As DataTable, fechaRef As Date) As String
        ' Works on a copy so the internal columns removed below stay available in the caller's
        ' table.
        Dim datasetExcel As DataTable = dataset.Copy()
        For Each colId As String In New String() {"id_tramo", "motivo_inclusion"}
            If datasetExcel.Columns.Contains(colId) Then
                datasetExcel.Columns.Remove(colId)
            End If
        Next
        Dim nombreFichero As String = fechaRef.ToString("yyyyMMdd", CultureInfo.InvariantCulture) & "-GenerateTemplateThroughExcel.xlsx"
        Dim rutaFichero As String = Path.Combine(ObtenerCarpetaErectionProgress(), nombreFichero)
        Dim exporter As New Formatos_Excel(CStr(_imp._asunto), _imp._auth_id, CStr(_imp._id_cliente))
        ' A False result from the exporter is turned into an exception, so a returned path always
        ' follows a successful export.
        If Not exporter.ExportarDataTableAExcel(datasetExcel, rutaFichero, "Sheet1", "solicitud_spools") Then
            Throw New InvalidOperationException("Error al exportar Excel solicitud spools.")
        End If
        Return rutaFichero
    End Function

    ''' <summary>
    ''' Shows the request in a maximized modal window: a bold summary line with the total and the
    ''' lot on top, and a read-only grid filling the rest. The Using block disposes the window once
    ''' it is closed.
    ''' </summary>
    Private Sub MostrarVistaPreviaSolicitudSpools(dataset As DataTable, fechaRef As Date, totalSpools As Integer, idLote As Long)
        Using frm As New Form()
            frm.Text = "Control cliente · Solicitud spools (fichero 1)"
            frm.StartPosition = FormStartPosition.CenterParent
            frm.WindowState = FormWindowState.Maximized

            Dim layout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
            layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            ' The first row sizes to the label; the second takes all remaining height for the
            ' grid.
            layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

            Dim lblResumen As New Label() With {
                .AutoSize = True,
                .Font = New Font("Tahoma", 9, FontStyle.Bold),
                .Margin = New Padding(8, 6, 8, 6),
                .Text = "Total spools: " & totalSpools.ToString(CultureInfo.InvariantCulture) &
                        "  |  Criterio: pendientes vs último SDUMP  |  Lote: " & idLote.ToString(CultureInfo.InvariantCulture) &
                        "  |  WELD NO / FLANGE NO: vacíos"
            }

            Dim dg As New DataGridView() With {
                .Dock = DockStyle.Fill,
                .ReadOnly = True,
                .AllowUserToAddRows = False,
                .AllowUserToDeleteRows = False,
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells,
                .DataSource = dataset
            }
            layout.Controls.Add(lblResumen, 0, 0)
            layout.Controls.Add(dg, 0, 1)
            frm.Controls.Add(layout)
            frm.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Returns the remembered lot id when one is set; otherwise asks the database for the last open
    ''' lot of the current matter. Returns 0 when the procedure returns no row.
    ''' </summary>
    Private Function ResolverIdEnvioLoteSpoolsActivo() As Long
        If _ultimoIdEnvioLoteSpool > 0 Then
            Return _ultimoIdEnvioLoteSpool
        End If

        Dim consulta As New Conexion(Nothing)
        Try
            AbrirConexionConsultaLarga(consulta)
            Using cmd As New MySqlCommand("CALL sp_cliente_spools_ultimo_lote_abierto(@p_id_asunto)", consulta.conexion)
                cmd.Parameters.AddWithValue("@p_id_asunto", _imp._asunto)
                Using rd As MySqlDataReader = cmd.ExecuteReader()
                    If rd.Read() Then
                        ' Returning from inside the Using and Try blocks still disposes the reader
                        ' and command and runs the Finally that closes the connection.
                        Return Convert.ToInt64(rd("id_envio_lote_spool"), CultureInfo.InvariantCulture)
                    End If
                End Using
            End Using
        Finally
            CerrarConexionConsultaLarga(consulta)
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Loads the export dates of every spool for the matter, keyed by ISO number and spool number
    ''' with case-insensitive matching.
    ''' </summary>
    Private Function CargarFechasSpoolsExportBd() As Dictionary(Of String, SpoolFechasExport)
        Dim resultado As New Dictionary(Of String, SpoolFechasExport)(StringComparer.OrdinalIgnoreCase)
        Dim consulta As New Conexion(Nothing)

        Try
            AbrirConexionConsultaLarga(consulta)
            Using cmd As New MySqlCommand("CALL sp_cliente_spools_obtener_fechas_export(@p_id_asunto)", consulta.conexion)
                cmd.Parameters.AddWithValue("@p_id_asunto", _imp._asunto)
                Using rd As MySqlDataReader = cmd.ExecuteReader()
                    Do While rd.Read()
                        Dim iso As String = Convert.ToString(rd("iso_number"), CultureInfo.InvariantCulture).Trim()
                        Dim spool As String = Convert.ToString(rd("spool_no"), CultureInfo.InvariantCulture).Trim()
                        ' Rows with a blank ISO or spool value are skipped, since they cannot be
                        ' matched against template rows.
                        If iso.Length = 0 OrElse spool.Length = 0 Then Continue Do
                        Dim item As New SpoolFechasExport()
                        item.IdTramo = Convert.ToInt32(rd("id_tramo"), CultureInfo.InvariantCulture)
                        item.FechaErected = LeerFechaOpcional(rd, "fecha_erected")
                        item.FechaWeldedBolt = LeerFechaOpcional(rd, "fecha_welded_bolt")
                        item.FechaSupported = LeerFechaOpcional(rd, "fecha_supported")
                        item.FechaToSite = LeerFechaOpcional(rd, "fecha_to_site")
                        item.FechaFabricated = LeerFechaOpcional(rd, "fecha_fabricated")
                        item.FechaShipmentDate = LeerFechaOpcional(rd, "fecha_shipment_date")
                        ' Assigning through the indexer means a later row with the same key
                        ' replaces the earlier one rather than throwing.
                        resultado(ClaveSpool(iso, spool)) = item
                    Loop
                End Using
            End Using
        Finally
            CerrarConexionConsultaLarga(consulta)
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Returns Nothing for a database null, otherwise the date with its time part dropped.
    ''' </summary>
    Private Shared Function LeerFechaOpcional(rd As MySqlDataReader, columna As String) As Date?
        If rd.IsDBNull(rd.GetOrdinal(columna)) Then Return Nothing
        Return rd.GetDateTime(rd.GetOrdinal(columna)).Date
    End Function

    ''' <summary>
    ''' Loads the detail rows of the given lot into a new table; the table is returned even when it
    ''' is empty.
    ''' </summary>
    Private Function CargarDetalleLoteSpools(idLote As Long) As DataTable
        Dim dt As New DataTable()
        Dim consulta As New Conexion(Nothing)
        Try
            AbrirConexionConsultaLarga(consulta)
            Using cmd As New MySqlCommand("CALL sp_cliente_spools_listar_det_lote(@p_id)", consulta.conexion)
                cmd.Parameters.AddWithValue("@p_id", idLote)
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        Finally
            CerrarConexionConsultaLarga(consulta)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Reads the template, rejects it when no header row is found or when it has neither an ERECTED
    ''' nor a WELDED BOLT column (one of them is enough), and copies each data row into the
    ''' analysis. The keys of those rows are then compared against the lot detail to build the table
    ''' of spools not returned.
    ''' </summary>
    Private Function AnalizarPlantillaErectionProgress(rutaPlantilla As String, fechasBd As Dictionary(Of String, SpoolFechasExport), detLote As DataTable, idLote As Long) As AnalisisPlantillaErection
        Dim analisis As New AnalisisPlantillaErection()
        Dim clavesEnPlantilla As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim plantilla As ErectionProgressXlsxReader.PlantillaErectionLeida = ErectionProgressXlsxReader.LeerPlantilla(rutaPlantilla)
        analisis.FilaCabecera = plantilla.FilaCabecera
        If analisis.FilaCabecera <= 0 Then
            Throw New InvalidOperationException("No se encontró la fila de cabecera con columnas ISO Number y Spool No. (suele ser la fila 8 en plantillas Erection Progress).")
        End If
        If Not plantilla.MapaColumnas.ContainsKey("ERECTED") AndAlso Not plantilla.MapaColumnas.ContainsKey("WELDED BOLT") Then
            Throw New InvalidOperationException("La plantilla no contiene columnas ERECTED / WELDED BOLT.")
        End If
        For Each fila As ErectionProgressXlsxReader.FilaPlantillaErectionDatos In plantilla.Filas
            Dim fep As New FilaPlantillaErection() With {
                .FilaExcel = fila.FilaExcel,
                .IsoNumber = fila.IsoNumber,
                .SpoolNo = fila.SpoolNo,
                .ColToSite = fila.ColToSite,
                .ColErected = fila.ColErected,
                .ColWeldedBolt = fila.ColWeldedBolt,
                .ColSupported = fila.ColSupported,
                .ColFabricated = fila.ColFabricated,
                .ColShipmentDate = fila.ColShipmentDate
            }
            analisis.Filas.Add(fep)
            ' The set removes duplicate keys, while TotalEnPlantilla below counts every row,
            ' duplicates included.
            clavesEnPlantilla.Add(ClaveSpool(fep.IsoNumber, fep.SpoolNo))
        Next

        analisis.TotalEnPlantilla = analisis.Filas.Count
        analisis.NoDevueltos = ConstruirTablaNoDevueltos(detLote, clavesEnPlantilla, fechasBd, idLote)
        ' A null result from the builder counts as zero spools not returned.
        analisis.TotalNoDevueltos = If(analisis.NoDevueltos Is Nothing, 0, analisis.NoDevueltos.Rows.Count)
        Return analisis
    End Function

    ''' <summary>
    ''' Opens the template in Excel, passes each row's dates from the database to the cell helper,
    ''' sums the helper's returns into FilasRellenadas and saves the workbook under the template's
    ''' name plus "_relleno.xlsx" in the Erection Progress folder; for example "plan.xlsx" becomes
    ''' "plan_relleno.xlsx".
    ''' </summary>
    Private Function RellenarYGuardarPlantillaErectionProgress(rutaPlantilla As String, analisis As AnalisisPlantillaErection, fechasBd As Dictionary(Of String, SpoolFechasExport)) As ResultadoRellenoErection
        Dim resultado As New ResultadoRellenoErection()
        Dim carpeta As String = ObtenerCarpetaErectionProgress()
        Dim nombreSalida As String = Path.GetFileNameWithoutExtension(rutaPlantilla) & "_relleno.xlsx"
        resultado.RutaSalida = Path.Combine(carpeta, nombreSalida)
        resultado.TotalEnPlantilla = analisis.TotalEnPlantilla
        resultado.TotalNoDevueltos = analisis.TotalNoDevueltos

        Dim xlApp As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim xlWb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim xlWs As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Try
            xlApp = New Microsoft.Office.Interop.Excel.Application()
            ' Turns off Excel prompts so the save below is not halted by a dialog.
            xlApp.DisplayAlerts = False
            xlWb = xlApp.Workbooks.Open(rutaPlantilla)
            xlWs = CType(xlWb.Worksheets(1), Microsoft.Office.Interop.Excel.Worksheet)

            For Each filaPlantilla As FilaPlantillaErection In analisis.Filas
                Dim item As SpoolFechasExport = Nothing
                ' When the spool has no database entry, item stays Nothing and every date passed
                ' below is Nothing.
                fechasBd.TryGetValue(ClaveSpool(filaPlantilla.IsoNumber, filaPlantilla.SpoolNo), item)
                resultado.FilasRellenadas += RellenarCeldaFechaSiVacia(xlWs, filaPlantilla.FilaExcel, filaPlantilla.ColFabricated, item?.FechaFabricated)
                resultado.FilasRellenadas += RellenarCeldaFechaSiVacia(xlWs, filaPlantilla.FilaExcel, filaPlantilla.ColToSite, item?.FechaToSite)
                resultado.FilasRellenadas += RellenarCeldaFechaSiVacia(xlWs, filaPlantilla.FilaExcel, filaPlantilla.ColErected, item?.FechaErected)
                resultado.FilasRellenadas += RellenarCeldaFechaSiVacia(xlWs, filaPlantilla.FilaExcel, filaPlantilla.ColWeldedBolt, item?.FechaWeldedBolt)
                resultado.FilasRellenadas += RellenarCeldaFechaSiVacia(xlWs, filaPlantilla.FilaExcel, filaPlantilla.ColSupported, item?.FechaSupported)
                resultado.FilasRellenadas += RellenarCeldaFechaSiVacia(xlWs, filaPlantilla.FilaExcel, filaPlantilla.ColShipmentDate, item?.FechaShipmentDate)
            Next

            ' Saved in the xlsx format regardless of the template's own format.
            xlWb.SaveAs(resultado.RutaSalida, Microsoft.Office.Interop.Excel.XlFileFormat.xlOpenXMLWorkbook)
        Finally
            ' The workbook is closed without saving again because SaveAs has already written the
            ' output; the COM objects are then released from worksheet to application.
            If xlWb IsNot Nothing Then xlWb.Close(False)
            If xlApp IsNot Nothing Then xlApp.Quit()
            LiberarComObject(xlWs)
            LiberarComObject(xlWb)
            LiberarComObject(xlApp)
        End Try

        Return resultado
    End Function

End Class
