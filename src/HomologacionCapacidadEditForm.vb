' Shows a modal dialog that creates or edits one capacity record of a homologation and saves it
' through a stored procedure. The constructor builds the layout, fills the four dropdowns from a
' catalog procedure, and then, when a grid row is given, copies that row over the defaults. This
' order matters because selecting by code only works once the combo items exist. Saving validates
' the dropdowns, builds a CALL with escaped literals, and reads ok and mensaje from the first
' result row. Each failure keeps the dialog open, and GuardadoOk becomes True only when the server
' answers ok = 1.
Imports System.Globalization

Public Class HomologacionCapacidadEditForm
    Inherits Form

    Private ReadOnly _funciones As Funciones
    Private ReadOnly _authId As String
    Private ReadOnly _idHomolog As Integer
    ''' <summary>
    ''' Zero means a new record and is sent to the save procedure as NULL; a positive value edits
    ''' that record.
    ''' </summary>
    Private ReadOnly _idCapacidad As Long
    ''' <summary>
    ''' Passed on only when it has a positive value; otherwise the procedure receives NULL.
    ''' </summary>
    Private ReadOnly _idWpsOrigen As Integer?

    Private cboProceso As ComboBox
    Private cboTipoAporte As ComboBox
    Private cboOrigen As ComboBox
    Private cboTipoLimite As ComboBox
    Private txtPNumber As TextBox
    Private txtFNumber As TextBox
    Private txtEspMin As TextBox
    Private txtEspMax As TextBox
    Private txtEspExacto As TextBox
    Private txtComentario As TextBox
    Private chkActiva As CheckBox

    ''' <summary>
    ''' Set only at the end of Guardar, after the server confirms the save, so callers can read it
    ''' once the dialog closes.
    ''' </summary>
    Public Property GuardadoOk As Boolean

    Public Sub New(funciones As Funciones, authId As String, idHomolog As Integer, idWpsOrigen As Integer?, row As DataGridViewRow)
        _funciones = funciones
        ' A null authId becomes "0", so the save call sends '0' instead of NULL.
        _authId = If(authId, "0")
        _idHomolog = idHomolog
        _idWpsOrigen = idWpsOrigen
        ' Read before InicializarUi because the window title depends on whether this is an edit.
        _idCapacidad = If(row Is Nothing, 0L, Convert.ToInt64(row.Cells("id_capacidad").Value))

        InicializarUi()
        CargarCatalogos()

        If row IsNot Nothing Then
            CargarDesdeFila(row)
        End If
    End Sub

    Private Sub InicializarUi()
        Me.Text = If(_idCapacidad > 0, "Editar capacidad", "Nueva capacidad manual")
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ClientSize = New Size(520, 380)

        Dim tlp As New TableLayoutPanel()
        tlp.Dock = DockStyle.Fill
        tlp.ColumnCount = 2
        tlp.Padding = New Padding(10)
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 130))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        cboProceso = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
        cboTipoAporte = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
        cboOrigen = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
        cboTipoLimite = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
        txtPNumber = New TextBox() With {.Dock = DockStyle.Fill}
        txtFNumber = New TextBox() With {.Dock = DockStyle.Fill}
        txtEspMin = New TextBox() With {.Dock = DockStyle.Fill}
        txtEspMax = New TextBox() With {.Dock = DockStyle.Fill}
        txtEspExacto = New TextBox() With {.Dock = DockStyle.Fill}
        txtComentario = New TextBox() With {.Dock = DockStyle.Fill}
        chkActiva = New CheckBox() With {.Text = "Activa", .Checked = True, .AutoSize = True}

        ' Each AgregarFila call adds a fixed 30-pixel row, so fila must advance in step. The
        ' checkbox goes in column 1 of the next row with no label.
        Dim fila As Integer = 0
        AgregarFila(tlp, fila, "Proceso", cboProceso) : fila += 1
        AgregarFila(tlp, fila, "Tipo aporte", cboTipoAporte) : fila += 1
        AgregarFila(tlp, fila, "Origen", cboOrigen) : fila += 1
        AgregarFila(tlp, fila, "Limite espesor", cboTipoLimite) : fila += 1
        AgregarFila(tlp, fila, "P-Number", txtPNumber) : fila += 1
        AgregarFila(tlp, fila, "F-Number", txtFNumber) : fila += 1
        AgregarFila(tlp, fila, "Esp. min (mm)", txtEspMin) : fila += 1
        AgregarFila(tlp, fila, "Esp. max (mm)", txtEspMax) : fila += 1
        AgregarFila(tlp, fila, "Esp. exacto (mm)", txtEspExacto) : fila += 1
        AgregarFila(tlp, fila, "Comentario", txtComentario) : fila += 1
        tlp.Controls.Add(chkActiva, 1, fila) : fila += 1

        Dim pnl As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 44, .Padding = New Padding(0, 8, 10, 0)}
        ' Clicking a button with a DialogResult sets the form's result before Click handlers run.
        ' Guardar resetting it to None is what keeps the dialog open.
        Dim btnOk As New Button() With {.Text = "Guardar", .DialogResult = DialogResult.OK, .AutoSize = True}
        Dim btnCancel As New Button() With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel, .AutoSize = True}
        AddHandler btnOk.Click, AddressOf Guardar
        pnl.Controls.Add(btnCancel)
        pnl.Controls.Add(btnOk)

        Me.Controls.Add(tlp)
        Me.Controls.Add(pnl)
        ' Enter triggers btnOk, so it runs the same validation and save path as a click.
        Me.AcceptButton = btnOk
        Me.CancelButton = btnCancel
    End Sub

    Private Sub AgregarFila(tlp As TableLayoutPanel, fila As Integer, etiqueta As String, ctrl As Control)
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
        Dim lbl As New Label() With {.Text = etiqueta, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}
        tlp.Controls.Add(lbl, 0, fila)
        tlp.Controls.Add(ctrl, 1, fila)
    End Sub

    Private Sub CargarCatalogos()
        ' Expects rows with tipo, orden and codigo columns. A Nothing result leaves every combo
        ' empty, and Guardar will then refuse to save.
        Dim dtCat As DataTable = _funciones.Consulta_datatable("CALL sp_homolog_catalogos()")
        If dtCat Is Nothing Then Exit Sub

        CargarCombo(cboProceso, dtCat, "PROCESO")
        CargarCombo(cboTipoAporte, dtCat, "APORTE")
        CargarCombo(cboOrigen, dtCat, "ORIGEN")
        CargarCombo(cboTipoLimite, dtCat, "LIMITE")

        ' Origin defaults to MANUAL and limit to SIN_LIMITE when those codes exist; otherwise they
        ' stay unselected. Process and aporte take their first item.
        If cboOrigen.Items.Count > 0 Then SeleccionarCombo(cboOrigen, "MANUAL")
        If cboTipoLimite.Items.Count > 0 Then SeleccionarCombo(cboTipoLimite, "SIN_LIMITE")
        If cboProceso.Items.Count > 0 Then cboProceso.SelectedIndex = 0
        If cboTipoAporte.Items.Count > 0 Then cboTipoAporte.SelectedIndex = 0
    End Sub

    Private Sub CargarCombo(cbo As ComboBox, dt As DataTable, tipo As String)
        cbo.Items.Clear()
        ' Single quotes are doubled to fit DataTable.Select filter syntax, and items are added in
        ' ascending orden.
        Dim rows = dt.Select($"tipo = '{tipo.Replace("'", "''")}'", "orden ASC")
        For Each r In rows
            cbo.Items.Add(Convert.ToString(r("codigo")))
        Next
    End Sub

    ''' <summary>
    ''' Matches case-insensitively and selects the first hit. With no hit the current selection is
    ''' left as it was.
    ''' </summary>
    Private Sub SeleccionarCombo(cbo As ComboBox, codigo As String)
        For i As Integer = 0 To cbo.Items.Count - 1
            If String.Equals(Convert.ToString(cbo.Items(i)), codigo, StringComparison.OrdinalIgnoreCase) Then
                cbo.SelectedIndex = i
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Any code in the row that is missing from the catalog keeps the default chosen in
    ''' CargarCatalogos.
    ''' </summary>
    Private Sub CargarDesdeFila(row As DataGridViewRow)
        SeleccionarCombo(cboProceso, Convert.ToString(row.Cells("proceso").Value))
        SeleccionarCombo(cboTipoAporte, Convert.ToString(row.Cells("tipo_aporte").Value))
        SeleccionarCombo(cboOrigen, Convert.ToString(row.Cells("origen").Value))
        SeleccionarCombo(cboTipoLimite, Convert.ToString(row.Cells("tipo_limite_espesor").Value))
        txtPNumber.Text = Convert.ToString(row.Cells("p_number").Value)
        txtFNumber.Text = Convert.ToString(row.Cells("f_number").Value)
        txtEspMin.Text = ValorDecimalTexto(row.Cells("espesor_mm_min").Value)
        txtEspMax.Text = ValorDecimalTexto(row.Cells("espesor_mm_max").Value)
        txtEspExacto.Text = ValorDecimalTexto(row.Cells("espesor_mm_exacto").Value)
        txtComentario.Text = Convert.ToString(row.Cells("comentario").Value)
        ' Only a value of 1 marks the record active; any other number unchecks the box.
        chkActiva.Checked = (Convert.ToInt32(row.Cells("is_activa").Value) = 1)
    End Sub

    ''' <summary>
    ''' Formats with the invariant culture, so 12.5 shows as "12.5" on any machine locale, and
    ''' SqlDec reads it back the same way.
    ''' </summary>
    Private Function ValorDecimalTexto(v As Object) As String
        If v Is Nothing OrElse v Is DBNull.Value Then Return ""
        Return Convert.ToDecimal(v).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Trims the text, and empty text becomes NULL. Backslashes are doubled first and then single
    ''' quotes, so a\b'c becomes 'a\\b''c'.
    ''' </summary>
    Private Function SqlStr(s As String) As String
        Dim t = If(s, "").Trim()
        If t.Length = 0 Then Return "NULL"
        Return "'" & t.Replace("\", "\\").Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Commas become dots before parsing, so "3,5" is sent as 3.5. Text that still fails to parse,
    ''' such as "1,000.5" (which turns into "1.000.5"), is sent as NULL without warning.
    ''' </summary>
    Private Function SqlDec(texto As String) As String
        If String.IsNullOrWhiteSpace(texto) Then Return "NULL"
        Dim d As Decimal
        If Decimal.TryParse(texto.Trim().Replace(",", "."), NumberStyles.Any, CultureInfo.InvariantCulture, d) Then
            Return d.ToString(CultureInfo.InvariantCulture)
        End If
        Return "NULL"
    End Function

    Private Sub Guardar(sender As Object, e As EventArgs)
        ' All four catalogs are required. An empty catalog or an unmatched default code leaves
        ' SelectedIndex at -1 and stops the save here.
        If cboProceso.SelectedIndex < 0 OrElse cboTipoAporte.SelectedIndex < 0 OrElse cboOrigen.SelectedIndex < 0 OrElse cboTipoLimite.SelectedIndex < 0 Then
            MessageBox.Show("Complete los catalogos obligatorios.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            DialogResult = DialogResult.None
            Exit Sub
        End If

        ' Argument order must match the procedure: id, homologation, process, aporte, origin,
        ' limit, P, F, min, max, exact, active flag, comment, WPS origin, auth id.
        Dim q As String = $"CALL sp_homolog_capacidad_guardar({If(_idCapacidad > 0, _idCapacidad.ToString(), "NULL")}, {_idHomolog.ToString()}, " &
            $"{SqlStr(Convert.ToString(cboProceso.SelectedItem))}, {SqlStr(Convert.ToString(cboTipoAporte.SelectedItem))}, {SqlStr(Convert.ToString(cboOrigen.SelectedItem))}, {SqlStr(Convert.ToString(cboTipoLimite.SelectedItem))}, " &
            $"{SqlStr(txtPNumber.Text)}, {SqlStr(txtFNumber.Text)}, {SqlDec(txtEspMin.Text)}, {SqlDec(txtEspMax.Text)}, {SqlDec(txtEspExacto.Text)}, " &
            $"{If(chkActiva.Checked, "1", "0")}, {SqlStr(txtComentario.Text)}, " &
            $"{If(_idWpsOrigen.HasValue AndAlso _idWpsOrigen.Value > 0, _idWpsOrigen.Value.ToString(), "NULL")}, {SqlStr(_authId)})"
        Dim dt As DataTable = _funciones.Consulta_datatable(q)
        ' A missing or empty result is treated as no answer, and the dialog stays open.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            MessageBox.Show("Sin respuesta del servidor.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            DialogResult = DialogResult.None
            Exit Sub
        End If

        ' The procedure reports its outcome in the first row: ok = 1 means success, and mensaje
        ' explains anything else.
        Dim ok As Integer = Convert.ToInt32(dt.Rows(0)("ok"))
        Dim mensaje As String = Convert.ToString(dt.Rows(0)("mensaje"))

        If ok <> 1 Then
            MessageBox.Show(mensaje, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            DialogResult = DialogResult.None
            Exit Sub
        End If

        ' Reached only on success, leaving DialogResult as OK so the dialog closes.
        GuardadoOk = True
    End Sub
End Class
