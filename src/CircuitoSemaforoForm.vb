' Shows one row per circuit of the given matter with its verdict, coloured by verdict, filterable
' from a combo and exportable to CSV. The constructor builds the controls and hooks the form's
' Shown event to Cargar. Cargar runs the query on a background task, stores the result in _dt,
' binds a filtered DataView and updates the status counts. Every other method reads _dt and
' returns early while it is still Nothing, which is the case until the first load succeeds. The
' export rebuilds the same filter as the grid, so the file matches what is on screen.
Option Strict On
Option Explicit On

Imports System.Data
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Threading.Tasks
Imports System.Windows.Forms
''' <summary>
''' Semáforo de emisión de dosier: una fila por circuito del asunto con su
''' veredicto (listo, solo documentación o bloqueado), para decidir de un
''' vistazo qué paquetes se pueden empezar a emitir.
''' La consulta vive en <see cref="CircuitoSemaforoConsultas"/>; esta pantalla
''' solo lee y pinta (no escribe): grilla de solo lectura con menú de copia,
''' refresco asíncrono que no bloquea y exportación a CSV.
''' </summary>
Public Class CircuitoSemaforoForm
    Inherits Form

    ''' <summary>Id del asunto cuyos circuitos se evalúan.</summary>
    Private ReadOnly _idAsunto As Integer

    Private grid As DataGridView
    Private lbEstado As Label
    Private cboVeredicto As ComboBox
    Private btRefrescar As Button
    Private btExportar As Button
    ''' <summary>
    ''' The grid is bound to a DataView over this table, never to the table itself. Each successful
    ''' refresh replaces the table entirely.
    ''' </summary>
    Private _dt As DataTable

    Public Sub New(idAsunto As Integer)
        _idAsunto = idAsunto
        ConstruirUi()
        ' Loading starts only once the window is shown, so the form paints before the query
        ' begins. Cargar is Async Sub, so this handler returns at once.
        AddHandler Shown, Sub() Cargar()
    End Sub

    ''' <summary>Construye la pantalla: barra de filtro/acción (refrescar, filtrar
    ''' por veredicto, exportar y cerrar), bandeja de estado y la grilla de
    ''' solo lectura.</summary>
    Private Sub ConstruirUi()
        Text = "Semáforo de emisión de dosier"
        StartPosition = FormStartPosition.CenterScreen
        Size = New Size(1250, 700)
        MinimumSize = New Size(900, 460)
        WindowState = FormWindowState.Maximized

        Dim barra As New FlowLayoutPanel() With {
            .Dock = DockStyle.Top, .Height = 44, .FlowDirection = FlowDirection.LeftToRight,
            .Padding = New Padding(6, 6, 0, 0)}
        btRefrescar = New Button() With {.Text = "Refrescar", .Width = 100, .Height = 30}
        AddHandler btRefrescar.Click, Sub() Cargar()
        Dim lbFiltro As New Label() With {.Text = "Ver", .AutoSize = True,
                                          .Margin = New Padding(12, 8, 4, 0)}
        cboVeredicto = New ComboBox() With {
            .DropDownStyle = ComboBoxStyle.DropDownList, .Width = 140,
            .Margin = New Padding(0, 5, 0, 0)}
        cboVeredicto.Items.AddRange(New Object() {"(Todos)", "LISTO", "SOLO DOCS", "BLOQUEADO"})
        ' The index is set before the SelectedIndexChanged handler is attached, so setting it does
        ' not trigger a filter during construction.
        cboVeredicto.SelectedIndex = 0
        AddHandler cboVeredicto.SelectedIndexChanged, Sub() AplicarFiltro()
        ' Export stays disabled until a load returns at least one row.
        btExportar = New Button() With {.Text = "Exportar…", .Width = 100, .Height = 30,
                                        .Enabled = False, .Margin = New Padding(12, 0, 0, 0)}
        AddHandler btExportar.Click, AddressOf OnExportar
        Dim btCerrar As New Button() With {.Text = "Cerrar", .Width = 90, .Height = 30,
                                           .Margin = New Padding(12, 0, 0, 0)}
        AddHandler btCerrar.Click, Sub() Close()
        barra.Controls.AddRange(New Control() {btRefrescar, lbFiltro, cboVeredicto,
                                               btExportar, btCerrar})

        lbEstado = New Label() With {.Dock = DockStyle.Top, .Height = 24,
                                     .ForeColor = Color.DimGray,
                                     .TextAlign = ContentAlignment.MiddleLeft,
                                     .Text = "  Cargando…"}

        grid = New DataGridView() With {
            .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False, .RowHeadersVisible = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells}
        PorcentajeEndGridEstilo.AplicarPielGrid(grid)
        AddHandler grid.CellFormatting, AddressOf PintarVeredicto

        ' Docked controls are laid out from the last one added. That puts barra at the top edge,
        ' lbEstado below it, and lets the grid fill the remaining space.
        Controls.Add(grid)
        Controls.Add(lbEstado)
        Controls.Add(barra)

        ' This second Shown handler attaches the copy menu once all controls exist. Any exception
        ' is ignored, so the form still opens without the menu.
        AddHandler Shown, Sub()
                              Try
                                  DataGridViewMenuCopiar.AdjuntarEnContenedor(Me)
                              Catch
                              End Try
                          End Sub
    End Sub

    ''' <summary>Cuántos circuitos hay de cada veredicto (recuento para la bandeja).</summary>
    Private Function Contar(veredicto As String) As Integer
        If _dt Is Nothing Then Return 0
        ' Single quotes are doubled to escape them inside the expression, so O'X becomes 'O''X'.
        ' The count covers the whole table, not the filtered view.
        Return _dt.Select("Veredicto = '" & veredicto.Replace("'", "''") & "'").Length
    End Function

    Private Sub OcultarColumna(nombre As String)
        If grid.Columns.Contains(nombre) Then grid.Columns(nombre).Visible = False
    End Sub

    ''' <summary>Filtra la grilla por el veredicto del combo.</summary>
    Private Sub AplicarFiltro()
        If _dt Is Nothing Then Return
        Dim vista As New DataView(_dt)
        Dim f As String = Convert.ToString(cboVeredicto.SelectedItem,
                                           CultureInfo.InvariantCulture)
        If f <> "(Todos)" AndAlso Not String.IsNullOrEmpty(f) Then
            vista.RowFilter = "Veredicto = '" & f.Replace("'", "''") & "'"
        End If
        ' Setting a new DataSource regenerates the columns, so id_circuito must be hidden again
        ' after every rebind.
        grid.DataSource = vista
        OcultarColumna("id_circuito")
    End Sub

    ''' <summary>Colorea la celda «Veredicto» (verde = listo, ámbar = solo
    ''' documentación, rojo = bloqueado).</summary>
    Private Sub PintarVeredicto(sender As Object, e As DataGridViewCellFormattingEventArgs)
        ' A RowIndex of -1 is the header. The column check skips formatting before any data is
        ' bound.
        If e.RowIndex < 0 OrElse Not grid.Columns.Contains("Veredicto") Then Return
        Dim v = grid.Rows(e.RowIndex).Cells("Veredicto").Value
        If v Is Nothing OrElse IsDBNull(v) Then Return
        ' e.ColumnIndex is not checked, so every cell of the row takes its verdict's colour. Any
        ' other verdict value keeps the default style.
        Select Case Convert.ToString(v, CultureInfo.InvariantCulture)
            Case "LISTO"
                e.CellStyle.BackColor = Color.FromArgb(223, 245, 223)
            Case "SOLO DOCS"
                e.CellStyle.BackColor = Color.FromArgb(255, 246, 214)
            Case "BLOQUEADO"
                e.CellStyle.BackColor = Color.FromArgb(255, 226, 226)
        End Select
    End Sub

    ''' <summary>Exporta la grilla visible (respetando el filtro) a CSV.</summary>
    Private Sub OnExportar(sender As Object, e As EventArgs)
        If _dt Is Nothing OrElse _dt.Rows.Count = 0 Then Return
        Using dlg As New SaveFileDialog()
            dlg.Filter = "CSV (*.csv)|*.csv"
            dlg.FileName = "semaforo_emision_" & Date.Today.ToString("yyyyMMdd",
                                                                     CultureInfo.InvariantCulture) & ".csv"
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            ' id_circuito is left out, matching the hidden grid column. Column order follows the
            ' table, not any reordering done in the grid.
            Dim cols = _dt.Columns.Cast(Of DataColumn)().Where(
                Function(c) c.ColumnName <> "id_circuito").ToList()
            Dim sb As New StringBuilder()
            sb.AppendLine(String.Join(";", cols.Select(Function(c) c.ColumnName)))
            ' The filter is rebuilt from the combo instead of being read from the grid's view,
            ' with the same rule as AplicarFiltro.
            Dim vista As New DataView(_dt)
            Dim f As String = Convert.ToString(cboVeredicto.SelectedItem,
                                               CultureInfo.InvariantCulture)
            If f <> "(Todos)" AndAlso Not String.IsNullOrEmpty(f) Then
                vista.RowFilter = "Veredicto = '" & f.Replace("'", "''") & "'"
            End If
            For Each dvr As DataRowView In vista
                ' Fields are separated by semicolons and are not quoted. A semicolon inside a
                ' value becomes a comma, so "A;B" is written as "A,B", and DBNull is written as an
                ' empty string.
                sb.AppendLine(String.Join(";", cols.Select(Function(c)
                    Return Convert.ToString(dvr(c.ColumnName),
                                            CultureInfo.InvariantCulture).Replace(";", ",")
                  End Function)))
            Next
            ' Encoding.UTF8 writes a byte order mark at the start of the file.
            File.WriteAllText(dlg.FileName, sb.ToString(), Encoding.UTF8)
            MessageBox.Show(Me, "Exportado.", Text, MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
        End Using
    End Sub

    ''' <summary>
    ''' Recarga asíncrona la tabla del semáforo (puede tardar unos segundos) y
    ''' pinta la grilla (filtrada por el veredicto del combo) y la bandeja con el
    ''' recuento de cada veredicto.
    ''' </summary>
    Private Async Sub Cargar()
        Cursor = Cursors.WaitCursor
        btRefrescar.Enabled = False
        lbEstado.Text = "  Revisando qué le falta a cada circuito…"
        ' This repaints the label immediately, so the message is visible before the query starts.
        lbEstado.Refresh()
        Try
            ' The lambda captures a local copy of the id rather than the form itself.
            Dim idAsunto = _idAsunto
            ' The query runs on a thread-pool thread. The code after the Await resumes on the UI
            ' thread, so it can safely touch controls.
            _dt = Await Task.Run(Function() CircuitoSemaforoConsultas.CargarSemaforo(idAsunto))
            ' The user may have closed the form while the query ran. Returning here avoids
            ' touching disposed controls.
            If IsDisposed Then Return
            AplicarFiltro()
            OcultarColumna("id_circuito")
            btExportar.Enabled = _dt.Rows.Count > 0
            Dim nListo = Contar("LISTO")
            Dim nDocs = Contar("SOLO DOCS")
            Dim nBloq = Contar("BLOQUEADO")
            ' For example, 10 rows split 6/3/1 produce "10 circuitos · 6 listos · 3 esperando solo
            ' documentación · 1 con END o faltas pendientes". Rows with any other verdict appear
            ' only in the total.
            lbEstado.Text = "  " & _dt.Rows.Count.
                ToString(CultureInfo.InvariantCulture) & " circuitos · " &
                nListo.ToString(CultureInfo.InvariantCulture) & " listos · " &
                nDocs.ToString(CultureInfo.InvariantCulture) &
                " esperando solo documentación · " &
                nBloq.ToString(CultureInfo.InvariantCulture) &
                " con END o faltas pendientes"
        Catch ex As Exception
            ' If the query fails, _dt is not reassigned, so the previous table stays bound and
            ' visible.
            If Not IsDisposed Then
                lbEstado.Text = "  Error: " & ex.Message
                MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK,
                                MessageBoxIcon.Error)
            End If
        Finally
            ' The Refresh button is disabled during a load so loads cannot overlap. Re-enabling it
            ' in Finally ensures an error never leaves it disabled.
            If Not IsDisposed Then
                btRefrescar.Enabled = True
                Cursor = Cursors.Default
            End If
        End Try
    End Sub
End Class
