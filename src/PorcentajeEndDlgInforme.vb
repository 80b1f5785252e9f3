' Runs a two-step modal dialog that links a batch of END test items to a report and records an
' accepted or rejected result for them. On the data step the user picks an existing report from a
' filterable combo, or enters a name, date and laboratory for a new one. On the results step the
' user picks ACEPTADO or RECHAZADO; a rejection also needs per-sector marks and a motive.
' MostrarFlujoCompleto builds every control inline and keeps all state in local variables that its
' lambdas capture, so every handler shares the resolved report id, the chosen PDF and the result
' mode. Nothing is linked or saved until Cerrar is pressed on the results step, which runs the
' save sequence and fills the Resultado returned to the caller.
Imports System.IO
''' <summary>
''' Entrada del modal unico "Informe END - resultados".
''' - Bloque superior: datos del informe (crear nuevo o elegir existente con filtro).
''' - Bloque inferior: ACEPTADO o RECHAZADO (sectores si procede).
''' </summary>
Public NotInheritable Class PorcentajeEndDlgInforme

    ''' <summary>
    ''' These are the values ultimoModo takes. ResaltarBotonesResultado compares against the
    ''' literals 1 and 2, so these numbers must stay in step with it.
    ''' </summary>
    Private Const ModoSinResultado As Integer = 0
    Private Const ModoAceptado As Integer = 1
    Private Const ModoRechazado As Integer = 2

    ''' <summary>
    ''' This is the outcome handed back to the caller. Cancelado starts True, and only
    ''' ejecutarCerrar sets it to False, together with OperacionCompletada, so every other way out
    ''' of the dialog reports a cancel.
    ''' </summary>
    Public NotInheritable Class Resultado
        Public Property Cancelado As Boolean = True
        ''' <summary>True cuando el informe y los vínculos ya se grabaron en BD.</summary>
        Public Property OperacionCompletada As Boolean
        Public Property IdInforme As Integer
        ''' <summary>
        ''' Starts empty. It is filled when a report is created here, and again after linking from
        ''' the database, falling back to the dialog's own code.
        ''' </summary>
        Public Property CodInforme As String = ""
        Public Property ResultadosAplicados As Integer
        Public Property Vinculados As Integer
        Public Property Aceptado As Boolean = True
        ''' <summary>
        ''' Set True as soon as a report is created in this dialog, even if a later save step fails,
        ''' so a caller can tell that the report list has changed.
        ''' </summary>
        Public Property CatalogoActualizado As Boolean
        ''' <summary>
        ''' Both lists start empty so a caller can iterate them on the cancel path without a Nothing
        ''' check. ejecutarCerrar replaces them with the items synced to their required records and
        ''' with the undo rows.
        ''' </summary>
        Public Property ItemsVinculados As List(Of PorcentajeEndMarcajeAcciones.MarcajeItemInforme) = New List(Of PorcentajeEndMarcajeAcciones.MarcajeItemInforme)
        Public Property FilasUndo As List(Of PorcentajeEndMarcajeUndo.FilaInforme) = New List(Of PorcentajeEndMarcajeUndo.FilaInforme)
    End Class

    ''' <summary>
    ''' Requires items to hold at least one entry. items(0) supplies the END id used for sector
    ''' lookups, PDF analysis and upload logging, and its union is the only one whose sectors a
    ''' rejection records. An idInformePreseleccionado above zero preselects that report in the
    ''' combo. The call blocks in ShowDialog and returns r once the form closes.
    ''' </summary>
    Public Shared Function MostrarFlujoCompleto(owner As Form, idAsunto As Integer, authId As String,
                                                idCliente As Integer,
                                                funciones As Funciones,
                                                items As IList(Of PorcentajeEndMarcajeAcciones.MarcajeItemInforme),
                                                idInformePreseleccionado As Integer) As PorcentajeEndDlgInforme.Resultado
        ' An empty or missing batch returns a fresh Resultado, whose defaults mean cancelled,
        ' without opening the dialog.
        If items Is Nothing OrElse items.Count = 0 Then
            MessageBox.Show(owner, "No hay ensayos seleccionados.", "Informe END", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Dim rVacio = New PorcentajeEndDlgInforme.Resultado()
            Return rVacio
        End If

        ' This table is loaded once for the first fill of the report combo; recargarLista queries
        ' again after a report is created.
        Dim dtInf = PorcentajeEndMarcajeAcciones.CargarInformesAsunto(idAsunto)
        Dim idEnd As Integer = items(0).IdEnd
        Dim repItem As PorcentajeEndMarcajeAcciones.MarcajeItemInforme = items(0)
        Dim r = New PorcentajeEndDlgInforme.Resultado()

        ' The Using block disposes the form and its controls after ShowDialog returns; only r, a
        ' plain object, outlives it.
        Using dlg As Form = New Form()
            dlg.Text = "Informe END - resultados"
            dlg.FormBorderStyle = FormBorderStyle.FixedDialog
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.MinimizeBox = False
            dlg.MaximizeBox = False
            dlg.Width = 580
            dlg.Height = 540
            ' The owner is set only when one was passed in; together with CenterParent this
            ' centres the dialog over that form.
            If owner Is Nothing = False Then dlg.Owner = owner

            ' Row 0 takes the remaining height and holds whichever step panel is visible. Row 1
            ' (40 px) holds the PDF bar and row 2 (44 px) holds the Continuar and Cerrar buttons.
            Dim raiz As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .Padding = New Padding(10)}
            raiz.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            raiz.RowStyles.Add(New RowStyle(SizeType.Absolute, 40))
            raiz.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))

            Dim panelDatos As New Panel() With {.Dock = DockStyle.Fill}
            ' Starts hidden because the dialog opens on the data step; btContinuar swaps the
            ' Visible flags of the two panels.
            Dim panelResultado As Panel = New Panel() With {.Dock = DockStyle.Fill, .Visible = False}

            ' --- Bloque 1: fila de modo + datos ---
            Dim frmDatos As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 7}
            frmDatos.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110))
            frmDatos.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            ' Creates seven fixed 32 px rows: the two radio buttons, Informe, Nombre, Fecha
            ' informe, Laboratorio and the batch-count label, placed at rows 0 to 6 below.
            For fi As Integer = 0 To 6
                frmDatos.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
            Next

            Dim rbUsarExistente As New RadioButton() With {.Text = "Usar informe existente", .Checked = True, .AutoSize = True, .Dock = DockStyle.Fill}
            Dim rbCrearNuevo As New RadioButton() With {.Text = "Crear informe nuevo", .AutoSize = True, .Dock = DockStyle.Fill}
            ' Both radio buttons sit in the same container, so checking one unchecks the other and
            ' both raise CheckedChanged.
            frmDatos.Controls.Add(rbUsarExistente, 0, 0) : frmDatos.SetColumnSpan(rbUsarExistente, 2)
            frmDatos.Controls.Add(rbCrearNuevo, 0, 1) : frmDatos.SetColumnSpan(rbCrearNuevo, 2)

            ' listaInformes is the one list shared by the combo helpers, the TextChanged filter
            ' and recargarLista. bloqInfEnGen is raised around text changes made by code; because
            ' the lambdas capture the variable itself, Filtrar receives whatever value it holds at
            ' that moment.
            Dim listaInformes As New List(Of String)
            Dim bloqInfEnGen As Boolean = False
            PorcentajeEndComboBusqueda.AnadirFilasTabla(dtInf, listaInformes)
            Dim cmbInforme As New ComboBox() With {.Dock = DockStyle.Fill}
            PorcentajeEndComboBusqueda.ConfigurarEditable(cmbInforme, 0)
            PorcentajeEndComboBusqueda.Restablecer(cmbInforme, listaInformes, "(seleccionar informe)", bloqInfEnGen)
            PorcentajeEndComboBusqueda.AjustarAnchoDesplegable(cmbInforme, listaInformes, "(seleccionar informe)")
            ' A positive preselected id is looked up in the list. Otherwise the combo shows the
            ' placeholder and its first item, and bloqInfEnGen stays True only for that
            ' assignment; the Finally resets it even if the assignment throws.
            If idInformePreseleccionado > 0 Then
                PorcentajeEndComboBusqueda.SeleccionarPorId(cmbInforme, listaInformes, "(seleccionar informe)", idInformePreseleccionado, funciones, bloqInfEnGen)
            Else
                bloqInfEnGen = True
                Try
                    cmbInforme.Text = "(seleccionar informe)"
                    If cmbInforme.Items.Count > 0 Then cmbInforme.SelectedIndex = 0
                Finally
                    bloqInfEnGen = False
                End Try
            End If
            ' Every text change, whether typed or set by code, runs the filter over listaInformes
            ' using the placeholder text.
            AddHandler cmbInforme.TextChanged, Sub(s As Object, ev As System.EventArgs)
                                                   PorcentajeEndComboBusqueda.Filtrar(cmbInforme, listaInformes, "(seleccionar informe)", bloqInfEnGen)
                                               End Sub
            Dim filaInforme As Integer = 2
            frmDatos.Controls.Add(New Label() With {.Text = "Informe", .Dock = DockStyle.Fill, .TextAlign = System.Drawing.ContentAlignment.MiddleLeft}, 0, filaInforme)
            frmDatos.Controls.Add(cmbInforme, 1, filaInforme)

            ' The default name is "INF-" followed by today's date as eight digits (year, month,
            ' day). The invariant culture keeps this format the same under any regional settings.
            Dim txtNombreInf As New TextBox() With {.Dock = DockStyle.Fill, .Text = "INF-" & DateTime.Today.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)}
            Dim dtpFechaInf As New DateTimePicker() With {.Value = DateTime.Today, .Format = DateTimePickerFormat.Short, .Dock = DockStyle.Fill}
            frmDatos.Controls.Add(New Label() With {.Text = "Nombre", .Dock = DockStyle.Fill, .TextAlign = System.Drawing.ContentAlignment.MiddleLeft}, 0, 3)
            frmDatos.Controls.Add(txtNombreInf, 1, 3)
            frmDatos.Controls.Add(New Label() With {.Text = "Fecha informe", .Dock = DockStyle.Fill, .TextAlign = System.Drawing.ContentAlignment.MiddleLeft}, 0, 4)
            frmDatos.Controls.Add(dtpFechaInf, 1, 4)

            ' dtLabs is passed again as the laboratory list of the PDF confirmation dialog, so
            ' both pickers show the same rows.
            Dim dtLabs As DataTable = PorcentajeEndAsuntoConsultas.CargarLaboratoriosEnd()
            Dim cboLab As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
            ' The lab combo displays "cod" and carries "id" as SelectedValue.
            ' asegurarInformeFuncion and btContinuar convert that value to Int32 and require it to
            ' be positive.
            funciones.cargar_combobox2(cboLab, dtLabs, "cod", "id")
            frmDatos.Controls.Add(New Label() With {.Text = "Laboratorio", .Dock = DockStyle.Fill, .TextAlign = System.Drawing.ContentAlignment.MiddleLeft}, 0, 5)
            frmDatos.Controls.Add(cboLab, 1, 5)
            ' For example, a batch of 3 items shows "3 ensayo(s) en remesa pendiente de informe."
            Dim lblInfoRef As New Label() With {
                .Dock = DockStyle.Fill,
                .Text = items.Count.ToString(System.Globalization.CultureInfo.InvariantCulture) & " ensayo(s) en remesa pendiente de informe.",
                .ForeColor = System.Drawing.Color.DimGray}
            frmDatos.Controls.Add(lblInfoRef, 0, 6)
            frmDatos.SetColumnSpan(lblInfoRef, 2)
            panelDatos.Controls.Add(frmDatos)

            ' --- Bloque 2: PDF + resultado ---
            Dim fila2 As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .Height = 36, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False, .Padding = New Padding(0, 0, 0, 4)}
            Dim btnSubir As New Button() With {.Text = "Seleccionar PDF…", .Width = 130, .Height = 28, .Margin = New Padding(0, 2, 6, 0)}
            Dim btnVerPdf As New Button() With {.Text = "Ver PDF", .Width = 82, .Height = 28, .Margin = New Padding(0, 2, 6, 0)}
            ' btnVerPdf passes this flag to VerDocumentoEndInforme.
            Dim chkHistPdf As New CheckBox() With {.Text = "Hist. PDF", .AutoSize = True, .Margin = New Padding(0, 8, 0, 0)}
            ' Shows the chosen file name once the user has confirmed a PDF.
            Dim lblFichero As New Label() With {.AutoSize = True, .Margin = New Padding(8, 8, 0, 0), .ForeColor = System.Drawing.Color.DimGray, .Text = ""}
            fila2.Controls.Add(btnSubir)
            fila2.Controls.Add(btnVerPdf)
            fila2.Controls.Add(chkHistPdf)
            fila2.Controls.Add(lblFichero)

            Dim gbResultado As New GroupBox() With {.Text = "Resultados del informe", .Dock = DockStyle.Fill, .Padding = New Padding(8)}
            Dim flujoBotones As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight}
            Dim btAceptado As New Button() With {.Text = "ACEPTADO", .Width = 120, .Height = 32}
            Dim btRechazado As New Button() With {.Text = "RECHAZADO", .Width = 120, .Height = 32}
            flujoBotones.Controls.Add(btAceptado)
            flujoBotones.Controls.Add(btRechazado)

            ' Stays hidden until RECHAZADO is clicked; ACEPTADO and every step change hide it
            ' again.
            Dim panelMotivoRechazo As New TableLayoutPanel() With {.Dock = DockStyle.Top, .Height = 32, .Visible = False, .ColumnCount = 2, .RowCount = 1, .Padding = New Padding(0, 4, 0, 0)}
            panelMotivoRechazo.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
            panelMotivoRechazo.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            panelMotivoRechazo.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            Dim cmbMotivoRechazo As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill, .Margin = New Padding(0, 2, 0, 0)}
            Dim dtMot As DataTable = PorcentajeEndMarcajeAcciones.CargarMotivosRechazo(idAsunto, False, True)
            ' Index 0 is the placeholder. SelectedIndex returns to it here and each time
            ' aplicarVisaoResultado runs. ejecutarCerrar accepts only an entry from which
            ' funciones.id_dato yields a positive integer.
            cmbMotivoRechazo.Items.Add("(seleccionar motivo)")
            If dtMot Is Nothing = False Then
                For Each rw As DataRow In dtMot.Rows
                    ' Each motive becomes "(id) cod"; for example, a row with id 7 and cod "X"
                    ' gives "(7) X". ejecutarCerrar passes this text to funciones.id_dato to get
                    ' the id, so the format must stay in step with that call.
                    cmbMotivoRechazo.Items.Add("(" & Convert.ToInt32(rw("id"), System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture) & ") " & Convert.ToString(rw("cod"), System.Globalization.CultureInfo.InvariantCulture))
                Next
            End If
            cmbMotivoRechazo.SelectedIndex = 0
            panelMotivoRechazo.Controls.Add(New Label() With {.Text = "Motivo rechazo:", .AutoSize = True, .Anchor = AnchorStyles.Left, .TextAlign = System.Drawing.ContentAlignment.MiddleLeft, .Margin = New Padding(0, 6, 8, 0)}, 0, 0)
            panelMotivoRechazo.Controls.Add(cmbMotivoRechazo, 1, 0)

            ' Row 0 holds the result buttons, row 1 the motive panel and row 2 the scrollable
            ' sector area, which aplicarModoResultado and mostrarSectoresRechazo refill.
            Dim gbLayout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3}
            gbLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
            gbLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 40))
            gbLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            gbLayout.Controls.Add(flujoBotones, 0, 0)
            gbLayout.Controls.Add(panelMotivoRechazo, 0, 1)
            Dim panelSectores As New Panel() With {.Dock = DockStyle.Fill, .AutoScroll = True}
            gbLayout.Controls.Add(panelSectores, 0, 2)
            gbResultado.Controls.Add(gbLayout)
            panelResultado.Controls.Add(gbResultado)

            ' The right-to-left flow puts the first control added, btCerrar, at the right edge,
            ' with Continuar to its left.
            Dim flujoBotonesAbajo As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft}
            Dim btContinuar As New Button() With {.Text = "Continuar", .Width = 100}
            Dim btCerrar As New Button() With {.Text = "Cerrar", .Width = 90}
            flujoBotonesAbajo.Controls.Add(btCerrar)
            flujoBotonesAbajo.Controls.Add(btContinuar)

            ' Both step panels are placed in cell 0,0, and only one of them is Visible at a time.
            raiz.Controls.Add(panelDatos, 0, 0)
            raiz.Controls.Add(panelResultado, 0, 0)
            raiz.Controls.Add(fila2, 0, 1)
            raiz.Controls.Add(flujoBotonesAbajo, 0, 2)
            dlg.Controls.Add(raiz)

            ' These locals are the state shared by all the handlers below. An idInformeDialog of 0
            ' or less means no report is resolved yet. A pdfIdDocSubida of 0 means the chosen PDF
            ' has not been uploaded. ultimoModo holds one of the Modo constants. enPasoResultado
            ' tells btCerrar whether to cancel or to save.
            Dim idInformeDialog As Integer = 0
            Dim codInformeDialog As String = ""
            Dim pdfDialog As PorcentajeEndInformePdfScan.Resultado = Nothing
            Dim pdfRutaSeleccionada As String = ""
            Dim pdfTextoDialog As String = ""
            Dim pdfConfirmadoDialog As PorcentajeEndDlgConfirmarPdf.ResultadoConfirmacion = Nothing
            Dim pdfIdDocSubida As Integer = 0
            Dim ultimoModo As Integer = ModoSinResultado
            ' Marks survive switching between ACEPTADO and RECHAZADO; only aplicarVisaoResultado
            ' clears them, on a step change.
            Dim sectoresDialog As New Dictionary(Of Integer, Integer) ' sector -> 1 aceptada / 2 rf / 0 n/a
            Dim enPasoResultado As Boolean = False

            ' The combo is usable only in existing-report mode. Name, date and laboratory are
            ' editable only in new-report mode and only while no report id is resolved, so these
            ' fields lock once a report is created here.
            Dim aplicarModoDatos As Action =
                Sub()
                    Dim crearNuevo As Boolean = rbCrearNuevo.Checked
                    cmbInforme.Enabled = Not crearNuevo
                    txtNombreInf.Enabled = crearNuevo AndAlso idInformeDialog <= 0
                    dtpFechaInf.Enabled = crearNuevo AndAlso idInformeDialog <= 0
                    cboLab.Enabled = crearNuevo AndAlso idInformeDialog <= 0
                End Sub
            ' Rebuilds listaInformes from a fresh query. It then reselects idInformeDialog if one
            ' is set; otherwise it shows the placeholder under the same bloqInfEnGen guard as the
            ' first fill.
            Dim recargarLista As Action =
                Sub()
                    PorcentajeEndComboBusqueda.AnadirFilasTabla(PorcentajeEndMarcajeAcciones.CargarInformesAsunto(idAsunto), listaInformes)
                    PorcentajeEndComboBusqueda.Restablecer(cmbInforme, listaInformes, "(seleccionar informe)", bloqInfEnGen)
                    PorcentajeEndComboBusqueda.AjustarAnchoDesplegable(cmbInforme, listaInformes, "(seleccionar informe)")
                    If idInformeDialog > 0 Then
                        PorcentajeEndComboBusqueda.SeleccionarPorId(cmbInforme, listaInformes, "(seleccionar informe)", idInformeDialog, funciones, bloqInfEnGen)
                    Else
                        bloqInfEnGen = True
                        Try
                            cmbInforme.Text = "(seleccionar informe)"
                            If cmbInforme.Items.Count > 0 Then cmbInforme.SelectedIndex = 0
                        Finally
                            bloqInfEnGen = False
                        End Try
                    End If
                End Sub
            AddHandler rbUsarExistente.CheckedChanged, Sub(s As Object, ev As System.EventArgs)
                                                           aplicarModoDatos()
                                                       End Sub
            AddHandler rbCrearNuevo.CheckedChanged, Sub(s As Object, ev As System.EventArgs)
                                                        aplicarModoDatos()
                                                    End Sub
            ' Sets the initial enabled state, because the CheckedChanged handlers fire only on
            ' later changes.
            aplicarModoDatos()
            ' Replaces the sector area with the hint text. It runs on ACEPTADO and on every step
            ' change, so any sector grid from an earlier rejection is removed. For batches of more
            ' than one item, the hint names the union of items(0), the only union whose sectors a
            ' rejection records.
            Dim aplicarModoResultado As Action =
                Sub()
                    panelSectores.Controls.Clear()
                    Dim aviso As String = "Pulse ACEPTADO o RECHAZADO. Puede cambiar la opcion antes de cerrar." & vbCrLf &
                                          "Los datos se graban solo al pulsar Cerrar."
                    If items.Count > 1 Then
                        aviso &= vbCrLf & "RECHAZADO por sectores: solo la primera union del lote (" & repItem.IdUnion.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")."
                    End If
                    panelSectores.Controls.Add(New Label() With {
                        .Dock = DockStyle.Top,
                        .AutoSize = True,
                        .Padding = New Padding(4),
                        .ForeColor = System.Drawing.Color.DimGray,
                        .Text = aviso})
                End Sub
            ' Resets the results step to no choice: mode, sector marks, motive and button tints
            ' all go back to their defaults. Both step transitions call it, so going back to the
            ' data step and forward again discards the earlier ACEPTADO or RECHAZADO choice.
            Dim aplicarVisaoResultado As Action =
                Sub()
                    ultimoModo = ModoSinResultado
                    sectoresDialog.Clear()
                    panelMotivoRechazo.Visible = False
                    cmbMotivoRechazo.SelectedIndex = 0
                    PorcentajeEndDlgInforme.ResaltarBotonesResultado(btAceptado, btRechazado, ModoSinResultado)
                    aplicarModoResultado.Invoke()
                End Sub
            ' Builds one row per Rx sector of the union of items(0), each with A, RF and NA
            ' buttons that write 1, 2 or 0 into sectoresDialog. When there are no sectors, a
            ' message appears instead, and its wording depends on whether the END uses Rx sectors.
            ' In that case no sector can be marked, so ejecutarCerrar refuses a rejection.
            Dim mostrarSectoresRechazo As Action =
                Sub()
                    panelSectores.Controls.Clear()
                    Dim idUnionSector As Integer = repItem.IdUnion
                    Dim sectores = PorcentajeEndMarcajeAcciones.ListarSectoresRxParaInformeMarcaje(funciones, idUnionSector, idEnd)
                    If sectores Is Nothing OrElse sectores.Count = 0 Then
                        Dim msgSector As String = "Este END no usa sectores Rx. Use ACEPTADO para resultado global."
                        If PorcentajeEndMarcajeAcciones.EsEndConSectoresRxMarcaje(funciones, idEnd) Then
                            msgSector = "No se encontraron sectores Rx para la unión " & idUnionSector.ToString(System.Globalization.CultureInfo.InvariantCulture) & " (revise diámetro/placas de la unión)."
                        End If
                        panelSectores.Controls.Add(New Label() With {.Dock = DockStyle.Top, .AutoSize = True, .Text = msgSector, .Padding = New Padding(4)})
                        Return
                    End If
                    ' Uses five equal 20% columns: the sector name spans the first two, and the
                    ' three buttons take one column each.
                    Dim tlp As New TableLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 5}
                    For i As Integer = 0 To 4
                        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 20))
                    Next
                    Dim filaSec As Integer = 0
                    For Each sect In sectores
                        ' Rows are read by column name, so each sector entry must provide a
                        ' "sector" value convertible to Int32 and a "nombre".
                        Dim sector As Integer = Convert.ToInt32(sect("sector"), System.Globalization.CultureInfo.InvariantCulture)
                        Dim nombreSector As String = Convert.ToString(sect("nombre"), System.Globalization.CultureInfo.InvariantCulture)
                        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
                        Dim lbl As New Label() With {.Text = nombreSector, .Dock = DockStyle.Fill, .TextAlign = System.Drawing.ContentAlignment.MiddleLeft}
                        Dim btA As New Button() With {.Text = "A", .Dock = DockStyle.Fill}
                        Dim btRF As New Button() With {.Text = "RF", .Dock = DockStyle.Fill}
                        Dim btN As New Button() With {.Text = "NA", .Dock = DockStyle.Fill}
                        tlp.Controls.Add(lbl, 0, filaSec) : tlp.SetColumnSpan(lbl, 2)
                        tlp.Controls.Add(btA, 2, filaSec) : tlp.Controls.Add(btRF, 3, filaSec) : tlp.Controls.Add(btN, 4, filaSec)
                        ' -1 stands for "no mark yet", because 0 already means NA. A mark left
                        ' from an earlier RECHAZADO click on this step is shown again.
                        Dim cur As Integer = -1
                        If sectoresDialog.ContainsKey(sector) Then cur = sectoresDialog(sector)
                        PorcentajeEndDlgInforme.ResaltarBotonesSector(btA, btRF, btN, cur)
                        ' All three handlers of this row capture this copy, so each button writes
                        ' its own sector's key.
                        Dim sectorCapt As Integer = sector
                        AddHandler btA.Click, Sub(ss As Object, eev As System.EventArgs)
                                                  sectoresDialog(sectorCapt) = 1 : PorcentajeEndDlgInforme.ResaltarBotonesSector(btA, btRF, btN, 1)
                                              End Sub
                        AddHandler btRF.Click, Sub(ss As Object, eev As System.EventArgs)
                                                   sectoresDialog(sectorCapt) = 2 : PorcentajeEndDlgInforme.ResaltarBotonesSector(btA, btRF, btN, 2)
                                               End Sub
                        AddHandler btN.Click, Sub(ss As Object, eev As System.EventArgs)
                                                  sectoresDialog(sectorCapt) = 0 : PorcentajeEndDlgInforme.ResaltarBotonesSector(btA, btRF, btN, 0)
                                              End Sub
                        filaSec += 1
                    Next
                    panelSectores.Controls.Add(tlp)
                End Sub
            ' Resolves idInformeDialog, creating the report when needed, and returns (Ok,
            ' Mensaje), where Mensaje is the text to show on failure. Once an id is set it returns
            ' at once, so repeated calls never create a second report.
            Dim asegurarInformeFuncion As Func(Of (Ok As Boolean, Mensaje As String)) =
                Function() As (Ok As Boolean, Mensaje As String)
                    If idInformeDialog > 0 Then
                        Return (True, "")
                    End If
                    codInformeDialog = ""
                    ' In existing mode, the id comes from the combo text, and the trimmed text
                    ' also becomes the report code.
                    If rbUsarExistente.Checked Then
                        Dim idExist As Integer = PorcentajeEndComboBusqueda.IdDesdeTexto(cmbInforme, funciones, "(seleccionar informe)")
                        If idExist <= 0 Then Return (False, "Seleccione un informe.")
                        idInformeDialog = idExist
                        codInformeDialog = Convert.ToString(cmbInforme.Text, System.Globalization.CultureInfo.InvariantCulture).Trim()
                        Return (True, "")
                    End If
                    Dim codInfNuevo As String = txtNombreInf.Text.Trim()
                    ' The blank name and a missing laboratory are both checked before any database
                    ' write.
                    If codInfNuevo.Length = 0 Then Return (False, "Indique el nombre del informe.")
                    Dim idLabSel As Integer = 0
                    If cboLab.SelectedValue IsNot Nothing Then
                        If IsDBNull(cboLab.SelectedValue) = False Then
                            idLabSel = Convert.ToInt32(cboLab.SelectedValue, System.Globalization.CultureInfo.InvariantCulture)
                        End If
                    End If
                    If idLabSel <= 0 Then Return (False, "Seleccione el laboratorio del informe.")
                    ' This call writes the new report to the database. Any non-empty message
                    ' counts as a failure and leaves idInformeDialog unchanged.
                    Dim cr As (IdInforme As Integer, Mensaje As String) = PorcentajeEndMarcajeAcciones.CrearInformeEnd(
                        funciones, authId, idAsunto, codInfNuevo, idLabSel, dtpFechaInf.Value)
                    If String.IsNullOrWhiteSpace(cr.Mensaje) = False Then Return (False, cr.Mensaje)
                    idInformeDialog = cr.IdInforme
                    codInformeDialog = codInfNuevo
                    ' These are recorded in r immediately, so even if a later save step fails, the
                    ' caller learns that a report now exists.
                    r.IdInforme = cr.IdInforme
                    r.CodInforme = codInfNuevo
                    r.CatalogoActualizado = True
                    ' Switching to existing mode raises CheckedChanged, and the reload then
                    ' selects the new report, so the dialog treats it as an existing one.
                    ' aplicarModoDatos runs again after the reload, and because the id is now
                    ' positive, the new-report fields end up disabled.
                    rbUsarExistente.Checked = True
                    recargarLista.Invoke()
                    aplicarModoDatos.Invoke()
                    Return (True, "")
                End Function
            ' Used by the PDF buttons. In existing mode it clears the id so the combo is read
            ' again, which sends a PDF to whichever report is shown now. In new mode an id already
            ' resolved is kept; with no id, this call creates the report.
            Dim asegurarInformeParaPdf As Func(Of (Ok As Boolean, Mensaje As String)) =
                Function() As (Ok As Boolean, Mensaje As String)
                    If idInformeDialog > 0 AndAlso rbUsarExistente.Checked = False Then Return (True, "")
                    If rbUsarExistente.Checked Then idInformeDialog = 0
                    Return asegurarInformeFuncion.Invoke()
                End Function
            ' Uploads the confirmed PDF to idInformeDialog and logs the upload with the scan
            ' result, the text read from the file, and the confirmed code, lab and date. An empty
            ' return means no error. That covers both a finished upload and the cases where
            ' nothing happens (no accepted confirmation, or no document id returned). Only a
            ' positive document id sets pdfIdDocSubida, which keeps ejecutarCerrar from uploading
            ' the same file again.
            Dim subirPdfConfirmadoAction As Func(Of PorcentajeEndDlgConfirmarPdf.ResultadoConfirmacion, String) =
                Function(conf) As String
                    If conf Is Nothing OrElse conf.Aceptado = False Then Return ""
                    If String.IsNullOrWhiteSpace(pdfRutaSeleccionada) OrElse File.Exists(pdfRutaSeleccionada) = False Then
                        Return "No hay fichero PDF seleccionado."
                    End If
                    Dim asegInf = asegurarInformeParaPdf.Invoke()
                    If asegInf.Ok = False Then Return asegInf.Mensaje
                    Dim subRes As (IdDoc As Integer, Mensaje As String) = PorcentajeEndMarcajeAcciones.SubirPdfInformeEndDesdeRuta(idAsunto, authId, idCliente, idInformeDialog, pdfRutaSeleccionada)
                    If String.IsNullOrWhiteSpace(subRes.Mensaje) = False Then Return subRes.Mensaje
                    If subRes.IdDoc <= 0 Then Return ""
                    pdfIdDocSubida = subRes.IdDoc
                    PorcentajeEndInformePdfAprendizaje.RegistrarSubida(
                        funciones, authId, idAsunto, idEnd,
                        idInformeDialog, subRes.IdDoc, pdfRutaSeleccionada, pdfDialog,
                        conf.CodInforme, conf.IdLaboratorio, conf.FechaInforme, pdfTextoDialog)
                    Return ""
                End Function
            ' Picks a file, scans it and opens the confirmation dialog. pdfIdDocSubida is reset so
            ' a newly chosen file is never treated as already uploaded.
            AddHandler btnSubir.Click, Sub(s As Object, ev As System.EventArgs)
                                           Dim rutaPdf As String = PorcentajeEndInformePdfScan.SeleccionarRutaPdf(dlg)
                                           If rutaPdf = "" Then Return
                                           Dim infPdf As PorcentajeEndInformePdfScan.Resultado = PorcentajeEndInformePdfScan.Analizar(rutaPdf, funciones, idAsunto, idEnd)
                                           pdfDialog = infPdf
                                           pdfRutaSeleccionada = rutaPdf
                                           pdfTextoDialog = PorcentajeEndInformePdfScan.LeerTextoPdf(rutaPdf, 2)
                                           pdfIdDocSubida = 0
                                           Dim idInfExist As Integer = 0
                                           If rbUsarExistente.Checked Then
                                               idInfExist = PorcentajeEndComboBusqueda.IdDesdeTexto(cmbInforme, funciones, "(seleccionar informe)")
                                           End If
                                           ' Initial values come from the scan and, in existing
                                           ' mode, from the report whose id is read from the
                                           ' combo. Item1 seeds the report code shown for
                                           ' confirmation.
                                           Dim vResuelto = PorcentajeEndMarcajeAcciones.ResolverValoresInicialesConfirmarPdf(funciones, infPdf, idInfExist)
                                           Dim codInfDlg As String = vResuelto.Item1
                                           ' In new mode, the file name without its extension
                                           ' replaces the suggested code; for example,
                                           ' "ABC-12.pdf" gives "ABC-12". A blank name keeps the
                                           ' suggestion.
                                           If rbCrearNuevo.Checked = True Then
                                               Dim codFich As String = IO.Path.GetFileNameWithoutExtension(rutaPdf).Trim()
                                               If codFich <> "" Then codInfDlg = codFich
                                           End If
                                           Dim conf = PorcentajeEndDlgConfirmarPdf.Mostrar(dlg, "Confirmar datos del PDF", infPdf, codInfDlg, vResuelto.Item2, vResuelto.Item3, dtLabs, funciones, rbCrearNuevo.Checked)
                                           If conf.Aceptado = True Then
                                               pdfConfirmadoDialog = conf
                                               ' Confirmed values are copied into the new-report
                                               ' fields when creating a report, or when no existing
                                               ' report id could be read. The lab is set only for a
                                               ' positive id, and the empty Catch keeps the current
                                               ' selection if that value cannot be selected.
                                               If rbCrearNuevo.Checked = True OrElse idInfExist <= 0 Then
                                                   txtNombreInf.Text = conf.CodInforme
                                                   dtpFechaInf.Value = conf.FechaInforme
                                                   If conf.IdLaboratorio > 0 Then
                                                       Try
                                                           cboLab.SelectedValue = conf.IdLaboratorio
                                                       Catch
                                                       End Try
                                                   End If
                                               End If
                                               lblFichero.Text = "Fichero: " & IO.Path.GetFileName(rutaPdf)
                                               ' Con informe existente, subir ya.
                                               If rbUsarExistente.Checked AndAlso idInfExist > 0 Then
                                                   ' The id and code are taken from the combo before
                                                   ' uploading. The PDF is then opened using the
                                                   ' returned document id, and a failure to open it
                                                   ' still counts as a completed upload.
                                                   idInformeDialog = idInfExist
                                                   codInformeDialog = Convert.ToString(cmbInforme.Text, System.Globalization.CultureInfo.InvariantCulture).Trim()
                                                   Dim errSubir As String = subirPdfConfirmadoAction.Invoke(conf)
                                                   If String.IsNullOrWhiteSpace(errSubir) = False Then
                                                       MessageBox.Show(dlg, errSubir, dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                                       Return
                                                   End If
                                                   Dim errAbrir As String = PorcentajeEndMarcajeAcciones.AbrirPdfInformeEnd(idAsunto, authId, idCliente, funciones, idInformeDialog, False, pdfIdDocSubida, dlg)
                                                   If String.IsNullOrWhiteSpace(errAbrir) Then
                                                       MessageBox.Show(dlg, "PDF subido correctamente.", dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                                   Else
                                                       MessageBox.Show(dlg, "PDF subido correctamente, pero no se pudo abrir automáticamente:" & vbCrLf & vbCrLf & errAbrir, dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                                   End If
                                               Else
                                                   ' In this case the upload waits for ejecutarCerrar,
                                                   ' which sends pdfConfirmadoDialog once a report id
                                                   ' exists.
                                                   MessageBox.Show(dlg, "PDF seleccionado. Revise nombre, fecha y laboratorio." & vbCrLf &
                                                                   "El fichero se subirá al grabar el informe (Cerrar en paso resultados).", dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                               End If
                                           End If
                                       End Sub
            ' Resolves the report first, which in new mode with no id creates it in the database.
            ' It then asks VerDocumentoEndInforme to show the document; a non-empty return is a
            ' message for the user.
            AddHandler btnVerPdf.Click, Sub(s As Object, ev As System.EventArgs)
                                            Dim asegInf = asegurarInformeParaPdf.Invoke()
                                            If asegInf.Ok = False Then
                                                MessageBox.Show(dlg, asegInf.Mensaje, dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                                Return
                                            End If
                                            Dim codAv As String = PorcentajeEndMarcajeAcciones.VerDocumentoEndInforme(idAsunto, authId, idCliente, funciones, idInformeDialog, chkHistPdf.Checked, dlg)
                                            If String.IsNullOrWhiteSpace(codAv) = False Then
                                                ' A missing PDF is detected by searching the
                                                ' message, ignoring case, for "no tiene PDF subido".
                                                ' In that case the user can go straight to the
                                                ' upload flow through btnSubir.PerformClick; any
                                                ' other message is shown as a warning.
                                                Dim sinPdf As Boolean = codAv.IndexOf("no tiene PDF subido", System.StringComparison.OrdinalIgnoreCase) >= 0
                                                Dim ico As MessageBoxIcon = If(sinPdf, MessageBoxIcon.Information, MessageBoxIcon.Warning)
                                                If sinPdf Then
                                                    If MessageBox.Show(dlg, codAv & vbCrLf & vbCrLf & "¿Desea adjuntar el PDF ahora?", dlg.Text, MessageBoxButtons.YesNo, ico) = DialogResult.Yes Then
                                                        btnSubir.PerformClick()
                                                        Return
                                                    End If
                                                End If
                                                MessageBox.Show(dlg, codAv, dlg.Text, MessageBoxButtons.OK, ico)
                                            End If
                                        End Sub
            ' Toggles between the steps according to which panel is visible; the same button reads
            ' "Continuar" on the data step and "Volver" on the results step.
            AddHandler btContinuar.Click, Sub(s As Object, ev As System.EventArgs)
                                              If panelDatos.Visible Then
                                                  ' --- Paso 1 -> paso 2 ---
                                                  If rbUsarExistente.Checked = True Then
                                                      ' The data step only validates input and resolves an
                                                      ' existing id. Unlike asegurarInformeFuncion it
                                                      ' never creates a report, so a new report is created
                                                      ' only by ejecutarCerrar or by the PDF buttons.
                                                      Dim idExist As Integer = PorcentajeEndComboBusqueda.IdDesdeTexto(cmbInforme, funciones, "(seleccionar informe)")
                                                      If idExist <= 0 Then
                                                          MessageBox.Show(dlg, "Seleccione un informe.", dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                                          Return
                                                      End If
                                                      idInformeDialog = idExist
                                                      codInformeDialog = Convert.ToString(cmbInforme.Text, System.Globalization.CultureInfo.InvariantCulture).Trim()
                                                  Else
                                                      If String.IsNullOrWhiteSpace(txtNombreInf.Text.Trim()) Then
                                                          MessageBox.Show(dlg, "Indique el nombre del informe.", dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                                          Return
                                                      End If
                                                      Dim idLab As Integer = 0
                                                      If cboLab.SelectedValue IsNot Nothing AndAlso IsDBNull(cboLab.SelectedValue) = False Then
                                                          idLab = Convert.ToInt32(cboLab.SelectedValue, System.Globalization.CultureInfo.InvariantCulture)
                                                      End If
                                                      If idLab <= 0 Then
                                                          MessageBox.Show(dlg, "Seleccione el laboratorio del informe.", dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                                          Return
                                                      End If
                                                      ' Drops an id taken from an existing report, but does
                                                      ' not replace the code of a report created here.
                                                      If idInformeDialog > 0 AndAlso idInformeDialog <> r.IdInforme Then idInformeDialog = 0
                                                      ' With no id yet, the typed name serves as the
                                                      ' provisional code; it is used for r.CodInforme if
                                                      ' the database returns none.
                                                      If idInformeDialog <= 0 Then
                                                          codInformeDialog = txtNombreInf.Text.Trim()
                                                      End If
                                                  End If
                                                  ' Setting enPasoResultado makes btCerrar run the
                                                  ' save instead of cancelling.
                                                  enPasoResultado = True
                                                  panelDatos.Visible = False
                                                  panelResultado.Visible = True
                                                  btContinuar.Text = "Volver"
                                                  aplicarVisaoResultado.Invoke()
                                              Else
                                                  ' --- Paso 2 -> paso 1 ---
                                                  enPasoResultado = False
                                                  ' A resolved or created id survives going back, so a
                                                  ' report created here is never created twice;
                                                  ' without an id, the code is cleared as well.
                                                  If idInformeDialog <= 0 Then
                                                      idInformeDialog = 0
                                                      codInformeDialog = ""
                                                  End If
                                                  panelResultado.Visible = False
                                                  panelDatos.Visible = True
                                                  btContinuar.Text = "Continuar"
                                                  aplicarVisaoResultado.Invoke()
                                              End If
                                          End Sub
            ' Only the mode and the highlight change. sectoresDialog is left alone, so switching
            ' back to RECHAZADO shows the earlier marks again.
            AddHandler btAceptado.Click, Sub(s As Object, ev As System.EventArgs)
                                             ultimoModo = ModoAceptado
                                             panelMotivoRechazo.Visible = False
                                             PorcentajeEndDlgInforme.ResaltarBotonesResultado(btAceptado, btRechazado, ModoAceptado)
                                             aplicarModoResultado.Invoke()
                                         End Sub
            AddHandler btRechazado.Click, Sub(s As Object, ev As System.EventArgs)
                                              ' With several items, only the union of items(0)
                                              ' gets sector results; this notice appears on every
                                              ' click.
                                              If items.Count > 1 Then
                                                  MessageBox.Show(dlg, "RECHAZADO por sectores aplica solo a la primera union del lote. Las demas quedaran vinculadas al informe sin resultado de sector.", dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                              End If
                                              ultimoModo = ModoRechazado
                                              panelMotivoRechazo.Visible = True
                                              PorcentajeEndDlgInforme.ResaltarBotonesResultado(btAceptado, btRechazado, ModoRechazado)
                                              mostrarSectoresRechazo.Invoke()
                                          End Sub
            ' Runs the save when Cerrar is pressed on the results step, and returns True when the
            ' dialog may close. The order is: validate the choice, ask for confirmation, resolve
            ' or create the report, upload a pending PDF, ensure the required records exist, link
            ' them to the report, then record results and undo rows. A step that returns False
            ' leaves what earlier steps wrote in place, and a created report stays in
            ' idInformeDialog, so a retry reuses it.
            Dim ejecutarCerrar As Func(Of Task(Of Boolean)) =
                Async Function() As Task(Of Boolean)
                    Try
                        ' A result must be chosen before any other step runs.
                        If ultimoModo = ModoSinResultado Then
                            MessageBox.Show(dlg, "Seleccione ACEPTADO o RECHAZADO antes de cerrar.", dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Return False
                        End If

                        ' A rejection needs a marked sector and a motive before anything is written; the
                        ' motive id read here is saved with the results below.
                        Dim idMotRechDlg As Integer = 0
                        If ultimoModo = ModoRechazado Then
                            ' Any mark counts, including NA; for example, a single sector marked
                            ' NA is enough.
                            If sectoresDialog.Count = 0 Then
                                MessageBox.Show(dlg, "Marque al menos un sector (A / RF / NA) antes de cerrar.", dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                Return False
                            End If
                            If Integer.TryParse(funciones.id_dato(Convert.ToString(cmbMotivoRechazo.SelectedItem, System.Globalization.CultureInfo.InvariantCulture)), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, idMotRechDlg) = False _
                               OrElse idMotRechDlg <= 0 Then
                                MessageBox.Show(dlg, "Seleccione el motivo de rechazo.", dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                Return False
                            End If
                        End If

                        Dim pregunta As String = ""
                        If ultimoModo = ModoAceptado Then
                            pregunta = "Grabar ACEPTADO para " & items.Count.ToString(System.Globalization.CultureInfo.InvariantCulture) & " ensayo(s) y cerrar?"
                        Else
                            pregunta = "Grabar RECHAZADO"
                            If items.Count > 1 Then
                                pregunta &= " (sectores solo union " & repItem.IdUnion.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")"
                            End If
                            pregunta &= " y vincular " & items.Count.ToString(System.Globalization.CultureInfo.InvariantCulture) & " ensayo(s) al informe?"
                        End If
                        ' Answering No returns False, so the dialog stays open with all choices
                        ' intact.
                        If MessageBox.Show(dlg, pregunta, dlg.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return False

                        ' Asegurar informe (modo nuevo: se crea ahora).
                        If idInformeDialog <= 0 Then
                            ' This runs only when no id is resolved. In new mode that means the
                            ' report is created here, after the user has confirmed; in existing
                            ' mode the combo is read again.
                            Dim asegInf As (Ok As Boolean, Mensaje As String) = asegurarInformeFuncion.Invoke()
                            If asegInf.Ok = False Then
                                MessageBox.Show(dlg, asegInf.Mensaje, dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                Return False
                            End If
                        End If

                        ' Subida pendiente del PDF elegido (si no se subio ya).
                        If pdfIdDocSubida <= 0 AndAlso pdfConfirmadoDialog IsNot Nothing AndAlso pdfConfirmadoDialog.Aceptado = True _
                                AndAlso pdfRutaSeleccionada <> "" AndAlso File.Exists(pdfRutaSeleccionada) Then
                            ' Only a confirmed PDF that has not been uploaded yet, and whose file
                            ' still exists, is sent here. If the upload fails, the save stops, but
                            ' the report already exists.
                            Dim errSubir As String = subirPdfConfirmadoAction.Invoke(pdfConfirmadoDialog)
                            If String.IsNullOrWhiteSpace(errSubir) = False Then
                                MessageBox.Show(dlg, "No se pudo subir el PDF seleccionado:" & vbCrLf & errSubir, dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                Return False
                            End If
                        End If

                        ' Asegurar REQUERIDOS asociados en la BD antes de vincular y grabar resultados.
                        Dim resAseg As (IdsReq As List(Of Integer), Mensaje As String) = Await PorcentajeEndMarcajeAcciones.AsegurarRequeridosMarcajeAsync(funciones, authId, items)
                        If String.IsNullOrWhiteSpace(resAseg.Mensaje) = False Then
                            MessageBox.Show(dlg, resAseg.Mensaje, dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            Return False
                        End If
                        ' itemsConReq is the list used for saving results and capturing undo rows,
                        ' and it is what r.ItemsVinculados reports.
                        Dim itemsConReq As List(Of PorcentajeEndMarcajeAcciones.MarcajeItemInforme) =
                            PorcentajeEndMarcajeAcciones.SincronizarItemsInformeConRequeridos(funciones, items, resAseg.IdsReq)
                        ' 1) Vincular los ensayos en remesa al informe (sin importar resultado global).
                        Dim resUnion As (Vinculados As Integer, FilasInformeUndo As List(Of PorcentajeEndMarcajeUndo.FilaInforme), Mensaje As String) =
                            Await PorcentajeEndMarcajeAcciones.VincularRequeridosInformeAsync(funciones, authId, idAsunto, idInformeDialog, resAseg.IdsReq)
                        ' The link call returns a count, undo rows and an error message. A message
                        ' stops the save, leaving the report and any PDF already written. The undo
                        ' rows also feed the RI map below.
                        If String.IsNullOrWhiteSpace(resUnion.Mensaje) = False Then
                            MessageBox.Show(dlg, resUnion.Mensaje, dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            Return False
                        End If
                        ' 2) Grabar resultados.
                        r.Vinculados = resUnion.Vinculados
                        ' r is filled before results are written, so the Catch below can tell a
                        ' partly completed save from one that failed before linking.
                        r.FilasUndo = resUnion.FilasInformeUndo
                        r.ItemsVinculados = itemsConReq
                        r.Aceptado = (ultimoModo = ModoAceptado)
                        r.IdInforme = idInformeDialog
                        ' The code is read from the database by id; the dialog's own code is the
                        ' fallback when that comes back blank.
                        r.CodInforme = PorcentajeEndMarcajeAcciones.CodInformePorId(funciones, idInformeDialog)
                        If String.IsNullOrWhiteSpace(r.CodInforme) Then r.CodInforme = codInformeDialog

                        ' Mapa IdEndRequerido -> IdEndRequeridoRi, leido de los documentos recien vinculados.
                        Dim riPorReqDlg As New Dictionary(Of Integer, Integer)
                        ' The first non-zero RI for each required id wins; for example, undo rows
                        ' (5, 11) and (5, 12) map 5 to 11. Rows where either id is zero are
                        ' skipped.
                        If r.FilasUndo IsNot Nothing Then
                            For Each filaUndoRi In r.FilasUndo
                                If filaUndoRi.IdEndRequerido > 0 AndAlso filaUndoRi.IdEndRequeridoRi > 0 _
                                   AndAlso riPorReqDlg.ContainsKey(filaUndoRi.IdEndRequerido) = False Then
                                    riPorReqDlg(filaUndoRi.IdEndRequerido) = filaUndoRi.IdEndRequeridoRi
                                End If
                            Next
                        End If
                        ' Actualizar estado de ensayo: no critico si el informe ya quedo grabado.
                        Dim errActEnsayo As String = ""
                        ' A failed acceptance update is not fatal: its message is kept and
                        ' reported after the link-count check. The last argument is True only for
                        ' batches of 25 items or fewer; for example, 30 items pass False.
                        If ultimoModo = ModoAceptado Then
                            Dim resAplAcep As (Aplicados As Integer, Mensaje As String) =
                                PorcentajeEndMarcajeAcciones.AplicarResultadoInformeMarcaje(
                                    funciones, authId, idInformeDialog, itemsConReq, 1, -1, True, riPorReqDlg, itemsConReq.Count <= 25)
                            If String.IsNullOrWhiteSpace(resAplAcep.Mensaje) = False Then
                                errActEnsayo = resAplAcep.Mensaje
                            Else
                                r.ResultadosAplicados = resAplAcep.Aplicados
                            End If
                        Else
                            ' A rejection saves the sector marks for items(0) only, then the
                            ' motive for every synced item. Either failure returns False, with the
                            ' links already written.
                            Dim resAplRech As (Aplicados As Integer, Mensaje As String) =
                                PorcentajeEndMarcajeAcciones.GuardarResultadosSectoresInformeMarcaje(
                                    funciones, authId, idInformeDialog, repItem, sectoresDialog)
                            If String.IsNullOrWhiteSpace(resAplRech.Mensaje) = False Then
                                MessageBox.Show(dlg, resAplRech.Mensaje, dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                Return False
                            End If
                            ' Receives the motive id validated before the confirmation prompt, and
                            ' the RI map built above.
                            Dim errRechDlg As String = Await PorcentajeEndMarcajeAcciones.GuardarMotivoRechazoInformeAsync(funciones, authId, idInformeDialog, itemsConReq, idMotRechDlg, riPorReqDlg)
                            If String.IsNullOrWhiteSpace(errRechDlg) = False Then
                                MessageBox.Show(dlg, errRechDlg, dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                Return False
                            End If
                            r.ResultadosAplicados = resAplRech.Aplicados
                        End If
                        ' If the link call returned no undo rows, they are captured from the
                        ' database after the results are written.
                        If r.FilasUndo Is Nothing OrElse r.FilasUndo.Count = 0 Then
                            r.FilasUndo = PorcentajeEndMarcajeUndo.CapturarFilasInformeMarcaje(funciones, idInformeDialog, itemsConReq)
                        End If
                        ' Zero links counts as a failure even if results were applied; if there
                        ' was an acceptance error, its text replaces the generic message.
                        If r.Vinculados <= 0 Then
                            Dim mensajeSin As String = If(String.IsNullOrWhiteSpace(errActEnsayo),
                                                        "Ningún ensayo pudo vincularse al informe.",
                                                        errActEnsayo)
                            MessageBox.Show(dlg, mensajeSin, dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            Return False
                        End If
                        ' Informe ya grabado en BD: se puede cerrar aunque falle el update de ensayos.
                        r.Cancelado = False
                        r.OperacionCompletada = True
                        If String.IsNullOrWhiteSpace(errActEnsayo) = False Then
                            MessageBox.Show(dlg, r.Vinculados.ToString(System.Globalization.CultureInfo.InvariantCulture) & " ensayo(s) vinculados al informe." & vbCrLf & vbCrLf &
                                            "No se pudo actualizar el estado de ensayo (el vínculo en BD sí está grabado):" & vbCrLf & errActEnsayo,
                                            dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        End If
                        Return True
                    Catch ex As Exception
                        If r.Vinculados > 0 AndAlso r.IdInforme > 0 Then
                            r.Cancelado = False
                            r.OperacionCompletada = True
                            If r.FilasUndo Is Nothing OrElse r.FilasUndo.Count = 0 Then
                                r.FilasUndo = PorcentajeEndMarcajeUndo.CapturarFilasInformeMarcaje(funciones, r.IdInforme, r.ItemsVinculados)
                            End If
                            MessageBox.Show(dlg, r.Vinculados.ToString(System.Globalization.CultureInfo.InvariantCulture) & " ensayo(s) vinculados, pero hubo un error al cerrar:" & vbCrLf & vbCrLf & ex.Message,
                                            dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            Return True
                        End If
                        MessageBox.Show(dlg, ex.Message, dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Return False
                    End Try
                End Function
            ' On the data step, Cerrar cancels and closes. On the results step it disables the
            ' four action buttons and shows a wait cursor while the asynchronous save runs, so a
            ' second click cannot start another save. The Finally restores them, so after a False
            ' result the user can change the choice and try again.
            AddHandler btCerrar.Click, Async Sub(s As Object, ev As System.EventArgs)
                                           If enPasoResultado = False Then
                                               r.Cancelado = True
                                               dlg.DialogResult = DialogResult.Cancel
                                               dlg.Close()
                                               Return
                                           End If
                                           btCerrar.Enabled = False
                                           btContinuar.Enabled = False
                                           btAceptado.Enabled = False
                                           btRechazado.Enabled = False
                                           Dim prevCur As Cursor = dlg.Cursor
                                           dlg.Cursor = Cursors.WaitCursor
                                           Try
                                               If Await ejecutarCerrar.Invoke() Then
                                                   dlg.DialogResult = DialogResult.OK
                                                   dlg.Close()
                                               End If
                                           Finally
                                               dlg.Cursor = prevCur
                                               btCerrar.Enabled = True
                                               btContinuar.Enabled = True
                                               btAceptado.Enabled = True
                                               btRechazado.Enabled = True
                                           End Try
                                       End Sub
            ' Setting CancelButton makes Esc click btCerrar. On the data step that cancels, but on
            ' the results step Esc starts the confirm-and-save flow instead of dismissing the
            ' dialog. CancelButton also gives btCerrar DialogResult Cancel, which would close the
            ' dialog at the save's first Await, so the button's own handler closes it instead.
            dlg.CancelButton = btCerrar
            btCerrar.DialogResult = DialogResult.None
            ' ShowDialog blocks until one of the Close calls, or the window's own close box, ends
            ' it.
            dlg.ShowDialog(owner)
            ' r is returned in every case; callers check Cancelado and OperacionCompletada to see
            ' what happened.
            Return r
        End Using
    End Function

    ''' <summary>
    ''' Tints only the chosen button; ModoSinResultado (0), or any other value, leaves both buttons
    ''' at the system control color.
    ''' </summary>
    Private Shared Sub ResaltarBotonesResultado(btAceptado As Button, btRechazado As Button, modo As Integer)
        Dim colorBase As Color = SystemColors.Control
        btAceptado.BackColor = If(modo = 1, Color.FromArgb(200, 235, 210), colorBase)
        btRechazado.BackColor = If(modo = 2, Color.FromArgb(255, 210, 210), colorBase)
    End Sub

    ''' <summary>
    ''' Tints A, RF or NA for the values 1, 2 or 0. The -1 used for "no mark" leaves all three
    ''' buttons plain.
    ''' </summary>
    Private Shared Sub ResaltarBotonesSector(btA As Button, btRF As Button, btNA As Button, seleccionado As Integer)
        Dim colorBase As Color = SystemColors.Control
        btA.BackColor = If(seleccionado = 1, Color.FromArgb(200, 235, 210), colorBase)
        btRF.BackColor = If(seleccionado = 2, Color.FromArgb(255, 235, 180), colorBase)
        btNA.BackColor = If(seleccionado = 0, Color.FromArgb(255, 210, 210), colorBase)
    End Sub
End Class
