' Builds and shows a modal WinForms dialog that records a rejected laboratory report as an
' internal QA entry for a set of selected welds (uniones), then reports the outcome through a
' Resultado object. Mostrar checks the item list, builds the form in code, loads the laboratory
' and rejection-reason lists, and wires three handlers. The PDF button scans a chosen file to
' prefill the code, date and laboratory. The Registrar button validates input and awaits
' RegistrarInformesInternosAsync. FormClosing blocks closing while that call runs. The handlers
' share local state (pdfPath, analisis, enCurso, registrado) and write into the Resultado that
' Mostrar returns once the dialog closes.
Option Explicit On
Option Strict Off

Imports System.Globalization
Imports System.IO
Imports System.Threading.Tasks
Imports System.Windows.Forms

''' <summary>Dialogo registro QA: informe rechazado; no vincula informe cliente ni aparece en WB/dosier.</summary>
Public NotInheritable Class PorcentajeEndDlgInformeInterno
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Outcome of Mostrar. The defaults describe a cancelled call (Cancelado True, nothing
    ''' registered, an empty item list), so only a successful registration overwrites them.
    ''' </summary>
    Public NotInheritable Class Resultado
        Public Property Cancelado As Boolean = True
        Public Property Registrados As Integer
        Public Property CodInformeLab As String = ""
        Public Property IdMotivoRechazo As Integer
        Public Property AvisoProduccion As Boolean = True
        Public Property ItemsRegistrados As List(Of PorcentajeEndMarcajeAcciones.MarcajeItemInforme) = New List(Of PorcentajeEndMarcajeAcciones.MarcajeItemInforme)()
    End Class

    ''' <summary>
    ''' Returns a cancelled Resultado without opening any form when items is Nothing or empty;
    ''' otherwise it blocks until the modal dialog closes. Cancelado becomes False only after the
    ''' registration call reports no error message and at least one registered weld.
    ''' </summary>
    Public Shared Function Mostrar(owner As Form, idAsunto As Integer, authId As String, idCliente As Integer,
                                   funciones As Funciones,
                                   items As IList(Of PorcentajeEndMarcajeAcciones.MarcajeItemInforme)) As Resultado
        Dim res As New Resultado()
        If items Is Nothing OrElse items.Count = 0 Then
            MessageBox.Show(owner, "No hay uniones seleccionadas.", "Registro QA interno",
                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return res
        End If

        ' The first item's IdEnd is the reference passed to the PDF analysis; the other items do
        ' not affect the scan.
        Dim idEndRef As Integer = items(0).IdEnd
        Dim pdfPath As String = ""
        ' Captured by the PDF handler; choosing another PDF replaces both the path and this
        ' analysis.
        Dim analisis As PorcentajeEndInformePdfScan.Resultado = Nothing
        ' enCurso is True while the registration call is pending, and registrado turns True just
        ' before the dialog closes on success; the FormClosing handler reads both.
        Dim registrado As Boolean = False
        Dim enCurso As Boolean = False

        Using dlg As New Form()
            dlg.Text = "Registro QA interno — informe rechazado"
            dlg.FormBorderStyle = FormBorderStyle.FixedDialog
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.MinimizeBox = False
            dlg.MaximizeBox = False
            dlg.Width = 560
            dlg.Height = 480
            If owner IsNot Nothing Then dlg.Owner = owner

            Dim tabla As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 9, .Padding = New Padding(12)}
            tabla.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 130))
            tabla.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            ' Row 6 is 72 px high to hold the multiline observations box; every other row is 34
            ' px.
            For i As Integer = 0 To 8
                tabla.RowStyles.Add(New RowStyle(SizeType.Absolute, If(i = 6, 72, 34)))
            Next

            Dim lblInfo As New Label() With {
                .Dock = DockStyle.Fill,
                .Text = items.Count.ToString(CultureInfo.InvariantCulture) & " unión(es). No se vincula a informe cliente ni aparece en WB/dosier.",
                .ForeColor = Color.DimGray
            }
            tabla.Controls.Add(lblInfo, 0, 0)
            tabla.SetColumnSpan(lblInfo, 2)

            Dim btnPdf As New Button() With {.Text = "Seleccionar PDF…", .Width = 140, .Height = 28}
            Dim lblPdf As New Label() With {.Text = "(opcional)", .AutoSize = True, .ForeColor = Color.DimGray}
            Dim pdfPanel As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight}
            pdfPanel.Controls.Add(btnPdf)
            pdfPanel.Controls.Add(lblPdf)
            tabla.Controls.Add(New Label() With {.Text = "PDF laboratorio", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 1)
            tabla.Controls.Add(pdfPanel, 1, 1)

            Dim txtCodInformeLab As New TextBox() With {.Dock = DockStyle.Fill, .Text = ""}
            Dim pickFechaInforme As New DateTimePicker() With {
                .Value = Date.Today,
                .Format = DateTimePickerFormat.Short,
                .Dock = DockStyle.Fill
            }
            ' The Registrar handler later reads this combo's SelectedValue as a laboratory id, and
            ' the PDF handler assigns one to it.
            Dim dtLabs As DataTable = PorcentajeEndAsuntoConsultas.CargarLaboratoriosEnd()
            Dim cbLab As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
            funciones.cargar_combobox2(cbLab, dtLabs, "cod", "id")

            Dim dtMot As DataTable = PorcentajeEndMarcajeAcciones.CargarMotivosRechazoQa(idAsunto)
            Dim cbMotivoRechazo As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
            ' Index 0 is a placeholder; each real entry is shown as "(id) cod" so the Registrar
            ' handler can parse the id back out of the text.
            cbMotivoRechazo.Items.Add("(seleccionar motivo)")
            If dtMot IsNot Nothing Then
                For Each row As DataRow In dtMot.Rows
                    cbMotivoRechazo.Items.Add("(" & Convert.ToString(row("id"), CultureInfo.InvariantCulture) & ") " &
                        Convert.ToString(row("cod"), CultureInfo.InvariantCulture))
                Next
            End If
            ' Starting on the placeholder forces the user to pick a reason before registration can
            ' proceed.
            cbMotivoRechazo.SelectedIndex = 0

            Dim txtObs As New TextBox() With {.Dock = DockStyle.Fill, .Multiline = True, .ScrollBars = ScrollBars.Vertical}
            Dim chkAvisoProd As New CheckBox() With {
                .Text = "Avisar a producción (columna aviso prod.)",
                .Checked = True,
                .AutoSize = True
            }

            tabla.Controls.Add(New Label() With {.Text = "Cód. informe lab.", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 2)
            tabla.Controls.Add(txtCodInformeLab, 1, 2)
            tabla.Controls.Add(New Label() With {.Text = "Fecha informe", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 3)
            tabla.Controls.Add(pickFechaInforme, 1, 3)
            tabla.Controls.Add(New Label() With {.Text = "Laboratorio", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 4)
            tabla.Controls.Add(cbLab, 1, 4)
            tabla.Controls.Add(New Label() With {.Text = "Motivo rechazo", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 5)
            tabla.Controls.Add(cbMotivoRechazo, 1, 5)
            tabla.Controls.Add(New Label() With {.Text = "Observaciones", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.TopLeft}, 0, 6)
            tabla.Controls.Add(txtObs, 1, 6)
            tabla.Controls.Add(chkAvisoProd, 1, 7)
            tabla.SetColumnSpan(chkAvisoProd, 1)

            AddHandler btnPdf.Click,
                Sub(s2, e2)
                    ' An empty path means the picker was cancelled, which leaves the previous PDF
                    ' and any prefilled values as they were.
                    Dim ruta As String = PorcentajeEndInformePdfScan.SeleccionarRutaPdf(dlg)
                    If ruta <> "" Then
                        pdfPath = ruta
                        lblPdf.Text = Path.GetFileName(ruta)
                        lblPdf.ForeColor = Color.Black
                        ' Only fields the scan actually found are prefilled, and the user can
                        ' still edit them before registering.
                        analisis = PorcentajeEndInformePdfScan.Analizar(ruta, funciones, idAsunto, idEndRef)
                        If analisis IsNot Nothing AndAlso analisis.TieneDatos() Then
                            If Not String.IsNullOrWhiteSpace(analisis.CodInforme) Then
                                txtCodInformeLab.Text = analisis.CodInforme.Trim()
                            End If
                            If analisis.FechaInforme.HasValue Then
                                pickFechaInforme.Value = analisis.FechaInforme.Value
                            End If
                            If analisis.IdLaboratorio > 0 Then
                                Try
                                    ' Any exception from this assignment is ignored, leaving the
                                    ' current laboratory selection unchanged.
                                    cbLab.SelectedValue = analisis.IdLaboratorio
                                Catch
                                End Try
                            End If
                        End If
                    End If
                End Sub

            Dim flowBotones As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 44, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(8)}
            Dim btnOk As New Button() With {.Text = "Registrar", .Width = 100}
            Dim btnCancelar As New Button() With {.Text = "Cancelar", .Width = 100, .DialogResult = DialogResult.Cancel}
            flowBotones.Controls.Add(btnOk)
            flowBotones.Controls.Add(btnCancelar)
            ' Enter triggers Registrar and Esc triggers Cancelar; the cancel button's DialogResult
            ' closes the modal dialog without running any handler of this code.
            dlg.AcceptButton = btnOk
            dlg.CancelButton = btnCancelar

            AddHandler btnOk.Click,
                Async Sub(s2, ev)
                    Dim codLab As String = txtCodInformeLab.Text.Trim()
                    If codLab = "" Then
                        MessageBox.Show(dlg, "Indique el código del informe de laboratorio.", dlg.Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Return
                    End If

                    Dim idMotivoRechazo As Integer = 0
                    If cbMotivoRechazo.SelectedIndex > 0 Then
                        Dim txtMot As String = cbMotivoRechazo.SelectedItem.ToString()
                        ' Worked example: "(12) POROS" gives iIni 0 and iFin 3, so Substring(1, 2)
                        ' yields "12". A failed parse leaves idMotivoRechazo at 0, which the next
                        ' check rejects.
                        Dim iIni As Integer = txtMot.IndexOf("("c)
                        Dim iFin As Integer = txtMot.IndexOf(")"c)
                        If iIni >= 0 AndAlso iFin > iIni Then
                            Integer.TryParse(txtMot.Substring(iIni + 1, iFin - iIni - 1), idMotivoRechazo)
                        End If
                    End If
                    If idMotivoRechazo <= 0 Then
                        MessageBox.Show(dlg, "Seleccione el motivo de rechazo QA.", dlg.Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Return
                    End If

                    Dim idLaboratorio As Integer = 0
                    ' With no selection or a DBNull value, idLaboratorio stays 0 and is sent as
                    ' such.
                    If cbLab.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cbLab.SelectedValue) Then
                        idLaboratorio = Convert.ToInt32(cbLab.SelectedValue, CultureInfo.InvariantCulture)
                    End If

                    ' Disabling the buttons and setting enCurso prevents a second submission and,
                    ' through FormClosing, stops the dialog from closing while the await is
                    ' pending.
                    btnOk.Enabled = False
                    btnCancelar.Enabled = False
                    btnPdf.Enabled = False
                    enCurso = True
                    Dim prevCursor As Cursor = dlg.Cursor
                    dlg.Cursor = Cursors.WaitCursor
                    Try
                        ' ConfigureAwait(True) resumes on the UI thread, which the later control
                        ' and MessageBox calls need. pdfPath is still empty when no PDF was
                        ' chosen, and only the date part of the picker value is sent.
                        Dim okResult = Await PorcentajeEndMarcajeAcciones.RegistrarInformesInternosAsync(funciones, authId, idAsunto, idCliente, items, codLab,
                            pickFechaInforme.Value.Date, idLaboratorio, idMotivoRechazo, txtObs.Text.Trim(), chkAvisoProd.Checked, pdfPath).ConfigureAwait(True)
                        ' Item2 is an error text and Item1 the count of registered welds. A
                        ' non-blank error takes precedence over any count, and a zero count is
                        ' reported as nothing registered; both cases keep the dialog open for
                        ' another attempt.
                        Dim msgErr As String = okResult.Item2
                        Dim n As Integer = okResult.Item1
                        If Not String.IsNullOrWhiteSpace(msgErr) Then
                            MessageBox.Show(dlg, msgErr, dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            Return
                        End If
                        If n <= 0 Then
                            MessageBox.Show(dlg, "No se registró ninguna unión.", dlg.Text,
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Return
                        End If
                        res.Cancelado = False
                        res.Registrados = n
                        res.CodInformeLab = codLab
                        res.IdMotivoRechazo = idMotivoRechazo
                        res.AvisoProduccion = chkAvisoProd.Checked
                        ' ToList stores a new list holding the same items that were passed in.
                        res.ItemsRegistrados = items.ToList()
                        ' registrado must be set before Close because enCurso is still True here;
                        ' without it, FormClosing would cancel this close.
                        registrado = True
                        dlg.DialogResult = DialogResult.OK
                        dlg.Close()
                    Finally
                        ' Runs on every path, including the early returns, so the form is usable
                        ' again after a failed attempt.
                        enCurso = False
                        dlg.Cursor = prevCursor
                        btnOk.Enabled = True
                        btnCancelar.Enabled = True
                        btnPdf.Enabled = True
                    End Try
                End Sub

            ' The dialog stays open while a registration is still running.
            AddHandler dlg.FormClosing,
                Sub(s2, e2)
                    If enCurso AndAlso Not registrado Then e2.Cancel = True
                End Sub

            ' The Fill table is added before the Bottom button strip because docking is laid out
            ' from the last control added, so the strip claims the bottom edge and the table fills
            ' the rest.
            dlg.Controls.Add(tabla)
            dlg.Controls.Add(flowBotones)
            If dlg.ShowDialog(owner) = DialogResult.OK AndAlso registrado Then
            End If
        End Using

        ' res holds its default cancelled values unless the Registrar handler filled it before the
        ' dialog closed.
        Return res
    End Function
End Class
