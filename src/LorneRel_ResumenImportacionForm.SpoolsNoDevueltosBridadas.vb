' Covers two client-control workflows that share this form's connection and Excel helpers. In
' spool reconciliation, each lot detail row is matched to the returned template by a normalised
' ISO|spool key, and a stored procedure records the outcome for each row. Unmatched rows go into a
' table that the user edits in a dialog, and the edited reasons are written back. A closing
' procedure then records the lot totals. For flanged joints, a dataset is loaded through a stored
' procedure, previewed and written into a copy of an embedded workbook template. Each database
' step opens its own connection and closes it in a Finally block.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Class LorneRel_ResumenImportacionForm
    Inherits Form

    ''' <summary>
    ''' Excel cell indices are 1-based, so a non-positive row or column yields "" without touching
    ''' the sheet. Value2 is tried first, then Value. If both are null or reading them throws, the
    ''' displayed Text is used. An empty cell therefore comes back as "" because Convert.ToString of
    ''' Nothing is empty.
    ''' </summary>
    Private Shared Function LeerTextoCeldaExcel(hoja As Excel.Worksheet, fila As Integer, columna As Integer) As String
        If columna <= 0 OrElse fila <= 0 Then Return ""
        Dim celda As Object = hoja.Cells(fila, columna)
        Try
            Dim v2 As Object = celda.Value2
            If v2 IsNot Nothing AndAlso Not IsDBNull(v2) Then
                Return Convert.ToString(v2, CultureInfo.InvariantCulture).Trim()
            End If
            Dim v As Object = celda.Value
            If v IsNot Nothing AndAlso Not IsDBNull(v) Then
                Return Convert.ToString(v, CultureInfo.InvariantCulture).Trim()
            End If
        Catch
        End Try
        Return Convert.ToString(celda.Text, CultureInfo.InvariantCulture).Trim()
    End Function

    ''' <summary>
    ''' Returns the number of cells written, 0 or 1, so callers can sum fills across a sheet. A cell
    ''' that already shows any text is never overwritten. A missing date or a non-positive column
    ''' writes nothing.
    ''' </summary>
    Private Shared Function RellenarCeldaFechaSiVacia(hoja As Excel.Worksheet, fila As Integer, columna As Integer, fecha As Date?) As Integer
        If columna <= 0 OrElse Not fecha.HasValue Then Return 0
        If LeerTextoCeldaExcel(hoja, fila, columna).Length > 0 Then Return 0
        ' The date is stored as text with a two-digit day, an invariant English three-letter month
        ' and a four-digit year, separated by hyphens. It is not stored as an Excel date serial.
        hoja.Cells(fila, columna).Value = fecha.Value.ToString("dd-MMM-yyyy", CultureInfo.InvariantCulture)
        Return 1
    End Function

    ''' <summary>
    ''' Both parts are trimmed and upper-cased, so " ab-1 " with "s2" becomes "AB-1|S2". This
    ''' matches regardless of spacing or case. Neither argument may be Nothing, since Trim is called
    ''' on each.
    ''' </summary>
    Private Shared Function ClaveSpool(iso As String, spool As String) As String
        Return iso.Trim().ToUpperInvariant() & "|" & spool.Trim().ToUpperInvariant()
    End Function

    ''' <summary>Construye la tabla opcional de motivos. Opción férrea: no_devuelto = en_plantilla=0.</summary>
    Private Function ConstruirTablaNoDevueltos(detLote As DataTable, clavesPlantilla As HashSet(Of String), fechasBd As Dictionary(Of String, SpoolFechasExport), idLote As Long) As DataTable
        ' The columns are defined before the null check, so callers always get the same schema,
        ' even for an empty or missing detail table.
        Dim dt As New DataTable()
        dt.Columns.Add("id_envio_det_spool", GetType(Long))
        dt.Columns.Add("iso_number", GetType(String))
        dt.Columns.Add("spool_no", GetType(String))
        dt.Columns.Add("motivo_inclusion", GetType(String))
        dt.Columns.Add("motivo_sistema", GetType(String))
        dt.Columns.Add("motivo_no_devuelto", GetType(String))
        If detLote Is Nothing Then Return dt

        ' Every detail row triggers exactly one stored-procedure call. It is flagged EN_PLANTILLA
        ' with en_plantilla=1 when its key is in the template set. Otherwise it is flagged
        ' NO_DEVUELTO with 0 and added to the result table. Duplicate keys are processed once per
        ' row.
        For Each r As DataRow In detLote.Rows
            Dim iso = Convert.ToString(r("iso_number"), CultureInfo.InvariantCulture).Trim()
            Dim spool = Convert.ToString(r("spool_no"), CultureInfo.InvariantCulture).Trim()
            Dim clave = ClaveSpool(iso, spool)
            Dim idDet = Convert.ToInt64(r("id_envio_det_spool"), CultureInfo.InvariantCulture)
            If clavesPlantilla.Contains(clave) Then
                ' Matched spools carry no reasons, only whatever LorneRel dates the key has in
                ' fechasBd.
                ActualizarDetReconciliacionSpool(idDet, 1, "EN_PLANTILLA", Nothing, Nothing, fechasBd, clave)
                Continue For
            End If
            Dim motivoSistema = "NO_DEVUELTO_POR_LORNEREL"
            Dim drNd = dt.NewRow()
            drNd("id_envio_det_spool") = idDet
            drNd("iso_number") = iso
            drNd("spool_no") = spool
            drNd("motivo_inclusion") = Convert.ToString(r("motivo_inclusion"), CultureInfo.InvariantCulture)
            drNd("motivo_sistema") = motivoSistema
            ' A stored NULL reason becomes "" so the grid shows an empty editable cell. The
            ' procedure call below turns a blank reason back into NULL.
            drNd("motivo_no_devuelto") = If(r.IsNull("motivo_no_devuelto"), "", Convert.ToString(r("motivo_no_devuelto"), CultureInfo.InvariantCulture))
            dt.Rows.Add(drNd)
            ' This passes the reason already stored in the database. The user's edited text is
            ' saved separately after the dialog is accepted.
            ActualizarDetReconciliacionSpool(idDet, 0, "NO_DEVUELTO", motivoSistema, drNd("motivo_no_devuelto").ToString(), fechasBd, clave)
        Next
        Return dt
    End Function

    ''' <summary>Rellena _det con resultado de reconciliación (stored procedure; incluye fechas LorneRel si hay).</summary>
    Private Sub ActualizarDetReconciliacionSpool(idDet As Long, enPlantilla As Integer, estado As String, motivoSistema As String, motivoNoDevuelto As String, fechasBd As Dictionary(Of String, SpoolFechasExport), clave As String)
        ' All four dates stay Nothing, and are sent as NULL, unless fechasBd holds an entry for
        ' the same normalised key.
        Dim fe As Date? = Nothing, fw As Date? = Nothing, fs As Date? = Nothing, ft As Date? = Nothing
        Dim fSpool As SpoolFechasExport = Nothing
        ' On a miss, TryGetValue leaves fSpool as Nothing. The dictionary itself must not be
        ' Nothing.
        fechasBd.TryGetValue(clave, fSpool)
        If fSpool IsNot Nothing Then
            fe = fSpool.FechaErected
            fw = fSpool.FechaWeldedBolt
            fs = fSpool.FechaSupported
            ft = fSpool.FechaToSite
        End If

        ' A new connection is opened per detail row. The Finally block closes it even when the
        ' procedure call throws.
        Dim conexion_local As New Conexion
        Try
            AbrirConexionConsultaLarga(conexion_local)
            Using cmd As New MySqlConnector.MySqlCommand("CALL sp_cliente_spools_actualizar_det_reconciliacion(@p_id, @p_en_plantilla, @p_estado, @p_motivo_sistema, @p_motivo_no_devuelto, @p_fe, @p_fw, @p_fs, @p_ft, @p_e_mod)", conexion_local.conexion)
                cmd.Parameters.AddWithValue("@p_id", idDet)
                cmd.Parameters.AddWithValue("@p_en_plantilla", enPlantilla)
                cmd.Parameters.AddWithValue("@p_estado", estado)
                ' Only a Nothing system reason becomes NULL, whereas a blank or whitespace-only
                ' reason below also becomes NULL. For example, "" is sent as NULL.
                cmd.Parameters.AddWithValue("@p_motivo_sistema", If(motivoSistema Is Nothing, CObj(DBNull.Value), motivoSistema))
                cmd.Parameters.AddWithValue("@p_motivo_no_devuelto", If(String.IsNullOrWhiteSpace(motivoNoDevuelto), CObj(DBNull.Value), motivoNoDevuelto))
                cmd.Parameters.AddWithValue("@p_fe", If(fe.HasValue, CObj(fe.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@p_fw", If(fw.HasValue, CObj(fw.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@p_fs", If(fs.HasValue, CObj(fs.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@p_ft", If(ft.HasValue, CObj(ft.Value), DBNull.Value))
                ' The authenticated id is recorded as the modifier when it is not Nothing.
                ' Otherwise the literal "sistema" is used.
                cmd.Parameters.AddWithValue("@p_e_mod", If(_imp._auth_id, "sistema"))
                cmd.ExecuteNonQuery()
            End Using
        Finally
            CerrarConexionConsultaLarga(conexion_local)
        End Try
    End Sub

    ''' <summary>Abre diálogo para que el usuario confirme/edite el motivo de no devueltos. Devuelve True si el usuario pulsó OK.</summary>
    Private Function MostrarDialogoSpoolsNoDevueltos(dtNoDevueltos As DataTable, idLote As Long) As Boolean
        ' The grid is bound directly to dtNoDevueltos, so edits land in that table's rows. After
        ' OK, those rows are read back and persisted.
        Using frm As New Form()
            frm.Text = "Spools solicitados no devueltos por LorneRel (lote " & idLote.ToString(CultureInfo.InvariantCulture) & ")"
            frm.StartPosition = FormStartPosition.CenterParent
            frm.Size = New Size(1100, 600)

            Dim lbl As New Label() With {
                .Dock = DockStyle.Top,
                .Height = 48,
                .Padding = New Padding(8),
                .Text = "Los siguientes spools estaban en el fichero 1 pero no aparecen en la plantilla Erection Progress." & vbCrLf &
                        "Indique el motivo (editable) antes de guardar el fichero relleno."
            }
            Dim dgv As New DataGridView() With {
                .Dock = DockStyle.Fill,
                .AllowUserToAddRows = False,
                .AutoGenerateColumns = True,
                .DataSource = dtNoDevueltos
            }

            AddHandler frm.Load, Sub(s, e)
                                     If dgv.Columns.Contains("id_envio_det_spool") Then dgv.Columns("id_envio_det_spool").ReadOnly = True
                                 End Sub

            Dim pnlBtn As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 44, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(8)}
            Dim btnCancelar As New Button() With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel}
            Dim btnOk As New Button() With {.Text = "Guardar motivos y continuar", .DialogResult = DialogResult.OK}
            ' With right-to-left flow, the first button added, Cancelar, sits at the far right.
            pnlBtn.Controls.Add(btnCancelar)
            pnlBtn.Controls.Add(btnOk)

            ' WinForms docks controls in reverse order of addition. The label and the button panel
            ' therefore claim the top and bottom edges first, and the grid fills what remains.
            frm.Controls.Add(dgv)
            frm.Controls.Add(pnlBtn)
            frm.Controls.Add(lbl)
            frm.AcceptButton = btnOk
            frm.CancelButton = btnCancelar

            ' Cancel returns False and writes nothing, although edits remain in the in-memory
            ' table. On OK, rows are saved one by one with separate connections, so rows written
            ' before a failure stay written.
            If frm.ShowDialog(Me) = DialogResult.OK Then
                ' Persistir motivos editables en _det (vía UPDATE directo; flag no devuelto lo escribe SP reconciliación)
                For Each r As DataRow In dtNoDevueltos.Rows
                    Dim id = Convert.ToInt64(r("id_envio_det_spool"), CultureInfo.InvariantCulture)
                    ' The value comes from the motivo_no_devuelto column that the user edited, not
                    ' from motivo_sistema.
                    Dim motivosSistema = Convert.ToString(r("motivo_no_devuelto"), CultureInfo.InvariantCulture) ' En el contexto de la reconciliación, motivo_no_devuelto es el motivo usado
                    GuardarMotivoNoDevueltoSpool(id, motivosSistema)
                Next
                Return True
            End If
        End Using
        Return False
    End Function

    ''' <summary>Persiste el motivo editado en DodoM_cliente_spools_envio_det.</summary>
    Private Sub GuardarMotivoNoDevueltoSpool(idDet As Long, motivo As String)
        Dim conexion_local As New Conexion
        Try
            AbrirConexionConsultaLarga(conexion_local)
            ' Only the reason and the modifier change. The en_plantilla flag and the state were
            ' already set by the reconciliation procedure.
            Using cmd As New MySqlConnector.MySqlCommand("UPDATE DodoM_cliente_spools_envio_det SET motivo_no_devuelto=@m, e_mod=@e WHERE id_envio_det_spool=@id", conexion_local.conexion)
                ' Blank reasons are stored as NULL, and other reasons are trimmed first.
                cmd.Parameters.AddWithValue("@m", If(String.IsNullOrWhiteSpace(motivo), CObj(DBNull.Value), motivo.Trim()))
                cmd.Parameters.AddWithValue("@e", If(_imp._auth_id, "sistema"))
                cmd.Parameters.AddWithValue("@id", idDet)
                cmd.ExecuteNonQuery()
            End Using
        Finally
            CerrarConexionConsultaLarga(conexion_local)
        End Try
    End Sub

    ''' <summary>Cierra la reconciliación del lote con la plantilla y el fichero relleno.</summary>
    Private Sub CerrarReconciliacionPlantillaSpools(idLote As Long, nombrePlantilla As String, rutaPlantilla As String,
                                                    nombreRelleno As String, rutaRelleno As String,
                                                    totalPlantilla As Integer, totalNoDevueltos As Integer)
        ' The template and filled-file names, paths and both totals come from the caller. This
        ' method only forwards them to the closing procedure with the current modifier.
        Dim conexion_local As New Conexion
        Try
            AbrirConexionConsultaLarga(conexion_local)
            Using cmd As New MySqlConnector.MySqlCommand("CALL sp_cliente_spools_cerrar_reconciliacion_plantilla(@p_id, @p_nom_pl, @p_ruta_pl, @p_nom_re, @p_ruta_re, @p_tot_pl, @p_tot_nd, @p_e_mod)", conexion_local.conexion)
                cmd.Parameters.AddWithValue("@p_id", idLote)
                cmd.Parameters.AddWithValue("@p_nom_pl", nombrePlantilla)
                cmd.Parameters.AddWithValue("@p_ruta_pl", rutaPlantilla)
                cmd.Parameters.AddWithValue("@p_nom_re", nombreRelleno)
                cmd.Parameters.AddWithValue("@p_ruta_re", rutaRelleno)
                cmd.Parameters.AddWithValue("@p_tot_pl", totalPlantilla)
                cmd.Parameters.AddWithValue("@p_tot_nd", totalNoDevueltos)
                cmd.Parameters.AddWithValue("@p_e_mod", If(_imp._auth_id, "sistema"))
                cmd.ExecuteNonQuery()
            End Using
        Finally
            CerrarConexionConsultaLarga(conexion_local)
        End Try
    End Sub

    ''' <summary>
    ''' Both buttons are created and added to the host in order. Their numbered captions give the
    ''' expected sequence: generate file 1 before filling file 2.
    ''' </summary>
    Private Sub InicializarBotonesFlangeJoint(host As Control)
        btnClienteGenerarSolicitudBridadas = New Button With {
            .AutoSize = True,
            .Name = "btnClienteGenerarSolicitudBridadas",
            .Padding = New Padding(4, 0, 4, 0),
            .Text = "1) Generar solicitud bridadas (fichero 1)"
        }
        btnClienteRellenarFlangeJoint = New Button With {
            .AutoSize = True,
            .Name = "btnClienteRellenarFlangeJoint",
            .Padding = New Padding(4, 0, 4, 0),
            .Text = "2) Rellenar Flange Joint Progress (fichero 2)"
        }
        host.Controls.Add(btnClienteGenerarSolicitudBridadas)
        host.Controls.Add(btnClienteRellenarFlangeJoint)
    End Sub

    ''' <summary>
    ''' The folder is created if missing, along with any parent folders. Existing folders are left
    ''' alone, so callers can write into the returned path immediately.
    ''' </summary>
    Private Shared Function ObtenerCarpetaFlangeJointProgress() As String
        Dim ruta As String = "C:\Solvirel_dodom\importacion_cliente\Flange Joint Progress"
        Directory.CreateDirectory(ruta)
        Return ruta
    End Function

    ''' <summary>
    ''' The procedure may return several result sets, which are identified by their columns rather
    ''' than by position. A set with total_solicitud supplies the total and the latest FJDUMP id
    ''' from its first row. A set with ISO NUMBER and FLANGE NO becomes the dataset.
    ''' </summary>
    Private Function CargarDatasetSolicitudBridadas() As ResultadoSolicitudBridadas
        Dim res As New ResultadoSolicitudBridadas()

        Dim conexion_local As New Conexion
        Try
            AbrirConexionConsultaLarga(conexion_local)
            Using cmd As New MySqlConnector.MySqlCommand("CALL sp_cliente_bridadas_generar_dataset_solicitud(@p_id_asunto)", conexion_local.conexion)
                ' The command timeout is raised to 240 seconds for this single call.
                cmd.CommandTimeout = 240
                cmd.Parameters.AddWithValue("@p_id_asunto", _imp._asunto)

                Dim ds As New DataSet()
                Using da As New MySqlConnector.MySqlDataAdapter(cmd)
                    da.Fill(ds)
                End Using

                For Each t As DataTable In ds.Tables
                    If t.Columns.Contains("total_solicitud") Then
                        If t.Rows.Count > 0 Then
                            Dim r = t.Rows(0)
                            ' A NULL or non-numeric total leaves res.Total at 0, because TryParse
                            ' sets its output to 0 on failure.
                            Integer.TryParse(Convert.ToString(r("total_solicitud"), CultureInfo.InvariantCulture), res.Total)
                            If Not IsDBNull(r("id_fichero_fjdump_ultimo")) Then
                                res.IdFicheroFjdump = Convert.ToInt64(r("id_fichero_fjdump_ultimo"), CultureInfo.InvariantCulture)
                            End If
                        End If
                    ElseIf t.Columns.Contains("ISO NUMBER") AndAlso t.Columns.Contains("FLANGE NO") Then
                        ' The table is copied so it remains usable independently of the DataSet
                        ' that was filled here.
                        res.Dataset = t.Copy()
                    End If
                Next
            End Using
        Finally
            CerrarConexionConsultaLarga(conexion_local)
        End Try

        Return res
    End Function

    ''' <summary>
    ''' The dialog is a read-only, maximised preview. It returns True only when "Generar fichero 1"
    ''' is pressed or Enter triggers it as the accept button.
    ''' </summary>
    Private Function MostrarPreviewSolicitudBridadas(dataset As DataTable, total As Integer) As Boolean
        Using frm As New Form()
            frm.Text = "Control cliente · Solicitud bridadas (fichero 1)"
            frm.StartPosition = FormStartPosition.CenterParent
            frm.WindowState = FormWindowState.Maximized

            Dim root As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 1,
                .RowCount = 3
            }
            ' The layout has three rows: the label sized to its text, the grid taking all
            ' remaining height, and a fixed 44-pixel button strip.
            root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
            root.RowStyles.Add(New RowStyle(SizeType.Absolute, 44.0F))

            Dim lblTotal As New Label() With {
                .AutoSize = True,
                .Font = New Font("Tahoma", 9.0F, FontStyle.Bold),
                .Margin = New Padding(8, 8, 12, 6),
                .Text = "Uniones bridadas a solicitar: " & total.ToString(CultureInfo.InvariantCulture) &
                        "  |  Criterio: fecha_apriete en BD sin Joint Date en último FJDUMP  |  SPOOL NO / WELD NO: vacíos"
            }

            Dim dgv As New DataGridView() With {
                .Dock = DockStyle.Fill,
                .ReadOnly = True,
                .AllowUserToAddRows = False,
                .AllowUserToDeleteRows = False,
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells,
                .DataSource = dataset
            }

            Dim pnlBtn As New FlowLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .FlowDirection = FlowDirection.RightToLeft,
                .Padding = New Padding(8)
            }
            Dim btnCancelar As New Button() With {
                .Text = "Cancelar",
                .DialogResult = DialogResult.Cancel,
                .AutoSize = True
            }
            Dim btnGenerar As New Button() With {
                .Text = "Generar fichero 1",
                .DialogResult = DialogResult.OK,
                .AutoSize = True
            }
            pnlBtn.Controls.Add(btnCancelar)
            pnlBtn.Controls.Add(btnGenerar)

            root.Controls.Add(lblTotal, 0, 0)
            root.Controls.Add(dgv, 0, 1)
            root.Controls.Add(pnlBtn, 0, 2)
            frm.Controls.Add(root)
            frm.AcceptButton = btnGenerar
            frm.CancelButton = btnCancelar

            Return frm.ShowDialog(Me) = DialogResult.OK
        End Using
    End Function

    ''' <summary>
    ''' The embedded template is copied to a uniquely named temporary file and opened in Excel. Data
    ''' rows are written from sheet row 2, so dataset row i=2 lands in sheet row 4, with ISO in
    ''' column A and flange in column D. The result is saved as xlsx under a day-stamped name, and
    ''' its path is returned.
    ''' </summary>
    Private Function GuardarSolicitudBridadasEnExcel(dataset As DataTable) As String
        Dim resourceObj = My.Resources.ResourceManager.GetObject("Flange_Solicitud_LorneRel")
        Dim plantillaBytes = TryCast(resourceObj, Byte())
        ' A missing or empty resource stops the method before any file is created.
        If plantillaBytes Is Nothing OrElse plantillaBytes.Length = 0 Then
            Throw New InvalidOperationException("No se encontró el recurso interno 'Flange_Solicitud_LorneRel'.")
        End If

        Dim carpeta As String = ObtenerCarpetaFlangeJointProgress()
        ' Runs on the same day produce the same name. Because alerts are off, SaveAs replaces the
        ' earlier file without prompting.
        Dim nombreSalida As String = Date.Today.ToString("yyyyMMdd", CultureInfo.InvariantCulture) & "-GenerateTemplateThroughExcel.xlsx"
        Dim rutaSalida As String = Path.Combine(carpeta, nombreSalida)
        Dim rutaTemporal As String = Path.Combine(carpeta, "__tmp_" & Guid.NewGuid().ToString("N") & ".xlsx")

        ' The template is written to disk because Excel opens files by path. The embedded bytes
        ' are never modified.
        File.WriteAllBytes(rutaTemporal, plantillaBytes)

        Dim app As Excel.Application = Nothing
        Dim wb As Excel.Workbook = Nothing
        Dim ws As Excel.Worksheet = Nothing
        Try
            app = New Excel.Application()
            app.DisplayAlerts = False
            wb = app.Workbooks.Open(rutaTemporal)
            ws = CType(wb.Worksheets(1), Excel.Worksheet)

            For i As Integer = 0 To dataset.Rows.Count - 1
                Dim r = dataset.Rows(i)
                ws.Cells(2 + i, 1).Value = Convert.ToString(r("ISO NUMBER"), CultureInfo.InvariantCulture)
                ws.Cells(2 + i, 4).Value = Convert.ToString(r("FLANGE NO"), CultureInfo.InvariantCulture)
            Next

            ' If anything before this line throws, the workbook is closed without saving and no
            ' output file is produced.
            wb.SaveAs(rutaSalida, FileFormat:=Excel.XlFileFormat.xlOpenXMLWorkbook)
        Finally
            ' Cleanup runs in dependency order: close the workbook, quit Excel, release the COM
            ' references, then delete the temporary copy. A failure to delete the temporary file
            ' is ignored.
            If wb IsNot Nothing Then wb.Close(False)
            If app IsNot Nothing Then app.Quit()
            LiberarComObject(ws)
            LiberarComObject(wb)
            LiberarComObject(app)
            Try
                If File.Exists(rutaTemporal) Then File.Delete(rutaTemporal)
            Catch
            End Try
        End Try

        Return rutaSalida
    End Function

End Class
