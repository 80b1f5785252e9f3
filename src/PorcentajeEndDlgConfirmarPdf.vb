' Shows a modal dialog where the user confirms or corrects a report's name, date and laboratory
' before its PDF is uploaded. Starting values come from the caller, with gaps filled from the PDF
' scan result. Mostrar builds the form in code and fills the laboratory combo through the
' Funciones helper. After OK it validates the input into a ResultadoConfirmacion. Cancelling or
' failing a check returns Aceptado False, so callers must test that flag before using the other
' fields.
Imports System.Globalization
Imports System.Windows.Forms

Public NotInheritable Class PorcentajeEndDlgConfirmarPdf

    ''' <summary>Resultado del diálogo de confirmación (datos detectados en el PDF con corrección manual).</summary>
    Public NotInheritable Class ResultadoConfirmacion
        Public Property Aceptado As Boolean
        Public Property CodInforme As String = ""
        Public Property FechaInforme As Date = Date.Today
        Public Property IdLaboratorio As Integer
    End Class

    ''' <summary>Muestra nombre, fecha y laboratorio del informe para confirmar o corregir antes de subir el PDF.</summary>
    Public Shared Function Mostrar(owner As Form, titulo As String, meta As PorcentajeEndInformePdfScan.Resultado,
                                   codInicial As String, fechaInicial As Date, idLabInicial As Integer,
                                   dtLaboratorios As DataTable, funciones As Funciones,
                                   Optional requiereLaboratorio As Boolean = True) As ResultadoConfirmacion
        ' Every early return hands back this object unchanged, with Aceptado False and the class
        ' defaults.
        Dim res As New ResultadoConfirmacion With {.Aceptado = False}

        ' The caller's code wins. The scanned code is used only when codInicial is Nothing or
        ' blank, e.g. "  " with a scanned "INF-7 " gives "INF-7".
        Dim codStart As String = If(codInicial, "").Trim()
        If codStart = "" AndAlso meta IsNot Nothing Then codStart = If(meta.CodInforme, "").Trim()

        Dim fechaStart As Date = fechaInicial
        ' The default Date value is treated as "no date supplied" and replaced by today.
        If fechaStart <= Date.MinValue Then fechaStart = Date.Today

        Dim idLabStart As Integer = idLabInicial
        ' An id of zero or below means no laboratory was given, so the scanned one is used.
        If idLabStart <= 0 AndAlso meta IsNot Nothing Then idLabStart = meta.IdLaboratorio

        ' Every value is read from the controls inside this block, before the form and its
        ' controls are disposed.
        Using frm = New Form()
            frm.Text = If(titulo, "").Trim()
            If frm.Text = "" Then
                frm.Text = "Confirmar datos del PDF"
            End If
            frm.FormBorderStyle = FormBorderStyle.FixedDialog
            frm.StartPosition = FormStartPosition.CenterParent
            frm.MinimizeBox = False
            frm.MaximizeBox = False
            frm.Width = 520
            frm.Height = 300
            If owner IsNot Nothing Then frm.Owner = owner

            Dim tbl = New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 2,
                .RowCount = 5,
                .Padding = New Padding(12)
            }
            tbl.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110))
            tbl.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            ' The 44-pixel row holds the detection message, the next three hold the fields, and
            ' the last row takes whatever height is left.
            tbl.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
            tbl.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
            tbl.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
            tbl.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
            tbl.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

            Dim lblInfo = New Label() With {
                .Dock = DockStyle.Fill,
                .Text = TextoDeteccion(meta),
                .ForeColor = Color.DimGray
            }
            tbl.Controls.Add(lblInfo, 0, 0)
            tbl.SetColumnSpan(lblInfo, 2)

            Dim txtCod = New TextBox() With {.Dock = DockStyle.Fill, .Text = codStart}
            Dim dtp = New DateTimePicker() With {
                .Dock = DockStyle.Fill,
                .Format = DateTimePickerFormat.Short,
                .Value = fechaStart
            }
            ' The combo gets its own BindingContext because it is not yet on a form, so bound
            ' items and SelectedValue work before it is parented.
            Dim cmb = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill, .BindingContext = New BindingContext()}
            If funciones IsNot Nothing AndAlso dtLaboratorios IsNot Nothing Then
                ' Without both the helper and the table, the combo stays empty and SelectedValue
                ' stays Nothing.
                funciones.cargar_combobox2(cmb, dtLaboratorios, "cod", "id")
            End If
            If idLabStart > 0 Then
                ' A value that cannot be selected is ignored, so the dialog still opens with no
                ' laboratory chosen.
                Try
                    cmb.SelectedValue = idLabStart
                Catch
                End Try
            End If

            tbl.Controls.Add(New Label() With {.Text = "Nombre informe", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 1)
            tbl.Controls.Add(txtCod, 1, 1)
            tbl.Controls.Add(New Label() With {.Text = "Fecha informe", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 2)
            tbl.Controls.Add(dtp, 1, 2)
            tbl.Controls.Add(New Label() With {.Text = "Laboratorio", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 3)
            tbl.Controls.Add(cmb, 1, 3)

            Dim botones = New FlowLayoutPanel() With {
                .Dock = DockStyle.Bottom,
                .Height = 44,
                .FlowDirection = FlowDirection.RightToLeft,
                .Padding = New Padding(8)
            }
            ' A button with a DialogResult closes the modal form with that result when clicked.
            Dim btnOk = New Button() With {.Text = "Aceptar", .Width = 96, .DialogResult = DialogResult.OK}
            Dim btnCancel = New Button() With {.Text = "Cancelar", .Width = 96, .DialogResult = DialogResult.Cancel}
            botones.Controls.Add(btnOk)
            botones.Controls.Add(btnCancel)

            frm.AcceptButton = btnOk
            frm.CancelButton = btnCancel
            frm.Controls.Add(tbl)
            ' The table is added before the bottom-docked strip so that it fills only the space
            ' above the buttons.
            frm.Controls.Add(botones)

            ' Cancel, Escape or closing the window all give a result other than OK.
            If frm.ShowDialog() <> DialogResult.OK Then
                Return res
            End If

            codStart = txtCod.Text.Trim()
            ' Checks run after the dialog has closed, so a failed check warns and returns not
            ' accepted; the caller must show the dialog again.
            If codStart = "" Then
                MessageBox.Show(frm, "Indique el nombre del informe.", frm.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return res
            End If

            idLabStart = 0
            ' SelectedValue is Nothing when no item is selected, and it can also be DBNull coming
            ' from the table.
            If cmb.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cmb.SelectedValue) Then
                idLabStart = Convert.ToInt32(cmb.SelectedValue, CultureInfo.InvariantCulture)
            End If

            ' When no laboratory is required, the result can be accepted with IdLaboratorio 0.
            If requiereLaboratorio AndAlso idLabStart <= 0 Then
                MessageBox.Show(frm, "Seleccione el laboratorio.", frm.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return res
            End If

            res.Aceptado = True
            res.CodInforme = codStart
            ' Date drops the time of day so that only the calendar date is returned.
            res.FechaInforme = dtp.Value.Date
            res.IdLaboratorio = idLabStart
            Return res
        End Using
    End Function

    ''' <summary>
    ''' The text starts with a header and puts the scan summary on one line, e.g. "Cod: X" &amp;
    ''' vbCrLf &amp; "Lab: Y" becomes "Cod: X · Lab: Y". Without usable data, it asks the user to
    ''' review the fields.
    ''' </summary>
    Private Shared Function TextoDeteccion(meta As PorcentajeEndInformePdfScan.Resultado) As String
        If meta Is Nothing OrElse Not meta.TieneDatos() Then
            Return "Revise o complete los datos del informe antes de subir el PDF."
        End If
        Dim r = meta.ResumenDeteccion()
        If r = "" Then
            Return "Revise o complete los datos del informe antes de subir el PDF."
        End If
        Return "Detectado en el PDF:" & vbCrLf & r.Replace(vbCrLf, " · ")
    End Function

End Class
