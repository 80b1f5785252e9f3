''' <summary>
''' Formulario mínimo para iniciar una conversación (1-1 o grupo) con compañeros con
''' acceso a Dodo. Devuelve la selección; no envía nada.
''' </summary>
Public NotInheritable Class MiActividadDlgConversacion

    ''' <summary>Resultado del diálogo. Aceptado=False si se canceló.</summary>
    Public NotInheritable Class Resultado
        Public Property Aceptado As Boolean
        Public Property Participantes As New List(Of String)   ' códigos de empleado
        Public Property Titulo As String = ""                  ' solo relevante si hay varios
    End Class

    ''' <summary>
    ''' The private constructor leaves the shared Pedir function as the only way to use this class.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds a modal picker of assignable employees, excluding the caller, and returns a Resultado
    ''' whose Aceptado stays False if there are no colleagues, the dialog is cancelled, or nothing
    ''' is checked.
    ''' </summary>
    Public Shared Function Pedir(propietario As IWin32Window, funciones As Funciones, codEmpleado As String) As Resultado
        Dim res As New Resultado()

        Dim lista = MiActividadTareasConsultas.CargarEmpleadosAsignables(funciones)
        ' A Nothing employee code becomes an empty string, so the comparison below never receives
        ' Nothing.
        Dim miCod = If(codEmpleado, "").Trim()
        Dim disponibles As New List(Of MiActividadTareasConsultas.EmpleadoAsignable)
        For Each e In lista
            ' The caller is removed with a case-insensitive match, so "e01" and "E01" count as the
            ' same person.
            If Not String.Equals(e.Cod, miCod, StringComparison.OrdinalIgnoreCase) Then disponibles.Add(e)
        Next

        ' With nobody left to choose, an information message is shown and the empty, unaccepted
        ' result is returned without opening the form.
        If disponibles.Count = 0 Then
            MessageBox.Show(propietario, "No hay compañeros con acceso a JalnoVio para iniciar una conversación.",
                            "Comunicaciones internas", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return res
        End If

        Using dlg As New Form With {.Text = "Nueva conversación", .FormBorderStyle = FormBorderStyle.FixedDialog,
                                    .StartPosition = FormStartPosition.CenterParent, .MinimizeBox = False,
                                    .MaximizeBox = False, .ClientSize = New Size(430, 460),
                                    .BackColor = Color.White}

            Dim lblBuscar As New Label With {.Text = "Buscar:", .AutoSize = True, .Location = New Point(12, 15)}
            Dim txtBuscar As New TextBox With {.Location = New Point(70, 12), .Width = 340}
            Dim chk As New CheckedListBox With {.Location = New Point(12, 42), .Size = New Size(398, 300),
                                                .CheckOnClick = True, .IntegralHeight = False}
            Dim lblTit As New Label With {.Text = "Título (solo si hay varios):", .AutoSize = True,
                                          .Location = New Point(12, 356)}
            ' The title box starts disabled and is only enabled by the ItemCheck handler once two
            ' or more people are marked.
            Dim txtTit As New TextBox With {.Location = New Point(12, 376), .Width = 398, .MaxLength = 120,
                                            .Enabled = False}
            Dim btnAceptar As New Button With {.Text = "Abrir", .DialogResult = DialogResult.OK,
                                               .Location = New Point(238, 412), .Width = 84}
            Dim btnCancelar As New Button With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel,
                                                .Location = New Point(326, 412), .Width = 84}

            ' Lista filtrable; los marcados se recuerdan por código aunque dejen de verse.
            Dim visibles As New List(Of MiActividadTareasConsultas.EmpleadoAsignable)()
            ' Checked codes live here rather than in the list box, because each refresh clears the
            ' items and would otherwise lose checks on people hidden by the filter.
            Dim marcados As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ' Rebuilds the list from the filter text; visibles is kept index-aligned with
            ' chk.Items, which the ItemCheck handler relies on to map a row back to a code.
            Dim refrescar As Action = Sub()
                                          visibles.Clear()
                                          Dim filtro = txtBuscar.Text.Trim()
                                          chk.BeginUpdate()
                                          chk.Items.Clear()
                                          For Each e In disponibles
                                              ' Matching is a case-insensitive substring test on
                                              ' the name; for example, the filter "an" keeps both
                                              ' "Ana" and "Juan".
                                              If filtro = "" OrElse e.Nombre.IndexOf(filtro, StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                                                  visibles.Add(e)
                                                  ' The row's check state is restored from marcados,
                                                  ' so a person checked earlier stays checked after
                                                  ' being filtered out and back in.
                                                  chk.Items.Add(e.Nombre, marcados.Contains(e.Cod))
                                              End If
                                          Next
                                          chk.EndUpdate()
                                      End Sub

            AddHandler txtBuscar.TextChanged, Sub() refrescar.Invoke()
            ' ItemCheck fires before the change is applied, so the handler uses ev.NewValue
            ' instead of reading the box's current checked items.
            AddHandler chk.ItemCheck, Sub(s, ev)
                                          If ev.Index >= 0 AndAlso ev.Index < visibles.Count Then
                                              Dim cod = visibles(ev.Index).Cod
                                              If ev.NewValue = CheckState.Checked Then
                                                  marcados.Add(cod)
                                              Else
                                                  marcados.Remove(cod)
                                              End If
                                              txtTit.Enabled = (marcados.Count > 1)
                                              ' Dropping back to one or zero people clears the
                                              ' title, so a one-to-one conversation returns an
                                              ' empty Titulo.
                                              If Not txtTit.Enabled Then txtTit.Text = ""
                                          End If
                                      End Sub

            dlg.Controls.AddRange(New Control() {lblBuscar, txtBuscar, chk, lblTit, txtTit, btnAceptar, btnCancelar})
            dlg.AcceptButton = btnAceptar
            dlg.CancelButton = btnCancelar
            ' The initial fill has to happen before ShowDialog, otherwise the list opens empty
            ' until the user types.
            refrescar.Invoke()

            If dlg.ShowDialog(propietario) <> DialogResult.OK Then Return res
            ' Pressing Abrir with nobody marked shows a message and returns an unaccepted result
            ' instead of reopening the dialog.
            If marcados.Count = 0 Then
                MessageBox.Show(propietario, "Marque al menos a una persona.", "Comunicaciones internas",
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return res
            End If

            res.Aceptado = True
            ' The codes are copied out of the set, so their order follows the set rather than the
            ' on-screen list.
            res.Participantes = New List(Of String)(marcados)
            res.Titulo = txtTit.Text.Trim()
        End Using

        Return res
    End Function

End Class
