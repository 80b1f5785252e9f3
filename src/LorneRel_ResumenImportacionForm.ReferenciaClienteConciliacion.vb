' Drives the reference-file and control-ID reconciliation steps of the import summary window, and
' the background work of the two import phases. The reference picker loads recent rows from
' dodoM_import_ficheros through CargarFicherosReferenciaRecientes, filters them in memory through
' a DataView, and writes the chosen id into txtIdFicheroRefCliente. The SQL helpers open and close
' their own connection per call, and EjecutarSqlMultiplesResultados hands its result sets to
' MostrarDialogoResultadosSql, which shows one tab per set. The phase-1 runners each build a
' ResultadoFase1SegundoPlano in a fixed order: import, staging check, then preflight unless phase
' 2 is skipped. The phase-2 analysis fills the shared _planes and _res fields that the rest of the
' form reads afterwards.
Partial Public Class LorneRel_ResumenImportacionForm
    Inherits Form

    Private Sub btnSeleccionarFicheroRefCliente_Click(sender As Object, e As EventArgs) Handles btnSeleccionarFicheroRefCliente.Click
        Try
            ' Passing 0 asks for the most recent files instead of a single id, so an empty or
            ' missing table means there is nothing to choose from and the dialog is never built.
            Dim dt = CargarFicherosReferenciaRecientes(0)
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                MostrarMensajePrimerPlano("No se encontraron ficheros en dodoM_import_ficheros.", "Control cliente", MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
                Return
            End If

            ' The dialog is built in code and disposed by the Using block, so the handlers
            ' attached below live only as long as this call.
            Using dlg As New Form()
                dlg.Text = "Seleccionar fichero de referencia (nombre + fecha)"
                dlg.StartPosition = FormStartPosition.CenterParent
                dlg.Width = 900
                dlg.Height = 620
                dlg.MinimumSize = New Size(760, 420)

                Dim root As New TableLayoutPanel() With {
                    .Dock = DockStyle.Fill,
                    .ColumnCount = 1,
                    .RowCount = 3
                }
                ' The fixed 74 px top row holds the filters and the fixed 44 px bottom row holds
                ' the buttons, and the grid takes all remaining height through the 100 % row.
                root.RowStyles.Add(New RowStyle(SizeType.Absolute, 74))
                root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
                root.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))

                Dim filtros As New FlowLayoutPanel() With {
                    .Dock = DockStyle.Fill,
                    .WrapContents = True,
                    .AutoScroll = True,
                    .Padding = New Padding(8, 8, 8, 0)
                }
                Dim lblNombre As New Label() With {.AutoSize = True, .Text = "Nombre contiene:", .Padding = New Padding(0, 6, 0, 0)}
                Dim txtFiltroNombre As New TextBox() With {.Width = 260}
                Dim lblDesde As New Label() With {.AutoSize = True, .Text = "Fecha desde:", .Padding = New Padding(12, 6, 0, 0)}
                Dim dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Short, .ShowCheckBox = True, .Checked = False, .Width = 120}
                Dim lblHasta As New Label() With {.AutoSize = True, .Text = "Fecha hasta:", .Padding = New Padding(12, 6, 0, 0)}
                Dim dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Short, .ShowCheckBox = True, .Checked = False, .Width = 120}
                filtros.Controls.Add(lblNombre)
                filtros.Controls.Add(txtFiltroNombre)
                filtros.Controls.Add(lblDesde)
                filtros.Controls.Add(dtpDesde)
                filtros.Controls.Add(lblHasta)
                filtros.Controls.Add(dtpHasta)

                Dim grid As New DataGridView() With {
                    .Dock = DockStyle.Fill,
                    .ReadOnly = True,
                    .AutoGenerateColumns = True,
                    .AllowUserToAddRows = False,
                    .AllowUserToDeleteRows = False,
                    .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                    .RowHeadersVisible = False,
                    .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
                }
                ' The grid is bound to a DataView rather than the table so that sorting and
                ' RowFilter can change what is shown without touching the loaded rows.
                Dim dv As New DataView(dt)
                dv.Sort = "id_fichero DESC"
                grid.DataSource = dv
                ' The "fichero" column only exists when the query aliases are present, so the
                ' check keeps the layout code from failing on a differently shaped table.
                If grid.Columns.Contains("fichero") Then
                    grid.Columns("fichero").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                    grid.Columns("fichero").MinimumWidth = 280
                End If

                ' Rebuilds the whole filter from the current state of the three controls each time
                ' it runs, so calling it repeatedly or from several events gives the same result.
                Dim aplicarFiltro As Action = Sub()
                                                  Dim condiciones As New List(Of String)()
                                                  Dim filtroNombre = txtFiltroNombre.Text
                                                  If Not String.IsNullOrWhiteSpace(filtroNombre) Then
                                                      ' Escapes the text for a DataView LIKE pattern:
                                                      ' single quotes are doubled and each of [ ] * % is
                                                      ' wrapped in brackets so it matches literally, e.g.
                                                      ' "50%" becomes "50[%]" and the condition reads LIKE
                                                      ' '%50[%]%'.
                                                      Dim filtroEsc = System.Text.RegularExpressions.Regex.Replace(filtroNombre.Trim().Replace("'", "''"), "[\[\]\*%]", "[$0]")
                                                      ' The column is converted to a string so LIKE still
                                                      ' works if the provider typed "fichero" as something
                                                      ' other than text.
                                                      condiciones.Add($"Convert(fichero, 'System.String') LIKE '%{filtroEsc}%'")
                                                  End If
                                                  If dtpDesde.Checked Then
                                                      ' DataView expressions expect date literals between
                                                      ' # signs in month/day/year order, so the invariant
                                                      ' format is forced regardless of the user's regional
                                                      ' settings.
                                                      condiciones.Add("fecha >= #" & dtpDesde.Value.Date.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture) & "#")
                                                  End If
                                                  If dtpHasta.Checked Then
                                                      ' Adding one day and subtracting one tick gives the
                                                      ' last moment of the chosen day, so the upper bound
                                                      ' includes rows stamped any time up to 23:59:59 on
                                                      ' that date instead of only midnight.
                                                      condiciones.Add("fecha <= #" & dtpHasta.Value.Date.AddDays(1).AddTicks(-1).ToString("MM/dd/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "#")
                                                  End If
                                                  ' With no conditions the join yields an empty
                                                  ' string, which clears the filter and shows every
                                                  ' loaded row again.
                                                  dv.RowFilter = String.Join(" AND ", condiciones)
                                              End Sub

                ' Both ValueChanged and TextChanged on each picker trigger the filter; a double
                ' run is harmless because the filter is rebuilt from scratch.
                AddHandler txtFiltroNombre.TextChanged, Sub() aplicarFiltro()
                AddHandler dtpDesde.ValueChanged, Sub() aplicarFiltro()
                AddHandler dtpDesde.TextChanged, Sub() aplicarFiltro()
                AddHandler dtpHasta.ValueChanged, Sub() aplicarFiltro()
                AddHandler dtpHasta.TextChanged, Sub() aplicarFiltro()

                Dim botones As New FlowLayoutPanel() With {
                    .Dock = DockStyle.Fill,
                    .FlowDirection = FlowDirection.RightToLeft,
                    .Padding = New Padding(0, 8, 8, 0)
                }
                Dim btnOk As New Button() With {.Text = "Usar seleccionado", .AutoSize = True, .DialogResult = DialogResult.OK}
                Dim btnCancel As New Button() With {.Text = "Cancelar", .AutoSize = True, .DialogResult = DialogResult.Cancel}
                botones.Controls.Add(btnOk)
                botones.Controls.Add(btnCancel)

                root.Controls.Add(filtros, 0, 0)
                root.Controls.Add(grid, 0, 1)
                root.Controls.Add(botones, 0, 2)
                dlg.Controls.Add(root)

                ' Double-clicking a data row acts like pressing the OK button; clicks on the
                ' column header arrive with RowIndex -1 and are ignored.
                AddHandler grid.CellDoubleClick, Sub(sender2 As Object, e2 As DataGridViewCellEventArgs)
                                                     If e2 Is Nothing OrElse e2.RowIndex < 0 Then Return
                                                     dlg.DialogResult = DialogResult.OK
                                                     dlg.Close()
                                                 End Sub

                ' The id is taken only when the dialog closed with OK and a row is selected, so
                ' cancelling or confirming with no selection leaves txtIdFicheroRefCliente
                ' unchanged.
                If dlg.ShowDialog(Me) = DialogResult.OK AndAlso grid.SelectedRows IsNot Nothing AndAlso grid.SelectedRows.Count > 0 Then
                    ' The selected row is read through its DataRowView, so it stays correct while
                    ' the view is sorted or filtered.
                    Dim drv = TryCast(grid.SelectedRows(0).DataBoundItem, DataRowView)
                    If drv IsNot Nothing AndAlso drv.Row.Table.Columns.Contains("id_fichero") Then
                        txtIdFicheroRefCliente.Text = Convert.ToString(drv.Row("id_fichero"), Globalization.CultureInfo.InvariantCulture)
                        AgregarLogFase2("Control cliente: fichero de referencia seleccionado -> id_fichero_ref=" & txtIdFicheroRefCliente.Text)
                    End If
                End If
            End Using
        Catch ex As Exception
            ' Any failure, including query or connection errors raised by
            ' CargarFicherosReferenciaRecientes, ends here as a warning box instead of reaching
            ' the caller.
            MostrarMensajePrimerPlano("No se pudo abrir el selector de fichero: " & ex.Message, "Control cliente", MessageBoxButtons.OK, MessageBoxIcon.Warning, Me)
        End Try
    End Sub

    ''' <summary>
    ''' With a positive idFichero it returns at most that one file through a bound parameter; with
    ''' zero or a negative value it returns the 300 highest ids, newest first. The columns are
    ''' aliased to id_fichero, fichero and fecha, which are the names the picker's sort, filter and
    ''' id lookup rely on.
    ''' </summary>
    Private Shared Function CargarFicherosReferenciaRecientes(Optional idFichero As Long = 0) As DataTable
        Dim dt As New DataTable()
        Dim conn = New Conexion(Nothing)
        Try
            AbrirConexionConsultaLarga(conn)
            Dim sql As String
            If idFichero > 0 Then
                sql = "SELECT f.id_fichero_csv AS id_fichero, f.cod_fichero_csv AS fichero, f.f_crear AS fecha FROM dodoM_import_ficheros f WHERE f.id_fichero_csv = @id_fichero;"
            Else
                sql = "SELECT f.id_fichero_csv AS id_fichero, f.cod_fichero_csv AS fichero, f.f_crear AS fecha FROM dodoM_import_ficheros f ORDER BY f.id_fichero_csv DESC LIMIT 300;"
            End If
            Using da As New MySqlConnector.MySqlDataAdapter(sql, conn.conexion)
                If idFichero > 0 Then
                    da.SelectCommand.Parameters.AddWithValue("@id_fichero", idFichero)
                End If
                da.Fill(dt)
            End Using
        Finally
            ' Runs in Finally so the connection is closed even when Fill throws; the exception
            ' itself still propagates to the caller.
            CerrarConexionConsultaLarga(conn)
        End Try
        Return dt
    End Function

    Private Shared Function AplicarVariablesSetSql(sql As String, variables As IDictionary(Of String, String)) As String
        If String.IsNullOrWhiteSpace(sql) OrElse variables Is Nothing OrElse variables.Count = 0 Then Return sql
        Dim txt = sql
        For Each v In variables
            ' Blank keys are skipped because they would produce the pattern for a bare "@"
            ' variable.
            If String.IsNullOrWhiteSpace(v.Key) Then Continue For
            Dim varName = "@" & v.Key.Trim()
            ' Multiline makes ^ and $ match at each line, and since "." does not cross line
            ' breaks, only SET statements written on a single line are matched; IgnoreCase also
            ' accepts "set".
            Dim pattern = "^\s*SET\s+" & System.Text.RegularExpressions.Regex.Escape(varName) & "\s*:=\s*.*?;\s*$"
            Dim replacement = "SET " & varName & " := " & v.Value & ";"
            txt = System.Text.RegularExpressions.Regex.Replace(txt, pattern, replacement, System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Multiline)
        Next
        Return txt
    End Function

    ''' <summary>
    ''' Fills a DataSet from a script that may hold several statements, so each result set the
    ''' script returns becomes one DataTable, in order. The 180-second timeout applies to the whole
    ''' command.
    ''' </summary>
    Private Shared Function EjecutarSqlMultiplesResultados(sql As String) As List(Of DataTable)
        Dim tablas As New List(Of DataTable)()
        Dim conn = New Conexion(Nothing)
        Try
            AbrirConexionConsultaLarga(conn)
            Dim ds As New DataSet()
            Using da As New MySqlConnector.MySqlDataAdapter(sql, conn.conexion)
                da.SelectCommand.CommandTimeout = 180
                da.Fill(ds)
            End Using
            For Each t As DataTable In ds.Tables
                ' Each table is copied so the returned list holds tables independent of the local
                ' DataSet.
                tablas.Add(t.Copy())
            Next
        Finally
            CerrarConexionConsultaLarga(conn)
        End Try
        Return tablas
    End Function

    ''' <summary>
    ''' Shows one tab per result set, labelled "RS" plus its 1-based position and row count, e.g.
    ''' the second set with 15 rows appears as "RS2 (15 filas)"; a Nothing entry is labelled with 0
    ''' rows. A null or empty list shows only an information message.
    ''' </summary>
    Private Sub MostrarDialogoResultadosSql(titulo As String, tablas As IList(Of DataTable))
        If tablas Is Nothing OrElse tablas.Count = 0 Then
            MostrarMensajePrimerPlano("Ejecución completada, pero el script no devolvió resultsets para mostrar.", titulo, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
            Return
        End If

        Using dlg As New Form()
            dlg.Text = titulo
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.WindowState = FormWindowState.Maximized
            dlg.MinimumSize = New Size(980, 640)

            Dim root As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 1,
                .RowCount = 2
            }
            root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            root.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))

            Dim tabs As New TabControl() With {.Dock = DockStyle.Fill}
            ' One tab and one grid are created per table, so a script returning many result sets
            ' produces a correspondingly wide tab strip.
            For i As Integer = 0 To tablas.Count - 1
                Dim dt = tablas(i)
                Dim tp As New TabPage("RS" & (i + 1).ToString(Globalization.CultureInfo.InvariantCulture) & " (" & If(dt Is Nothing, 0, dt.Rows.Count).ToString(Globalization.CultureInfo.InvariantCulture) & " filas)")
                Dim grid As New DataGridView() With {
                    .Dock = DockStyle.Fill,
                    .ReadOnly = True,
                    .AutoGenerateColumns = True,
                    .AllowUserToAddRows = False,
                    .AllowUserToDeleteRows = False,
                    .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                    .RowHeadersVisible = False,
                    .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
                }
                grid.DataSource = dt
                tp.Controls.Add(grid)
                tabs.TabPages.Add(tp)
            Next

            Dim botones As New FlowLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .FlowDirection = FlowDirection.RightToLeft,
                .Padding = New Padding(0, 8, 8, 0)
            }
            ' The OK DialogResult on the button closes the modal dialog without an explicit click
            ' handler.
            Dim btnCerrar As New Button() With {.Text = "Cerrar", .AutoSize = True, .DialogResult = DialogResult.OK}
            botones.Controls.Add(btnCerrar)

            root.Controls.Add(tabs, 0, 0)
            root.Controls.Add(botones, 0, 1)
            dlg.Controls.Add(root)
            dlg.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Shows a two-pane reconciliation view: the summary grid on top and the detail grid below,
    ''' where selecting a summary row filters the detail to the same num_iso_codigo. A totals line
    ''' above both panes is computed once from the detail table when the dialog opens and does not
    ''' follow the filter.
    ''' </summary>
    Private Sub MostrarDialogoConciliacionControlIds(dtResumen As DataTable, dtDetalle As DataTable, idFichero As Long)
        Using dlg As New Form()
            dlg.Text = "Conciliación control IDs - id_fichero " & idFichero.ToString(Globalization.CultureInfo.InvariantCulture)
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.WindowState = FormWindowState.Maximized
            dlg.MinimumSize = New Size(900, 600)

            Dim split As New SplitContainer() With {
                .Dock = DockStyle.Fill,
                .Orientation = Orientation.Horizontal,
                .SplitterDistance = 220
            }

            Dim lblResumen As New Label() With {
                .Dock = DockStyle.Top,
                .Height = 24,
                .Text = "Resumen por isométrico (selecciona una fila para filtrar el detalle)",
                .Padding = New Padding(6, 4, 0, 0)
            }
            Dim gridResumen As New DataGridView() With {
                .Dock = DockStyle.Fill,
                .ReadOnly = True,
                .AutoGenerateColumns = True,
                .AllowUserToAddRows = False,
                .AllowUserToDeleteRows = False,
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                .RowHeadersVisible = False
            }

            Dim lblDetalle As New Label() With {
                .Dock = DockStyle.Top,
                .Height = 24,
                .Text = "Detalle por registro",
                .Padding = New Padding(6, 4, 0, 0)
            }
            Dim gridDetalle As New DataGridView() With {
                .Dock = DockStyle.Fill,
                .ReadOnly = True,
                .AutoGenerateColumns = True,
                .AllowUserToAddRows = False,
                .AllowUserToDeleteRows = False,
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                .RowHeadersVisible = False
            }

            ' The totals count detail rows only; a missing flag column simply leaves its counter
            ' at 0 instead of failing.
            Dim total As Integer = If(dtDetalle Is Nothing, 0, dtDetalle.Rows.Count)
            Dim totalSinCasar As Integer = 0
            Dim totalOkIsometrico As Integer = 0
            Dim totalOkTramo As Integer = 0
            Dim totalOkUnion As Integer = 0
            If dtDetalle IsNot Nothing Then
                For Each rowDet As DataRow In dtDetalle.Rows
                    ' A flag counts as OK when its value is non-null and converts to a non-zero
                    ' integer, e.g. values 1, 0 and NULL across three rows give ok_isometrico=1.
                    If dtDetalle.Columns.Contains("ok_isometrico") AndAlso Not rowDet.IsNull("ok_isometrico") AndAlso Convert.ToInt32(rowDet("ok_isometrico"), Globalization.CultureInfo.InvariantCulture) <> 0 Then totalOkIsometrico += 1
                    If dtDetalle.Columns.Contains("ok_tramo") AndAlso Not rowDet.IsNull("ok_tramo") AndAlso Convert.ToInt32(rowDet("ok_tramo"), Globalization.CultureInfo.InvariantCulture) <> 0 Then totalOkTramo += 1
                    If dtDetalle.Columns.Contains("ok_union") AndAlso Not rowDet.IsNull("ok_union") AndAlso Convert.ToInt32(rowDet("ok_union"), Globalization.CultureInfo.InvariantCulture) <> 0 Then totalOkUnion += 1
                    ' A null estado_casado converts to an empty string and so is never counted as
                    ' SIN_CASAR; the comparison ignores case.
                    If dtDetalle.Columns.Contains("estado_casado") AndAlso String.Equals(Convert.ToString(rowDet("estado_casado"), Globalization.CultureInfo.InvariantCulture), "SIN_CASAR", StringComparison.OrdinalIgnoreCase) Then totalSinCasar += 1
                Next
            End If
            Dim lblTotales As New Label() With {
                .Dock = DockStyle.Top,
                .Height = 46,
                .Padding = New Padding(8, 6, 0, 0),
                .Text = "Totales: filas=" & total.ToString(Globalization.CultureInfo.InvariantCulture) &
                        " | sin_casar=" & totalSinCasar.ToString(Globalization.CultureInfo.InvariantCulture) &
                        " | ok_isometrico=" & totalOkIsometrico.ToString(Globalization.CultureInfo.InvariantCulture) &
                        " | ok_tramo=" & totalOkTramo.ToString(Globalization.CultureInfo.InvariantCulture) &
                        " | ok_union=" & totalOkUnion.ToString(Globalization.CultureInfo.InvariantCulture)
            }

            gridResumen.DataSource = dtResumen
            ' The detail grid is bound through a DataView so the summary selection handler can set
            ' RowFilter on it.
            Dim viewDetalle As New DataView(dtDetalle)
            gridDetalle.DataSource = viewDetalle
            gridResumen.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
            gridDetalle.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
            gridResumen.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(248, 248, 248)
            gridDetalle.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(248, 248, 248)

            ' Colours summary rows by priority: rows with no isometric match (ok_isometrico
            ' missing, unparseable or <= 0) turn orange first. Rows with rev_sin_casar > 0 or
            ' num_filas <= 0 turn yellow, and the rest get default colours. For example
            ' num_filas=5, rev_sin_casar=0, ok_isometrico=3 is default, while ok_isometrico=0 is
            ' orange even if rev_sin_casar=2.
            AddHandler gridResumen.RowPrePaint, Sub(sender2 As Object, e2 As DataGridViewRowPrePaintEventArgs)
                                                    If e2 Is Nothing OrElse e2.RowIndex < 0 OrElse e2.RowIndex >= gridResumen.Rows.Count Then Return
                                                    Dim row = gridResumen.Rows(e2.RowIndex)
                                                    If row.IsNewRow Then Return
                                                    Dim countFilas As Integer = 0
                                                    Int32.TryParse(Convert.ToString(row.Cells("num_filas")?.Value, Globalization.CultureInfo.InvariantCulture), countFilas)
                                                    Dim sinCasar As Integer = 0
                                                    Int32.TryParse(Convert.ToString(row.Cells("rev_sin_casar")?.Value, Globalization.CultureInfo.InvariantCulture), sinCasar)
                                                    Dim okIso As Integer = 0
                                                    Int32.TryParse(Convert.ToString(row.Cells("ok_isometrico")?.Value, Globalization.CultureInfo.InvariantCulture), okIso)
                                                    Dim noMapeado As Boolean = (okIso <= 0)
                                                    If noMapeado Then
                                                        row.DefaultCellStyle.BackColor = Color.FromArgb(255, 230, 200)
                                                        row.DefaultCellStyle.ForeColor = Color.Black
                                                    ElseIf sinCasar > 0 OrElse countFilas <= 0 Then
                                                        row.DefaultCellStyle.BackColor = Color.FromArgb(255, 245, 190)
                                                        row.DefaultCellStyle.ForeColor = Color.Black
                                                    Else
                                                        ' Colours are reset explicitly because rows are
                                                        ' reused as the grid scrolls and sorts, and would
                                                        ' otherwise keep a highlight from an earlier paint.
                                                        row.DefaultCellStyle.BackColor = Color.Empty
                                                        row.DefaultCellStyle.ForeColor = Color.Empty
                                                    End If
                                                End Sub

            ' Detail rows are highlighted yellow only when estado_casado is SIN_CASAR, matching
            ' the rule used for the totals count above.
            AddHandler gridDetalle.RowPrePaint, Sub(sender2 As Object, e2 As DataGridViewRowPrePaintEventArgs)
                                                    If e2 Is Nothing OrElse e2.RowIndex < 0 OrElse e2.RowIndex >= gridDetalle.Rows.Count Then Return
                                                    Dim row = gridDetalle.Rows(e2.RowIndex)
                                                    If row.IsNewRow Then Return
                                                    Dim estado = Convert.ToString(row.Cells("estado_casado")?.Value, Globalization.CultureInfo.InvariantCulture)
                                                    If String.Equals(estado, "SIN_CASAR", StringComparison.OrdinalIgnoreCase) Then
                                                        row.DefaultCellStyle.BackColor = Color.FromArgb(255, 245, 190)
                                                        row.DefaultCellStyle.ForeColor = Color.Black
                                                    Else
                                                        row.DefaultCellStyle.BackColor = Color.Empty
                                                        row.DefaultCellStyle.ForeColor = Color.Empty
                                                    End If
                                                End Sub

            ' Filters the detail to the iso code of the current summary row, doubling single
            ' quotes so a code containing an apostrophe still forms a valid expression; no current
            ' row or a blank code removes the filter.
            AddHandler gridResumen.SelectionChanged, Sub()
                                                         Dim iso As String = ""
                                                         If gridResumen.CurrentRow IsNot Nothing Then
                                                             iso = Convert.ToString(gridResumen.CurrentRow.Cells("num_iso_codigo")?.Value, Globalization.CultureInfo.InvariantCulture)
                                                         End If
                                                         If String.IsNullOrWhiteSpace(iso) Then
                                                             viewDetalle.RowFilter = ""
                                                         Else
                                                             viewDetalle.RowFilter = "num_iso_codigo = '" & iso.Replace("'", "''") & "'"
                                                         End If
                                                     End Sub

            ' Each Fill control is added before its Top label, and WinForms docks the later-added
            ' control first. The labels therefore claim the top strip and the grids fill the rest;
            ' the same applies to the split container and lblTotales on the dialog.
            split.Panel1.Controls.Add(gridResumen)
            split.Panel1.Controls.Add(lblResumen)
            split.Panel2.Controls.Add(gridDetalle)
            split.Panel2.Controls.Add(lblDetalle)
            dlg.Controls.Add(split)
            dlg.Controls.Add(lblTotales)
            dlg.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Any filter change simply triggers a full grid refresh through RefrescarGrid.
    ''' </summary>
    Private Sub FiltroCambiado(sender As Object, e As EventArgs)
        RefrescarGrid()
    End Sub

    ''' <summary>
    ''' Runs phase 1 for an Excel workbook: it imports the workbook, checks that staging is complete
    ''' for the new file id, and then runs the preflight unless the importer is set to stop after
    ''' phase 1. The steps stop at the first failure, and each failure is reported through Ok and
    ''' MensajeError on the returned result.
    ''' </summary>
    Private Function EjecutarFase1ExcelEnSegundoPlano(rutaXlsx As String, limpiarDesglose As Boolean, reporter As IProgress(Of LorneRelProgresoFilas)) As ResultadoFase1SegundoPlano
        Dim out As New ResultadoFase1SegundoPlano()
        ' Progress(Of String) posts each message back to the context it was created on, so log
        ' lines from the import reach AgregarLogFase2 through that context.
        Dim logFase2 As New Progress(Of String)(Sub(msg) AgregarLogFase2(msg))
        Dim carga As LorneRelCompaneroCargaResultado = LorneRel_CompaneroConflictosForm.EjecutarImportacionExcelSta(Of LorneRelCompaneroCargaResultado)(Function() _imp.ProcesarExcelComoFicheroImportacion(rutaXlsx, Nothing, limpiarDesglose, logFase2, reporter))
        If carga Is Nothing OrElse Not carga.Ok Then
            out.Ok = False
            ' The error text prefers the importer's UltimoError; carga.Mensaje is used only when a
            ' result exists and UltimoError is blank.
            out.MensajeError = If(carga Is Nothing, _imp.UltimoError, If(String.IsNullOrWhiteSpace(_imp.UltimoError), carga.Mensaje, _imp.UltimoError))
            Return out
        End If

        ' UltimoIdFichero is read right after the import so the staging check targets the file
        ' that was just loaded.
        Dim idFichero As Long = _imp.UltimoIdFichero
        If Not _imp.AsegurarFase1StagingCompleta(rutaXlsx, idFichero, reporter) Then
            out.Ok = False
            ' If() here falls back to the default text only when UltimoError is Nothing; an empty
            ' string is passed through as is.
            out.MensajeError = If(_imp.UltimoError, "La revisión de staging no pudo completarse.")
            Return out
        End If

        out.Ok = True
        out.OmitirFase2 = _imp.SoloGenerarSqlControlIdsTrasFase1
        ' When phase 2 is skipped the result is already marked Ok and no preflight runs; unlike
        ' the text-file path, no reconciliation summary is produced here.
        If out.OmitirFase2 Then Return out

        AgregarLogFase2("Preflight: preparando vista previa antes de fase 2...")
        out.Preflight = _imp.EjecutarPreflightImportacion(_imp.UltimoIdFichero, Nothing, AddressOf AgregarLogFase2)
        If out.Preflight Is Nothing OrElse Not out.Preflight.Ok Then
            out.Ok = False
            out.MensajeError = If(_imp.UltimoError, "No se pudo ejecutar sp_preflight_importacion.")
        End If
        Return out
    End Function

    ''' <summary>
    ''' Runs phase 1 for a non-Excel file using the same import, staging and preflight sequence as
    ''' the Excel path. It also records whether the user has already been warned, and when phase 2
    ''' is skipped it attaches the control-ID reconciliation summary for the file.
    ''' </summary>
    Private Function EjecutarFase1EnSegundoPlano(ruta As String, limpiarDesglose As Boolean, reporter As IProgress(Of LorneRelProgresoFilas)) As ResultadoFase1SegundoPlano
        Dim out As New ResultadoFase1SegundoPlano()
        If Not _imp.ProcesarFicheroCompleto(ruta, limpiarDesglose, Nothing, reporter) Then
            out.Ok = False
            ' The flag is carried back so the caller can avoid showing a second message for the
            ' same failure.
            out.UsuarioYaAvisado = _imp.AvisoUsuarioFase1YaMostrado
            out.MensajeError = _imp.UltimoError
            Return out
        End If

        Dim idFichero As Long = _imp.UltimoIdFichero
        If Not _imp.AsegurarFase1StagingCompleta(ruta, idFichero, reporter) Then
            out.Ok = False
            out.MensajeError = If(_imp.UltimoError, "La revisión de staging (desglose + valores) no pudo completarse.")
            Return out
        End If

        out.Ok = True
        out.OmitirFase2 = _imp.SoloGenerarSqlControlIdsTrasFase1
        If out.OmitirFase2 Then
            ' A reconciliation summary is generated only when the import produced a positive file
            ' id; otherwise ResumenConciliacionControlIds is left unset while Ok stays True.
            If _imp.UltimoIdFichero > 0 Then
                out.ResumenConciliacionControlIds = _imp.GenerarResumenConciliacionControlIds(_imp.UltimoIdFichero, 2000, Nothing)
            End If
            Return out
        End If

        AgregarLogFase2("Preflight: preparando vista previa antes de fase 2...")
        out.Preflight = _imp.EjecutarPreflightImportacion(_imp.UltimoIdFichero, Nothing, AddressOf AgregarLogFase2)
        ' A missing preflight result and one reporting failure are both treated as a failed phase
        ' 1.
        If out.Preflight Is Nothing OrElse Not out.Preflight.Ok Then
            out.Ok = False
            out.MensajeError = If(_imp.UltimoError, "No se pudo ejecutar sp_preflight_importacion.")
        End If
        Return out
    End Function

    ''' <summary>
    ''' Runs the phase-2 analysis inside EjecutarConAutoCierreSuspendido and converts any exception
    ''' into a failed result carrying the exception message, so the background caller always gets a
    ''' result object back.
    ''' </summary>
    Private Function EjecutarAnalisisFase2EnSegundoPlano(reporter As IProgress(Of LorneRelProgresoFilas)) As ResultadoFase2SegundoPlano
        Try
            Return _imp.EjecutarConAutoCierreSuspendido(
                Function() EjecutarAnalisisFase2EnSegundoPlanoCore(reporter)
            )
        Catch ex As Exception
            Return New ResultadoFase2SegundoPlano() With {
                .Ok = False,
                .MensajeError = ex.Message
            }
        End Try
    End Function

    ''' <summary>
    ''' Analyses phase 2 without writing: it loads the mapping context, builds per-row plans into
    ''' _planes, and classifies DML candidates. It then merges change counts with the optional
    ''' date-stage preview and stores the importer's summary in _res. The result starts as not Ok
    ''' and becomes Ok only after every step has run.
    ''' </summary>
    Private Function EjecutarAnalisisFase2EnSegundoPlanoCore(reporter As IProgress(Of LorneRelProgresoFilas)) As ResultadoFase2SegundoPlano
        Dim out As New ResultadoFase2SegundoPlano() With {.Ok = False}

        AgregarLogFase2("Fase 2: cargando contexto de mapeo...")
        Dim ctxFase2 = _imp.CargarContextoMapeo(True, True, Nothing, True)
        ' Any non-empty UltimoError after loading the context stops the analysis before plans are
        ' built.
        If Not String.IsNullOrEmpty(_imp.UltimoError) Then
            out.MensajeError = "Contexto de mapeo: " & _imp.UltimoError
            Return out
        End If

        AgregarLogFase2("Fase 2: construyendo planes por fila...")
        _planes = _imp.ConstruirPlanesImportacionPorFichero(_imp.UltimoIdFichero, ctxFase2)

        AgregarLogFase2("Fase 2: clasificando candidatas DML y detectando cambios reales...")
        ' The returned integer is the number of DML candidates reviewed; the same _planes list is
        ' then read for operation counts and for the change summary.
        Dim dmlCandidatas As Integer = _imp.ResolverTiposOperacionDml(_planes, reporter, AddressOf AgregarLogFase2, _imp.UltimoIdFichero)
        Dim conteos = _imp.ObtenerConteosOperacionesPreview(_planes)
        ' resumenMods holds total real changes, inserts and updates in Item1, Item2 and Item3, as
        ' the log line further down reports them.
        Dim resumenMods = _imp.ObtenerResumenModificacionesPreview(_planes)
        Dim conteoFechas = Tuple.Create(0, 0)
        ' The date-stage preview runs only for the file type that EsTipoFicheroSdumpImportacion
        ' recognises and only with a positive file id; otherwise its counts stay at (0, 0).
        If _imp.EsTipoFicheroSdumpImportacion() AndAlso _imp.UltimoIdFichero > 0 Then
            AgregarLogFase2("Fase 2: preview FECHA_ETAPA (fechas spool → DodoM_tramos_fechas_datos)...")
            conteoFechas = _imp.PreviewFechasEtapaPorAsunto(_imp.UltimoIdFichero, AddressOf AgregarLogFase2)
            AgregarLogFase2("Fase 2: preview FECHA_ETAPA INSERT=" & conteoFechas.Item1.ToString(Globalization.CultureInfo.InvariantCulture) &
                ", UPDATE=" & conteoFechas.Item2.ToString(Globalization.CultureInfo.InvariantCulture) & ".")
        End If
        ' The summary must be completed from the plans before UltimoResumen is read, so these two
        ' lines must stay in this order.
        _imp.CompletarResumenConPlanes(_planes)
        _res = _imp.UltimoResumen
        ' Date-stage inserts and updates are added to both the total and their own column, e.g.
        ' resumenMods (10, 4, 6) plus conteoFechas (3, 2) gives (15, 7, 8).
        Dim modificacionesTotales = Tuple.Create(
            resumenMods.Item1 + conteoFechas.Item1 + conteoFechas.Item2,
            resumenMods.Item2 + conteoFechas.Item1,
            resumenMods.Item3 + conteoFechas.Item2)
        ActualizarContadoresDmlResumenDesdePlanes(dmlCandidatas, conteos, modificacionesTotales)

        ' Candidates without a real change, clamped at zero, e.g. 25 candidates minus 10 changes
        ' gives 15; date-stage counts are not subtracted here.
        Dim analizadasUnicasFase2 As Integer = Math.Max(0, dmlCandidatas - resumenMods.Item1)
        AgregarLogFase2("Fase 2: candidatas revisadas=" & dmlCandidatas.ToString(Globalization.CultureInfo.InvariantCulture) &
            ", cambios reales=" & resumenMods.Item1.ToString(Globalization.CultureInfo.InvariantCulture) &
            " (INSERT=" & resumenMods.Item2.ToString(Globalization.CultureInfo.InvariantCulture) &
            ", UPDATE=" & resumenMods.Item3.ToString(Globalization.CultureInfo.InvariantCulture) &
            "), sin cambios/aviso=" & analizadasUnicasFase2.ToString(Globalization.CultureInfo.InvariantCulture) & ".")

        AgregarTopAvisosFase2EnLog(12)
        AgregarLogFase2("Fase 2: análisis DML completado.")
        ' The summary is marked as phase 1 passed with the DML write not yet run, so later screens
        ' treat it as analysed but not applied.
        If _res IsNot Nothing Then
            _res.Fase1Ok = True
            _res.FaseEscrituraDmlEjecutada = False
            _res.FaseEscrituraDmlOk = False
            _res.MensajeEscrituraDml = ""
        End If

        out.Ok = True
        Return out
    End Function

End Class
