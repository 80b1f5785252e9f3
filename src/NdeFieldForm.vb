''' <summary>
''' Ventana del NDE Field para el cliente: un ámbito (campo o taller) del
''' asunto, con el día elegido, el ÚLTIMO fichero de ESE ámbito y esa fecha,
''' y la tabla diaria con el mismo formato que el reporte de LorneRel más las
''' cuatro columnas calculadas. Un día que se pide sin ficheros no mira hacia
''' atrás: usa el último fichero de ese ámbito que haya en el asunto.
''' El ámbito manda: el fichero que se busca y se importa es del ámbito de
''' los radios; el ámbito con el que se descargó de LorneRel se confirma al
''' importar.
''' </summary>
Public Class NdeFieldForm

    ''' <summary>
    ''' Matter whose files, calculations and child windows this form works with; it is passed
    ''' unchanged to every NdeFieldConsultas call and to the child windows.
    ''' </summary>
    Private ReadOnly _idAsunto As Integer
    ''' <summary>
    ''' User id stored with saved files and with calculations; it is 0 when the text given to the
    ''' constructor is not an integer.
    ''' </summary>
    Private ReadOnly _authId As Integer

    ''' <summary>
    ''' Id of the LorneRel file currently shown. Zero or less means no file, and Calcular, the Excel
    ''' button and both audits then refuse to run.
    ''' </summary>
    Private _idFicheroEp As Integer
    ''' <summary>
    ''' Day whose data is shown. BuscarFicheroDelAmbito can move it back to the date of the latest
    ''' file of the scope.
    ''' </summary>
    Private _fechaDatos As Date = Date.Today
    ''' <summary>
    ''' Scope code passed to every query. It is set by the toolbar radios, or by MarcarAmbito after
    ''' an import.
    ''' </summary>
    Private _ambito As String = "C"        ' "C" campo · "T" taller · "*" todos
    ''' <summary>
    ''' True while the code itself assigns dtpFecha.Value, so that the picker's ValueChanged handler
    ''' does not search and reload a second time.
    ''' </summary>
    Private _recargando As Boolean

    ''' <summary>
    ''' Kept so that a second click brings the open window forward instead of opening another;
    ''' FormClosed clears it.
    ''' </summary>
    Private _frmOutstanding As NdeFieldOutstandingForm
    Private _frmLaboratorios As NdeFieldLaboratoriosForm

    ''' <summary>
    ''' Names of the four calculated columns. FormatearGrid compares each grid column name against
    ''' this list to colour the matching columns.
    ''' </summary>
    Private Shared ReadOnly ColumnasSelrira() As String = _
        {"pending_report", "pending_lornerel", "pending_access", "pending"}

    Public Sub New(idAsunto As Integer, authId As String)
        _idAsunto = idAsunto

        Dim a As Integer
        ' TryParse with invariant culture accepts an optional sign and surrounding spaces. On any
        ' other text it leaves 0, so a bad id never makes construction fail.
        Integer.TryParse(authId, Globalization.NumberStyles.Integer, _
                         Globalization.CultureInfo.InvariantCulture, a)
        _authId = a

        ' All controls are built here. Data is loaded only when Load fires.
        ConstruirUi()
    End Sub

    Private Sub ConstruirUi()
        Me.Text = "NDE Field — tabla diaria para el cliente"
        Me.StartPosition = FormStartPosition.CenterScreen
        ' This size applies only when the user restores the window, because it opens maximized.
        Me.Size = New Size(1500, 640)
        Me.MinimumSize = New Size(1100, 480)
        Me.WindowState = FormWindowState.Maximized

        ' There are three rows: an 84 px toolbar, the grid taking the remaining height, and a 26
        ' px status line. The toolbar is tall enough for the buttons plus the file label that
        ' SetFlowBreak pushes onto a second line.
        Dim layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3}
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 84))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 26))
        layout.Controls.Add(ConstruirBarra(), 0, 0)

        ' The grid is read-only with single full-row selection, because CodNdeSeleccionado reads
        ' the NDE type from the one current row. Autosizing is off because FormatearGrid sets the
        ' widths.
        grid = New DataGridView With {
            .Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
            .ReadOnly = True, .RowHeadersWidth = 24, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        }
        AddHandler grid.CellDoubleClick, Sub(s, e)
                                             ' Double-clicks on the header row report RowIndex -1
                                             ' and are ignored, so clicking a heading never opens
                                             ' a breakdown.
                                             If e.RowIndex >= 0 Then
                                                 VerDesglose()
                                             End If
                                         End Sub
        layout.Controls.Add(grid, 0, 1)

        lbEstado = New Label With {
            .Dock = DockStyle.Fill, .ForeColor = Color.DimGray, .TextAlign = ContentAlignment.MiddleLeft,
            .Text = "Importa el fichero de LorneRel del día y pulsa Calcular. Doble clic en una fila para ver el desglose."
        }
        layout.Controls.Add(lbEstado, 0, 2)

        Me.Controls.Add(layout)
        ' The first file lookup and grid load run on Load rather than in the constructor, so they
        ' happen only when the window is actually shown.
        AddHandler Me.Load, Sub(s, e) CargarInicial()
    End Sub

    Private Function ConstruirBarra() As Control
        Dim barra As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = True, .Padding = New Padding(4)}

        Dim btImportar As New Button With {.Text = "Importar fichero LorneRel…", .Width = 190, .Height = 34}
        ' OnImportar handles the whole import, including the optional calculation at its end.
        AddHandler btImportar.Click, AddressOf OnImportar

        Dim lbFecha As New Label With {.Text = "Fecha:", .AutoSize = True, .Padding = New Padding(10, 10, 2, 0)}
        ' Starts on today, matching the initial _fechaDatos; CargarInicial may move it.
        dtpFecha = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Width = 110, .Value = Date.Today}
        AddHandler dtpFecha.ValueChanged, Sub(s, e)
                                              ' When the code itself sets Value, _recargando is
                                              ' True and this is skipped, because those paths
                                              ' already set the file and reload. A user change
                                              ' stores the day, looks up that scope's file for it
                                              ' and reloads. If that day has no file, the picker
                                              ' jumps back to the latest file date.
                                              If Not _recargando Then
                                                  _fechaDatos = dtpFecha.Value.Date
                                                  BuscarFicheroDelAmbito()
                                                  CargarGrid()
                                              End If
                                          End Sub

        btCalcular = New Button With {.Text = "Calcular día", .Width = 120, .Height = 34, .Font = New Font(Me.Font, FontStyle.Bold)}
        AddHandler btCalcular.Click, AddressOf OnCalcular

        btDesglose = New Button With {.Text = "Ver desglose", .Width = 120, .Height = 34}
        ' Same as a double-click on a row. With no current row, it asks for the breakdown of the
        ' whole day.
        AddHandler btDesglose.Click, Sub(s, e) VerDesglose()

        btExcel = New Button With {.Text = "Excel para el cliente", .Width = 160, .Height = 34}
        AddHandler btExcel.Click, AddressOf OnExcel

        btHistorico = New Button With {.Text = "Resumen por semanas", .Width = 160, .Height = 34}
        AddHandler btHistorico.Click, AddressOf OnHistorico

        btLaboratorios = New Button With {.Text = "Pendiente de laboratorios", .Width = 190, .Height = 34}
        AddHandler btLaboratorios.Click, AddressOf OnLaboratorios

        btOutstanding = New Button With {.Text = "Comparar Outstanding NDE…", .Width = 210, .Height = 34}
        AddHandler btOutstanding.Click, AddressOf OnOutstanding

        btAudDodo = New Button With {.Text = "Auditoría Dodo", .Width = 130, .Height = 34}
        AddHandler btAudDodo.Click, AddressOf OnAuditarDodo

        btAudWdump = New Button With {.Text = "Auditoría WDUMP", .Width = 140, .Height = 34}
        AddHandler btAudWdump.Click, AddressOf OnAuditarWdump

        lbFichero = New Label With {.AutoSize = True, .Padding = New Padding(10, 10, 0, 0), .ForeColor = Color.DimGray, .Text = "Sin fichero importado"}

        ' The order here is the visual order from left to right; the scope group box sits between
        ' the date and Calcular.
        barra.Controls.AddRange(New Control() {btImportar, lbFecha, dtpFecha, ConstruirAmbito(), btCalcular, btDesglose,
                                               btExcel, btHistorico, btLaboratorios, btOutstanding, btAudDodo, btAudWdump})
        ' The break after the last button puts lbFichero on a new line under the buttons.
        barra.SetFlowBreak(btAudWdump, True)
        barra.Controls.Add(lbFichero)
        Return barra
    End Function

    ' Ámbito: radios para elegir con qué se calcula el día y qué fichero mira.
    Private Function ConstruirAmbito() As Control
        Dim grupo As New GroupBox With {.Text = "Ámbito", .Width = 250, .Height = 46, .Padding = New Padding(4, 0, 0, 0)}
        Dim fila As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False}
        rbCampo = New RadioButton With {.Text = "Campo", .AutoSize = True, .Checked = True}
        rbTaller = New RadioButton With {.Text = "Taller", .AutoSize = True}
        rbTodos = New RadioButton With {.Text = "Todos", .AutoSize = True}
        ' All three radios share one handler, and OnAmbitoCambiado tells them apart by reference.
        Dim todos() As RadioButton = {rbCampo, rbTaller, rbTodos}
        For Each r In todos
            AddHandler r.CheckedChanged, AddressOf OnAmbitoCambiado
        Next
        fila.Controls.AddRange(New Control() {rbCampo, rbTaller, rbTodos})
        grupo.Controls.Add(fila)
        Return grupo
    End Function

    Private Sub OnAmbitoCambiado(sender As Object, e As EventArgs)
        Dim rb = TryCast(sender, RadioButton)
        ' CheckedChanged fires for the radio losing the check and for the one gaining it. Only the
        ' one gaining it gets past this test, so each switch searches and reloads once.
        If rb Is Nothing OrElse Not rb.Checked Then Return
        ' Any radio other than Campo or Taller maps to "*".
        _ambito = If(ReferenceEquals(rb, rbCampo), "C", If(ReferenceEquals(rb, rbTaller), "T", "*"))
        ' The file depends on the scope. Changing the scope therefore looks up that scope's file
        ' for the same day, with the latest-file fallback, before reloading.
        BuscarFicheroDelAmbito()
        CargarGrid()
    End Sub

    ''' <summary>
    ''' Sets the scope and the radios to match without running OnAmbitoCambiado. It is used after an
    ''' import, where the file id has just been set and must not be replaced by a fresh lookup.
    ''' </summary>
    Private Sub MarcarAmbito(ambito As String)
        _ambito = ambito
        ' En silencio: cambiar el radio no debe disparar el manejador.
        RemoveHandler rbCampo.CheckedChanged, AddressOf OnAmbitoCambiado
        RemoveHandler rbTaller.CheckedChanged, AddressOf OnAmbitoCambiado
        RemoveHandler rbTodos.CheckedChanged, AddressOf OnAmbitoCambiado
        ' Each radio is assigned explicitly, so for "*" both Campo and Taller end up unchecked.
        rbCampo.Checked = (ambito = "C")
        rbTaller.Checked = (ambito = "T")
        rbTodos.Checked = (ambito = "*")
        AddHandler rbCampo.CheckedChanged, AddressOf OnAmbitoCambiado
        AddHandler rbTaller.CheckedChanged, AddressOf OnAmbitoCambiado
        AddHandler rbTodos.CheckedChanged, AddressOf OnAmbitoCambiado
    End Sub

    ''' <summary>
    ''' Busca el fichero del ámbito elegido para la fecha elegida. Si esa fecha
    ''' no tiene, coge el último de ese ámbito: así el Excel del cliente sigue
    ''' mostrando los datos aunque el día que se está mirando no tenga fichero.
    ''' </summary>
    Private Sub BuscarFicheroDelAmbito()
        ' The file of this exact scope and date is tried first.
        _idFicheroEp = NdeFieldConsultas.FicheroDeFecha(_idAsunto, _ambito, _fechaDatos)
        If _idFicheroEp <= 0 Then
            Dim f As Date
            ' FicheroDeFecha found nothing for the day. UltimoFicheroEp returns the latest file of
            ' the scope and its date through f. If the scope has no file at all, _idFicheroEp
            ' stays at zero or less and the date is unchanged, so CargarGrid shows the "no file"
            ' state.
            Dim id As Integer = NdeFieldConsultas.UltimoFicheroEp(_idAsunto, _ambito, f)
            If id > 0 Then
                _idFicheroEp = id
                ' The shown day follows the file, so the grid, the labels and Calcular all refer
                ' to the file's own date. Example: choosing a day with no file of this scope moves
                ' the picker back to the date of this scope's latest file.
                _fechaDatos = f
                ' Assigning the picker would otherwise fire ValueChanged and search again. The
                ' Finally clears the flag even if the assignment throws.
                _recargando = True
                Try
                    dtpFecha.Value = f
                Finally
                    _recargando = False
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' The first load uses today and the default Campo scope.
    ''' </summary>
    Private Sub CargarInicial()
        BuscarFicheroDelAmbito()
        CargarGrid()
    End Sub

    ' ============================================================
    ' IMPORTAR Y CALCULAR DEL DÍA
    ' ============================================================

    Private Sub OnImportar(sender As Object, e As EventArgs)
        Using ofd As New OpenFileDialog()
            ofd.Title = "Fichero NDE Work Front descargado de LorneRel"
            ofd.Filter = "Excel de LorneRel (*.xls;*.xlsx)|*.xls;*.xlsx|Todos los ficheros (*.*)|*.*"
            If ofd.ShowDialog(Me) <> DialogResult.OK Then Return

            Me.Cursor = Cursors.WaitCursor
            Try
                ' -1 leaves the choice of sheet to Leer. Leer reports the sheet it used in r.Hoja
                ' and the candidate sheets in r.Hojas.
                Dim r As NdeFieldFichero.ResultadoLectura = NdeFieldFichero.Leer(ofd.FileName, _idAsunto, -1)
                If Not r.Ok Then
                    MessageBox.Show(Me, r.Error_, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return
                End If

                ' These copies are passed ByRef to PreguntarAmbito, which replaces them with the
                ' sheet and date the user confirms.
                Dim hojaElegida As Integer = r.Hoja
                Dim fecha As Date = r.Fichero.FechaDatos

                ' The scope detected in the file preselects the dialog. An empty return means the
                ' user cancelled, and nothing is saved.
                Dim ambito As String = PreguntarAmbito(r.Fichero.Ambito, r.Hojas, hojaElegida, fecha)
                If ambito = "" Then Return

                ' The file is read again, with that sheet's index, only when the user picked a
                ' different sheet; otherwise the first read is kept.
                If hojaElegida <> r.Hoja Then
                    r = NdeFieldFichero.Leer(ofd.FileName, _idAsunto, hojaElegida)
                    If Not r.Ok Then
                        MessageBox.Show(Me, r.Error_, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Return
                    End If
                End If
                ' The scope and date confirmed by the user override what was detected, and these
                ' are what GuardarFichero stores.
                r.Fichero.Ambito = ambito
                r.Fichero.FechaDatos = fecha

                Dim yaImportado As Boolean, sustituye As Boolean
                ' The raw bytes are stored together with the parsed rows. Two ByRef flags report
                ' whether the same file was already stored and whether it replaced an earlier
                ' download of that day and scope.
                Dim idFichero As Integer = NdeFieldConsultas.GuardarFichero(r.Fichero, IO.File.ReadAllBytes(ofd.FileName), _authId, yaImportado, sustituye)
                If idFichero <= 0 Then
                    MessageBox.Show(Me, "No se ha podido guardar el fichero.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return
                End If

                ' From here on the form shows the file just saved.
                _idFicheroEp = idFichero
                _fechaDatos = r.Fichero.FechaDatos
                ' The radios follow the scope confirmed in the dialog, which may differ from the
                ' one selected before the import. Their handler does not run, so the id set just
                ' above is kept.
                MarcarAmbito(ambito)
                ' Suppresses the picker's ValueChanged, which would otherwise look up a file for
                ' this date again and reload before the explicit CargarGrid below.
                _recargando = True
                Try
                    dtpFecha.Value = _fechaDatos
                Finally
                    _recargando = False
                End Try
                CargarGrid()

                ' The status line and the prompt share this prefix. A file that was already
                ' imported and also replaced a previous download gets both notices before the
                ' count.
                Dim previo As String = If(yaImportado, "Ese fichero ya estaba importado; se reutiliza." & vbCrLf, "")
                If sustituye Then
                    previo &= "Sustituye a la descarga que había de ese día y ámbito, que queda de baja." & vbCrLf & "Las columnas SELRIRA de ese día se han borrado: salían de la anterior." & vbCrLf
                End If
                ' Filas holds one row per NDE type, which is the count reported here.
                lbEstado.Text = previo & r.Fichero.Filas.Count & " tipos NDE leídos del fichero de " & NdeFieldConsultas.NombreAmbito(ambito).ToLowerInvariant() & " del " & _fechaDatos.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & "."

                ' Calculating is optional here. Yes runs the same routine as the Calcular button,
                ' for the file and scope just set.
                If MessageBox.Show(Me, previo & "Fichero de " & NdeFieldConsultas.NombreAmbito(ambito).ToLowerInvariant() & " del " & _fechaDatos.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " con " & r.Fichero.Filas.Count & " tipos NDE." & vbCrLf & vbCrLf & "¿Calculo ahora las columnas SELRIRA?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    OnCalcular(Nothing, EventArgs.Empty)
                End If
            Catch ex As Exception
                ' Failures while reading, saving or calculating end here; the cursor is restored
                ' in Finally.
                MessageBox.Show(Me, "Error importando el fichero: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                Me.Cursor = Cursors.Default
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Ventana de los datos del fichero: la hoja (solo si hay más de una) y el
    ''' ámbito con el que se descargó de LorneRel, preseleccionado con el del
    ''' fichero o con el de los radios si no es concluyente. Devuelve el ámbito
    ''' elegido, o "" si se cancela.
    ''' </summary>
    Private Function PreguntarAmbito(detectado As String, hojas As List(Of NdeFieldFichero.HojaCandidata), _
                                     ByRef indiceHoja As Integer, ByRef fechaDatos As Date) As String
        ' A scope detected in the file wins. When detection is empty, the current toolbar scope is
        ' preselected instead, and "*" preselects the unrestricted option.
        Dim opcionPorDefecto As String = If(detectado <> "", detectado, _ambito)

        ' The sheet combo appears only with two or more candidate sheets. With none or one,
        ' indiceHoja is returned unchanged.
        Dim variasHojas As Boolean = (hojas IsNot Nothing AndAlso hojas.Count > 1)
        ' Con hoja, el contenido se baja para meter el combo.
        Dim altoHoja As Integer = If(variasHojas, 62, 0)

        Using f As New Form()
            f.Text = "Datos del fichero"
            f.FormBorderStyle = FormBorderStyle.FixedDialog
            f.StartPosition = FormStartPosition.CenterParent
            f.MinimizeBox = False
            f.MaximizeBox = False
            f.ClientSize = New Size(430, 254 + altoHoja)

            Dim cbHoja As ComboBox = Nothing
            If variasHojas Then
                Dim lbHoja As New Label With {.Text = "El fichero tiene el listado en varias hojas. ¿Cuál se importa?",
                                              .Location = New Point(14, 12), .Size = New Size(400, 18)}
                cbHoja = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(18, 32), .Width = 392}
                For Each h In hojas
                    cbHoja.Items.Add(h.Descripcion)
                Next
                Dim selIndice As Integer = indiceHoja
                ' The combo lists sheets in the order of hojas, so the position of the sheet whose
                ' Indice was preselected is looked up. -1 (not found) falls back to the first
                ' entry.
                Dim posHoja As Integer = hojas.FindIndex(Function(h) h.Indice = selIndice)
                cbHoja.SelectedIndex = Math.Max(0, posHoja)
                f.Controls.AddRange(New Control() {lbHoja, cbHoja})
            End If

            Dim lb As New Label With {
                .Text = If(detectado <> "", "El fichero parece de " & NdeFieldConsultas.NombreAmbito(detectado).ToLowerInvariant() & ". Confirma con qué opción se descargó de LorneRel:",
                           "¿Con qué opción se descargó de LorneRel? De esto depende con qué uniones se cruza."),
                .Location = New Point(14, 12 + altoHoja), .Size = New Size(400, 44)}

            Dim rbC As New RadioButton With {.Text = "Campo", .Location = New Point(20, 64 + altoHoja), .AutoSize = True}
            Dim rbT As New RadioButton With {.Text = "Taller", .Location = New Point(20, 92 + altoHoja), .AutoSize = True}
            Dim rbA As New RadioButton With {.Text = "Sin acotar (campo y taller)", .Location = New Point(20, 120 + altoHoja), .AutoSize = True}
            rbC.Checked = (opcionPorDefecto = "C")
            rbT.Checked = (opcionPorDefecto = "T")
            ' The unrestricted option is checked whenever the default is neither "C" nor "T".
            rbA.Checked = Not rbC.Checked AndAlso Not rbT.Checked

            ' Al elegir otra hoja, los radios se marcan solos con su ámbito; se
            ' pueden cambiar a mano después.
            If variasHojas Then
                ' The handler is attached after SelectedIndex was set, so the initial selection
                ' does not override the preselected radios. A sheet whose Ambito is neither "C"
                ' nor "T" leaves the radios as they are.
                AddHandler cbHoja.SelectedIndexChanged, Sub(s, e)
                                                            Dim elegida As NdeFieldFichero.HojaCandidata = hojas(cbHoja.SelectedIndex)
                                                            If elegida.Ambito = "C" Then
                                                                rbC.Checked = True
                                                            ElseIf elegida.Ambito = "T" Then
                                                                rbT.Checked = True
                                                            End If
                                                        End Sub
            End If

            Dim lbFecha As New Label With {.Text = "Fecha de los datos:", .AutoSize = True, .Location = New Point(18, 154 + altoHoja)}
            ' Starts with the date read from the file; the user can correct it.
            Dim dtp As New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Width = 110, .Location = New Point(150, 150 + altoHoja), .Value = fechaDatos}

            ' The buttons' DialogResult closes the dialog. AcceptButton and CancelButton map Enter
            ' and Esc to them.
            Dim btOk As New Button With {.Text = "Aceptar", .DialogResult = DialogResult.OK, .Location = New Point(230, 204 + altoHoja), .Size = New Size(90, 30)}
            Dim btNo As New Button With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel, .Location = New Point(326, 204 + altoHoja), .Size = New Size(90, 30)}
            f.AcceptButton = btOk
            f.CancelButton = btNo
            f.Controls.AddRange(New Control() {lb, rbC, rbT, rbA, lbFecha, dtp, btOk, btNo})

            ' On cancel, the ByRef sheet and date are left untouched.
            If f.ShowDialog(Me) <> DialogResult.OK Then Return ""
            ' Returns the sheet's own Indice, not its combo position, because that is what Leer
            ' takes.
            If variasHojas Then indiceHoja = hojas(cbHoja.SelectedIndex).Indice
            fechaDatos = dtp.Value.Date
            If rbC.Checked Then Return "C"
            If rbT.Checked Then Return "T"
            Return "*"
        End Using
    End Function

    Private Sub OnCalcular(sender As Object, e As EventArgs)
        ' The rows of the table come from the file, so there is nothing to calculate without one.
        If _idFicheroEp <= 0 Then
            MessageBox.Show(Me, "Importa primero el fichero de LorneRel de " & NdeFieldConsultas.NombreAmbito(_ambito).ToLowerInvariant() & ": las filas de la tabla salen de él.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Me.Cursor = Cursors.WaitCursor
        ' The button stays disabled while the day is calculated and is re-enabled in Finally, even
        ' after an error.
        btCalcular.Enabled = False
        Try
            Dim aviso As String = ""
            ' CalcularDia returns False on failure. It may also succeed and still fill aviso with
            ' a warning, which is shown both in the status line and in a message box.
            Dim calculado As Boolean = NdeFieldConsultas.CalcularDia(_idAsunto, _fechaDatos, _idFicheroEp, _ambito, _authId, aviso)
            ' The grid reloads before the outcome is reported, so it shows what is stored whether
            ' or not the calculation succeeded.
            CargarGrid()
            If Not calculado Then
                lbEstado.Text = "No se ha podido calcular el día."
            ElseIf aviso <> "" Then
                lbEstado.Text = "Calculado. " & aviso
                MessageBox.Show(Me, aviso, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Else
                lbEstado.Text = "Calculado el " & _fechaDatos.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " (" & NdeFieldConsultas.NombreAmbito(_ambito).ToLowerInvariant() & ")."
            End If
        Catch ex As Exception
            MessageBox.Show(Me, "Error calculando: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            btCalcular.Enabled = True
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ' ============================================================
    ' TABLA Y FORMATO
    ' ============================================================

    Private Sub CargarGrid()
        ' Without a file, the grid is emptied and the label names the scope that has none.
        If _idFicheroEp <= 0 Then
            grid.DataSource = Nothing
            lbFichero.Text = "Sin fichero de " & NdeFieldConsultas.NombreAmbito(_ambito).ToLowerInvariant() & " importado"
            Return
        End If

        Dim dt As DataTable = NdeFieldConsultas.CargarTabla(_idAsunto, _fechaDatos, _idFicheroEp, _ambito)
        grid.DataSource = dt
        FormatearGrid()

        Dim wtxt As String = ""
        ' The WDUMP date comes from the first row with a non-null f_wdump. If no row has one, the
        ' suffix stays empty.
        For Each row As DataRow In dt.Rows
            If Not IsDBNull(row("f_wdump")) Then
                wtxt = " · WDUMP del " & Convert.ToDateTime(row("f_wdump"), Globalization.CultureInfo.InvariantCulture).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
                Exit For
            End If
        Next
        ' The label reads: the scope name in lower case, the data date, the row count and, when
        ' found, the WDUMP date, all separated by middle dots.
        lbFichero.Text = "Fichero LorneRel de " & NdeFieldConsultas.NombreAmbito(_ambito).ToLowerInvariant() & " del " & _fechaDatos.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " · " & dt.Rows.Count & " tipos NDE" & wtxt
    End Sub

    Private Sub FormatearGrid()
        ' Maps query column names to the headings of the LorneRel report, plus the four calculated
        ' columns and alta_report_dia.
        Dim cabeceras As New Dictionary(Of String, String) From {
            {"cod_nde", "NDE Type"}, {"total_joints", "Total No of Joints"},
            {"req_nde_total", "Total Joints Req'd to NDE"}, {"joints_welded", "No of Joints Welded"},
            {"required_nde", "No of Joints Required NDE"}, {"tested", "No of Joints Tested"},
            {"to_test", "No of Joints to Test"}, {"accepted", "No of Joints Accepted"},
            {"rejected", "No of Joints Rejected"}, {"repair_done", "No of Joints Repair Done"},
            {"to_repair", "No of Joints To Repair"}, {"tracers_selected", "No of Tracers Selected"},
            {"tracers_to_select", "No of Tracers To Select"}, {"remarks", "Remarks"},
            {"pending_report", "NDE PENDING REPORT"}, {"pending_lornerel", "NDE PENDING LORNEREL"},
            {"pending_access", "NDE PENDING ACCESS"}, {"pending", "NDE PENDING"},
            {"alta_report_dia", "En remesa ese día"}}
        ' Binding a new DataTable generates the columns afresh, which is why this runs after every
        ' load in CargarGrid.
        For Each c As DataGridViewColumn In grid.Columns
            Dim titulo As String = Nothing
            If cabeceras.TryGetValue(c.Name, titulo) Then
                c.HeaderText = titulo
            ElseIf c.Name = "orden" OrElse c.Name = "f_wdump" Then
                c.Visible = False
                Continue For
            End If
            ' Widths are 80 px for cod_nde, 120 px for remarks and 105 px for all others. Columns
            ' missing from the dictionary keep their query name as heading but still get width and
            ' alignment.
            c.Width = If(c.Name = "cod_nde", 80, 105)
            If c.Name = "remarks" Then c.Width = 120
            c.DefaultCellStyle.Alignment = If(c.Name = "cod_nde" OrElse c.Name = "remarks", _
                DataGridViewContentAlignment.MiddleLeft, DataGridViewContentAlignment.MiddleCenter)
            ' The four calculated columns get a dark header and a light fill, which sets them
            ' apart from the LorneRel columns.
            If Array.IndexOf(ColumnasSelrira, c.Name) >= 0 Then
                c.HeaderCell.Style.BackColor = Color.FromArgb(0, 32, 96)
                c.HeaderCell.Style.ForeColor = Color.White
                c.DefaultCellStyle.BackColor = Color.FromArgb(222, 234, 246)
            ElseIf c.Name = "alta_report_dia" Then
                c.DefaultCellStyle.BackColor = Color.FromArgb(240, 240, 240)
                c.DefaultCellStyle.ForeColor = Color.DimGray
            End If
        Next
        ' A 60 px header with wrapping lets the long report headings span several lines within the
        ' 105 px columns.
        grid.ColumnHeadersHeight = 60
        grid.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.True
    End Sub

    ''' <summary>
    ''' Returns "" when there is no current row or its cod_nde cell is empty; callers treat "" as
    ''' the whole day.
    ''' </summary>
    Private Function CodNdeSeleccionado() As String
        If grid.CurrentRow Is Nothing Then Return ""
        Dim c As DataGridViewCell = grid.CurrentRow.Cells("cod_nde")
        If c Is Nothing OrElse c.Value Is Nothing Then Return ""
        Return Convert.ToString(c.Value, Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Sub VerDesglose()
        Dim codNde As String = CodNdeSeleccionado()
        ' An empty code asks for the breakdown of the whole day. The breakdown depends on the day
        ' and scope, not on the file id.
        Dim dt As DataTable = NdeFieldConsultas.CargarDesglose(_idAsunto, _fechaDatos, _ambito, codNde, "")
        ' An empty result means nothing is stored for this day, scope and type, so the message
        ' points the user to Calcular.
        If dt.Rows.Count = 0 Then
            MessageBox.Show(Me, "No hay desglose guardado para " & If(codNde = "", "el día", codNde) & ". ¿Has pulsado Calcular?", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        MostrarTabla("Desglose " & If(codNde = "", "del día", codNde) & " — " & NdeFieldConsultas.NombreAmbito(_ambito).ToLowerInvariant() & " " & _fechaDatos.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture), dt)
    End Sub

    ' ============================================================
    ' AUDITORÍA
    ' ============================================================

    Private Sub OnAuditarDodo(sender As Object, e As EventArgs)
        ' Without a file the click does nothing and shows no message.
        If _idFicheroEp <= 0 Then Return
        Me.Cursor = Cursors.WaitCursor
        Try
            ' Shows, per NDE type, the required items that are still live according to Dodo, for
            ' this day, scope and file, in a separate window.
            Dim dt As DataTable = NdeFieldConsultas.AuditarDodo(_idAsunto, _fechaDatos, _ambito, _idFicheroEp)
            MostrarTabla("Auditoría contra Dodo — requeridos vivos por tipo NDE (" & NdeFieldConsultas.NombreAmbito(_ambito).ToLowerInvariant() & ")", dt)
        Catch ex As Exception
            MessageBox.Show(Me, "Error en la auditoría: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub OnAuditarWdump(sender As Object, e As EventArgs)
        If _idFicheroEp <= 0 Then Return
        Me.Cursor = Cursors.WaitCursor
        Try
            Dim fechaW As String = ""
            ' AuditarWdump fills fechaW with the date of the WDUMP it used, which goes into the
            ' window title.
            Dim dt As DataTable = NdeFieldConsultas.AuditarWdump(_idAsunto, _ambito, _idFicheroEp, fechaW)
            ' An empty table is reported as no WDUMP imported for the matter, and no window opens.
            If dt.Rows.Count = 0 Then
                MessageBox.Show(Me, "No hay ningún WDUMP importado para este asunto.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            MostrarTabla("Auditoría contra el WDUMP " & fechaW & " (" & NdeFieldConsultas.NombreAmbito(_ambito).ToLowerInvariant() & ")", dt)
        Catch ex As Exception
            MessageBox.Show(Me, "Error en la auditoría: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ' ============================================================
    ' EXPORTAR
    ' ============================================================

    ''' <summary>Sufijo del nombre del fichero según el ámbito elegido.</summary>
    Private Function SufijoAmbito() As String
        ' "*" and any other code both give ALL.
        Select Case _ambito
            Case "C" : Return "FIELD"
            Case "T" : Return "SHOP"
            Case Else : Return "ALL"
        End Select
    End Function

    ''' <summary>
    ''' The output is built from the stored content of the file, so one must be selected.
    ''' </summary>
    Private Sub OnExcel(sender As Object, e As EventArgs)
        If _idFicheroEp <= 0 Then
            MessageBox.Show(Me, "Importa primero el fichero de LorneRel.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Using sfd As New SaveFileDialog()
            sfd.Title = "Guardar la tabla NDE Field para el cliente"
            sfd.Filter = "Excel de LorneRel (*.xls)|*.xls"
            ' The default name is NDEWorkFront_SELRIRA_, then the scope suffix (FIELD, SHOP or
            ' ALL), then the data date as yyyyMMdd.
            sfd.FileName = "NDEWorkFront_SELRIRA_" & SufijoAmbito() & "_" & _fechaDatos.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture) & ".xls"
            If sfd.ShowDialog(Me) <> DialogResult.OK Then Return

            Me.Cursor = Cursors.WaitCursor
            Try
                ' The output starts from the stored LorneRel file, with the SELRIRA values
                ' for this day and scope filled in. It therefore keeps the layout of the
                ' imported file.
                Dim contenido As Byte() = NdeFieldConsultas.CargarContenido(_idFicheroEp)
                ' Read for the same day and scope as the grid. Each key maps to an array of
                ' nullable decimals.
                Dim valores As Dictionary(Of String, Nullable(Of Decimal)()) = NdeFieldConsultas.CargarValoresSelrira(_idAsunto, _fechaDatos, _ambito)
                Dim aviso As String = ""
                ' On failure Generar explains the reason in aviso, and nothing is opened.
                If Not NdeFieldFichero.Generar(contenido, sfd.FileName, valores, _ambito, aviso) Then
                    MessageBox.Show(Me, "No se ha podido generar el Excel: " & aviso, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                lbEstado.Text = "Generado " & sfd.FileName
                If MessageBox.Show(Me, "Generado." & vbCrLf & sfd.FileName & vbCrLf & vbCrLf & "¿Lo abro?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
                    ' UseShellExecute opens the saved file with the application associated with
                    ' its extension.
                    Process.Start(New ProcessStartInfo(sfd.FileName) With {.UseShellExecute = True})
                End If
            Catch ex As Exception
                MessageBox.Show(Me, "Error generando el Excel: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                Me.Cursor = Cursors.Default
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Unlike the Excel button, this needs no selected file. The summary is built from the matter
    ''' and scope, and the default name carries today's date rather than the data date.
    ''' </summary>
    Private Sub OnHistorico(sender As Object, e As EventArgs)
        Using sfd As New SaveFileDialog()
            sfd.Title = "Guardar el resumen NDE por semanas"
            sfd.Filter = "Excel (*.xls)|*.xls"
            sfd.FileName = "ResumenNDE_Historico_" & SufijoAmbito() & "_" & Date.Today.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture) & ".xls"
            If sfd.ShowDialog(Me) <> DialogResult.OK Then Return

            Me.Cursor = Cursors.WaitCursor
            Try
                Dim aviso As String = ""
                ' aviso carries the reason on failure; on success a non-empty aviso is appended to
                ' the confirmation.
                If Not NdeFieldHistoricoFichero.Generar(_idAsunto, _ambito, sfd.FileName, aviso) Then
                    MessageBox.Show(Me, aviso, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If
                lbEstado.Text = "Generado " & sfd.FileName
                Dim texto As String = "Generado." & vbCrLf & sfd.FileName
                If aviso <> "" Then texto &= vbCrLf & vbCrLf & aviso
                texto &= vbCrLf & vbCrLf & "¿Lo abro?"
                If MessageBox.Show(Me, texto, Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
                    Process.Start(New ProcessStartInfo(sfd.FileName) With {.UseShellExecute = True})
                End If
            Catch ex As Exception
                MessageBox.Show(Me, "Error generando el resumen: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                Me.Cursor = Cursors.Default
            End Try
        End Using
    End Sub

    ''' <summary>Abre (o trae al frente si ya está abierta) la ventana de Outstanding NDE.</summary>
    Private Sub OnOutstanding(sender As Object, e As EventArgs)
        ' IsDisposed also covers a window that was disposed without FormClosed clearing the field.
        If _frmOutstanding IsNot Nothing AndAlso Not _frmOutstanding.IsDisposed Then
            ' A minimized window is brought back maximized, not to its previous size.
            If _frmOutstanding.WindowState = FormWindowState.Minimized Then _frmOutstanding.WindowState = FormWindowState.Maximized
            _frmOutstanding.Activate()
            _frmOutstanding.BringToFront()
            Return
        End If
        _frmOutstanding = New NdeFieldOutstandingForm(_idAsunto)
        ' Clearing the field on close lets the next click create a fresh window.
        AddHandler _frmOutstanding.FormClosed, Sub(s, ev) _frmOutstanding = Nothing
        _frmOutstanding.Show()
        _frmOutstanding.Activate()
        _frmOutstanding.BringToFront()
    End Sub

    Private Sub OnLaboratorios(sender As Object, e As EventArgs)
        ' Same single-window handling as OnOutstanding, for the laboratories window.
        If _frmLaboratorios IsNot Nothing AndAlso Not _frmLaboratorios.IsDisposed Then
            If _frmLaboratorios.WindowState = FormWindowState.Minimized Then _frmLaboratorios.WindowState = FormWindowState.Maximized
            _frmLaboratorios.Activate()
            _frmLaboratorios.BringToFront()
            Return
        End If
        _frmLaboratorios = New NdeFieldLaboratoriosForm(_idAsunto)
        AddHandler _frmLaboratorios.FormClosed, Sub(s, ev) _frmLaboratorios = Nothing
        _frmLaboratorios.Show()
        _frmLaboratorios.Activate()
        _frmLaboratorios.BringToFront()
    End Sub

    ''' <summary>Ventana no modal con la tabla auditada y con exportar a CSV.</summary>
    Private Sub MostrarTabla(titulo As String, dt As DataTable)
        ' Each call opens a new, independent window. The CSV and Close lambdas capture this
        ' window's own table, title and form.
        Dim formTabla As New Form With {.Text = titulo, .StartPosition = FormStartPosition.CenterScreen, .Size = New Size(1200, 600)}
        Dim gv As New DataGridView With {.Dock = DockStyle.Fill, .DataSource = dt, .ReadOnly = True,
                                         .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
                                         .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells,
                                         .SelectionMode = DataGridViewSelectionMode.FullRowSelect}
        Dim pie As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 42, .FlowDirection = FlowDirection.RightToLeft}
        Dim btCsv As New Button With {.Text = "Exportar CSV", .Width = 120, .Height = 32}
        AddHandler btCsv.Click, Sub(s, e) ExportarCsv(dt, titulo, formTabla)
        Dim btCerrar As New Button With {.Text = "Cerrar", .Width = 90, .Height = 32}
        AddHandler btCerrar.Click, Sub(s, e) formTabla.Close()
        ' With right-to-left flow, the first control added, Cerrar, sits at the far right, and
        ' Exportar CSV sits to its left.
        pie.Controls.AddRange(New Control() {btCerrar, btCsv})
        Dim lbFilas As New Label With {.Dock = DockStyle.Top, .Height = 24, .ForeColor = Color.DimGray, .TextAlign = ContentAlignment.MiddleLeft, .Text = "  " & dt.Rows.Count.ToString(Globalization.CultureInfo.InvariantCulture) & " filas"}
        ' The filling grid is added first. Docked controls added later are laid out before it, so
        ' the label takes the top strip, the button bar takes the bottom, and the grid fills what
        ' remains.
        formTabla.Controls.Add(gv)
        formTabla.Controls.Add(lbFilas)
        formTabla.Controls.Add(pie)
        ' Show rather than ShowDialog, so the main form stays usable while audit or breakdown
        ' windows are open.
        formTabla.Show()
        formTabla.Activate()
        formTabla.BringToFront()
    End Sub

    Private Sub ExportarCsv(dt As DataTable, titulo As String, propietario As Form)
        Using sfd As New SaveFileDialog()
            sfd.Filter = "CSV (*.csv)|*.csv"
            sfd.FileName = "nde_field_" & DateTime.Now.ToString("yyyyMMdd_HHmm", Globalization.CultureInfo.InvariantCulture) & ".csv"
            ' The dialog is owned by the table window so that it appears over it.
            If sfd.ShowDialog(propietario) <> DialogResult.OK Then Return
            Dim sb As New System.Text.StringBuilder()
            ' The header row uses the DataTable column names, not the grid headings.
            sb.AppendLine(String.Join(";", dt.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName)))
            For Each row As DataRow In dt.Rows
                ' Values are formatted with the current culture, so numbers use the local decimal
                ' separator. Any semicolon inside a value becomes a comma so that it cannot split
                ' a column.
                sb.AppendLine(String.Join(";", row.ItemArray.Select(Function(v) Convert.ToString(v, Globalization.CultureInfo.CurrentCulture).Replace(";", ","))))
            Next
            Try
                ' Encoding.UTF8 writes a byte-order mark at the start of the file. Write errors
                ' are reported over the table window instead of propagating.
                IO.File.WriteAllText(sfd.FileName, sb.ToString(), System.Text.Encoding.UTF8)
                MessageBox.Show(propietario, "Exportado a " & sfd.FileName, titulo, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show(propietario, "Error exportando el CSV: " & ex.Message, titulo, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

End Class
