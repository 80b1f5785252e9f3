' Shows a modal dialog, built entirely in code, for changing the name, date and laboratory of an
' existing END report. Mostrar first loads the report's current data and the laboratory list, then
' builds the form, so nothing is shown if the report cannot be found. The Guardar click handler
' validates the input and awaits the update. On success it writes into the same Resultado instance
' that Mostrar later returns. The caller gets Cancelado = True unless the update succeeded and the
' dialog closed with OK.
Option Strict On
Imports System.Drawing

''' <summary>Modal para corregir nombre, fecha y laboratorio de un informe END ya creado.</summary>
Public NotInheritable Class PorcentajeEndDlgEditarInforme
    ''' <summary>
    ''' Instances carry no state; all the work happens in the shared Mostrar function.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Result passed back to the caller; it is created before any checks, so every early return
    ''' still yields a valid object.
    ''' </summary>
    Public NotInheritable Class Resultado
        ''' <summary>
        ''' Defaults to True, so any path that does not reach a successful save reports a
        ''' cancellation.
        ''' </summary>
        Public Property Cancelado As Boolean = True
        Public Property Guardado As Boolean
        Public Property IdInforme As Integer
        ''' <summary>
        ''' Stays empty unless a save succeeds; it then holds the trimmed name that was sent to the
        ''' update.
        ''' </summary>
        Public Property CodInforme As String = ""
    End Class

    Public Shared Function Mostrar(owner As Form, funciones As Funciones, authId As String, idInforme As Integer) As Resultado
        Dim res As New Resultado With {.IdInforme = idInforme}

        ' Without the helper object or with an id of zero or less, the default result is returned
        ' without showing any UI.
        If funciones Is Nothing OrElse idInforme <= 0 Then
            Return res
        End If

        Dim info = PorcentajeEndMarcajeAcciones.CargarDatosInformeParaEdicion(funciones, idInforme)
        ' A blank code from the loader is treated as "report not found", and the dialog is never
        ' built.
        If String.IsNullOrWhiteSpace(info.CodInforme) Then
            MessageBox.Show(owner, "No se encontró el informe.", "Editar informe", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return res
        End If

        Dim dtLab As DataTable = PorcentajeEndAsuntoConsultas.CargarLaboratoriosEnd()

        Using dlg As New Form()
            dlg.Text = "Editar informe END"
            dlg.FormBorderStyle = FormBorderStyle.FixedDialog
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.MinimizeBox = False
            dlg.MaximizeBox = False
            dlg.Width = 500
            dlg.Height = 300
            If owner IsNot Nothing Then dlg.Owner = owner

            ' Five fixed 32-pixel rows and a final 44-pixel row; the hint and the button strip
            ' each span both columns.
            Dim tlp As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 6, .Padding = New Padding(10)}
            tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110))
            tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            Dim r As Integer
            For r = 0 To 4
                tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
            Next
            tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))

            Dim lblHint As New Label With {.Dock = DockStyle.Fill, .Text = "ID " & idInforme.ToString(Globalization.CultureInfo.InvariantCulture) & " · Corrija nombre, fecha o laboratorio si hubo error.", .ForeColor = Color.DimGray, .TextAlign = ContentAlignment.MiddleLeft}
            tlp.Controls.Add(lblHint, 0, 0)
            tlp.SetColumnSpan(lblHint, 2)

            Dim txtCod As New TextBox With {.Text = info.CodInforme, .Dock = DockStyle.Fill}
            Dim dtpFecha As New DateTimePicker With {
                .Value = info.Fecha,
                .Format = DateTimePickerFormat.Short,
                .Dock = DockStyle.Fill
            }
            Dim cmbLab As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
            ' The click handler later reads SelectedValue as the laboratory id and the selected
            ' row's "cod" column as its code.
            funciones.cargar_combobox2(cmbLab, dtLab, "cod", "id")
            ' The current laboratory is preselected only for positive ids; if the assignment
            ' throws, the exception is swallowed and the combo keeps the selection it had after
            ' loading.
            If info.IdLaboratorio > 0 Then
                Try
                    cmbLab.SelectedValue = info.IdLaboratorio
                Catch
                End Try
            End If

            tlp.Controls.Add(New Label With {.Text = "Nombre", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 1)
            tlp.Controls.Add(txtCod, 1, 1)
            tlp.Controls.Add(New Label With {.Text = "Fecha informe", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 2)
            tlp.Controls.Add(dtpFecha, 1, 2)
            tlp.Controls.Add(New Label With {.Text = "Laboratorio", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 3)
            tlp.Controls.Add(cmbLab, 1, 3)

            Dim flow As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(0, 6, 0, 0)}
            ' DialogResult.None keeps a click from closing the form before validation and the
            ' awaited update; the handler closes the form itself on success.
            Dim btnGuardar As New Button With {.Text = "Guardar", .Width = 90, .DialogResult = DialogResult.None}
            Dim btnCancelar As New Button With {.Text = "Cancelar", .Width = 90, .DialogResult = DialogResult.Cancel}
            flow.Controls.Add(btnGuardar)
            flow.Controls.Add(btnCancelar)
            tlp.Controls.Add(flow, 0, 4)
            tlp.SetColumnSpan(flow, 2)

            ' Async handler whose closure shares res, dlg and the controls with Mostrar, so its
            ' outcome reaches the caller only through res.
            AddHandler btnGuardar.Click, Async Sub(s, ev)
                                             Dim codNuevo As String = txtCod.Text.Trim
                                             If codNuevo.Length = 0 Then
                                                 MessageBox.Show(dlg, "Indique el nombre del informe.", dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                                 Return
                                             End If
                                             Dim idLab As Integer = 0
                                             Dim codLabOrig As String = ""
                                             ' An empty or DBNull selection leaves idLab at 0,
                                             ' which triggers the "Seleccione un laboratorio"
                                             ' message below.
                                             If cmbLab.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cmbLab.SelectedValue) Then
                                                 idLab = Convert.ToInt32(cmbLab.SelectedValue, Globalization.CultureInfo.InvariantCulture)
                                             End If
                                             ' The laboratory's code is taken from the bound
                                             ' DataRowView and sent along with its id; it stays ""
                                             ' if the item is not a DataRowView.
                                             If cmbLab.SelectedItem IsNot Nothing Then
                                                 Dim drv = TryCast(cmbLab.SelectedItem, DataRowView)
                                                 If drv IsNot Nothing Then
                                                     codLabOrig = Convert.ToString(drv("cod"), Globalization.CultureInfo.InvariantCulture)
                                                 End If
                                             End If
                                             If idLab <= 0 Then
                                                 MessageBox.Show(dlg, "Seleccione un laboratorio.", dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                                 Return
                                             End If
                                             ' Both buttons are disabled and a wait cursor is
                                             ' shown for the duration of the await, so the user
                                             ' cannot save twice or cancel mid-update.
                                             btnGuardar.Enabled = False
                                             btnCancelar.Enabled = False
                                             Dim prevCursor = dlg.Cursor
                                             dlg.Cursor = Cursors.WaitCursor
                                             Try
                                                 Dim err As String = Await PorcentajeEndMarcajeAcciones.ActualizarInformeEndAsync(funciones, authId, idInforme, codNuevo, idLab, codLabOrig, dtpFecha.Value)
                                                 If Not String.IsNullOrWhiteSpace(err) Then
                                                     ' Only this exact message is shown as information
                                                     ' rather than a warning; in both cases the dialog
                                                     ' stays open for further edits.
                                                     If String.Equals(err, "No hay datos que modificar.", StringComparison.Ordinal) Then
                                                         MessageBox.Show(dlg, err, dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                                     Else
                                                         MessageBox.Show(dlg, err, dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                                     End If
                                                     Return
                                                 End If
                                                 ' Success fields are set before Close so they are
                                                 ' already in place when ShowDialog returns in
                                                 ' Mostrar.
                                                 res.Cancelado = False
                                                 res.Guardado = True
                                                 res.CodInforme = codNuevo
                                                 dlg.DialogResult = DialogResult.OK
                                                 dlg.Close()
                                             Finally
                                                 ' The Finally block also runs on the error-message
                                                 ' return path, which re-enables the buttons so the
                                                 ' user can retry.
                                                 dlg.Cursor = prevCursor
                                                 btnGuardar.Enabled = True
                                                 btnCancelar.Enabled = True
                                             End Try
                                         End Sub

            dlg.Controls.Add(tlp)
            ' Enter triggers Guardar, which passes through the same validation; Esc maps to
            ' Cancelar, which closes with DialogResult.Cancel.
            dlg.AcceptButton = btnGuardar
            dlg.CancelButton = btnCancelar

            ' A save counts only when both conditions hold, so closing the window any other way
            ' falls through to the cancelled result.
            If dlg.ShowDialog(owner) = DialogResult.OK AndAlso res.Guardado Then
                Return res
            End If
        End Using

        ' Every path other than a confirmed save ends here and forces Cancelado back to True.
        res.Cancelado = True
        Return res
    End Function
End Class
