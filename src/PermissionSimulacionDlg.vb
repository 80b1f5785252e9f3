''' <summary>
''' Diálogo para previsualizar permisos efectivos de un empleado o rol (admin).
''' </summary>
Public NotInheritable Class PermissionSimulacionDlg
    Inherits Form

    ''' <summary>
    ''' Result the caller reads once the dialog has closed. OnAplicar and OnRestaurar each set
    ''' exactly one of Aplicar or Restaurar to True. Closing with Cerrar leaves both False and
    ''' returns Cancel. Permisos holds the same ArrayList instance that was loaded for the preview.
    ''' CodEmpleadoAsuntos is 0 unless IncluirAsuntosEmpleado is True.
    ''' </summary>
    Public Class ResultadoSimulacion
        Public Property Aplicar As Boolean
        Public Property Restaurar As Boolean
        Public Property Permisos As ArrayList
        Public Property Etiqueta As String = ""
        Public Property CodEmpleadoAsuntos As Integer
        Public Property IncluirAsuntosEmpleado As Boolean
    End Class

    Private ReadOnly _ownerForm As Form_DodoMilenium
    Private ReadOnly _rbEmpleado As New RadioButton()
    Private ReadOnly _rbRol As New RadioButton()
    Private ReadOnly _txtCodEmpleado As New TextBox()
    Private ReadOnly _lblNombreEmp As New Label()
    Private ReadOnly _cboRol As New ComboBox()
    Private ReadOnly _chkAsuntos As New CheckBox()
    Private ReadOnly _lstPermisos As New ListBox()
    Private ReadOnly _lblResumen As New Label()
    Private ReadOnly _btCargar As New Button()
    Private ReadOnly _btAplicar As New Button()
    Private ReadOnly _btRestaurar As New Button()
    Private ReadOnly _btCerrar As New Button()

    ''' <summary>
    ''' Preview state. Nothing in _permisosCargados means there is no preview that can be applied.
    ''' It is filled only by a successful OnCargar and cleared on each mode switch and at the start
    ''' of every load. _codEmpCargado is set only by employee loads.
    ''' </summary>
    Private _permisosCargados As ArrayList
    Private _etiquetaCargada As String = ""
    Private _codEmpCargado As Integer

    ''' <summary>
    ''' Created once with the dialog. Only OnAplicar or OnRestaurar write to it.
    ''' </summary>
    Public ReadOnly Property Resultado As New ResultadoSimulacion()

    ''' <summary>
    ''' The UI must be built before CargarRoles binds the combo. ActualizarModoUi then applies the
    ''' enabled states for the default employee mode. If the owner already has a simulation active,
    ''' the summary says so and restore is enabled; otherwise restore stays disabled.
    ''' </summary>
    Public Sub New(ownerForm As Form_DodoMilenium)
        _ownerForm = ownerForm
        If ownerForm IsNot Nothing Then Owner = ownerForm
        InicializarUi()
        CargarRoles()
        ActualizarModoUi()
        ' This is the only place _btRestaurar is enabled, so restoring is possible only when the
        ' dialog opens during an active simulation.
        If ownerForm IsNot Nothing AndAlso ownerForm.SimulacionPermisosActiva Then
            _lblResumen.Text = "Simulación activa: " & ownerForm.SimulacionPermisosEtiqueta & " · auth real=" & ownerForm._auth_id
            _btRestaurar.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Controls are laid out by hand with a running y coordinate: each block adds its height plus a
    ''' gap. Traced through, the list starts at y 232 and is 220 high (y += 228), the summary sits
    ''' at 460, and the button row at 500.
    ''' </summary>
    Private Sub InicializarUi()
        Text = "Simular permisos (admin)"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        MaximizeBox = False
        ClientSize = New Size(560, 520)
        Font = New Drawing.Font("Segoe UI", 9.0!)

        Dim y As Integer = 12

        Dim lblAviso As New Label() With {
            .Text = "Solo afecta comprobaciones de permisos / listado de asuntos." & vbCrLf &
                    "_auth_id no cambia: altas, marcajes y auditoría quedan a tu usuario real.",
            .Location = New Point(12, y),
            .Size = New Size(530, 40)
        }
        Controls.Add(lblAviso)
        y += 48

        _rbEmpleado.Text = "Permisos de un empleado"
        _rbEmpleado.Location = New Point(12, y)
        _rbEmpleado.AutoSize = True
        _rbEmpleado.Checked = True
        ' Switching modes raises CheckedChanged on both radio buttons, so ActualizarModoUi runs
        ' twice. Its work gives the same result on a repeat call.
        AddHandler _rbEmpleado.CheckedChanged, Sub() ActualizarModoUi()
        Controls.Add(_rbEmpleado)

        _rbRol.Text = "Permisos de un rol"
        _rbRol.Location = New Point(220, y)
        _rbRol.AutoSize = True
        AddHandler _rbRol.CheckedChanged, Sub() ActualizarModoUi()
        Controls.Add(_rbRol)
        y += 28

        Dim lblCod As New Label() With {.Text = "cod_empleado", .Location = New Point(12, y + 4), .AutoSize = True}
        _txtCodEmpleado.Location = New Point(110, y)
        _txtCodEmpleado.Width = 100
        _lblNombreEmp.Location = New Point(220, y + 4)
        _lblNombreEmp.AutoSize = True
        _lblNombreEmp.ForeColor = Drawing.Color.DimGray
        Controls.Add(lblCod)
        Controls.Add(_txtCodEmpleado)
        Controls.Add(_lblNombreEmp)
        y += 30

        Dim lblRol As New Label() With {.Text = "Rol", .Location = New Point(12, y + 4), .AutoSize = True}
        _cboRol.DropDownStyle = ComboBoxStyle.DropDownList
        _cboRol.Location = New Point(110, y)
        _cboRol.Width = 420
        Controls.Add(lblRol)
        Controls.Add(_cboRol)
        y += 30

        _chkAsuntos.Text = "Aplicar también filtro de asuntos del empleado (permission_asunto / delegación)"
        _chkAsuntos.Location = New Point(12, y)
        _chkAsuntos.AutoSize = True
        ' Checked by default. Role mode unchecks it, and nothing checks it again when the user
        ' returns to employee mode.
        _chkAsuntos.Checked = True
        Controls.Add(_chkAsuntos)
        y += 28

        _btCargar.Text = "Cargar vista previa"
        _btCargar.Location = New Point(12, y)
        _btCargar.Width = 140
        AddHandler _btCargar.Click, AddressOf OnCargar
        Controls.Add(_btCargar)
        y += 36

        Dim lblPerm As New Label() With {.Text = "Permisos (slugs)", .Location = New Point(12, y), .AutoSize = True}
        Controls.Add(lblPerm)
        y += 20

        _lstPermisos.Location = New Point(12, y)
        _lstPermisos.Size = New Size(530, 220)
        _lstPermisos.IntegralHeight = False
        Controls.Add(_lstPermisos)
        y += 228

        _lblResumen.Location = New Point(12, y)
        _lblResumen.Size = New Size(530, 36)
        _lblResumen.ForeColor = Drawing.Color.DarkSlateGray
        Controls.Add(_lblResumen)
        y += 40

        _btAplicar.Text = "Aplicar simulación"
        _btAplicar.Location = New Point(12, y)
        _btAplicar.Width = 140
        _btAplicar.Enabled = False
        AddHandler _btAplicar.Click, AddressOf OnAplicar
        Controls.Add(_btAplicar)

        _btRestaurar.Text = "Restaurar mis permisos"
        _btRestaurar.Location = New Point(160, y)
        _btRestaurar.Width = 160
        _btRestaurar.Enabled = False
        AddHandler _btRestaurar.Click, AddressOf OnRestaurar
        Controls.Add(_btRestaurar)

        _btCerrar.Text = "Cerrar"
        _btCerrar.Location = New Point(462, y)
        _btCerrar.Width = 80
        ' Closing here returns Cancel and leaves Resultado untouched, with both flags still False.
        AddHandler _btCerrar.Click, Sub()
                                        DialogResult = DialogResult.Cancel
                                        Close()
                                    End Sub
        Controls.Add(_btCerrar)
    End Sub

    ''' <summary>
    ''' The combo shows the "texto" column and uses "id" as its value. OnCargar also reads the
    ''' "slug" and "name" columns from the selected row, so the table must provide them.
    ''' </summary>
    Private Sub CargarRoles()
        Dim dt As DataTable = PermissionSimulacion.ListarRolesParaSimulacion()
        _cboRol.DataSource = dt
        _cboRol.DisplayMember = "texto"
        _cboRol.ValueMember = "id"
    End Sub

    Private Sub ActualizarModoUi()
        Dim esEmpleado As Boolean = _rbEmpleado.Checked
        _txtCodEmpleado.Enabled = esEmpleado
        _chkAsuntos.Enabled = esEmpleado
        _cboRol.Enabled = Not esEmpleado
        ' A preview loaded in the other mode cannot be applied after switching.
        _permisosCargados = Nothing
        _btAplicar.Enabled = False
        ' A role preview never carries the employee asunto filter.
        If Not esEmpleado Then _chkAsuntos.Checked = False
    End Sub

    ''' <summary>
    ''' Preview state is cleared first, so a rejected or failed load leaves nothing to apply.
    ''' Aplicar is enabled only at the very end, after the list and summary are filled. On any
    ''' exception it stays disabled and the message is shown.
    ''' </summary>
    Private Sub OnCargar(sender As Object, e As EventArgs)
        Try
            _lstPermisos.Items.Clear()
            _permisosCargados = Nothing
            _codEmpCargado = 0
            _etiquetaCargada = ""
            _btAplicar.Enabled = False

            If _rbEmpleado.Checked Then
                Dim cod As Integer
                ' Parses the trimmed text with the invariant culture. Empty text, "abc", "0" or
                ' "-5" are rejected; " 42 " is accepted as 42.
                If Not Integer.TryParse(_txtCodEmpleado.Text.Trim(), System.Globalization.NumberStyles.Integer,
                                        Globalization.CultureInfo.InvariantCulture, cod) OrElse cod <= 0 Then
                    MessageBox.Show(Me, "Indique un cod_empleado válido.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                Dim nombre As String = PermissionSimulacion.NombreEmpleado(cod)
                ' An empty name counts as not found. The label shows "(no encontrado)" and the
                ' load stops before any permissions are read.
                _lblNombreEmp.Text = If(nombre = "", "(no encontrado)", nombre)
                If nombre = "" Then
                    MessageBox.Show(Me, "Empleado no encontrado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                _permisosCargados = PermissionSimulacion.CargarPermisosEmpleado(cod)
                _codEmpCargado = cod
                ' For example, code 42 gives "empleado 42 · <nombre>". The loaded code is stored
                ' here, so later edits to the textbox do not change what gets applied.
                _etiquetaCargada = "empleado " & cod.ToString(Globalization.CultureInfo.InvariantCulture) & " · " & nombre
            Else
                ' SelectedValue is Nothing when the role table is empty or no row is selected.
                If _cboRol.SelectedValue Is Nothing Then
                    MessageBox.Show(Me, "Seleccione un rol.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                Dim rolId As Integer = Convert.ToInt32(_cboRol.SelectedValue, Globalization.CultureInfo.InvariantCulture)
                Dim drv As DataRowView = TryCast(_cboRol.SelectedItem, DataRowView)
                ' If the selected item is not a DataRowView, the slug falls back to the numeric id
                ' and the name to empty. For id 7 the label is then "rol 7".
                Dim slug As String = If(drv Is Nothing, rolId.ToString(Globalization.CultureInfo.InvariantCulture), Convert.ToString(drv("slug"), Globalization.CultureInfo.InvariantCulture))
                Dim name As String = If(drv Is Nothing, "", Convert.ToString(drv("name"), Globalization.CultureInfo.InvariantCulture))
                _permisosCargados = PermissionSimulacion.CargarPermisosRol(rolId)
                _etiquetaCargada = "rol " & slug & If(name = "", "", " · " & name)
            End If

            ' A Nothing result from a loader becomes an empty list. The summary then shows 0
            ' permiso(s), and applying is still allowed with an empty set.
            If _permisosCargados Is Nothing Then _permisosCargados = New ArrayList()
            For Each p In _permisosCargados
                _lstPermisos.Items.Add(Convert.ToString(p, Globalization.CultureInfo.InvariantCulture))
            Next

            ' For example: "empleado 42 · <nombre> · 3 permiso(s). auth real no se modifica."
            _lblResumen.Text = _etiquetaCargada & " · " _
                & _permisosCargados.Count.ToString(Globalization.CultureInfo.InvariantCulture) & " permiso(s). " _
                & "auth real no se modifica."
            _btAplicar.Enabled = True
        Catch ex As Exception
            MessageBox.Show(Me, "Error al cargar: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Switching modes clears the preview, so the radio state here always matches the mode the
    ''' preview was loaded in. The checkbox, however, can still be toggled after loading, and its
    ''' state at apply time is what counts.
    ''' </summary>
    Private Sub OnAplicar(sender As Object, e As EventArgs)
        If _permisosCargados Is Nothing Then Return
        Resultado.Aplicar = True
        Resultado.Restaurar = False
        Resultado.Permisos = _permisosCargados
        Resultado.Etiqueta = _etiquetaCargada
        Resultado.IncluirAsuntosEmpleado = (_rbEmpleado.Checked AndAlso _chkAsuntos.Checked)
        Resultado.CodEmpleadoAsuntos = If(Resultado.IncluirAsuntosEmpleado, _codEmpCargado, 0)
        DialogResult = DialogResult.OK
        Close()
    End Sub

    ''' <summary>
    ''' Sets only the two flags and leaves Permisos, Etiqueta and the asunto fields at their
    ''' defaults. The caller must act on Restaurar.
    ''' </summary>
    Private Sub OnRestaurar(sender As Object, e As EventArgs)
        Resultado.Aplicar = False
        Resultado.Restaurar = True
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
