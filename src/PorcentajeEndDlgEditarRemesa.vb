' Shows a modal dialog for editing an existing END remesa and reports the outcome through a
' Resultado object. Mostrar first loads the remesa and the laboratory, window and technician
' catalogs, then builds the form and prefills every field from the loaded data. Changing the
' laboratory reloads the inspector panel for that laboratory. Guardar validates the input in
' order, awaits the asynchronous update, and closes the form only when the update returns no error
' message. Any other way out leaves the result marked as cancelled.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Globalization
Imports MySqlConnector

Public NotInheritable Class PorcentajeEndDlgEditarRemesa

    ''' <summary>
    ''' Cancelado starts as True, so every early return from Mostrar reports a cancellation. Only a
    ''' successful save sets Guardado and clears Cancelado.
    ''' </summary>
    Public NotInheritable Class Resultado
        Public Property Cancelado As Boolean = True
        Public Property Guardado As Boolean
        Public Property IdRemesa As Integer
        Public Property CodRemesa As String = ""
    End Class

    ''' <summary>
    ''' Returns at once, without showing anything, when funciones is Nothing or idRemesa is zero or
    ''' negative. For example, idRemesa = 0 yields Cancelado = True with IdRemesa = 0.
    ''' </summary>
    Public Shared Function Mostrar(owner As Form, funciones As Funciones, authId As String, idRemesa As Integer) As Resultado
        Dim salida As New Resultado() With {.IdRemesa = idRemesa}

        If funciones Is Nothing OrElse idRemesa <= 0 Then
            Return salida
        End If

        Dim datos = PorcentajeEndMarcajeAcciones.CargarDatosRemesaParaEdicion(funciones, idRemesa)
        ' A blank CodRemesa in the loaded data is the signal that no remesa exists for this id.
        If String.IsNullOrWhiteSpace(datos.CodRemesa) Then
            MessageBox.Show(owner, "No se encontró la remesa.", "Editar remesa", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return salida
        End If

        ' All catalogs are loaded before the form exists, so a slow query delays the dialog
        ' instead of leaving it half filled.
        Dim laboratorios = PorcentajeEndAsuntoConsultas.CargarLaboratoriosEnd()
        Dim ventanas = PorcentajeEndAsuntoConsultas.CargarVentanasEnd()
        Dim tecnicosNombres = PorcentajeEndAsuntoConsultas.CargarCatalogoEmpleadosTecnicoEnd()

        Using res As New Form()
            res.Text = "Editar remesa END"
            res.FormBorderStyle = FormBorderStyle.FixedDialog
            res.StartPosition = FormStartPosition.CenterParent
            res.MinimizeBox = False
            res.MaximizeBox = False
            res.Width = 540
            res.Height = 600
            If owner IsNot Nothing Then res.Owner = owner

            ' The eight rows are the info line, five field rows (name, date, laboratory, window,
            ' technician), the inspector panel and the button bar.
            Dim tlp As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 8, .Padding = New Padding(10)}
            tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110))
            tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            ' Row 5 gets 32 here but is replaced with 80 further down to fit the technician search
            ' panel. That gives 4×32 + 32 + 80 + 168 + 44 = 452 pixels plus 20 of padding, inside
            ' the 600-pixel form.
            For i = 0 To 5
                tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
            Next
            tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 168))
            tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
            Dim lblInfo As New Label() With {
                .Dock = DockStyle.Fill,
                .Text = "ID " & idRemesa.ToString(CultureInfo.InvariantCulture) &
                        If(datos.EsGeneral, " · Remesa general: nombre libre; inspector opcional.", " · Corrija nombre, fecha o laboratorio si hubo error."),
                .ForeColor = Color.DimGray,
                .TextAlign = ContentAlignment.MiddleLeft
            }
            tlp.Controls.Add(lblInfo, 0, 0)
            tlp.SetColumnSpan(lblInfo, 2)

            Dim txtNombre As New TextBox() With {.Text = datos.CodRemesa, .Dock = DockStyle.Fill}
            Dim dtpFecha As New DateTimePicker() With {.Value = datos.Fecha, .Format = DateTimePickerFormat.Short, .Dock = DockStyle.Fill}
            ' Each combo gets its own BindingContext so its bound list and SelectedValue already
            ' work before the combo is placed on the form, which is when the prefill below runs.
            Dim cmbLab As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill, .BindingContext = New BindingContext()}
            Dim cmbVent As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill, .BindingContext = New BindingContext()}
            funciones.cargar_combobox2(cmbLab, laboratorios, "cod", "id")
            funciones.cargar_combobox2(cmbVent, ventanas, "cod", "id")
            ' If the stored id cannot be selected and the assignment throws, the exception is
            ' swallowed and the combo keeps the selection that cargar_combobox2 left.
            If datos.IdLaboratorio > 0 Then
                Try : cmbLab.SelectedValue = datos.IdLaboratorio : Catch : End Try
            End If
            If datos.IdVentana > 0 Then
                Try : cmbVent.SelectedValue = datos.IdVentana : Catch : End Try
            End If

            ' A Nothing authId is passed on as an empty string. The same normalisation is used for
            ' the inspector panel.
            Dim buscTecnico = EmpleadoBuscadorEndUi.Crear(funciones, tecnicosNombres, If(authId, "").Trim(), res, True)
            ' The technician's employee code takes precedence. The stored name is used only when
            ' no positive code exists.
            If datos.CodEmpleadoTecnico > 0 Then
                buscTecnico.EstablecerPorCodigo(datos.CodEmpleadoTecnico)
            ElseIf Not String.IsNullOrWhiteSpace(datos.NombreTecnico) Then
                buscTecnico.EstablecerPorTexto(datos.NombreTecnico)
            End If

            tlp.RowStyles(5) = New RowStyle(SizeType.Absolute, 80)
            Dim panelInspectores = PorcentajeEndRemesaInspectores.PanelUi.Crear(res, If(authId, "").Trim())
            tlp.Controls.Add(New Label() With {.Text = "Nombre", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 1)
            tlp.Controls.Add(txtNombre, 1, 1)
            tlp.Controls.Add(New Label() With {.Text = "Fecha remesa", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 2)
            tlp.Controls.Add(dtpFecha, 1, 2)
            tlp.Controls.Add(New Label() With {.Text = "Laboratorio", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 3)
            tlp.Controls.Add(cmbLab, 1, 3)
            tlp.Controls.Add(New Label() With {.Text = "Ventana", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 4)
            tlp.Controls.Add(cmbVent, 1, 4)
            tlp.Controls.Add(New Label() With {.Text = "Técnico", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 5)
            tlp.Controls.Add(buscTecnico.Panel, 1, 5)
            tlp.Controls.Add(New Label() With {.Text = "Inspectores lab", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 6)
            tlp.Controls.Add(panelInspectores.Panel, 1, 6)

            Dim pnlBot As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(0, 6, 0, 0)}
            Dim btnGuardar As New Button() With {.Text = "Guardar", .Width = 90, .DialogResult = DialogResult.None}
            Dim btnCancelar As New Button() With {.Text = "Cancelar", .Width = 90, .DialogResult = DialogResult.Cancel}
            pnlBot.Controls.Add(btnGuardar)
            pnlBot.Controls.Add(btnCancelar)
            tlp.Controls.Add(pnlBot, 0, 7)
            tlp.SetColumnSpan(pnlBot, 2)

            ' This handler is attached after the initial SelectedValue assignment, so the prefill
            ' does not fire it. The first inspector load happens explicitly before the dialog
            ' opens, using the remesa's stored inspectors. Later laboratory changes pass the
            ' panel's current selection to the reload.
            AddHandler cmbLab.SelectedIndexChanged,
                Sub()
                    Dim idLab = 0
                    If cmbLab.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cmbLab.SelectedValue) Then
                        idLab = Convert.ToInt32(cmbLab.SelectedValue, CultureInfo.InvariantCulture)
                    End If
                    panelInspectores.CargarParaLaboratorio(idLab, panelInspectores.IdsSeleccionados())
                End Sub

            ' Validation runs in a fixed order: name, laboratory, window, then inspectors. The
            ' first failure shows a warning and returns, leaving the dialog open with its input
            ' intact.
            AddHandler btnGuardar.Click,
                Async Sub()
                    Dim codRemesaNueva = txtNombre.Text.Trim()
                    If codRemesaNueva.Length = 0 Then
                        MessageBox.Show(res, "Indique el nombre de la remesa.", res.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Return
                    End If
                    ' A SelectedValue that is Nothing or DBNull leaves the id at 0, which the
                    ' checks below reject.
                    Dim idLaboNuevo = 0, idVentNuevo = 0
                    Dim codLabNuevo = "", codVentNuevo = ""
                    If cmbLab.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cmbLab.SelectedValue) Then
                        idLaboNuevo = Convert.ToInt32(cmbLab.SelectedValue, CultureInfo.InvariantCulture)
                    End If
                    If cmbVent.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cmbVent.SelectedValue) Then
                        idVentNuevo = Convert.ToInt32(cmbVent.SelectedValue, CultureInfo.InvariantCulture)
                    End If
                    ' The cod text is read only when the selected item is a DataRowView. Otherwise
                    ' it stays an empty string while the id may still be valid.
                    If cmbLab.SelectedItem IsNot Nothing Then
                        Dim drv = TryCast(cmbLab.SelectedItem, DataRowView)
                        If drv IsNot Nothing Then codLabNuevo = Convert.ToString(drv("cod"), CultureInfo.InvariantCulture)
                    End If
                    If cmbVent.SelectedItem IsNot Nothing Then
                        Dim drv = TryCast(cmbVent.SelectedItem, DataRowView)
                        If drv IsNot Nothing Then codVentNuevo = Convert.ToString(drv("cod"), CultureInfo.InvariantCulture)
                    End If
                    If idLaboNuevo <= 0 Then
                        MessageBox.Show(res, "Seleccione un laboratorio.", res.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Return
                    End If
                    If idVentNuevo <= 0 Then
                        MessageBox.Show(res, "Seleccione una ventana.", res.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Return
                    End If
                    ' At least one inspector is required only when the inspector schema is
                    ' available and the remesa is not general. General remesas may be saved with
                    ' none.
                    If PorcentajeEndRemesaInspectores.EsquemaInspectoresDisponible() AndAlso
                       panelInspectores.IdsSeleccionados().Count = 0 AndAlso
                       Not datos.EsGeneral Then
                        MessageBox.Show(res, "Debe asignar al menos un inspector de laboratorio a la remesa.", res.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Return
                    End If

                    ' Buttons are disabled and the wait cursor shown during the await, so a second
                    ' click cannot start another update. The Finally block restores them on every
                    ' path.
                    btnGuardar.Enabled = False
                    btnCancelar.Enabled = False
                    Dim cursorPrevio = res.Cursor
                    res.Cursor = Cursors.WaitCursor
                    Try
                        Dim err = Await PorcentajeEndMarcajeAcciones.ActualizarRemesaEndAsync(
                            funciones,
                            authId,
                            idRemesa,
                            codRemesaNueva,
                            idLaboNuevo,
                            codLabNuevo,
                            dtpFecha.Value,
                            idVentNuevo,
                            codVentNuevo,
                            buscTecnico.CodEmpleadoSeleccionado(),
                            buscTecnico.NombreTecnicoCorto(),
                            panelInspectores.IdsSeleccionados(),
                            True)

                        ' Any non-blank message means nothing was saved and the dialog stays open.
                        ' The exact text "No hay datos que modificar." is shown as information
                        ' rather than a warning.
                        If Not String.IsNullOrWhiteSpace(err) Then
                            If String.Equals(err, "No hay datos que modificar.", StringComparison.Ordinal) Then
                                MessageBox.Show(res, err, res.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Else
                                MessageBox.Show(res, err, res.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            End If
                            Return
                        End If

                        ' The result is filled in before DialogResult is set and Close is called,
                        ' so Mostrar sees Guardado = True after ShowDialog returns.
                        salida.Cancelado = False
                        salida.Guardado = True
                        salida.CodRemesa = codRemesaNueva
                        res.DialogResult = DialogResult.OK
                        res.Close()
                    Finally
                        res.Cursor = cursorPrevio
                        btnGuardar.Enabled = True
                        btnCancelar.Enabled = True
                    End Try
                End Sub


            res.Controls.Add(tlp)

            ' The inspector panel is loaded after every control is on the form, preselecting the
            ' inspectors already linked to this remesa.
            panelInspectores.CargarParaLaboratorio(datos.IdLaboratorio, PorcentajeEndRemesaInspectores.IdsInspectoresDeRemesa(idRemesa))

            ' Enter triggers Guardar and Escape triggers Cancelar. Guardar's DialogResult is None
            ' so the form does not close before the asynchronous validation and save finish.
            res.AcceptButton = btnGuardar
            res.CancelButton = btnCancelar
            ' Both conditions must hold: an OK result without Guardado falls through to the
            ' cancelled return.
            If res.ShowDialog(owner) = DialogResult.OK AndAlso salida.Guardado Then
                Return salida
            End If
        End Using

        ' Cancelar, Escape or the window's close box all end here with Cancelado = True and
        ' Guardado left False.
        salida.Cancelado = True
        Return salida
    End Function

End Class
