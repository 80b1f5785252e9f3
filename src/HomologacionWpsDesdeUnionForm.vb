''' <summary>
''' A modal dialog for picking a drawing (isometrico) and then one of its joints (union), previewing
''' the joint's data from a stored procedure, and inserting a WPS hash row for the WPS id passed in.
''' The constructor builds the controls, loads the drawing list, and can prefill and lock the
''' drawing and joint boxes. Choosing a drawing reloads the joint list and rebinds its autocomplete
''' helper. Enter, Leave and process changes all lead to ActualizarPreview. CrearHash runs the
''' preview again to read spec, joint type and material ids, and sets GuardadoOk and DialogResult.OK
''' only when the upsert returns ok = 1.
''' </summary>
Public Class HomologacionWpsDesdeUnionForm
    Inherits Form

    Private ReadOnly _funciones As Funciones
    ''' <summary>
    ''' Set to "0" when Nothing is passed; CrearHash sends it as a number only if it parses as Long,
    ''' otherwise as NULL.
    ''' </summary>
    Private ReadOnly _authId As String
    Private ReadOnly _idAsunto As Integer
    Private ReadOnly _idWps As Integer

    Private tlpIso As TableLayoutPanel
    Private tlpUnion As TableLayoutPanel
    Private tbIso As TextBox
    Private lbxIso As ListBox
    Private tbUnion As TextBox
    Private lbxUnion As ListBox
    Private cboProceso As ComboBox
    Private lblPreview As Label

    Private _listaIso As List(Of String)
    Private _listaUnion As List(Of String)
    ''' <summary>
    ''' The autocomplete helper currently bound to each search box; EnlazarAutocomplete replaces
    ''' these and unhooks the old helper's handlers first.
    ''' </summary>
    Private _helperIso As Empleado
    Private _helperUnion As Empleado
    ''' <summary>
    ''' Id of the drawing whose joints are loaded, 0 at start; IsoSeleccionado compares against it
    ''' so that leaving the drawing box without changing it does not reload or clear the joint.
    ''' </summary>
    Private _idIsoCargado As Integer
    ''' <summary>
    ''' Set only after a successful upsert, so a caller can check it once the dialog has closed.
    ''' </summary>
    Public Property GuardadoOk As Boolean

    ''' <summary>
    ''' Prefilled boxes take the form "(id) code" and become read-only. A drawing id loads that
    ''' drawing's joints. A joint id triggers the first preview. Passing a joint id without a
    ''' drawing id fills the joint box but leaves the joint list empty.
    ''' </summary>
    Public Sub New(funciones As Funciones, authId As String, idAsunto As Integer, idWps As Integer,
                   Optional idIsometrico As Integer = 0, Optional codIsometrico As String = Nothing,
                   Optional idUnion As Integer = 0, Optional codUnion As String = Nothing)
        _funciones = funciones
        _authId = If(authId, "0")
        _idAsunto = idAsunto
        _idWps = idWps
        ' InicializarUi must run first because it creates tbIso and lbxIso, which
        ' CargarIsometricos binds to.
        InicializarUi()
        CargarIsometricos()
        If idIsometrico > 0 Then
            tbIso.Text = "(" & idIsometrico.ToString() & ") " & codIsometrico
            tbIso.ReadOnly = True
            CargarUniones(idIsometrico)
        End If
        If idUnion > 0 Then
            tbUnion.Text = "(" & idUnion.ToString() & ") " & codUnion
            tbUnion.ReadOnly = True
        End If
        If idUnion > 0 Then
            ActualizarPreview()
        End If
    End Sub

    Private Sub InicializarUi()
        Me.Text = "Crear hash desde union"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ClientSize = New Size(560, 360)

        ' Rows from top to bottom: drawing search, joint search, process selector, preview (takes
        ' the remaining height), buttons.
        Dim tlp As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 5, .Padding = New Padding(10)}
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 88))
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 88))
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
        tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))

        Dim gbIso As New GroupBox With {.Text = "Isometrico", .Dock = DockStyle.Fill}
        ' The text box and list made inside CrearTlpBuscador are found again by type, so each
        ' search panel must hold exactly one of each.
        tlpIso = CrearTlpBuscador("tb_iso_hash", "lbx_iso_hash")
        gbIso.Controls.Add(tlpIso)
        tbIso = ObtenerTextBox(tlpIso)
        lbxIso = ObtenerListBox(tlpIso)

        Dim gbUnion As New GroupBox With {.Text = "Union", .Dock = DockStyle.Fill}
        tlpUnion = CrearTlpBuscador("tb_union_hash", "lbx_union_hash")
        gbUnion.Controls.Add(tlpUnion)
        tbUnion = ObtenerTextBox(tlpUnion)
        lbxUnion = ObtenerListBox(tlpUnion)

        cboProceso = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
        cboProceso.Items.AddRange(New Object() {"SMAW", "GTAW", "GTAW+SMAW"})
        cboProceso.SelectedIndex = 0
        ' The preview procedure takes the process as an argument, so changing it refreshes the
        ' preview.
        AddHandler cboProceso.SelectedIndexChanged, AddressOf ActualizarPreview

        Dim tlpProceso As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1}
        tlpProceso.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 80))
        tlpProceso.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        tlpProceso.Controls.Add(New Label With {.Text = "Proceso", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 0)
        tlpProceso.Controls.Add(cboProceso, 1, 0)

        lblPreview = New Label With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.TopLeft,
            .BorderStyle = BorderStyle.FixedSingle,
            .Padding = New Padding(6),
            .Text = "Seleccione isometrico y union."
        }

        Dim flp As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft}
        Dim btnCrear As New Button With {.Text = "Crear hash", .AutoSize = True}
        ' Only Cancel closes the dialog by itself; Crear hash has no DialogResult, so CrearHash
        ' sets it.
        Dim btnCancelar As New Button With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel, .AutoSize = True}
        AddHandler btnCrear.Click, AddressOf CrearHash
        ' Leaving the drawing box or its list may reload joints. Leaving the joint box or its list
        ' refreshes the preview.
        AddHandler tbIso.Leave, AddressOf IsoSeleccionado
        AddHandler lbxIso.Leave, AddressOf IsoSeleccionado
        AddHandler tbUnion.Leave, AddressOf ActualizarPreview
        AddHandler lbxUnion.Leave, AddressOf ActualizarPreview
        AddHandler tbIso.KeyDown, AddressOf Buscador_KeyDown
        AddHandler tbUnion.KeyDown, AddressOf Buscador_KeyDown
        AddHandler lbxIso.KeyDown, AddressOf ListaBuscador_KeyDown
        AddHandler lbxUnion.KeyDown, AddressOf ListaBuscador_KeyDown
        flp.Controls.Add(btnCancelar)
        flp.Controls.Add(btnCrear)

        tlp.Controls.Add(gbIso, 0, 0)
        tlp.Controls.Add(gbUnion, 0, 1)
        tlp.Controls.Add(tlpProceso, 0, 2)
        tlp.Controls.Add(lblPreview, 0, 3)
        tlp.Controls.Add(flp, 0, 4)
        Me.Controls.Add(tlp)
        Me.CancelButton = btnCancelar
    End Sub

    Private Function CrearTlpBuscador(nombreTb As String, nombreLbx As String) As TableLayoutPanel
        Dim tlp As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Margin = New Padding(4)
        }
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        Dim tb As TextBox = DirectCast(_funciones.crear_cuadro_herramienta(2, nombreTb, "", "", 1), TextBox)
        Dim lbx As ListBox = DirectCast(_funciones.crear_cuadro_herramienta(9, nombreLbx, "", "", 1), ListBox)
        ' The suggestion list starts hidden and fills the lower row under the fixed 28-pixel text
        ' row.
        lbx.Visible = False
        lbx.Dock = DockStyle.Fill
        tlp.Controls.Add(tb, 0, 0)
        tlp.Controls.Add(lbx, 0, 1)
        Return tlp
    End Function

    ''' <summary>
    ''' Returns the first TextBox among the panel's direct children, or Nothing if there is none.
    ''' </summary>
    Private Function ObtenerTextBox(tlp As TableLayoutPanel) As TextBox
        For Each control As Control In tlp.Controls
            If TypeOf control Is TextBox Then Return DirectCast(control, TextBox)
        Next
        Return Nothing
    End Function

    Private Function ObtenerListBox(tlp As TableLayoutPanel) As ListBox
        For Each control As Control In tlp.Controls
            If TypeOf control Is ListBox Then Return DirectCast(control, ListBox)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' helper is ByRef so the form's field is replaced. Without removing the old helper's handlers,
    ''' each reload of joints would leave an earlier helper, with its old list, still reacting to
    ''' typing and clicks.
    ''' </summary>
    Private Sub EnlazarAutocomplete(tb As TextBox, lbx As ListBox, lista As List(Of String), ByRef helper As Empleado)
        If helper IsNot Nothing Then
            RemoveHandler tb.TextChanged, AddressOf helper.tb_TextChanged
            RemoveHandler tb.Click, AddressOf helper.input_Click
            RemoveHandler lbx.KeyUp, AddressOf helper.lista_autocomplete_KeyUp
        End If
        helper = New Empleado(_authId, lista, CStr(Now))
        AddHandler tb.TextChanged, AddressOf helper.tb_TextChanged
        AddHandler tb.Click, AddressOf helper.input_Click
        AddHandler lbx.KeyUp, AddressOf helper.lista_autocomplete_KeyUp
    End Sub

    ''' <summary>
    ''' On Enter, if the suggestion list is showing items, the selected item is copied into the box,
    ''' with the first item used when none is selected. The list is then cleared and hidden and the
    ''' helper's elegirEmpleado is called. In every case the drawing or joint handling then runs, so
    ''' Enter with the list hidden still commits whatever text is typed.
    ''' </summary>
    Private Sub Buscador_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode <> Keys.Enter Then Return
        ' Marks the Enter as handled so it is not passed on as a key press to the box.
        e.SuppressKeyPress = True
        Dim tb = TryCast(sender, TextBox)
        If tb Is Nothing Then Return
        Dim lbx As ListBox = If(tb Is tbIso, lbxIso, If(tb Is tbUnion, lbxUnion, Nothing))
        Dim helper As Empleado = If(tb Is tbIso, _helperIso, If(tb Is tbUnion, _helperUnion, Nothing))

        If lbx IsNot Nothing AndAlso lbx.Visible AndAlso lbx.Items.Count > 0 Then
            If lbx.SelectedIndex < 0 Then lbx.SelectedIndex = 0
            tb.Text = Convert.ToString(lbx.SelectedItem)
            lbx.Items.Clear()
            lbx.Hide()
            If helper IsNot Nothing Then helper.elegirEmpleado(lbx, tb)
        End If

        If tb Is tbIso Then
            IsoSeleccionado(sender, e)
        ElseIf tb Is tbUnion Then
            ActualizarPreview()
        End If
    End Sub

    ''' <summary>
    ''' The same commit as Buscador_KeyDown but starting from the list. Any list other than lbxIso
    ''' is treated as the joint list.
    ''' </summary>
    Private Sub ListaBuscador_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode <> Keys.Enter Then Return
        e.SuppressKeyPress = True
        Dim lbx = TryCast(sender, ListBox)
        If lbx Is Nothing OrElse lbx.Items.Count = 0 Then Return
        Dim tb = If(lbx Is lbxIso, tbIso, tbUnion)
        Dim helper = If(lbx Is lbxIso, _helperIso, _helperUnion)
        If lbx.SelectedIndex < 0 Then lbx.SelectedIndex = 0
        tb.Text = Convert.ToString(lbx.SelectedItem)
        lbx.Items.Clear()
        lbx.Hide()
        If helper IsNot Nothing Then helper.elegirEmpleado(lbx, tb)
        If lbx Is lbxIso Then
            IsoSeleccionado(lbx, e)
        Else
            ActualizarPreview()
        End If
    End Sub

    Private Sub CargarIsometricos()
        ' Only drawings of this subject whose f_eliminar is NULL, sorted by code.
        Dim sql = "SELECT id_isometrico AS id, cod_isometrico AS cod FROM gstpr_wm_isometricos WHERE f_eliminar IS NULL AND id_asunto = " & _idAsunto.ToString() & " ORDER BY cod_isometrico"
        _listaIso = _funciones.consulta_lista_string(sql)
        EnlazarAutocomplete(tbIso, lbxIso, _listaIso, _helperIso)
    End Sub

    Private Sub CargarUniones(idIsometrico As Integer)
        ' Joints are sorted by the letters of cod_union first and then by its digits as a number.
        ' For example, J2 gives ('J', 2) and J10 gives ('J', 10), so J2 comes before J10 instead
        ' of after it as in plain text order.
        Dim sql = "SELECT u.id_union AS id, u.cod_union AS cod FROM gstpr_wm_uniones u WHERE u.f_eliminar IS NULL AND u.id_isometrico = " & idIsometrico.ToString() & " ORDER BY REGEXP_REPLACE(u.cod_union, '[0-9]', ''), CAST(REGEXP_REPLACE(u.cod_union, '[^0-9]', '') AS UNSIGNED)"
        _listaUnion = _funciones.consulta_lista_string(sql)
        ' Recorded before binding so IsoSeleccionado can tell this drawing is already loaded.
        _idIsoCargado = idIsometrico
        EnlazarAutocomplete(tbUnion, lbxUnion, _listaUnion, _helperUnion)
        ' A locked, prefilled joint keeps its text; otherwise the old joint is cleared because it
        ' belongs to the previous drawing.
        If Not tbUnion.ReadOnly Then tbUnion.Clear()
    End Sub

    Private Sub IsoSeleccionado(sender As Object, e As EventArgs)
        Dim idIso As Integer = 0
        ' Joints reload only for a positive drawing id other than the one already loaded, and only
        ' when the joint box is not locked.
        If Integer.TryParse(_funciones.id_dato(tbIso.Text), idIso) AndAlso idIso > 0 AndAlso idIso <> _idIsoCargado AndAlso Not tbUnion.ReadOnly Then
            tbUnion.Clear()
            CargarUniones(idIso)
            ActualizarPreview()
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 when the box text does not yield an integer through id_dato, and callers treat 0
    ''' or less as no joint chosen.
    ''' </summary>
    Private Function ObtenerIdUnion() As Integer
        Dim idUnion As Integer = 0
        Integer.TryParse(_funciones.id_dato(tbUnion.Text), idUnion)
        Return idUnion
    End Function

    Private Sub ActualizarPreview(sender As Object, e As EventArgs)
        ActualizarPreview()
    End Sub

    ''' <summary>
    ''' Shows the first row of the preview procedure. It shows a prompt when no joint is chosen, a
    ''' fallback when no row comes back, and the procedure's mensaje when ok is not 1.
    ''' </summary>
    Private Sub ActualizarPreview()
        Dim idUnion = ObtenerIdUnion()
        If idUnion <= 0 Then
            lblPreview.Text = "Seleccione una union."
            Return
        End If

        Dim proceso = Convert.ToString(cboProceso.SelectedItem)
        Dim dt = _funciones.Consulta_datatable("CALL sp_homolog_wps_hash_preview_union(" & idUnion.ToString() & ", '" & proceso.Replace("'", "''") & "')")
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            lblPreview.Text = "Sin datos de preview."
            Return
        End If

        Dim row As DataRow = dt.Rows(0)
        If Convert.ToInt32(row("ok")) <> 1 Then
            lblPreview.Text = Convert.ToString(row("mensaje"))
            Return
        End If

        Dim idUnionShow As String = idUnion.ToString()
        ' id_union is optional in the result; if it is missing or NULL, the id read from the box
        ' is shown instead.
        If row.Table.Columns.Contains("id_union") AndAlso row("id_union") IsNot DBNull.Value Then
            idUnionShow = Convert.ToString(row("id_union"))
        End If

        ' Invariant culture keeps number formatting the same in every locale. A NULL grosor_mm is
        ' shown as "-".
        lblPreview.Text = String.Format(Globalization.CultureInfo.InvariantCulture,
            "Union: {0} ({1}){2}Isometrico: {3}{2}Espec: {4}{2}Tipo union: {5}{2}Material: {6}{2}Grosor: {7} mm{2}Proceso: {8}{2}{9}",
            row("cod_union"), idUnionShow, Environment.NewLine,
            row("cod_isometrico"),
            row("cod_especificacion"),
            row("tipo_union"),
            row("material"),
            If(row("grosor_mm") Is DBNull.Value, "-", row("grosor_mm")),
            row("proceso_soldadura"),
            row("mensaje"))
    End Sub

    ''' <summary>
    ''' Every failure path sets DialogResult.None and returns, so the dialog stays open for another
    ''' try.
    ''' </summary>
    Private Sub CrearHash(sender As Object, e As EventArgs)
        Dim idUnion = ObtenerIdUnion()
        If idUnion <= 0 Then
            MessageBox.Show("Seleccione una union.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.DialogResult = DialogResult.None
            Return
        End If

        Dim proceso = Convert.ToString(cboProceso.SelectedItem)
        ' The preview is queried again instead of read from the label, so the ids sent below match
        ' the current joint and process.
        Dim dtPreview = _funciones.Consulta_datatable("CALL sp_homolog_wps_hash_preview_union(" & idUnion.ToString() & ", '" & proceso.Replace("'", "''") & "')")
        If dtPreview Is Nothing OrElse dtPreview.Rows.Count = 0 OrElse Convert.ToInt32(dtPreview.Rows(0)("ok")) <> 1 Then
            MessageBox.Show("No se pudo leer la union.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.DialogResult = DialogResult.None
            Return
        End If

        Dim preview As DataRow = dtPreview.Rows(0)
        ' NULL ids from the preview are passed to the upsert as SQL NULL, not as 0.
        Dim idEsp As String = SqlIntNullable(preview("id_especificacion"))
        Dim idTipoUnion As String = SqlIntNullable(preview("id_tipo_union"))
        Dim idMaterial As String = SqlIntNullable(preview("id_materiales"))
        ' Already quoted for SQL, for example 'UI union 42' when the joint id is 42.
        Dim distinto = "'UI union " & idUnion.ToString() & "'"
        Dim idAuth As Long
        ' For example, "15" is sent as 15, while "0" (the default when no authId is given) is sent
        ' as 0. Text that does not parse as Long, such as "abc", is sent as NULL.
        Dim authIdSql As String = If(Long.TryParse(_authId, idAuth), idAuth.ToString(Globalization.CultureInfo.InvariantCulture), "NULL")
        ' Argument order: WPS id, spec, joint type, material, process, tag, user, then the
        ' 'INSERT' mode.
        Dim sql = "CALL sp_homolog_wps_hash_upsert(" & _idWps.ToString() & ", " & idEsp & ", " & idTipoUnion & ", " & idMaterial & ", '" & proceso.Replace("'", "''") & "', " & distinto & ", " & authIdSql & ", 'INSERT')"
        Dim dt = _funciones.Consulta_datatable(sql)
        If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse Convert.ToInt32(dt.Rows(0)("ok")) <> 1 Then
            ' Shows the procedure's mensaje when a row came back, otherwise the generic "Error".
            MessageBox.Show(If(dt IsNot Nothing AndAlso dt.Rows.Count > 0, Convert.ToString(dt.Rows(0)("mensaje")), "Error"), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.DialogResult = DialogResult.None
            Return
        End If

        GuardadoOk = True
        Me.DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Turns a DataRow value into SQL integer text: Nothing or DBNull gives "NULL", and 7 gives
    ''' "7". A value that cannot convert to Int32 throws.
    ''' </summary>
    Private Function SqlIntNullable(v As Object) As String
        If v Is Nothing OrElse v Is DBNull.Value Then Return "NULL"
        Return Convert.ToInt32(v).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function
End Class
