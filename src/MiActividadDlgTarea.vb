''' <summary>
''' Diálogo modal para crear o editar una tarea pendiente: sobre qué informe/unión,
''' texto, prioridad, día previsto (o sin fecha = bandeja) y persona (quién la hará).
''' </summary>
Public NotInheritable Class MiActividadDlgTarea

    ''' <summary>
    ''' Employee list shared by every dialog for the life of the process. It is filled on first use
    ''' by ObtenerEmpleados and reloaded only while it is Nothing or empty.
    ''' </summary>
    Private Shared _cacheEmpleados As List(Of MiActividadTareasConsultas.EmpleadoAsignable)

    ''' <summary>
    ''' The private constructor stops instances from being created, so the class is used only
    ''' through its Shared entry points NuevaAsync and EditarAsync.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Diálogo modal único (crear o editar). En modo alta deja elegir el destino
    ''' (sobre qué génesis o si es suelta) junto con los datos; en modo edición deja
    ''' el destino fijo en el contexto recibido.
    ''' </summary>
    Private Shared Function PedirDatos(owner As Form, funciones As Funciones, authId As String,
                                titulo As String, opciones As IList(Of MiActividadTareasConsultas.ContextoNuevaTarea),
                                textoInicial As String, prioridadInicial As Integer,
                                fechaInicial As Date?, asignadoInicial As String) As DatosTarea

        ' The employee list is loaded before the form is built, so any database cost is paid
        ' before the dialog appears. After the first non-empty load it comes from the shared
        ' cache.
        Dim empleados = ObtenerEmpleados(funciones)
        Using dlg As New Form()
            dlg.Text = titulo
            dlg.FormBorderStyle = FormBorderStyle.FixedDialog
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.MinimizeBox = False
            dlg.MaximizeBox = False
            dlg.ClientSize = New Size(520, 300)
            If owner IsNot Nothing Then dlg.Owner = owner

            ' Six rows, in order: destination, task text, date, priority, assignee and buttons.
            ' Only the text row is sized as a percentage, so the multiline box takes whatever
            ' height the fixed rows leave free.
            Dim panel As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 6,
                                                      .Padding = New Padding(12, 10, 12, 8)}
            panel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 96))
            panel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
            panel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
            panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
            panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
            panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))

            ' Sobre: combo si se puede elegir destino; etiqueta si el destino va fijo.
            Dim esCombo As Boolean = opciones.Count > 1
            ' With two or more options the user picks the destination in a combo. With exactly
            ' one, it is shown as fixed bold text. Callers must pass at least one option, because
            ' opciones(0) is read unconditionally.
            Dim lblDestino As New Label() With {
                .Text = If(esCombo, "Sobre", "Referencia"), .Dock = DockStyle.Fill,
                .TextAlign = ContentAlignment.TopLeft, .Padding = New Padding(0, 4, 0, 0)}

            Dim cboDestino As ComboBox = Nothing
            Dim ctlDestino As Control
            If esCombo Then
                cboDestino = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList,
                                                  .Dock = DockStyle.Fill, .Margin = New Padding(0, 2, 0, 0)}
                For Each op In opciones
                    cboDestino.Items.Add(New OpcionDestino() With {.Contexto = op})
                Next
                ' Preselecting the first option means SelectedItem is never empty when the dialog
                ' closes with OK.
                cboDestino.SelectedIndex = 0
                ctlDestino = cboDestino
            Else
                ' If the single context has no reference, the task is shown as loose, with no
                ' union or report behind it.
                Dim referencia As String = If(opciones(0).Referencia, "").Trim()
                If referencia = "" Then referencia = "(tarea suelta, sin unión ni informe asociado)"
                ctlDestino = New Label() With {.Text = referencia, .Dock = DockStyle.Fill, .AutoEllipsis = True,
                                               .Font = New Font(SystemFonts.DefaultFont, FontStyle.Bold),
                                               .TextAlign = ContentAlignment.TopLeft,
                                               .Padding = New Padding(0, 4, 0, 0)}
            End If

            Dim lblTexto As New Label() With {.Text = "Tarea", .Dock = DockStyle.Fill}
            Dim txtTexto As New TextBox() With {.Dock = DockStyle.Fill, .Multiline = True,
                                                .ScrollBars = ScrollBars.Vertical, .MaxLength = 500,
                                                .Text = If(textoInicial, "")}

            Dim lblFecha As New Label() With {.Text = "Para el día", .Dock = DockStyle.Fill}
            Dim pnlFecha As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .WrapContents = False,
                                                        .Margin = New Padding(0)}
            Dim dtp As New DateTimePicker() With {.Format = DateTimePickerFormat.Short, .Width = 120}
            ' A missing initial date still puts today in the picker. The checkbox below decides
            ' whether any date is stored.
            dtp.Value = If(fechaInicial.HasValue, fechaInicial.Value, Date.Today)
            Dim chkSinFecha As New CheckBox() With {.Text = "Sin fecha (bandeja)", .AutoSize = True,
                                                    .Margin = New Padding(12, 4, 0, 0),
                                                    .Checked = Not fechaInicial.HasValue}
            ' The picker starts enabled only when there is an initial date. The handler on the
            ' next line keeps it in step with the checkbox afterwards.
            dtp.Enabled = Not chkSinFecha.Checked
            AddHandler chkSinFecha.CheckedChanged, Sub() dtp.Enabled = Not chkSinFecha.Checked
            pnlFecha.Controls.Add(dtp)
            pnlFecha.Controls.Add(chkSinFecha)

            Dim lblPrio As New Label() With {.Text = "Prioridad", .Dock = DockStyle.Fill}
            Dim cboPrio As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 120,
                                                .Margin = New Padding(0, 2, 0, 0)}
            cboPrio.Items.AddRange(New Object() {"Alta", "Media", "Baja"})
            ' Priority 1..3 maps to index 0..2 and out-of-range values are clamped. For example, 5
            ' gives Min(2,4)=2 ("Baja") and 0 gives Max(0,-1)=0 ("Alta"). On OK the index is
            ' converted back with +1.
            cboPrio.SelectedIndex = Math.Max(0, Math.Min(2, prioridadInicial - 1))

            Dim lblAsig As New Label() With {.Text = "Asignar a", .Dock = DockStyle.Fill}
            Dim cboAsig As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList,
                                                .Dock = DockStyle.Fill, .Margin = New Padding(0, 2, 0, 0)}
            ' DisplayMember controls the text shown for each employee object. The items are added
            ' directly, not through a DataSource.
            cboAsig.DisplayMember = "Nombre"
            cboAsig.ValueMember = "Cod"
            For Each emp In empleados
                cboAsig.Items.Add(emp)
            Next
            ' The assignee shown first is the given one, then the current user, then the first
            ' row. This is how a new task defaults to the user creating it.
            SeleccionarEmpleado(cboAsig, If(asignadoInicial, "").Trim(), If(authId, "").Trim())

            ' With right-to-left flow, the first button added (Guardar) ends up at the far right
            ' and Cancelar sits to its left.
            Dim pnlBotones As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft,
                                                          .WrapContents = False, .Padding = New Padding(0, 8, 0, 0)}
            Dim btnOK As New Button() With {.Text = "Guardar", .Width = 96, .Height = 28,
                                            .DialogResult = DialogResult.OK}
            Dim btnCancelar As New Button() With {.Text = "Cancelar", .Width = 96, .Height = 28,
                                                  .DialogResult = DialogResult.Cancel}
            pnlBotones.Controls.Add(btnOK)
            pnlBotones.Controls.Add(btnCancelar)

            panel.Controls.Add(lblDestino, 0, 0)
            panel.Controls.Add(ctlDestino, 1, 0)
            panel.Controls.Add(lblTexto, 0, 1)
            panel.Controls.Add(txtTexto, 1, 1)
            panel.Controls.Add(lblFecha, 0, 2)
            panel.Controls.Add(pnlFecha, 1, 2)
            panel.Controls.Add(lblPrio, 0, 3)
            panel.Controls.Add(cboPrio, 1, 3)
            panel.Controls.Add(lblAsig, 0, 4)
            panel.Controls.Add(cboAsig, 1, 4)
            panel.Controls.Add(pnlBotones, 1, 5)

            dlg.Controls.Add(panel)
            dlg.AcceptButton = btnOK
            dlg.CancelButton = btnCancelar

            ' The button has already set the form's DialogResult to OK before this handler runs.
            ' Resetting it to None on a validation error keeps the dialog open so the user can
            ' correct the input.
            AddHandler btnOK.Click, Sub(s, e)
                                        ' Validación
                                        Dim cod = CodigoSeleccionado(cboAsig, authId)
                                        ' An empty string from the validator means the text and
                                        ' assignee code are acceptable. Any other value is the
                                        ' message shown to the user.
                                        Dim err = MiActividadTareasConsultas.ValidarNuevaTarea(txtTexto.Text, cod)
                                        If err <> "" Then
                                            MsgBox(err, MsgBoxStyle.Information)
                                            dlg.DialogResult = DialogResult.None
                                        End If
                                    End Sub

            ' Cancel, closing the window, or Escape (through CancelButton) all return Nothing.
            ' Callers treat Nothing as "do nothing".
            If dlg.ShowDialog(owner) <> DialogResult.OK Then Return Nothing

            ' The default is the single fixed context. When the combo exists, the chosen option's
            ' context replaces it.
            Dim ctx = opciones(0)
            If cboDestino IsNot Nothing Then
                Dim op = TryCast(cboDestino.SelectedItem, OpcionDestino)
                If op IsNot Nothing Then ctx = op.Contexto
            End If
            ' Every value is read inside the Using block, before the form and its controls are
            ' disposed.
            Dim datos As New DatosTarea() With {
                .Texto = txtTexto.Text.Trim(),
                .Prioridad = cboPrio.SelectedIndex + 1,
                .Asignado = CodigoSeleccionado(cboAsig, authId),
                .Contexto = ctx
            }
            ' Fecha stays Nothing when "Sin fecha" is ticked, which marks a tray task. Otherwise
            ' only the date part is kept, with no time of day.
            If Not chkSinFecha.Checked Then datos.Fecha = dtp.Value.Date
            Return datos
        End Using

    End Function

    ''' <summary>Selecciona en el combo el empleado asignado o, si no está, el alternativo, o la primera fila.</summary>
    Private Shared Sub SeleccionarEmpleado(cbo As ComboBox, codPreferido As String, codAlternativo As String)
        ' The preferred code is tried first, then the alternative. The first match found by
        ' case-insensitive comparison wins and ends the search.
        For Each intento In New String() {codPreferido, codAlternativo}
            ' Blank or Nothing codes are skipped instead of being matched against employees.
            If (intento Is Nothing OrElse intento.Trim() = "") Then Continue For
            For i = 0 To cbo.Items.Count - 1
                Dim emp = TryCast(cbo.Items(i), MiActividadTareasConsultas.EmpleadoAsignable)
                If emp IsNot Nothing AndAlso String.Equals(emp.Cod, intento.Trim(), StringComparison.OrdinalIgnoreCase) Then
                    cbo.SelectedIndex = i
                    Return
                End If
            Next
        Next
        ' When neither code matches, the first employee is selected, if there is one. An empty
        ' combo stays unselected.
        If cbo.Items.Count > 0 AndAlso cbo.SelectedIndex < 0 Then cbo.SelectedIndex = 0
    End Sub

    Private Shared Function CodigoSeleccionado(cbo As ComboBox, authId As String) As String
        Dim emp = TryCast(cbo.SelectedItem, MiActividadTareasConsultas.EmpleadoAsignable)
        ' If nothing is selected (for example, an empty employee list), the current user's trimmed
        ' code is returned instead. As a result a task is never saved with a Nothing assignee.
        If emp IsNot Nothing Then Return emp.Cod
        Return (If(authId, "")).Trim()
    End Function

    ''' <summary>Resumen breve del destinatario para el mensaje final; vacío si es uno mismo.</summary>
    Private Shared Function TextoDestino(asignado As String, authId As String) As String
        Dim asig = (If(asignado, "")).Trim()
        Dim yo = (If(authId, "")).Trim()
        ' The comparison ignores case, so assigning to oneself adds nothing to the message. For
        ' example, asignado "ABC" with authId "abc" returns "", while asignado "DEF" returns " y
        ' asignada a DEF".
        If (asig = "" OrElse String.Equals(asig, yo, StringComparison.OrdinalIgnoreCase)) Then Return ""
        Return " y asignada a " & asig
    End Function

    Private Shared Function ObtenerEmpleados(funciones As Funciones) As List(Of MiActividadTareasConsultas.EmpleadoAsignable)
        ' An empty result is not treated as cached. The next call asks the database again, so a
        ' failed or empty first load does not stay for the rest of the session.
        If _cacheEmpleados IsNot Nothing AndAlso _cacheEmpleados.Count > 0 Then Return _cacheEmpleados
        _cacheEmpleados = MiActividadTareasConsultas.CargarEmpleadosAsignables(funciones)
        Return _cacheEmpleados
    End Function

    ''' <summary>
    ''' Values collected from the dialog and passed back to the callers. PedirDatos returns Nothing
    ''' instead of an instance when the user cancels.
    ''' </summary>
    Private NotInheritable Class DatosTarea
        Public Property Texto As String = ""
        ''' <summary>
        ''' Default priority 2 corresponds to "Media".
        ''' </summary>
        Public Property Prioridad As Integer = 2
        ''' <summary>
        ''' Nothing means no planned day, which is the tray.
        ''' </summary>
        Public Property Fecha As Date?
        Public Property Asignado As String = ""
        Public Property Contexto As MiActividadTareasConsultas.ContextoNuevaTarea
    End Class

    ''' <summary>
    ''' Elemento del combo "Sobre": muestra el TIPO legible del génesis
    ''' (Compra/Venta/...) y guarda el contexto ya resuelto en <see cref="Contexto" />.
    ''' </summary>
    Private NotInheritable Class OpcionDestino
        Public Property Contexto As MiActividadTareasConsultas.ContextoNuevaTarea
        ''' <summary>
        ''' The combo shows this text. It is the readable origin type, followed by ": reference"
        ''' only when a reference exists.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim tipo = MiActividadTareasConsultas.EtiquetaOrigen(Contexto.OrigenTipo)
            Dim refe = (If(Contexto.Referencia, "")).Trim()
            If refe = "" Then Return tipo
            Return tipo & ": " & refe
        End Function
    End Class

    ''' <summary>
    ''' Pide al usuario los datos de una tarea nueva y la crea. <paramref name="ctx" />
    ''' lleva el destino (y la referencia de la génesis) ya resueltos; el combo
    ''' "Asignar a" por defecto es el propio usuario. Devuelve un breve resumen de lo
    ''' hecho o cadena vacía si se canceló o no se guardó.
    ''' </summary>
    Public Shared Async Function NuevaAsync(owner As Form, funciones As Funciones, authId As String,
                                     idAsunto As Integer, ctx As MiActividadTareasConsultas.ContextoNuevaTarea) As Task(Of String)
        ' A Nothing context becomes an empty one. That empty one is wrapped in a one-item list, so
        ' the list overload shows a fixed label instead of a combo.
        Return Await NuevaAsync(owner, funciones, authId, idAsunto,
                                New List(Of MiActividadTareasConsultas.ContextoNuevaTarea) From {If(ctx, New MiActividadTareasConsultas.ContextoNuevaTarea())})
    End Function

    ''' <summary>
    ''' Pide al usuario los datos de una tarea nueva y la crea sobre el destino que elija
    ''' de <paramref name="opciones" /> (o, si solo hay uno, sobre él sin chistar; una
    ''' lista vacía da una tarea suelta). Devuelve un breve resumen de lo hecho o cadena
    ''' vacía si se canceló o no se guardó.
    ''' </summary>
    Public Shared Async Function NuevaAsync(owner As Form, funciones As Funciones, authId As String,
                                     idAsunto As Integer,
                                     opciones As IList(Of MiActividadTareasConsultas.ContextoNuevaTarea)) As Task(Of String)

        ' Both checks run before any dialog is shown. The empty string return matches the
        ' "cancelled or not saved" result.
        If funciones Is Nothing OrElse idAsunto <= 0 Then
            MsgBox("No hay asunto activo para crear la tarea.", MsgBoxStyle.Information)
            Return ""
        End If
        ' The check for the table runs before the dialog opens, so the user is not asked for data
        ' that could not be saved.
        If Not MiActividadTareasConsultas.TablaTareasDisponible(funciones) Then
            MsgBox("Las tareas pendientes aún no están instaladas en esta base de datos." &
                   vbCrLf & "Ejecute db/mi_actividad_tareas_pre.sql.", MsgBoxStyle.Exclamation)
            Return ""
        End If

        ' Nothing entries are filtered out, and a Nothing or empty list becomes one empty context.
        ' PedirDatos therefore always gets at least one option.
        Dim ops As New List(Of MiActividadTareasConsultas.ContextoNuevaTarea)
        For Each op In If(opciones, New List(Of MiActividadTareasConsultas.ContextoNuevaTarea))
            If op IsNot Nothing Then ops.Add(op)
        Next
        If ops.Count = 0 Then ops.Add(New MiActividadTareasConsultas.ContextoNuevaTarea())

        ' Today's date is passed as the initial date, so a new task starts with a date. The
        ' current user is passed as the preferred assignee.
        Dim d As DatosTarea = PedirDatos(owner, funciones, authId, "Nueva tarea pendiente", ops, "", 2, Date.Today, If(authId, "").Trim())
        If d Is Nothing Then Return ""

        ' Item2 carries the error text, and an empty string means the save succeeded.
        Dim res = Await MiActividadTareasConsultas.GuardarNuevaAsync(funciones, authId, idAsunto, d.Asignado, d.Contexto, d.Texto, d.Prioridad, d.Fecha)
        If res.Item2 <> "" Then
            MsgBox("No se pudo guardar la tarea: " & res.Item2, MsgBoxStyle.Exclamation)
            Return ""
        End If
        ' The summary names the lowercased origin label and adds the assignee only when it is
        ' someone other than the user.
        Return "Tarea creada sobre " & MiActividadTareasConsultas.EtiquetaOrigen(d.Contexto.OrigenTipo).ToLowerInvariant() & TextoDestino(d.Asignado, authId) & "."
    End Function

    ''' <summary>Edita texto, prioridad, fecha y asignación de una tarea existente.</summary>
    Public Shared Async Function EditarAsync(owner As Form, funciones As Funciones, authId As String,
                                      tarea As MiActividadTareasConsultas.TareaItem) As Task(Of Boolean)

        ' A task without a positive Id cannot be updated, so the method returns False without
        ' showing anything.
        If funciones Is Nothing OrElse tarea Is Nothing OrElse tarea.Id <= 0 Then Return False

        ' The edit passes a single context, so the destination is shown as a fixed label and
        ' cannot be changed. ActualizarTareaAsync does not receive the context.
        Dim ctx As New MiActividadTareasConsultas.ContextoNuevaTarea() With {
            .OrigenTipo = tarea.OrigenTipo,
            .Referencia = tarea.Referencia}
        ' The saved assignee is preferred. If that employee is not in the list, the current user
        ' is selected, then the first row.
        Dim d As DatosTarea = PedirDatos(owner, funciones, authId, "Editar tarea", New List(Of MiActividadTareasConsultas.ContextoNuevaTarea) From {ctx},
                                         tarea.Texto, tarea.Prioridad, tarea.FechaPrevista, tarea.EAsignado)
        If d Is Nothing Then Return False

        ' An empty string from the update means success. Any other value is shown to the user and
        ' the method returns False.
        Dim err = Await MiActividadTareasConsultas.ActualizarTareaAsync(funciones, tarea.Id, d.Texto, d.Prioridad, d.Fecha, d.Asignado)
        If err <> "" Then
            MsgBox("No se pudo guardar la tarea: " & err, MsgBoxStyle.Exclamation)
            Return False
        End If
        Return True
    End Function

End Class
