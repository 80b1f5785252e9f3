' Shows a modal, resizable list dialog over either a table of union rows or a list of operational
' notes, and returns whether the caller should reload. Mostrar decides which source to use, builds
' the form, and fills the grid through PoblarGridUniones or PoblarGridNotas. It also keeps a
' separate DataTable that the Excel button exports. The buttons shown depend on the
' pending-laboratory and pending-production flags, and the batch callbacks come from the caller
' through Opciones. The click handlers share state held in Mostrar's locals, captured by the
' lambdas: the last batch id, the in-progress flag and the Resultado being returned.
Imports System.Globalization
Imports System.IO
Imports System.Text

Public NotInheritable Class PorcentajeEndDlgListaFiltrada
    ''' <summary>
    ''' Input bag for Mostrar; DtUniones and Notas are alternative data sources, and the two async
    ''' callbacks are only invoked by the laboratory batch buttons.
    ''' </summary>
    Public NotInheritable Class Opciones
        Public Property Titulo As String = "Lista filtrada"
        Public Property Resumen As String = ""
        Public Property DtUniones As DataTable
        Public Property Notas As IList(Of PorcentajeEndNotaOperativaConsultas.NotaOperativaItem)
        Public Property CodEnd As String = ""
        Public Property EsPendienteLaboratorio As Boolean
        Public Property EsPendienteProduccion As Boolean
        ''' <summary>
        ''' Returns a tuple: MensajeError is shown whenever it is non-blank, while IdRemesa is kept
        ''' only when Exito is true and the id is above zero.
        ''' </summary>
        Public Property OnAnadirRemesaAsync As Func(Of IList(Of PorcentajeEndFiltrosRapidosConsultas.FilaUnionFiltroRapido), Task(Of (Exito As Boolean, IdRemesa As Integer, MensajeError As String)))
        Public Property OnExcelRemesaAsync As Func(Of Integer, Task(Of String))
    End Class
    ''' <summary>
    ''' Recargar is set only after a batch add succeeds, so the caller reloads only when data was
    ''' changed from this dialog.
    ''' </summary>
    Public NotInheritable Class Resultado
        Public Property Recargar As Boolean
    End Class

    ''' <summary>
    ''' Returns an empty Resultado (Recargar False) without showing anything when opciones is
    ''' Nothing or both sources are empty.
    ''' </summary>
    Public Shared Function Mostrar(owner As Form, opciones As Opciones) As Resultado
        Dim res As New Resultado()
        If opciones Is Nothing Then Return res

        Dim dt = opciones.DtUniones
        Dim notas = opciones.Notas
        ' Notes win only when the table is missing or has no rows; e.g. 3 notes plus a 5-row table
        ' shows the table, 3 notes plus an empty table shows the notes.
        Dim usarNotas As Boolean = notas IsNot Nothing AndAlso notas.Count > 0 AndAlso (dt Is Nothing OrElse dt.Rows.Count = 0)
        If Not usarNotas AndAlso (dt Is Nothing OrElse dt.Rows.Count = 0) Then Return res

        ' Using disposes the form and its child controls once ShowDialog returns, after the
        ' handlers have finished updating res.
        Using frm As New Form()
            frm.Text = If(String.IsNullOrWhiteSpace(opciones.Titulo), "Lista filtrada", opciones.Titulo)
            frm.FormBorderStyle = FormBorderStyle.Sizable
            frm.StartPosition = FormStartPosition.CenterParent
            frm.MinimizeBox = False
            frm.Width = 920
            frm.Height = 420
            frm.MinimumSize = New Size(640, 300)
            If owner IsNot Nothing Then frm.Owner = owner

            Dim lblTop As New Label() With {
                .Dock = DockStyle.Top,
                .Height = 36,
                .Padding = New Padding(8, 8, 8, 4),
                .Text = If(String.IsNullOrWhiteSpace(opciones.Resumen), frm.Text, opciones.Resumen)
            }

            Dim dgv As New DataGridView() With {
                .Dock = DockStyle.Fill,
                .ReadOnly = True,
                .AllowUserToAddRows = False,
                .AllowUserToDeleteRows = False,
                .RowHeadersVisible = False,
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                .MultiSelect = True,
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
                .BackgroundColor = System.Drawing.SystemColors.Window
            }

            Dim pnlBottom As New FlowLayoutPanel() With {
                .Dock = DockStyle.Bottom,
                .Height = 40,
                .FlowDirection = FlowDirection.RightToLeft,
                .Padding = New Padding(8, 6, 8, 6),
                .WrapContents = False
            }
            Dim btnCerrar As New Button() With {.Text = "Cerrar", .Width = 80, .Height = 28, .DialogResult = DialogResult.Cancel}
            Dim btnExcel As New Button() With {.Text = "Excel", .Width = 72, .Height = 28}
            ' In notes mode the email button is always visible and the batch buttons are always
            ' hidden, since batches need union rows to send.
            Dim btnEmail As New Button() With {.Text = "Email prod.", .Width = 88, .Height = 28, .Visible = opciones.EsPendienteProduccion OrElse usarNotas}
            Dim btnRemesa As New Button() With {.Text = "Añadir a remesa", .Width = 118, .Height = 28, .Visible = opciones.EsPendienteLaboratorio AndAlso Not usarNotas}
            Dim btnExcelRemesa As New Button() With {.Text = "Excel remesa", .Width = 102, .Height = 28, .Enabled = False, .Visible = opciones.EsPendienteLaboratorio AndAlso Not usarNotas}
            ' With RightToLeft flow the first control added sits at the far right, so Cerrar ends
            ' up rightmost and Excel leftmost.
            pnlBottom.Controls.Add(btnCerrar)
            pnlBottom.Controls.Add(btnExcelRemesa)
            pnlBottom.Controls.Add(btnRemesa)
            pnlBottom.Controls.Add(btnEmail)
            pnlBottom.Controls.Add(btnExcel)

            ' The Fill grid is added before the docked label and panel so those claim the top and
            ' bottom edges and the grid gets the remaining space.
            frm.Controls.Add(dgv)
            frm.Controls.Add(pnlBottom)
            frm.Controls.Add(lblTop)
            ' Escape triggers Cerrar, but the FormClosing handler below still blocks closing while
            ' a batch add is running.
            frm.CancelButton = btnCerrar

            Dim dtExport As DataTable = Nothing
            ' Stays Nothing in notes mode, which the batch handler checks before calling the
            ' callback.
            Dim unionesSeleccionables As List(Of PorcentajeEndFiltrosRapidosConsultas.FilaUnionFiltroRapido) = Nothing
            ' Zero means no batch yet; the batch Excel button stays disabled until a positive id
            ' arrives.
            Dim idUltimaRemesa As Integer = 0
            ' True while the batch-add callback is awaited; the form stays open until it finishes.
            Dim remesaEnCurso As Boolean = False

            If usarNotas Then
                PoblarGridNotas(dgv, notas)
                dtExport = ExportNotasDataTable(notas)
            Else
                ' The grid and the Excel export share this display table, while the batch and
                ' email actions read typed rows from the raw table dt.
                dtExport = PorcentajeEndFiltrosRapidosConsultas.DataTableParaGridUniones(dt)
                unionesSeleccionables = PorcentajeEndFiltrosRapidosConsultas.LeerFilasUnionDesdeDataTable(dt)
                PoblarGridUniones(dgv, dtExport)
            End If

            AddHandler btnExcel.Click,
                Sub(s, ev)
                    Using sfd As New SaveFileDialog()
                        sfd.Filter = "Excel (*.xlsx)|*.xlsx"
                        ' The default file name is the sanitized window title, so titles with
                        ' characters not allowed in file names still give a usable name.
                        sfd.FileName = SanearNombreArchivo(frm.Text) & ".xlsx"
                        If sfd.ShowDialog(frm) <> DialogResult.OK Then Return

                        ' An empty string means the export succeeded; any other text is shown as
                        ' the error and the success message is skipped.
                        Dim errExcel As String = PorcentajeEndFiltrosRapidosConsultas.ExportarDataTableExcel(dtExport, frm.Text, sfd.FileName)
                        If errExcel <> "" Then
                            MessageBox.Show(frm, errExcel, frm.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            Return
                        End If

                        MessageBox.Show(frm, "Exportado: " & sfd.FileName, frm.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End Using
                End Sub

            AddHandler btnEmail.Click,
                Sub(s, ev)
                    Dim asunto As String = frm.Text
                    Dim cuerpo As String
                    If usarNotas Then
                        cuerpo = ConstruirCuerpoEmailNotas(notas)
                    Else
                        ' The union email body is limited to 80 rows, the same cap
                        ' ConstruirCuerpoEmailNotas uses for notes.
                        cuerpo = PorcentajeEndFiltrosRapidosConsultas.ConstruirCuerpoEmailUniones(asunto, unionesSeleccionables, 80)
                    End If
                    PorcentajeEndFiltrosRapidosConsultas.AbrirEmailProduccion(asunto, cuerpo)
                End Sub

            AddHandler btnRemesa.Click,
                Async Sub(s, ev)
                    ' Sends every union row loaded into the dialog, not just the rows selected in
                    ' the grid.
                    If opciones.OnAnadirRemesaAsync Is Nothing OrElse unionesSeleccionables Is Nothing OrElse unionesSeleccionables.Count = 0 Then Return
                    btnRemesa.Enabled = False
                    remesaEnCurso = True
                    Try
                        Dim resultado = Await opciones.OnAnadirRemesaAsync(unionesSeleccionables)
                        ' The error text is shown even when Exito is true, so the callback can
                        ' return warnings together with a valid id.
                        If Not String.IsNullOrWhiteSpace(resultado.MensajeError) Then
                            MessageBox.Show(frm, resultado.MensajeError, frm.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        End If
                        ' A successful result with id 0 or less is treated like a failure: no id
                        ' is stored and no reload is requested.
                        If resultado.Exito AndAlso resultado.IdRemesa > 0 Then
                            idUltimaRemesa = resultado.IdRemesa
                            btnExcelRemesa.Enabled = True
                            res.Recargar = True
                            MessageBox.Show(frm, unionesSeleccionables.Count.ToString(CultureInfo.InvariantCulture) & " unión(es) añadidas a remesa.", frm.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If
                    Finally
                        remesaEnCurso = False
                        btnRemesa.Enabled = True
                    End Try
                End Sub

            AddHandler btnExcelRemesa.Click,
                Async Sub(s, ev)
                    ' Guards against a missing callback and against clicks before any batch has
                    ' been created.
                    If opciones.OnExcelRemesaAsync Is Nothing OrElse idUltimaRemesa <= 0 Then Return
                    btnExcelRemesa.Enabled = False
                    Try
                        Dim err = Await opciones.OnExcelRemesaAsync(idUltimaRemesa)
                        If err <> "" Then
                            MessageBox.Show(frm, err, frm.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        End If
                    Finally
                        ' The button is re-enabled only while a valid batch id is stored, which
                        ' the guard above already required.
                        btnExcelRemesa.Enabled = idUltimaRemesa > 0
                    End Try
                End Sub

            AddHandler frm.FormClosing,
                Sub(s, ev)
                    ' Cancels every close path (Cerrar, Escape, title-bar close) while a batch add
                    ' is pending.
                    If remesaEnCurso Then ev.Cancel = True
                End Sub

            ' Blocks until the form closes, so res already holds any Recargar change when it is
            ' returned below.
            frm.ShowDialog()
        End Using

        Return res
    End Function

    ''' <summary>
    ''' Clears DataSource before Columns.Clear so the grid drops the bound columns instead of
    ''' keeping them from a previous binding.
    ''' </summary>
    Private Shared Sub PoblarGridUniones(dgv As DataGridView, dt As DataTable)
        dgv.DataSource = Nothing
        dgv.Columns.Clear()
        If dt Is Nothing Then Return
        dgv.DataSource = dt

        ' Id and raw-status columns stay in the DataTable but are hidden from view; a missing
        ' column is skipped rather than raising an error.
        OcultarColumnaSiExiste(dgv, "id_union")
        OcultarColumnaSiExiste(dgv, "id_end")
        OcultarColumnaSiExiste(dgv, "estado_end")

        ' Only the header text changes; column names stay the DataTable field names, so code that
        ' looks columns up by name still works.
        RenombrarEncabezado(dgv, "cod_isometrico", "Isométrico")
        RenombrarEncabezado(dgv, "cod_linea", "Línea")
        RenombrarEncabezado(dgv, "cod_union", "Unión")
        RenombrarEncabezado(dgv, "cod_end", "END")
        RenombrarEncabezado(dgv, "confirmado", "Conf.")
        RenombrarEncabezado(dgv, "estado_visible", "Estado")
        RenombrarEncabezado(dgv, "especificacion", "Esp.")
        RenombrarEncabezado(dgv, "tipo_union", "TU")
        RenombrarEncabezado(dgv, "zona", "Zona")
        RenombrarEncabezado(dgv, "diametro", "Ø")
        RenombrarEncabezado(dgv, "cod_soldado", "Soldador")
    End Sub

    ''' <summary>
    ''' Builds unbound text columns by hand because notes are not a DataTable; FillWeight sets
    ''' relative widths under the Fill auto-size mode.
    ''' </summary>
    Private Shared Sub PoblarGridNotas(dgv As DataGridView, notas As IList(Of PorcentajeEndNotaOperativaConsultas.NotaOperativaItem))
        dgv.Columns.Clear()
        dgv.Rows.Clear()
        dgv.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "cod_union", .HeaderText = "Unión", .FillWeight = 12})
        dgv.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "cod_end", .HeaderText = "END", .FillWeight = 8})
        dgv.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "texto", .HeaderText = "Texto", .FillWeight = 10})
        dgv.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "ambito", .HeaderText = "Ámbito", .FillWeight = 12})
        dgv.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "prioridad", .HeaderText = "Prior.", .FillWeight = 8})
        dgv.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "limite", .HeaderText = "Límite", .FillWeight = 10})
        For Each n In notas
            ' A fixed dd/MM/yy pattern with invariant culture gives the same text on any machine;
            ' no deadline leaves the cell empty.
            Dim lim As String = If(n.FechaLimite.HasValue, n.FechaLimite.Value.ToString("dd/MM/yy", CultureInfo.InvariantCulture), "")
            ' In VB, Nothing compares equal to "", so a null or empty CodUnion falls back to
            ' IdUnion, and to an empty cell when that is also missing.
            dgv.Rows.Add(
                If(n.CodUnion <> "", n.CodUnion, If(n.IdUnion.HasValue, n.IdUnion.Value.ToString(CultureInfo.InvariantCulture), "")),
                n.CodEnd,
                n.Texto,
                PorcentajeEndNotaOperativaConsultas.EtiquetaAmbito(n),
                PorcentajeEndNotaOperativaConsultas.EtiquetaPrioridad(n.Prioridad),
                lim)
        Next
    End Sub

    ''' <summary>
    ''' Builds the same six columns and cell values as PoblarGridNotas, so the Excel file matches
    ''' what the grid shows.
    ''' </summary>
    Private Shared Function ExportNotasDataTable(notas As IList(Of PorcentajeEndNotaOperativaConsultas.NotaOperativaItem)) As DataTable
        Dim dtExport As New DataTable()
        dtExport.Columns.Add("cod_union", GetType(String))
        dtExport.Columns.Add("cod_end", GetType(String))
        dtExport.Columns.Add("texto", GetType(String))
        dtExport.Columns.Add("ambito", GetType(String))
        dtExport.Columns.Add("prioridad", GetType(String))
        dtExport.Columns.Add("limite", GetType(String))
        For Each n In notas
            dtExport.Rows.Add(
                If(n.CodUnion <> "", n.CodUnion, If(n.IdUnion.HasValue, n.IdUnion.Value.ToString(CultureInfo.InvariantCulture), "")),
                n.CodEnd,
                n.Texto,
                PorcentajeEndNotaOperativaConsultas.EtiquetaAmbito(n),
                PorcentajeEndNotaOperativaConsultas.EtiquetaPrioridad(n.Prioridad),
                If(n.FechaLimite.HasValue, n.FechaLimite.Value.ToString("dd/MM/yy", CultureInfo.InvariantCulture), ""))
        Next
        Return dtExport
    End Function

    ''' <summary>
    ''' Writes one line per note for at most 80 notes, then adds a closing marker; e.g. 95 notes
    ''' give 80 lines plus "... y más.".
    ''' </summary>
    Private Shared Function ConstruirCuerpoEmailNotas(notas As IList(Of PorcentajeEndNotaOperativaConsultas.NotaOperativaItem)) As String
        Dim sb As New StringBuilder()
        sb.AppendLine("Notas operativas pendientes:")
        sb.AppendLine()
        For Each n In notas.Take(80)
            ' Invariant culture keeps the formatting the same across regional settings.
            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "- {0} {1} [{2}] {3}", n.CodIsometrico, n.CodUnion, n.CodEnd, n.Texto))
        Next
        If notas.Count > 80 Then sb.AppendLine("... y más.")
        Return sb.ToString()
    End Function

    Private Shared Sub OcultarColumnaSiExiste(dgv As DataGridView, name As String)
        If dgv.Columns.Contains(name) Then dgv.Columns(name).Visible = False
    End Sub

    Private Shared Sub RenombrarEncabezado(dgv As DataGridView, name As String, header As String)
        If dgv.Columns.Contains(name) Then dgv.Columns(name).HeaderText = header
    End Sub

    ''' <summary>
    ''' Replaces each character that is invalid in file names with an underscore, e.g. "Lista: A/B"
    ''' becomes "Lista_ A_B" on Windows.
    ''' </summary>
    Private Shared Function SanearNombreArchivo(nombre As String) As String
        Dim s = If(nombre, "").Trim()
        For Each c In Path.GetInvalidFileNameChars()
            s = s.Replace(c, "_"c)
        Next
        ' A null, blank or whitespace-only title falls back to "lista", so the suggested file name
        ' is never just ".xlsx".
        If s.Length = 0 Then s = "lista"
        Return s
    End Function
End Class
