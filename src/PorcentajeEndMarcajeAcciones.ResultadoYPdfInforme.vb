' Applies a lab report's result to the required tests picked for it, and manages the report's
' header data and its uploaded PDFs. For each item, AplicarResultadoInformeMarcaje finds the
' required-test id and its report link (RI) id, writes sector results, then sets the union's test
' state through AplicarEstadoUnionTrasInforme. SincronizarItemsInformeConRequeridos can fill in
' missing required-test ids before that call. The header values (code, date, laboratory) come from
' a PDF scan when it has data, otherwise from characteristics 89, 90 and 91 stored for the report.
' Uploads are linked to a report through wm_uploads_informes_laboratorio, and opening one runs
' ResolverIdUploadPdfInforme, an optional history dialog, an SFTP download and then a shell
' launch.
Partial Public Module PorcentajeEndMarcajeAcciones

    '===========================================================
    ' CONFIRMAR PDF: APLICAR RESULTADO SOBRE REQUERIDOS
    '===========================================================

    Public Function AplicarResultadoInformeMarcaje(funciones As Funciones, authId As String,
            idInforme As Integer, items As IEnumerable(Of MarcajeItemInforme), resultado As Integer,
            idSectorRx As Integer, aceptarTodosSectores As Boolean,
            Optional idRiPorRequerido As IDictionary(Of Integer, Integer) = Nothing,
            Optional aplicarEstadoUnion As Boolean = True) As (Marcados As Integer, Mensaje As String)

        ' A report id of zero or less is rejected before any item is read, so nothing is touched
        ' in the database.
        If idInforme <= 0 Then Return (0, "Informe no válido.")

        ' A Nothing sequence is treated as empty, and the list is copied once so the count check
        ' and the loop see the same items.
        Dim lst = If(items, Enumerable.Empty(Of MarcajeItemInforme)()).ToList()
        If lst.Count = 0 Then Return (0, "No hay ensayos seleccionados.")

        Dim marcados As Integer = 0

        Try
            For Each it As MarcajeItemInforme In lst
                Dim idEndReq = it.IdEndRequerido
                ' Items that come without a required-test id are resolved from their union and end
                ' pair; the resolved id is used for the rest of this pass only.
                If idEndReq <= 0 Then
                    idEndReq = funciones.id_end_requerido(it.IdUnion, it.IdEnd)
                End If

                ' Items whose required test cannot be resolved, or for which
                ' existe_end_requerido_r_i(-1, id) returns False, are skipped without being
                ' counted.
                If idEndReq <= 0 OrElse Not funciones.existe_end_requerido_r_i(-1, idEndReq) Then Continue For

                ' The RI id comes from the caller's map first and from
                ' ResolverRequeridoRiInformeMarcaje only when the map has no positive entry;
                ' TryGetValue leaves 0 when the key is missing.
                Dim idEndReqRi As Integer = 0
                If idRiPorRequerido IsNot Nothing Then
                    idRiPorRequerido.TryGetValue(idEndReq, idEndReqRi)
                End If
                If idEndReqRi <= 0 Then
                    idEndReqRi = ResolverRequeridoRiInformeMarcaje(funciones, authId, idEndReq, idInforme)
                End If
                If idEndReqRi <= 0 Then Continue For

                ' Three modes: accept every sector; write one sector (idSectorRx >= 0), skipping
                ' the item if that sector already exists for this RI; or, when idSectorRx is
                ' negative, write no sectors and only update the union state.
                If aceptarTodosSectores Then
                    AceptarTodosSectoresRequerido(funciones, idEndReq, idEndReqRi)
                ElseIf idSectorRx >= 0 Then
                    If funciones.existe_end_sectores(idEndReqRi, idEndReq, idSectorRx) Then
                        Continue For
                    End If
                    AsegurarYActualizarSector(funciones, idEndReq, idEndReqRi, idSectorRx, resultado)
                End If

                If aplicarEstadoUnion Then
                    ' A fresh item carries the resolved required-test id, so
                    ' AplicarEstadoUnionTrasInforme does not look it up again.
                    Dim itFix As New MarcajeItemInforme With {
                    .IdEndRequerido = idEndReq,
                    .IdUnion = it.IdUnion,
                    .IdEnd = it.IdEnd
                }
                    AplicarEstadoUnionTrasInforme(funciones, authId, itFix)
                End If
                marcados += 1

                ' In single-sector mode the loop stops after the first item that gets marked.
                ' Example: items A, B, C with sector 3, where A already has sector 3: A is
                ' skipped, B is marked (count 1), the loop exits and C is never touched.
                If Not aceptarTodosSectores AndAlso idSectorRx >= 0 Then
                    Exit For
                End If
            Next

            ' Reached when every item was skipped, which points to an unresolved required test or
            ' a missing RI link.
            If marcados = 0 Then
                Return (0, "No se pudo aplicar el resultado del informe (revise remesa e id. requerido).")
            End If

            Return (marcados, "")
        Catch ex As Exception
            Return (marcados, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Looks up a live (f_eliminar IS NULL) sector row for this required test and sector. The row
    ''' is inserted only when none exists, and update_sectores runs in both cases, so the result is
    ''' always written once the row is there.
    ''' </summary>
    Private Sub AsegurarYActualizarSector(funciones As Funciones, idEndRequerido As Integer,
            idEndRequeridoRi As Integer, idSectorRx As Integer, resultado As Integer)
        Dim idEndSector = funciones.Consulta_string("SELECT id_end_sector FROM gstpr_wm_end_sectores WHERE f_eliminar IS NULL AND id_sector_rx = " & idSectorRx.ToString(Globalization.CultureInfo.InvariantCulture) & " AND id_end_requerido = " & idEndRequerido.ToString(Globalization.CultureInfo.InvariantCulture), "id_end_sector")
        If String.IsNullOrWhiteSpace(idEndSector) Then
            funciones.insert_sectores(idEndRequerido, idSectorRx)
        End If
        funciones.update_sectores(idEndRequerido, idEndRequeridoRi, resultado, idSectorRx, 0)
    End Sub

    Private Sub AplicarEstadoUnionTrasInforme(funciones As Funciones, authId As String, item As MarcajeItemInforme)
        ' The guard needs a non-null funciones and positive union and end ids, because the union
        ' id becomes the only entry of the list passed to desbloqueo_estado.
        If funciones Is Nothing OrElse item.IdUnion <= 0 OrElse item.IdEnd <= 0 Then Exit Sub

        Dim idEndReq = item.IdEndRequerido
        If idEndReq <= 0 Then idEndReq = funciones.id_end_requerido(item.IdUnion, item.IdEnd)
        If idEndReq <= 0 Then Exit Sub

        ' When end_liberado returns 1, the required test is updated and the union moves to state
        ' 6; any other value moves it to state 5. In both branches, the rows returned by
        ' desbloqueo_estado are fed to añadir_estado_uniones with the current time.
        Dim liberado As Integer = funciones.end_liberado(idEndReq)
        Dim union_Id_cancel As New List(Of String) From {item.IdUnion.ToString(Globalization.CultureInfo.InvariantCulture)}

        Try
            If liberado = 1 Then
                funciones.update_requerido(idEndReq)
                Dim lst_e = funciones.desbloqueo_estado("gstpr_wm_estados_ensayos", 6, union_Id_cancel)
                funciones.añadir_estado_uniones("update", lst_e, 6, "id_estado_ensayo", Now)
            Else
                Dim lst_e = funciones.desbloqueo_estado("gstpr_wm_estados_ensayos", 5, union_Id_cancel)
                funciones.añadir_estado_uniones("update", lst_e, 5, "id_estado_ensayo", Now)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' A row counts as accepted when its own liberado column is 1. Otherwise it needs a positive
    ''' id_informe and end_liberado returning 1 for its required test. Convert.ToInt32 throws on
    ''' DBNull, so these columns must hold values.
    ''' </summary>
    Private Function InformeAceptadoEnRequerido(funciones As Funciones, row As DataRow) As Boolean
        If row Is Nothing Then Return False
        If Convert.ToInt32(row("liberado"), Globalization.CultureInfo.InvariantCulture) = 1 Then Return True
        If Convert.ToInt32(row("id_informe"), Globalization.CultureInfo.InvariantCulture) <= 0 Then Return False
        Dim idEndReq = Convert.ToInt32(row("id_end_requerido"), Globalization.CultureInfo.InvariantCulture)
        Return funciones.end_liberado(idEndReq) = 1
    End Function

    '===========================================================
    ' CONFIRMACIÓN MASIVA COMÚN (PDF + MANUAL)
    '===========================================================

    Friend Function SincronizarItemsInformeConRequeridos(funciones As Funciones,
            items As IList(Of MarcajeItemInforme), idRequeridos As IList(Of Integer)) As List(Of MarcajeItemInforme)
        ' The output holds one item per input item, in the same order, and is empty when items is
        ' Nothing or empty.
        Dim out As New List(Of MarcajeItemInforme)
        If items Is Nothing OrElse items.Count = 0 Then Return out

        Dim dtReq As DataTable = CargarRequeridosPorIds(funciones, idRequeridos)
        ' Required rows are keyed by "union|end" with ordinal comparison. For example, union 12
        ' and end 4 give "12|4". When two rows share a key, the later row wins.
        Dim byUnionEnd As New Dictionary(Of String, DataRow)(StringComparer.Ordinal)
        If dtReq IsNot Nothing Then
            For Each r As DataRow In dtReq.Rows
                byUnionEnd(Convert.ToInt32(r("id_union"), Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture) & "|" & Convert.ToInt32(r("id_end"), Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)) = r
            Next
        End If

        For Each it As MarcajeItemInforme In items
            Dim fix As MarcajeItemInforme = it
            ' Items that already have a positive required-test id pass through unchanged. The
            ' others take the id from the loaded rows, or from funciones.id_end_requerido when
            ' their key is missing and funciones is set. If neither applies, the id stays as it
            ' was.
            If fix.IdEndRequerido <= 0 Then
                Dim key = it.IdUnion.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & it.IdEnd.ToString(Globalization.CultureInfo.InvariantCulture)
                Dim r As DataRow = Nothing
                If byUnionEnd.TryGetValue(key, r) Then
                    fix.IdEndRequerido = Convert.ToInt32(r("id_end_requerido"), Globalization.CultureInfo.InvariantCulture)
                ElseIf funciones IsNot Nothing Then
                    fix.IdEndRequerido = funciones.id_end_requerido(it.IdUnion, it.IdEnd)
                End If
            End If
            out.Add(fix)
        Next

        Return out
    End Function

    '===========================================================
    ' METADATOS INFORME END (caracterísiticas 89–90–91)
    '===========================================================

    Public Function ResolverValoresInicialesConfirmarPdf(funciones As Funciones, meta As PorcentajeEndInformePdfScan.Resultado,
            idInformeBd As Integer) As (CodInforme As String, FechaInforme As Date, IdLaboratorio As Integer)
        ' Scan data wins whenever TieneDatos is true, even if its laboratory id is 0. The database
        ' is read only when the scan is missing or empty and a positive report id is given.
        If meta IsNot Nothing AndAlso meta.TieneDatos() Then
            Dim cod = If(meta.CodInforme, "").Trim()
            ' A missing report date becomes today's date on both paths, so callers always receive
            ' a Date value.
            Dim fecha = If(meta.FechaInforme.HasValue, meta.FechaInforme.Value, Date.Today)
            Dim idLab = meta.IdLaboratorio
            Return (cod, fecha, idLab)
        End If

        If idInformeBd > 0 Then
            Dim meta_bd = CargarMetadatosInformeEnd(funciones, idInformeBd)
            Dim fecha = If(meta_bd.fecha_informe.HasValue, meta_bd.fecha_informe.Value, Date.Today)
            Return (meta_bd.cod_informe, fecha, meta_bd.id_laboratorio)
        End If

        ' Without scan data or a report id, the defaults are an empty code, today's date and
        ' laboratory 0.
        Return ("", Date.Today, 0)
    End Function

    Public Function NombreLaboratorioPorId(funciones As Funciones, idLaboratorio As Integer) As String
        ' Any failure returns an empty string, so callers can show the result directly without
        ' checking it.
        If funciones Is Nothing OrElse idLaboratorio <= 0 Then Return ""
        Try
            Return If(funciones.Consulta_string("SELECT IFNULL(TRIM(laboratorio), '') AS laboratorio FROM gstpr_calidad_laboratorios WHERE id_laboratorio = " & idLaboratorio.ToString(Globalization.CultureInfo.InvariantCulture), "laboratorio"), "").Trim()
        Catch
            Return ""
        End Try
    End Function

    Public Function CargarMetadatosInformeEnd(funciones As Funciones,
            idInforme As Integer) As (cod_informe As String, id_laboratorio As Integer, fecha_informe As Date?)
        ' vacio is returned both for bad input and for any exception. A failure in one of the
        ' three queries therefore discards the values the others already read.
        Dim vacio As (cod_informe As String, id_laboratorio As Integer, fecha_informe As Date?) = ("", 0, Nothing)
        If funciones Is Nothing OrElse idInforme <= 0 Then Return vacio

        Try
            ' Characteristic 89 supplies the code from valor, 90 supplies the laboratory from
            ' id_valor, and 91 supplies the date from valor. Each query reads only live rows and
            ' takes at most one of them.
            Dim codRaw As String = funciones.Consulta_string(
            "SELECT valor FROM gstpr_wm_datos_caracteristicas_end_informe WHERE f_eliminar IS NULL AND id_caracteristica = 89 AND id_end_informe = " & idInforme.ToString(Globalization.CultureInfo.InvariantCulture) & " LIMIT 1",
            "valor")
            Dim labRaw As String = funciones.Consulta_string(
            "SELECT id_valor FROM gstpr_wm_datos_caracteristicas_end_informe WHERE f_eliminar IS NULL AND id_caracteristica = 90 AND id_end_informe = " & idInforme.ToString(Globalization.CultureInfo.InvariantCulture) & " LIMIT 1",
            "id_valor")
            Dim fecRaw As String = funciones.Consulta_string(
            "SELECT valor FROM gstpr_wm_datos_caracteristicas_end_informe WHERE f_eliminar IS NULL AND id_caracteristica = 91 AND id_end_informe = " & idInforme.ToString(Globalization.CultureInfo.InvariantCulture) & " LIMIT 1",
            "valor")

            Dim idLab As Integer
            ' A laboratory value that is not an integer leaves idLab at 0.
            Integer.TryParse(labRaw, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, idLab)

            Dim fec As Date?
            fec = Nothing
            Dim fTmp As Date
            ' The date is parsed with the invariant culture and reduced to its date part. Text
            ' that does not parse leaves fec as Nothing.
            If Date.TryParse(fecRaw, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, fTmp) Then
                fec = fTmp.Date
            End If

            Return (If(codRaw, "").Trim(), idLab, fec)
        Catch
            Return vacio
        End Try
    End Function

    '===========================================================
    ' UPLOADS EN BD (sin tocar Descargar/Verificar)
    '===========================================================

    ''' <summary>
    ''' Último ensayo (mayor id_end_requerido_r_i) con requerido presente en el informe de la remesa,
    ''' o 0 si nadie está en end_requeridos_r_i con ese id_end_informe.
    ''' </summary>
    Public Function IdEndPrincipalInforme(funciones As Funciones, idInforme As Integer) As Integer
        If funciones Is Nothing OrElse idInforme <= 0 Then Return 0
        Try
            ' The inner join skips report links whose required test has been deleted. Ordering by
            ' id_end_requerido_r_i descending picks the newest link, and a non-numeric or empty
            ' result gives 0.
            Dim idEndStr = funciones.Consulta_string("SELECT rq.id_end FROM gstpr_wm_end_requeridos_r_i ri INNER JOIN gstpr_wm_end_requeridos rq ON rq.id_end_requerido = ri.id_end_requerido AND rq.f_eliminar IS NULL WHERE ri.f_eliminar IS NULL AND ri.id_end_informe = " & idInforme.ToString(Globalization.CultureInfo.InvariantCulture) & " ORDER BY ri.id_end_requerido_r_i DESC LIMIT 1", "id_end")
            Dim idEnd As Integer
            If Integer.TryParse(idEndStr, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, idEnd) Then
                Return idEnd
            End If
        Catch
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Uploads de tipo informe laboratorio asociados a la remesa (wm_uploads_informes_laboratorio).
    ''' Columnas: id_upload, nombre_fichero, extension, f_subida, tam_bytes, hash.
    ''' </summary>
    Public Function CargarUploadsPdfInformeEnd(funciones As Funciones,
            idInforme As Integer) As DataTable
        Dim vacio As New DataTable()
        If funciones Is Nothing OrElse idInforme <= 0 Then Return vacio

        ' Rows come newest first (id_upload descending). ResolverIdUploadPdfInforme relies on this
        ' when it takes row 0 as the default. Without funciones or a valid report id, the result
        ' is an empty table with no columns.
        Return funciones.Consulta_datatable(
        "SELECT w.id_upload AS id_upload, IFNULL(u.nombre_fichero, '') AS nombre_fichero, " &
        "IFNULL(u.extension, 'pdf') AS extension, IFNULL(u.fh_upload, NULL) AS f_subida, " &
        "IFNULL(u.tam_bytes, 0) AS tam_bytes, IFNULL(u.hash, '') AS hash " &
        "FROM wm_uploads_informes_laboratorio w " &
        "INNER JOIN uploads u ON u.id_upload = w.id_upload " &
        "WHERE w.f_eliminar IS NULL AND w.id_upload > 0 " &
        "AND w.id_end_informe = " & idInforme.ToString(Globalization.CultureInfo.InvariantCulture) &
        " ORDER BY w.id_upload DESC")
    End Function

    ''' <summary>
    ''' Sube a la remesa el PDF indicado por ruta y registra wm_uploads_informes_laboratorio.
    ''' </summary>
    Public Function SubirPdfInformeEndDesdeRuta(asunto As Integer, authId As String,
            idCliente As Integer, idInforme As Integer, rutaPdf As String) As (idUpload As Integer, mensaje As String)
        If idInforme <= 0 Then Return (0, "Informe no válido.")
        If String.IsNullOrWhiteSpace(rutaPdf) OrElse Not IO.File.Exists(rutaPdf) Then
            Return (0, "Fichero PDF no válido.")
        End If

        Try
            ' The id_end_informe entry goes with the upload, so the stored file is tied to this
            ' report.
            Dim dic_datos_subida As New Hashtable From {{"id_end_informe", idInforme}}
            Dim gesMod2 As New GestorDocumental(asunto.ToString(Globalization.CultureInfo.InvariantCulture),
                                                authId,
                                                idCliente.ToString(Globalization.CultureInfo.InvariantCulture),
                                                IdTipoFicheroInformeEnd.ToString(Globalization.CultureInfo.InvariantCulture))
            Dim idUpload As Integer = gesMod2.subir_documento_archivo(rutaPdf, dic_datos_subida, 1)
            ' A result of -1 maps to an empty message, the same shape as a cancelled selection, so
            ' callers show no error. Other non-positive results report a failed upload.
            If idUpload = -1 Then Return (0, "")
            If idUpload <= 0 Then Return (0, "No se pudo subir el documento.")
            Return (idUpload, "")
        Catch ex As Exception
            Return (0, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Selecciona PDF en disco y lo sube vía <see cref="GestorDocumental.subir_documento_archivo"/>.
    ''' Retorna (0, "") si el usuario cancela.
    ''' </summary>
    Public Function SubirPdfInformeEnd(asunto As Integer, authId As String,
            idCliente As Integer, idInforme As Integer) As (idUpload As Integer, mensaje As String)
        If idInforme <= 0 Then Return (0, "Informe no válido.")

        Dim rutaPdf As String = PorcentajeEndInformePdfScan.SeleccionarRutaPdf(Nothing)
        ' In Visual Basic a Nothing string equals "", so a null path from the picker is also
        ' treated as a cancel and returns (0, "").
        If rutaPdf = "" Then Return (0, "")
        Return SubirPdfInformeEndDesdeRuta(asunto, authId, idCliente, idInforme, rutaPdf)
    End Function

    Private Function ResolverIdUploadPdfInforme(funciones As Funciones, idInforme As Integer,
            idUploadPreferido As Integer, elegirHistorial As Boolean,
            owner As Form) As (idUpload As Integer, mensaje As String)
        If idInforme <= 0 Then Return (0, "Informe no válido.")

        ' A preferred upload is accepted as soon as its id exists in the uploads table, whichever
        ' report it belongs to. In Visual Basic a Nothing result compares equal to "", so it
        ' counts as not found.
        If idUploadPreferido > 0 AndAlso funciones.Consulta_string(
        "SELECT id_upload FROM uploads WHERE id_upload = " & idUploadPreferido.ToString(Globalization.CultureInfo.InvariantCulture) & " LIMIT 1", "id_upload") <> "" Then
            Return (idUploadPreferido, "")
        End If

        Dim dt = CargarUploadsPdfInformeEnd(funciones, idInforme)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            Return (0, "Este informe no tiene PDF subido. Use «Subir PDF» para adjuntarlo.")
        End If

        ' The preferred id is checked again against this report's list, in case the direct lookup
        ' above found nothing.
        If idUploadPreferido > 0 Then
            For Each row As DataRow In dt.Rows
                If Convert.ToInt32(row("id_upload"), Globalization.CultureInfo.InvariantCulture) = idUploadPreferido Then
                    Return (idUploadPreferido, "")
                End If
            Next
        End If

        ' Without history selection, or with only one upload, the newest row is used. The dialog
        ' appears only when the caller asked for it and there are at least two uploads.
        If Not elegirHistorial OrElse dt.Rows.Count = 1 Then
            Return (Convert.ToInt32(dt.Rows(0)("id_upload"), Globalization.CultureInfo.InvariantCulture), "")
        End If

        Dim elegido = ElegirUploadPdfInformeHistorial(owner, dt)
        ' A cancelled dialog returns (0, "") and no message, so AbrirPdfInformeEnd quietly does
        ' nothing.
        If elegido <= 0 Then Return (0, "")
        Return (elegido, "")
    End Function

    Private Function ElegirUploadPdfInformeHistorial(owner As Form, dt As DataTable) As Integer
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return 0

        Dim seleccion = 0

        Using frm As New Form()
            frm.Text = "Historial PDF informe"
            frm.FormBorderStyle = FormBorderStyle.FixedDialog
            frm.StartPosition = FormStartPosition.CenterParent
            frm.MinimizeBox = False
            frm.MaximizeBox = False
            frm.Width = 520
            frm.Height = 360
            If owner IsNot Nothing Then frm.Owner = owner

            Dim lst As New ListBox() With {
            .Dock = DockStyle.Fill,
            .IntegralHeight = False
        }

            ' Entries are added in row order, so a list index maps straight to the same row index
            ' of dt when reading the chosen id afterwards.
            For Each row As DataRow In dt.Rows
                Dim idUp = Convert.ToInt32(row("id_upload"), Globalization.CultureInfo.InvariantCulture)
                Dim nom = Convert.ToString(row("nombre_fichero"), Globalization.CultureInfo.InvariantCulture).Trim()
                Dim ext = Convert.ToString(row("extension"), Globalization.CultureInfo.InvariantCulture).Trim()
                If ext = "" Then ext = "pdf"
                If nom = "" Then nom = "upload_" & idUp.ToString(Globalization.CultureInfo.InvariantCulture)

                Dim fechaSub As String = ""
                If Not row.IsNull("f_subida") Then
                    fechaSub = Convert.ToDateTime(row("f_subida"), Globalization.CultureInfo.InvariantCulture).ToString("yyyy-MM-dd HH:mm", Globalization.CultureInfo.InvariantCulture)
                End If

                ' Each label reads "(id) date · name.ext". For example, upload 57 with no upload
                ' date, an empty name and an empty extension shows as "(57)  · upload_57.pdf".
                lst.Items.Add("(" & idUp.ToString(Globalization.CultureInfo.InvariantCulture) & ") " & fechaSub & " · " & nom & "." & ext)
            Next

            If lst.Items.Count > 0 Then lst.SelectedIndex = 0

            ' The buttons flow right to left, so Abrir, added first, sits at the far right.
            Dim fpnlBtns As New FlowLayoutPanel() With {
            .Dock = DockStyle.Bottom,
            .Height = 40,
            .FlowDirection = FlowDirection.RightToLeft,
            .Padding = New Padding(6)
        }
            Dim bAbrir As New Button() With {.Text = "Abrir", .Width = CarInformeLaboratorio, .DialogResult = DialogResult.OK}
            Dim bCancel As New Button() With {.Text = "Cancelar", .Width = CarInformeLaboratorio, .DialogResult = DialogResult.Cancel}
            fpnlBtns.Controls.Add(bAbrir)
            fpnlBtns.Controls.Add(bCancel)

            ' The list goes in before the bottom panel. Docking then places the panel at the
            ' bottom first, and the list fills the remaining space.
            frm.Controls.Add(lst)
            frm.Controls.Add(fpnlBtns)
            frm.AcceptButton = bAbrir
            frm.CancelButton = bCancel

            ' Leaving the dialog in any way other than OK returns 0, as does having nothing
            ' selected.
            If frm.ShowDialog(owner) <> DialogResult.OK OrElse lst.SelectedIndex < 0 Then
                Return 0
            End If

            seleccion = Convert.ToInt32(dt.Rows(lst.SelectedIndex)("id_upload"), Globalization.CultureInfo.InvariantCulture)
        End Using

        Return seleccion
    End Function

    Public Function AbrirPdfInformeEnd(asunto As Integer, authId As String, idCliente As Integer,
            funciones As Funciones, idInforme As Integer,
            Optional elegirHistorial As Boolean = False,
            Optional idUploadPreferido As Integer = 0,
            Optional owner As Form = Nothing) As String
        If idInforme <= 0 Then Return "Seleccione un informe válido."

        Try
            ' A non-empty message is an error to show. An empty message with id 0 means the user
            ' cancelled, so an empty string is returned.
            Dim resUpload = ResolverIdUploadPdfInforme(funciones, idInforme, idUploadPreferido, elegirHistorial, owner)
            If Not String.IsNullOrWhiteSpace(resUpload.mensaje) Then Return resUpload.mensaje
            If resUpload.idUpload <= 0 Then Return ""

            Dim gesMod2 As New GestorDocumental(asunto.ToString(Globalization.CultureInfo.InvariantCulture),
                                                authId,
                                                idCliente.ToString(Globalization.CultureInfo.InvariantCulture),
                                                IdTipoFicheroInformeEnd.ToString(Globalization.CultureInfo.InvariantCulture))
            ' The storage route id comes from the document-manager settings for the report file
            ' type, and a null value becomes 0. The base path is then read from the rutas table.
            Dim idRuta As Integer = Convert.ToInt32(If(funciones.consulta_id_gestordocumental(IdTipoFicheroInformeEnd)("id_ruta"), 0), Globalization.CultureInfo.InvariantCulture)
            If idRuta <= 0 Then Return "No se pudo obtener la ruta del gestor documental."

            Dim rutaBase As String = funciones.Consulta_string("SELECT ruta FROM rutas WHERE id_ruta = " & idRuta.ToString(Globalization.CultureInfo.InvariantCulture), "ruta")
            ' The file is downloaded by upload id into a fixed local folder. The returned path is
            ' checked on disk before anything is launched.
            Dim rutaPdfSftp As String = gesMod2.DescargarArchivoDesdeSFTP(rutaBase, resUpload.idUpload.ToString(Globalization.CultureInfo.InvariantCulture), "C:\Gestor_Documental\Descargas\")
            If String.IsNullOrWhiteSpace(rutaPdfSftp) OrElse Not IO.File.Exists(rutaPdfSftp) Then
                Return "El informe tiene registro de PDF pero el fichero no está en el servidor (no se subió correctamente o fue eliminado). Vuelva a subirlo con «Subir PDF»."
            End If

            ' UseShellExecute hands the file to whatever program the system associates with it. An
            ' empty return means the file was opened.
            Process.Start(New ProcessStartInfo With {.FileName = rutaPdfSftp, .UseShellExecute = True})
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Compatibilidad: alias de <see cref="AbrirPdfInformeEnd"/>.
    ''' </summary>
    Public Function VerDocumentoEndInforme(asunto As Integer, authId As String, idCliente As Integer,
            funciones As Funciones, idInforme As Integer,
            Optional elegirHistorial As Boolean = False,
            Optional owner As Form = Nothing) As String
        ' No preferred upload is passed, so the choice falls to the newest upload or to the
        ' history dialog.
        Return AbrirPdfInformeEnd(asunto, authId, idCliente, funciones, idInforme, elegirHistorial, 0, owner)
    End Function

End Module
