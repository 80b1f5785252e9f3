' Checks generated SQL preview scripts line by line, shows the preview and audit dialogs, and
' coordinates the import's file-id resolution, conflict review and progress reporting on the
' import summary form. ValidarReglasSqlPreviewConsolidado asks ExtraerTablaDestinoSql for each
' line's target table, then applies column-pattern rules and returns incidents tagged by severity.
' The audit button picks an id_fichero through ResolverIdFicheroImportacionActivo, falling back to
' the client reference. It then runs the importer's audit, keeps the table in
' _ultimaAuditoriaBdVsFichero and shows it in a grid that can be exported to CSV. Progress updates
' may come from any thread and are marshalled to the UI thread, while a flag guarded by a lock
' stops a second database operation from starting while one is marked as running.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions

Partial Public Class LorneRel_ResumenImportacionForm
    Inherits Form

    ''' <summary>
    ''' Returns an empty list for null or blank input. Otherwise it scans every non-comment line and
    ''' may add several incidents for one line, because the checks run independently and are not
    ''' exclusive. Each message carries the 1-based index of the SQL line.
    ''' </summary>
    Private Shared Function ValidarReglasSqlPreviewConsolidado(sql As String) As List(Of IncidenciaValidacionSqlPreview)
        Dim incidencias As New List(Of IncidenciaValidacionSqlPreview)()
        If String.IsNullOrWhiteSpace(sql) Then Return incidencias

        ' Split tries vbCrLf before vbLf at each position, so a CRLF pair counts as one break and
        ' the line index stays aligned for both Windows and Unix endings.
        Dim lineas = sql.Split({vbCrLf, vbLf}, StringSplitOptions.None)
        For i = 0 To lineas.Length - 1
            Dim linea = If(lineas(i), "").Trim()
            If linea.Length = 0 OrElse linea.StartsWith("--", StringComparison.Ordinal) Then Continue For

            ' Returns an empty string for lines that are not UPDATE or INSERT INTO, so the
            ' table-specific checks below are skipped for them. The two general checks that follow
            ' still run on every line.
            Dim tabla = ExtraerTablaDestinoSql(linea)

            If Regex.IsMatch(linea, "`cod_soldador_Portugal`\s*=", RegexOptions.IgnoreCase) Then
                incidencias.Add(New IncidenciaValidacionSqlPreview With {
                    .Severidad = SeveridadValidacionSqlPreview.ErrorCritico,
                    .Mensaje = "Línea " & (i + 1).ToString(CultureInfo.InvariantCulture) & ": uso de columna legacy `cod_soldador_Portugal`."
                })
            End If

            ' The pattern needs the first assignment after SET to be a cod_ column with a quoted
            ' integer, and a later id_ column compared with <=>. Because .* is greedy, the WHERE
            ' that is matched is the last one on the line. Example: SET `cod_x` = '42' ... WHERE
            ' `id_x` <=> 42 yields 42 and 42, so a Warn is raised; '42' against '43' raises
            ' nothing.
            Dim m = Regex.Match(linea, "SET\s+`(cod_[a-z0-9_]+)`\s*=\s*'(\d+)'.*WHERE\s+`(id_[a-z0-9_]+)`\s*<=>\s*'?(\d+)'?", RegexOptions.IgnoreCase)
            If m.Success Then
                Dim valorSet = m.Groups(2).Value
                Dim valorWhere = m.Groups(4).Value
                If String.Equals(valorSet, valorWhere, StringComparison.Ordinal) Then
                    incidencias.Add(New IncidenciaValidacionSqlPreview With {
                        .Severidad = SeveridadValidacionSqlPreview.Warn,
                        .Mensaje = "Línea " & (i + 1).ToString(CultureInfo.InvariantCulture) & ": posible mapeo incorrecto (" & _
                                   m.Groups(1).Value & "=" & valorSet & " con " & m.Groups(3).Value & "=" & valorWhere & ")."
                    })
                End If
            End If

            If String.Equals(tabla, "gstpr_wm_isometricos", StringComparison.OrdinalIgnoreCase) Then
                ' Same comparison, restricted to the isometric table and to these specific
                ' columns, and raised as ErrorCritico instead of Warn. On such a line both this
                ' rule and the generic one above can fire.
                Dim isoVsId = Regex.Match(linea, "`cod_isometrico`\s*=\s*'(\d+)'.*`id_isometrico`\s*<=>\s*'?(\d+)'?", RegexOptions.IgnoreCase)
                If isoVsId.Success AndAlso String.Equals(isoVsId.Groups(1).Value, isoVsId.Groups(2).Value, StringComparison.Ordinal) Then
                    incidencias.Add(New IncidenciaValidacionSqlPreview With {
                        .Severidad = SeveridadValidacionSqlPreview.ErrorCritico,
                        .Mensaje = "Línea " & (i + 1).ToString(CultureInfo.InvariantCulture) & ": `cod_isometrico` parece venir del ID y no del valor de fichero (ISO Number)."
                    })
                End If
            End If

            If String.Equals(tabla, "gstpr_wm_tramos", StringComparison.OrdinalIgnoreCase) Then
                Dim tramoVsId = Regex.Match(linea, "`cod_tramo`\s*=\s*'(\d+)'.*`id_tramo`\s*<=>\s*'?(\d+)'?", RegexOptions.IgnoreCase)
                If tramoVsId.Success AndAlso String.Equals(tramoVsId.Groups(1).Value, tramoVsId.Groups(2).Value, StringComparison.Ordinal) Then
                    incidencias.Add(New IncidenciaValidacionSqlPreview With {
                        .Severidad = SeveridadValidacionSqlPreview.ErrorCritico,
                        .Mensaje = "Línea " & (i + 1).ToString(CultureInfo.InvariantCulture) & ": `cod_tramo` parece venir del ID y no del texto de CSV."
                    })
                End If
            End If

            If String.Equals(tabla, "gstpr_wm_uniones", StringComparison.OrdinalIgnoreCase) Then
                Dim unionVsId = Regex.Match(linea, "`cod_union`\s*=\s*'(\d+)'.*`id_union`\s*<=>\s*'?(\d+)'?", RegexOptions.IgnoreCase)
                If unionVsId.Success AndAlso String.Equals(unionVsId.Groups(1).Value, unionVsId.Groups(2).Value, StringComparison.Ordinal) Then
                    incidencias.Add(New IncidenciaValidacionSqlPreview With {
                        .Severidad = SeveridadValidacionSqlPreview.ErrorCritico,
                        .Mensaje = "Línea " & (i + 1).ToString(CultureInfo.InvariantCulture) & ": `cod_union` parece venir del ID y no del texto de CSV."
                    })
                End If
            End If

            ' Matches any table whose name contains datos_caracteristicas_ and ends in _generales,
            ' for example gstpr_wm_datos_caracteristicas_union_generales.
            If tabla.IndexOf("datos_caracteristicas_", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso _
               tabla.EndsWith("_generales", StringComparison.OrdinalIgnoreCase) Then
                ' Only `id_...` followed by = is matched. A WHERE comparison such as `id_union`
                ' <=> 5 has < after the column, so it is not reported here.
                Dim idsEnTablaCode = Regex.Matches(linea, "`(id_[a-z0-9_]+)`\s*=", RegexOptions.IgnoreCase)
                For Each mIdCarac As Match In idsEnTablaCode
                    Dim colId = mIdCarac.Groups(1).Value
                    ' The three parent keys are expected on these tables and are skipped. Any
                    ' other id_ assignment adds one Warn, so a line can produce several of them.
                    If String.Equals(colId, "id_isometrico", StringComparison.OrdinalIgnoreCase) OrElse _
                       String.Equals(colId, "id_tramo", StringComparison.OrdinalIgnoreCase) OrElse _
                       String.Equals(colId, "id_union", StringComparison.OrdinalIgnoreCase) Then
                        Continue For
                    End If
                    incidencias.Add(New IncidenciaValidacionSqlPreview With {
                        .Severidad = SeveridadValidacionSqlPreview.Warn,
                        .Mensaje = "Línea " & (i + 1).ToString(CultureInfo.InvariantCulture) & ": en tabla de características generales se está escribiendo `" & colId & "` (revisar origen CSV/IDs)."
                    })
                Next

                ' Regex.Match stops at the first cod_ column whose quoted value has four or more
                ' digits, so at most one such warning is raised per line. A value like '123' does
                ' not trigger it.
                Dim codNumericoEnCaracteristicas = Regex.Match(linea, "`(cod_[a-z0-9_]+)`\s*=\s*'(\d{4,})'", RegexOptions.IgnoreCase)
                If codNumericoEnCaracteristicas.Success Then
                    incidencias.Add(New IncidenciaValidacionSqlPreview With {
                        .Severidad = SeveridadValidacionSqlPreview.Warn,
                        .Mensaje = "Línea " & (i + 1).ToString(CultureInfo.InvariantCulture) & ": `" & codNumericoEnCaracteristicas.Groups(1).Value & "` en características generales parece numérico/ID; validar que sea valor textual de CSV."
                    })
                End If

                ' En gstpr_wm_datos_caracteristicas_union_generales, estos campos deben ir como ID
                ' numérico de tabla_ids y no como texto crudo del CSV (excepto NULL).
                If String.Equals(tabla, "gstpr_wm_datos_caracteristicas_union_generales", StringComparison.OrdinalIgnoreCase) Then
                    ' The lazy value group stops at the next ", `" or at " WHERE". Example:
                    ' `material` = 'A106', `schedule` = 12 WHERE ... captures 'A106' and 12. An
                    ' assignment followed by neither of these is not captured.
                    Dim asignacionesCampos = Regex.Matches(
                        linea,
                        "`(cod_especificacion|material|schedule|tipo_union|diametro|espesor)`\s*=\s*(.+?)(?=,\s*`|\s+WHERE\b)",
                        RegexOptions.IgnoreCase)

                    For Each am As Match In asignacionesCampos
                        Dim campo = am.Groups(1).Value
                        Dim valorBruto = am.Groups(2).Value.Trim()
                        ' A lone quote both starts and ends with a quote. The length check keeps
                        ' Substring from receiving a negative length in that case.
                        If valorBruto.StartsWith("'", StringComparison.Ordinal) AndAlso valorBruto.EndsWith("'", StringComparison.Ordinal) AndAlso valorBruto.Length >= 2 Then
                            valorBruto = valorBruto.Substring(1, valorBruto.Length - 2).Trim()
                        End If

                        ' Accepts plain integers or decimals such as 12 or 1.5, after any
                        ' surrounding quotes are stripped, so '12' counts as an ID. Signs,
                        ' exponents and empty values fail. Continuing the example, A106 raises
                        ' ErrorCritico and 12 passes.
                        Dim esNumeroId = Regex.IsMatch(valorBruto, "^\d+(\.\d+)?$", RegexOptions.CultureInvariant)
                        Dim esNull = String.Equals(valorBruto, "NULL", StringComparison.OrdinalIgnoreCase)

                        If Not esNumeroId AndAlso Not esNull Then
                            incidencias.Add(New IncidenciaValidacionSqlPreview With {
                                .Severidad = SeveridadValidacionSqlPreview.ErrorCritico,
                                .Mensaje = "Línea " & (i + 1).ToString(CultureInfo.InvariantCulture) & ": `" & campo & "` en características generales debe venir como ID numérico de tabla_ids (o NULL), no como texto."
                            })
                        End If
                    Next
                End If
            End If
        Next

        Return incidencias
    End Function

    ''' <summary>
    ''' Returns the first backtick-quoted identifier right after a leading UPDATE or INSERT INTO
    ''' (case-insensitive), or an empty string for null, blank or any other statement. The validator
    ''' relies on that empty string to skip its table rules.
    ''' </summary>
    Private Shared Function ExtraerTablaDestinoSql(lineaSql As String) As String
        Dim l = If(lineaSql, "").Trim()
        If l.Length = 0 Then Return ""

        Dim mUpdate = Regex.Match(l, "^UPDATE\s+`([^`]+)`", RegexOptions.IgnoreCase)
        If mUpdate.Success Then Return mUpdate.Groups(1).Value
        Dim mInsert = Regex.Match(l, "^INSERT\s+INTO\s+`([^`]+)`", RegexOptions.IgnoreCase)
        If mInsert.Success Then Return mInsert.Groups(1).Value
        Return ""
    End Function

    ''' <summary>
    ''' Builds a modal dialog with the consolidated and detailed SQL in read-only, non-wrapping text
    ''' boxes. A null result or null SQL properties show as empty text.
    ''' </summary>
    Private Sub MostrarDialogoSqlPreview(resultado As SqlPreviewResultado, idFichero As Long)
        Dim dlg As New Form() With {
            .Text = "LorneRel — Preview SQL Master/Destination (id_fichero=" & idFichero.ToString(CultureInfo.InvariantCulture) & ")",
            .StartPosition = FormStartPosition.CenterParent,
            .Width = 1200,
            .Height = 760,
            .MinimizeBox = False
        }

        Dim root As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        ' The tab area takes all remaining height and the button strip keeps a fixed 46-pixel row.
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 46))

        Dim tabs As New TabControl() With {.Dock = DockStyle.Fill, .Padding = New Point(10, 4)}
        Dim tabConsolidado As New TabPage("SQL consolidado")
        Dim tabDetallado As New TabPage("SQL detallado")

        Dim sqlConsolidado = If(resultado Is Nothing, "", If(resultado.SqlConsolidado, ""))
        Dim sqlDetallado = If(resultado Is Nothing, "", If(resultado.SqlDetallado, ""))

        Dim txtConsolidado As New TextBox() With {
            .Dock = DockStyle.Fill,
            .Multiline = True,
            .ScrollBars = ScrollBars.Both,
            .ReadOnly = True,
            .WordWrap = False,
            .Font = New Drawing.Font("Consolas", 9!, FontStyle.Regular, GraphicsUnit.Point),
            .Text = sqlConsolidado
        }

        Dim txtDetallado As New TextBox() With {
            .Dock = DockStyle.Fill,
            .Multiline = True,
            .ScrollBars = ScrollBars.Both,
            .ReadOnly = True,
            .WordWrap = False,
            .Font = New Drawing.Font("Consolas", 9!, FontStyle.Regular, GraphicsUnit.Point),
            .Text = sqlDetallado
        }

        tabConsolidado.Controls.Add(txtConsolidado)
        tabDetallado.Controls.Add(txtDetallado)
        tabs.TabPages.Add(tabConsolidado)
        tabs.TabPages.Add(tabDetallado)

        ' With RightToLeft flow, the first control added sits at the right edge, so Cerrar is
        ' rightmost, followed by Copiar SQL and then Abrir carpeta SQL.
        Dim panelBotones As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.RightToLeft,
            .Padding = New Padding(0, 8, 8, 0)
        }
        Dim btnCerrar As New Button() With {.Text = "Cerrar", .AutoSize = True, .DialogResult = DialogResult.Cancel}
        Dim btnCopiar As New Button() With {.Text = "Copiar SQL", .AutoSize = True}
        Dim btnAbrirCarpeta As New Button() With {.Text = "Abrir carpeta SQL", .AutoSize = True}

        AddHandler btnCopiar.Click, Sub()
            ' Only the consolidated tab is copied, and nothing happens when it is empty.
            If String.IsNullOrEmpty(txtConsolidado.Text) Then Return
            Clipboard.SetText(txtConsolidado.Text)
            MostrarMensajePrimerPlano("SQL consolidado copiado al portapapeles.", "LorneRel", MessageBoxButtons.OK, MessageBoxIcon.Information, dlg)
        End Sub

        AddHandler btnAbrirCarpeta.Click, Sub()
            Try
                Dim carpeta = IO.Path.Combine(Variables.rutaTrabajoBase, "importacionDatos", "generarSQL")
                ' The folder path is wrapped in quotes so that paths containing spaces reach
                ' explorer as a single argument. Any failure is caught and shown as a warning
                ' owned by the dialog.
                Process.Start("explorer.exe", """" & carpeta & """")
            Catch ex As Exception
                MostrarMensajePrimerPlano("No se pudo abrir la carpeta: " & ex.Message, "LorneRel", MessageBoxButtons.OK, MessageBoxIcon.Warning, dlg)
            End Try
        End Sub

        panelBotones.Controls.Add(btnCerrar)
        panelBotones.Controls.Add(btnCopiar)
        panelBotones.Controls.Add(btnAbrirCarpeta)

        root.Controls.Add(tabs, 0, 0)
        root.Controls.Add(panelBotones, 0, 1)
        dlg.Controls.Add(root)
        ' Esc closes the dialog through the Cancel button.
        dlg.CancelButton = btnCerrar

        ' A form shown with ShowDialog is not disposed when it closes, so it is disposed
        ' explicitly. The fonts were created here and are released after the dialog is gone.
        dlg.ShowDialog(Me)
        dlg.Dispose()
        txtConsolidado.Font.Dispose()
        txtDetallado.Font.Dispose()
    End Sub

    ''' <param name="bloque">Una de las constantes LorneRelPreflightImportacionResultado.Bloque*.</param>
    Private Shared Function ObtenerTablaPreflight(preflight As LorneRelPreflightImportacionResultado, bloque As String) As DataTable
        ' A null preflight yields Nothing rather than the placeholder table. Callers must handle
        ' both a real table and Nothing.
        If preflight Is Nothing Then Return Nothing
        Dim dt = preflight.ObtenerTabla(bloque)
        If dt IsNot Nothing Then Return dt
        ' When the block has no table, a one-row INFO table with estado/detalle columns is
        ' returned so a bound grid still shows an explanation.
        Dim vacio As New DataTable("preflight_info")
        vacio.Columns.Add("estado", GetType(String))
        vacio.Columns.Add("detalle", GetType(String))
        Dim r = vacio.NewRow()
        r("estado") = "INFO"
        r("detalle") = "No hay datos para el bloque solicitado."
        vacio.Rows.Add(r)
        Return vacio
    End Function

    ''' <summary>
    ''' Can be called from any thread. Off the UI thread it queues itself through BeginInvoke and
    ''' returns. It then exits early on the UI thread if the import UI is no longer active.
    ''' </summary>
    Private Sub AplicarProgresoFase1Directo(p As LorneRelProgresoFilas)
        If Not UiImportacionActiva() Then Return
        If Me.InvokeRequired Then
            Try
                ' The activity check is repeated just before BeginInvoke. An
                ' ObjectDisposedException from a form closing in between is swallowed so that a
                ' late worker update does not fail.
                If Not UiImportacionActiva() Then Return
                Me.BeginInvoke(New Action(Of LorneRelProgresoFilas)(AddressOf AplicarProgresoFase1Directo), p)
            Catch ex As ObjectDisposedException
            End Try
            Return
        End If
        ' The bar is only updated when a total is known. Maximum is set first, then Actual is
        ' clamped into range: with Total 100, an Actual of 130 shows 100 and a negative Actual
        ' shows Minimum.
        If p.Total > 0 Then
            progressFilas.Maximum = p.Total
            Dim v = Math.Max(progressFilas.Minimum, Math.Min(p.Actual, p.Total))
            progressFilas.Value = v
        End If
        Dim txtTotal = If(p.Total > 0, p.Total.ToString(CultureInfo.InvariantCulture), "—")
        Dim txtActual = p.Actual.ToString(CultureInfo.InvariantCulture)
        ' Example: Etapa "Isométricos", Actual 40, Total 200 gives "Isométricos: 40 / 200". With
        ' no total the label reads "40 / —", and an empty stage drops the prefix.
        lblProgresoFilas.Text = If(String.IsNullOrEmpty(p.Etapa), "", p.Etapa & ": ") & txtActual & " / " & txtTotal
    End Sub

    ''' <returns>True si puede continuar con fase 3 / script / fase 5.</returns>
    Private Function ResolverConflictosAntesInsertMaestrosControlIds() As Boolean
        ' These early True returns let the import continue without any review: no importer, insert
        ' not postponed, SQL-only mode, or no valid file id.
        If _imp Is Nothing Then Return True
        If Not _imp.PosponerInsertMaestrosControlIdsHastaConflictos Then Return True
        If _imp.SoloGenerarSqlControlIdsTrasFase1 Then Return True
        Dim idFichero As Long = ResolverIdFicheroActivo()
        If idFichero <= 0 Then Return True
        AgregarLogFase2("Revisión de diferencias fichero vs BD (diccionario importación)...")
        ' When the master INSERT is still pending, the review dialog that runs before that insert
        ' is shown. Only a cancelled review stops the flow. Once the review completes, the method
        ' returns True even if the insert stayed pending or failed, and the log records which case
        ' happened.
        If _imp.InsertMaestrosControlIdsPendiente Then
            AgregarLogFase2("Pendiente INSERT maestros (2/7-7/7) tras confirmar decisiones.")
            If Not LorneRel_CompaneroConflictosForm.MostrarAntesControlIdsInsert(_imp, idFichero, Me) Then
                AgregarLogFase2("Pausado: revisión cancelada.")
                Return False
            End If
            If _imp.InsertMaestrosControlIdsPendiente Then
                AgregarLogFase2("Control IDs: INSERT maestros (2/7-7/7) pendiente (no confirmado).")
            ElseIf _imp.UltimoInsertMaestrosControlIdsOk Then
                AgregarLogFase2("Control IDs: INSERT maestros (2/7-7/7) ejecutado tras decisiones.")
            Else
                AgregarLogFase2("Control IDs: INSERT maestros (2/7-7/7) no ejecutado; use revisión de diferencias o «Re-ejecutar INSERT maestros».")
            End If
            Return True
        End If
        ' Otherwise the review after phase-1 staging is shown, and cancelling it pauses the import
        ' by returning False.
        If Not LorneRel_CompaneroConflictosForm.MostrarTrasStagingFase1(_imp, idFichero, Me) Then
            AgregarLogFase2("Pausado: revisión de diferencias cancelada antes de continuar.")
            Return False
        End If
        AgregarLogFase2("Diferencias revisadas; continuando importación.")
        Return True
    End Function

    ''' <summary>Fichero de importación LorneRel: el del resumen al generar el script o el último de la importación, validado.</summary>
    Private Function ResolverIdFicheroImportacionActivo() As Long
        ' Prefers the id generated for the summary and falls back to the importer's last id. A
        ' positive id is still rejected (returns 0) when there is no importer or its validation
        ' fails, and the validation error goes to the phase-2 log.
        Dim idFichero As Long = 0
        If _res IsNot Nothing Then idFichero = _res.IdFicheroGenerado
        If idFichero <= 0 AndAlso _imp IsNot Nothing Then idFichero = _imp.UltimoIdFichero
        If idFichero <= 0 OrElse _imp Is Nothing Then Return 0
        Dim errVal As String = Nothing
        If Not _imp.ValidarIdFicheroParaImportacion(idFichero, errVal) Then
            AgregarLogFase2("AVISO revisión diferencias: " & errVal)
            Return 0
        End If
        Return idFichero
    End Function

    ''' <summary>
    ''' Thin alias used by the conflict-review flow, and it returns the same validated id.
    ''' </summary>
    Private Function ResolverIdFicheroActivo() As Long
        Return ResolverIdFicheroImportacionActivo()
    End Function

    Private Sub btnAuditoriaBdVsFichero_Click(sender As Object, e As EventArgs) Handles btnAuditoriaBdVsFichero.Click
        If _imp Is Nothing Then Return
        Dim idFichero As Long = ResolverIdFicheroImportacionActivo()
        ' The client reference id is used as a fallback only when no validated import id exists,
        ' and it does not go through ValidarIdFicheroParaImportacion.
        If idFichero <= 0 Then
            Dim idClienteAudit = ObtenerIdFicheroRefCliente()
            If idClienteAudit > 0 Then idFichero = idClienteAudit
        End If
        If idFichero <= 0 Then
            MostrarMensajePrimerPlano(
                "No hay id_fichero de importación para auditar. Ejecute fase 1 o indique id_fichero_ref (control cliente).",
                "LorneRel — auditoría",
                MessageBoxButtons.OK, MessageBoxIcon.Warning, Me)
            Return
        End If

        ' The buttons and the wait cursor are changed before the synchronous audit call. DoEvents
        ' lets that state paint before the UI thread blocks, and the Finally block restores the
        ' cursor and the phase-1 button even on the early Return.
        btnAuditoriaBdVsFichero.Enabled = False
        btnFase1Cargar.Enabled = False
        UseWaitCursor = True
        Application.DoEvents()

        Try
            Dim dt = _imp.AuditarClavesBdVsFichero(idFichero, Nothing, True, True, 5000)
            ' A non-empty UltimoError after the call is treated as failure. The message is shown
            ' and the previous audit result is left in place.
            If Not String.IsNullOrEmpty(_imp.UltimoError) Then
                MostrarMensajePrimerPlano(_imp.UltimoError, "LorneRel — auditoría", MessageBoxButtons.OK, MessageBoxIcon.Warning, Me)
                Return
            End If

            _ultimaAuditoriaBdVsFichero = dt

            Dim solosFicheroPendientesBd As Integer = 0
            Dim solosBdNoEnFichero As Integer = 0
            If dt IsNot Nothing Then
                For Each r As DataRow In dt.Rows
                    ' A DBNull value is not Nothing, so If keeps it, but its ToString is empty and
                    ' the row falls through both comparisons. Only these two difference types are
                    ' counted, and any other type appears in the grid without being counted.
                    Dim td = (If(r("tipo_diferencia"), "")).ToString().Trim()
                    If String.Equals(td, "SOLO_EN_FICHERO_PENDIENTE_BD", StringComparison.OrdinalIgnoreCase) Then
                        solosFicheroPendientesBd += 1
                    ElseIf String.Equals(td, "SOLO_EN_BD_NO_VIENE_EN_FICHERO", StringComparison.OrdinalIgnoreCase) Then
                        solosBdNoEnFichero += 1
                    End If
                Next
            End If

            ' The grid dialog is modal, so the summary message box appears only after the user
            ' closes it.
            MostrarDialogoAuditoriaBdVsFichero(dt, idFichero)
            MostrarMensajePrimerPlano(
                "Auditoría completada." & vbCrLf & _
                "  • Solo en fichero (pendiente en BD): " & solosFicheroPendientesBd.ToString(CultureInfo.InvariantCulture) & vbCrLf & _
                "  • Solo en BD (no viene en fichero): " & solosBdNoEnFichero.ToString(CultureInfo.InvariantCulture),
                "LorneRel — auditoría",
                MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
        Finally
            UseWaitCursor = False
            btnFase1Cargar.Enabled = True
            ActualizarBotonesFases()
        End Try
    End Sub

    ''' <summary>
    ''' Shows the audit table read-only with a row count in the header label. A null table gives a
    ''' count of 0 and an empty grid.
    ''' </summary>
    Private Sub MostrarDialogoAuditoriaBdVsFichero(dt As DataTable, idFichero As Long)
        Dim dlg As New Form() With {
            .Text = "LorneRel — Auditoría BD vs fichero (id_fichero=" & idFichero.ToString(CultureInfo.InvariantCulture) & ")",
            .StartPosition = FormStartPosition.CenterParent,
            .Width = 1100,
            .Height = 650,
            .MinimizeBox = False
        }

        Dim layout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3}
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 42))

        Dim lblTitulo As New Label() With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Text = "Diferencias por clave entre staging del fichero y BD destino. Filas: " & If(dt Is Nothing, 0, dt.Rows.Count).ToString(CultureInfo.InvariantCulture)
        }

        Dim dgv As New DataGridView() With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .RowHeadersVisible = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
        }
        ' A grid that is not yet on a form has no BindingContext, so it would generate no columns.
        ' Assigning one here makes the columns exist immediately, which the valor_clave check
        ' below needs.
        dgv.BindingContext = New BindingContext()
        dgv.DataSource = dt
        ' The key column fills the leftover width with a 250-pixel floor, while the other columns
        ' size to their displayed cells.
        If dgv.Columns.Contains("valor_clave") Then
            dgv.Columns("valor_clave").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            dgv.Columns("valor_clave").MinimumWidth = 250
        End If

        Dim panelBotones As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.RightToLeft,
            .Padding = New Padding(0, 6, 8, 0)
        }
        Dim btnCerrar As New Button() With {.Text = "Cerrar", .AutoSize = True, .DialogResult = DialogResult.Cancel}
        Dim btnExportar As New Button() With {.Text = "Exportar CSV", .AutoSize = True}

        ' Writes a semicolon-separated CSV in which every field is quoted and embedded quotes are
        ' doubled, for example He said "x" becomes "He said ""x""". StreamWriter with
        ' Encoding.UTF8 writes a byte-order mark, and the header row uses the column names.
        AddHandler btnExportar.Click, Sub()
            Try
                Dim carpeta = IO.Path.Combine(Variables.rutaTrabajoBase, "importacionDatos", "cliente")
                If Not Directory.Exists(carpeta) Then Directory.CreateDirectory(carpeta)
                ' The name carries a timestamp to the second. Because append is False, a second
                ' export within the same second replaces the file.
                Dim nombre = "auditoria_bd_vs_fichero_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".csv"
                Dim ruta = IO.Path.Combine(carpeta, nombre)
                Using w As New StreamWriter(ruta, False, System.Text.Encoding.UTF8)
                    ' Cabecera
                    Dim cols = dt.Columns.Cast(Of DataColumn)().Select(Function(c) """" & c.ColumnName.Replace("""", """""") & """")
                    w.WriteLine(String.Join(";", cols))
                    For Each row As DataRow In dt.Rows
                        Dim cells = dt.Columns.Cast(Of DataColumn)().Select(Function(c)
                            Dim txt = (If(row(c), "")).ToString().Replace("""", """""")
                            Return """" & txt & """"
                        End Function)
                        w.WriteLine(String.Join(";", cells))
                    Next
                End Using
                MostrarMensajePrimerPlano("CSV exportado:" & vbCrLf & ruta, "LorneRel", MessageBoxButtons.OK, MessageBoxIcon.Information, dlg)
                ' Explorer opens only after the confirmation box is dismissed. Any exception from
                ' creating the folder, writing the file or starting explorer is reported as a
                ' warning.
                Process.Start("explorer.exe", """" & carpeta & """")
            Catch ex As Exception
                MostrarMensajePrimerPlano("No se pudo exportar el CSV: " & ex.Message, "LorneRel", MessageBoxButtons.OK, MessageBoxIcon.Warning, dlg)
            End Try
        End Sub

        panelBotones.Controls.Add(btnCerrar)
        panelBotones.Controls.Add(btnExportar)

        layout.Controls.Add(lblTitulo, 0, 0)
        layout.Controls.Add(dgv, 0, 1)
        layout.Controls.Add(panelBotones, 0, 2)
        dlg.Controls.Add(layout)
        dlg.CancelButton = btnCerrar

        dlg.ShowDialog(Me)
        dlg.Dispose()
    End Sub

    ''' <summary>
    ''' Check-and-set of the busy flag happens under one lock, so two callers cannot both get True.
    ''' A caller that gets True must call FinalizarOperacionDbImportador when done, otherwise every
    ''' later attempt only shows mensajeOcupado.
    ''' </summary>
    Private Function IntentarIniciarOperacionDbImportador(mensajeOcupado As String) As Boolean
        SyncLock _syncOperacionesDbImportadorUi
            If _operacionDbImportadorEnCurso Then
                MostrarMensajePrimerPlano(mensajeOcupado, "LorneRel", MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
                Return False
            End If
            _operacionDbImportadorEnCurso = True
        End SyncLock
        Return True
    End Function

    ''' <summary>
    ''' Clears the busy flag under the same lock. It is harmless when no operation was marked.
    ''' </summary>
    Private Sub FinalizarOperacionDbImportador()
        SyncLock _syncOperacionesDbImportadorUi
            _operacionDbImportadorEnCurso = False
        End SyncLock
    End Sub

End Class
