' Shows a modal form for recording a new fault against a circuit, validates the input and inserts
' it as one row in DodoM_circuitos_faltas, then writes an entry to the circuit action log. Nueva
' checks the circuit and, when a union is given, looks up that union's isometric. It then calls
' PedirDatos, which builds the form, wires its handlers and returns a Datos object only when the
' save button passes its checks. The remaining shared helpers load the combo data (disciplines,
' isometrics of the circuit or of the whole matter, employees, the contract's client fault owner)
' and turn the control selections into ids.
Imports System.ComponentModel
Imports System.Data
Imports System.Drawing
Imports System.Windows.Forms

Public NotInheritable Class CircuitoDlgFalta

    ''' <summary>Disciplina sugerida al registrar la falta de circuito (otras se eligen en el combo).</summary>
    Public Const DisciplinaPorDefecto As String = "Piping"

    ''' <summary>
    ''' The private constructor prevents instances; every member is Shared and is reached through
    ''' Nueva.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Formulario de alta de una falta del circuito (tabla <c>DodoM_circuitos_faltas</c>). Con
    ''' <paramref name="idUnion"/> &gt; 0 el isométrico queda fijado al de la unión;
    ''' <paramref name="referencia"/> va en el título.
    ''' Registro con <paramref name="authId"/> en e_crear y en el log de circuito.
    ''' </summary>
    Public Shared Function Nueva(owner As Form, fn As Funciones, authId As Integer, idAsunto As Integer,
                                 idCircuito As Integer,
                                 Optional idUnion As Integer = 0,
                                 Optional referencia As String = "") As Boolean
        ' A missing helper or a non-positive circuit id stops the flow before any query runs or
        ' any form opens; the caller receives False.
        If fn Is Nothing OrElse idCircuito <= 0 Then
            MsgBox("Seleccione un circuito para registrar la falta.", MsgBoxStyle.Information)
            Return False
        End If

        ' The client id only scopes the discipline list, so a client id of 0 leaves that combo
        ' empty and saving is then refused.
        Dim idCliente As Integer = fn._id_cliente
        Dim idIsoDeUnion As Integer = 0
        ' The union's isometric is resolved before the form opens, so PedirDatos can preselect it
        ' and lock the field. An id of 0 means there is no union or the union has no isometric.
        If idUnion > 0 Then idIsoDeUnion = IsometricoDeUnion(fn, idUnion)

        Dim d As Datos = PedirDatos(owner, fn, authId, idAsunto, idCliente, referencia,
                                    idCircuito, idIsoDeUnion)
        ' Nothing means the user cancelled or closed the form, so nothing is inserted or logged.
        If d Is Nothing Then Return False

        ' The date is formatted with the invariant culture, so the stored text does not depend on
        ' the machine's regional settings. f_crear takes the full current timestamp.
        Dim registro As New Hashtable From {
            {"id_circuito", idCircuito},
            {"tipo_falta", d.Tipo},
            {"origen", d.Origen},
            {"id_disciplica_faltas", d.IdDisciplina},
            {"descripcion", d.Descripcion},
            {"id_isometrico", d.IdIsometrico},
            {"hoja", d.Hoja},
            {"f_falta", Date.Today.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)},
            {"resp_cierre", d.RespCierre},
            {"e_crear", authId},
            {"f_crear", Now()}
        }
        ' "Abierta por:" solo se informa en las faltas de origen SOLVIREL.
        If d.AbiertaPor > 0 Then registro("abierta_por") = d.AbiertaPor
        ' The optional columns are added only when they have a value, so an absent union, unit,
        ' English text or document is left out of the row instead of being written as 0 or an
        ' empty string.
        If idUnion > 0 Then registro("id_union") = idUnion
        If d.IdUnidad > 0 Then registro("id_unidad") = d.IdUnidad
        If d.DescripcionEn <> "" Then registro("descripcion_en") = d.DescripcionEn
        If d.Documento <> "" Then registro("documento") = d.Documento

        ' The helper takes a list of rows; a single row is wrapped in a list, and a result of 0 or
        ' less is treated as a failed insert. In that case no log entry is written.
        If fn.insert_multiple_tabla(New List(Of Hashtable) From {registro}, "DodoM_circuitos_faltas") <= 0 Then
            MsgBox("No se pudo guardar la falta.", MsgBoxStyle.Exclamation)
            Return False
        End If

        ' The log detail joins type, origin, discipline, isometric and sheet. For example, type B,
        ' discipline 7, isometric 120, sheet 2/5 and union 45 give "B <origin> · disc 7 · iso 120
        ' H2/5 · union 45". Without a union the last part is omitted.
        CircuitoAccionLog.Registrar(fn, authId.ToString(Globalization.CultureInfo.InvariantCulture), idAsunto,
                                    New Integer() {idCircuito}, "FALTA_ALTA", "GESTION",
                                    "DodoM_circuitos_faltas",
                                    d.Tipo & " " & d.Origen & " · disc " & d.IdDisciplina.ToString(Globalization.CultureInfo.InvariantCulture) & " · iso " & d.IdIsometrico.ToString(Globalization.CultureInfo.InvariantCulture) & " H" & d.Hoja & If(idUnion > 0, " · union " & idUnion.ToString(Globalization.CultureInfo.InvariantCulture), ""))
        ' Returning True tells the caller that the row was inserted and logged.
        Return True
    End Function

    ''' <summary>
    ''' Builds the form and blocks until it closes. The result is Nothing unless the save handler
    ''' has filled resultado and set DialogResult.OK.
    ''' </summary>
    Private Shared Function PedirDatos(owner As Form, fn As Funciones, authId As Integer, idAsunto As Integer,
                                       idCliente As Integer, referencia As String,
                                       idCircuito As Integer, idIsoDeUnion As Integer) As Datos
        ' These locals are declared outside the Using block so the lambdas below can capture and
        ' change them. resultado is read after the form is disposed.
        Dim iso As ComboBox = Nothing
        Dim sinCircuito As CheckBox = Nothing
        Dim isoTodo As DataTable = Nothing
        Dim isoCirc As DataTable = Nothing
        Dim origenCliente As RadioButton = Nothing
        Dim responsableFaltasCliente As String = ""
        Dim origenSolvirel As RadioButton = Nothing
        Dim abiertaPor As TextBox = Nothing
        Dim selAbierta As SelectorLista = Nothing
        Dim refrescarOrigen As Action = Nothing
        Dim tipoA As RadioButton = Nothing, tipoB As RadioButton = Nothing, tipoC As RadioButton = Nothing
        Dim disc As ComboBox = Nothing
        Dim descripcion As TextBox = Nothing
        Dim selCierre As SelectorLista = Nothing
        Dim hoja As TextBox = Nothing
        Dim descEn As TextBox = Nothing
        Dim resultado As Datos = Nothing
        Using dlg As New Form()
            dlg.Text = "Nueva falta" & If(referencia <> "", " · " & referencia, "")
            dlg.FormBorderStyle = FormBorderStyle.FixedDialog
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.MinimizeBox = False
            dlg.MaximizeBox = False
            dlg.Width = 660
            dlg.Height = 560
            dlg.BackColor = PorcentajeEndGridEstilo.ColorUiFondoInforme
            If owner IsNot Nothing Then dlg.Owner = owner

            ' The table has eleven rows. Row 9 is an empty 8-pixel spacer and row 10 holds the
            ' buttons spanning both columns. The two description rows share the leftover height
            ' 55/45.
            Dim layout As New TableLayoutPanel With {
                .Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 11,
                .Padding = New Padding(12), .BackColor = PorcentajeEndGridEstilo.ColorUiFondoInforme}
            layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110))
            layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
            layout.RowStyles.Add(New RowStyle(SizeType.Percent, 55)) 'Descripción
            layout.RowStyles.Add(New RowStyle(SizeType.Percent, 45)) 'Descripción EN
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 56)) 'Abierta por
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 56)) 'Resp. cierre
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 8))
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 40))

            ' Tipo de falta
            Dim tipoLista As New FlowLayoutPanel With {
                .Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight,
                .WrapContents = False, .BackColor = Color.Transparent}
            ' Type A starts checked. Tipo D has no field and is chosen on save when none of A, B
            ' or C is checked.
            tipoA = New RadioButton With {.Text = "A", .AutoSize = True, .Checked = True, .Margin = New Padding(0, 6, 12, 0)}
            tipoB = New RadioButton With {.Text = "B", .AutoSize = True, .Margin = New Padding(0, 6, 12, 0)}
            tipoC = New RadioButton With {.Text = "C", .AutoSize = True, .Margin = New Padding(0, 6, 12, 0)}
            Dim tipoD As New RadioButton With {.Text = "D", .AutoSize = True, .Margin = New Padding(0, 6, 0, 0)}
            tipoD.ForeColor = Color.FromArgb(150, 60, 0)
            tipoLista.Controls.AddRange(New Control() {tipoA, tipoB, tipoC, tipoD})

            ' Origen
            Dim origenLista As New FlowLayoutPanel With {
                .Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight,
                .WrapContents = False, .BackColor = Color.Transparent}
            ' The first origin option starts checked, so "Abierta por" initially shows the
            ' employee selector.
            origenSolvirel = New RadioButton With {.Text = "SOLVIREL", .AutoSize = True, .Checked = True, .Margin = New Padding(0, 6, 12, 0)}
            origenCliente = New RadioButton With {.Text = "CLIENTE", .AutoSize = True, .Margin = New Padding(0, 6, 0, 0)}
            origenLista.Controls.AddRange(New Control() {origenSolvirel, origenCliente})

            ' Disciplina
            disc = ComboDisciplinas(fn, idCliente)

            ' Descripción
            descripcion = New TextBox With {
                .Dock = DockStyle.Fill, .Multiline = True, .ScrollBars = ScrollBars.Vertical,
                .BackColor = Color.White}

            ' Descripción EN: obligatoria en las faltas de origen CLIENTE.
            descEn = New TextBox With {
                .Dock = DockStyle.Fill, .Multiline = True, .ScrollBars = ScrollBars.Vertical,
                .BackColor = Color.White}

            ' Isométrico: lista de los del circuito; "todo el asunto" amplía la lista a todos
            ' los isométricos del asunto.
            isoCirc = TablaIsometricosCircuito(fn, idCircuito, idAsunto)
            ' The whole-matter list is loaded only when first needed, either by the union fallback
            ' below or the checkbox handler, and is then reused.
            isoTodo = Nothing
            ' The combo is editable with autocomplete, so the typed text can differ from the
            ' selected item; ResolverIdCombo reconciles the two on save.
            iso = New ComboBox With {
                .Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDown,
                .AutoCompleteMode = AutoCompleteMode.SuggestAppend,
                .AutoCompleteSource = AutoCompleteSource.ListItems, .BackColor = Color.White}
            sinCircuito = New CheckBox With {
                .Text = "todo el asunto", .AutoSize = True, .Margin = New Padding(6, 6, 0, 0)}
            sinCircuito.ForeColor = Color.FromArgb(150, 60, 0)
            Dim isoFila As New TableLayoutPanel With {
                .Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1,
                .Margin = New Padding(0), .BackColor = Color.Transparent}
            isoFila.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            isoFila.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
            isoFila.Controls.Add(iso, 0, 0)
            isoFila.Controls.Add(sinCircuito, 1, 0)
            ' The combo starts bound to the isometrics of the circuit's unions.
            fn.cargar_combobox2(iso, isoCirc, "nombre", "id")

            ' Hoja del plano (p.ej. 4 o 2/5) + nota aclaratoria.
            hoja = New TextBox With {.Width = 90, .BackColor = Color.White, .Margin = New Padding(0, 4, 12, 0)}
            Dim hojaLista As New FlowLayoutPanel With {
                .Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight,
                .WrapContents = False, .BackColor = Color.Transparent}
            ' The note shows accepted sheet formats and explains that the unit is not entered: on
            ' save it is derived from the chosen isometric.
            Dim hojaNota As Label = EtiquetaEnLinea("4 · 2/5    ·    la unidad sale del área del isométrico")
            hojaNota.ForeColor = Color.FromArgb(90, 100, 110)
            hojaLista.Controls.AddRange(New Control() {hoja, hojaNota})

            ' Disciplina en su fila.
            disc.Dock = DockStyle.None
            disc.Width = 230
            disc.Margin = New Padding(0, 4, 0, 0)
            Dim discLista As New FlowLayoutPanel With {
                .Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight,
                .WrapContents = False, .BackColor = Color.Transparent}
            discLista.Controls.Add(disc)

            ' A single employee list is loaded once and handed to both selectors. The opener
            ' defaults to the current user.
            Dim empleados = ItemsEmpleados(fn)
            selAbierta = SelectorEmpleados("Abierta por", empleados)
            selCierre = SelectorEmpleados("Resp. cierre", empleados)
            selAbierta.SeleccionarPorId(authId)

            ' Abierta por: caja de texto con el responsable (fijo, del contrato) si origen CLIENTE;
            ' selector de empleados (por defecto el usuario) si SOLVIREL.
            Dim abiertaContenedor As New Panel With {.Dock = DockStyle.Fill}
            selAbierta.Contenedor.Dock = DockStyle.Fill
            abiertaPor = New TextBox With {
                .Dock = DockStyle.Top, .ReadOnly = True, .Visible = False, .BackColor = Color.White}
            abiertaContenedor.Controls.Add(selAbierta.Contenedor)
            abiertaContenedor.Controls.Add(abiertaPor)
            abiertaPor.BringToFront()
            responsableFaltasCliente = ResponsableFaltasClienteTexto(fn, idAsunto)

            ' With right-to-left flow, the first control added, Guardar, appears at the far right.
            Dim botones As New FlowLayoutPanel With {
                .Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft,
                .WrapContents = False, .BackColor = Color.Transparent}
            Dim btnGuardar As Button = BotonDlg("Guardar")
            Dim btnCancelar As Button = BotonDlg("Cancelar")
            btnCancelar.DialogResult = DialogResult.Cancel
            botones.Controls.AddRange(New Control() {btnGuardar, btnCancelar})
            ' Escape or Cancelar closes the form with DialogResult.Cancel, so PedirDatos returns
            ' Nothing.
            dlg.CancelButton = btnCancelar

            layout.Controls.Add(Etiqueta("Tipo"), 0, 0)
            layout.Controls.Add(tipoLista, 1, 0)
            layout.Controls.Add(Etiqueta("Origen"), 0, 1)
            layout.Controls.Add(origenLista, 1, 1)
            layout.Controls.Add(Etiqueta("Isométrico"), 0, 2)
            layout.Controls.Add(isoFila, 1, 2)
            layout.Controls.Add(Etiqueta("Hoja"), 0, 3)
            layout.Controls.Add(hojaLista, 1, 3)
            layout.Controls.Add(Etiqueta("Disciplina"), 0, 4)
            layout.Controls.Add(discLista, 1, 4)
            layout.Controls.Add(Etiqueta("Descripción"), 0, 5)
            layout.Controls.Add(descripcion, 1, 5)
            Dim lblDescEn As Label = Etiqueta("Descripción EN")
            lblDescEn.ForeColor = Color.FromArgb(90, 100, 110)
            layout.Controls.Add(lblDescEn, 0, 6)
            layout.Controls.Add(descEn, 1, 6)
            layout.Controls.Add(Etiqueta("Abierta por"), 0, 7)
            layout.Controls.Add(abiertaContenedor, 1, 7)
            layout.Controls.Add(Etiqueta("Resp. cierre"), 0, 8)
            layout.Controls.Add(selCierre.Contenedor, 1, 8)
            layout.Controls.Add(botones, 0, 10)
            layout.SetColumnSpan(botones, 2)
            dlg.Controls.Add(layout)

            ' Acceso desde una unión: el isométrico queda fijado.
            If idIsoDeUnion > 0 Then
                SeleccionarComboId(iso, idIsoDeUnion)
                ' A negative index means the union's isometric is not among the circuit's
                ' isometrics. The list is widened to the whole matter and the search is repeated.
                If iso.SelectedIndex < 0 Then
                    ' El isométrico no está en la lista del circuito: se amplía la lista al asunto.
                    isoTodo = TablaIsometricosAsunto(fn, idAsunto)
                    fn.cargar_combobox2(iso, isoTodo, "nombre", "id")
                    sinCircuito.Checked = True
                    SeleccionarComboId(iso, idIsoDeUnion)
                End If
                ' Both controls are disabled, so the isometric taken from the union cannot be
                ' changed.
                iso.Enabled = False
                sinCircuito.Enabled = False
            End If

            ' "Todo el asunto": recarga la lista (circuito o asunto) conservando el texto escrito.
            AddHandler sinCircuito.CheckedChanged,
                Sub(s, e)
                    ' The guard mirrors the disabled checkbox: a union-fixed list is never
                    ' reloaded.
                    If idIsoDeUnion > 0 Then Exit Sub
                    ' Rebinding replaces the items and selection. The typed text is saved, the
                    ' selection cleared and the text restored, so switching lists keeps what the
                    ' user wrote; ResolverIdCombo then matches it against the new list.
                    Dim txtIso As String = iso.Text
                    If sinCircuito.Checked Then
                        If isoTodo Is Nothing Then isoTodo = TablaIsometricosAsunto(fn, idAsunto)
                        fn.cargar_combobox2(iso, isoTodo, "nombre", "id")
                    Else
                        fn.cargar_combobox2(iso, isoCirc, "nombre", "id")
                    End If
                    iso.SelectedIndex = -1
                    iso.Text = txtIso
                End Sub

            ' Origen: con CLIENTE, "abierta por" es el responsable del contrato; con SOLVIREL,
            ' el selector de empleados.
            refrescarOrigen = Sub()
                                  If origenCliente.Checked Then
                                      ' Without a client fault owner on the contract, client
                                      ' origin cannot be used. The form warns and switches back to
                                      ' the other origin, which fires the handlers again and takes
                                      ' the Else branch.
                                      If responsableFaltasCliente = "" Then
                                          MsgBox("El contrato del asunto no tiene responsable_faltas_cliente.",
                                                 MsgBoxStyle.Exclamation)
                                          origenSolvirel.Checked = True
                                          Exit Sub
                                      End If
                                      abiertaPor.Text = responsableFaltasCliente
                                      abiertaPor.Visible = True
                                      selAbierta.Contenedor.Visible = False
                                  Else
                                      abiertaPor.Visible = False
                                      selAbierta.Contenedor.Visible = True
                                      ' Switching back resets the opener to the current user,
                                      ' discarding any earlier pick.
                                      selAbierta.SeleccionarPorId(authId)
                                  End If
                              End Sub
            AddHandler origenCliente.CheckedChanged, Sub(s, e) refrescarOrigen.Invoke()
            AddHandler origenSolvirel.CheckedChanged, Sub(s, e) refrescarOrigen.Invoke()

            AddHandler btnGuardar.Click,
                Sub(s, e)
                    ' The nested If falls through to D. For example, with A, B and C all unchecked
                    ' the type is "D".
                    Dim tipo As String = If(tipoA.Checked, "A", If(tipoB.Checked, "B", If(tipoC.Checked, "C", "D")))
                    Dim origen As String = If(origenSolvirel.Checked, "SOLVIREL", "CLIENTE")
                    Dim idDisc As Integer = EnteroCombo(disc)
                    Dim desc As String = descripcion.Text.Trim()
                    Dim respCierre As Integer = IdSeleccionado(selCierre)
                    Dim abiertaPorId As Integer = 0
                    ' The isometric id comes from the typed text, not only from the selection. A
                    ' name not in the current list gives 0 and blocks the save.
                    Dim idIso As Integer = ResolverIdCombo(iso)
                    Dim hojaTxt As String = NormalizarHoja(hoja.Text)
                    ' Checks run in a fixed order (isometric, sheet, out-of-circuit confirmation,
                    ' client rules, required fields), and each failure leaves the form open with
                    ' its inputs unchanged.
                    If idIso <= 0 Then
                        MsgBox("Indique el isométrico donde está la falta." & vbCrLf &
                               "Si no aparece en la lista, marque «todo el asunto».",
                               MsgBoxStyle.Information)
                        Exit Sub
                    End If
                    If hojaTxt = "" Then
                        MsgBox("Indique la hoja del plano: 4, o 2/5 si el plano viene paginado.", MsgBoxStyle.Information)
                        Exit Sub
                    End If
                    ' Isométrico fuera del circuito: se avisa y se pide confirmación.
                    If sinCircuito.Checked AndAlso idIsoDeUnion <= 0 AndAlso Not IdEnTabla(isoCirc, idIso) Then
                        Dim r = MsgBox("Ese isométrico no cuelga de este test pack en el welding map." & vbCrLf & vbCrLf &
                                       "Suele ser un error al teclear el circuito o el isométrico." & vbCrLf &
                                       "¿Guardar la falta así de todos modos?",
                                       MsgBoxStyle.YesNo Or MsgBoxStyle.Critical)
                        If r <> MsgBoxResult.Yes Then Exit Sub
                    End If
                    ' With client origin the opener is the contract's owner text, not an employee,
                    ' so abiertaPorId stays 0 and Nueva writes no abierta_por. In that case the
                    ' English description is required.
                    If String.Equals(origen, "CLIENTE", StringComparison.OrdinalIgnoreCase) Then
                        If responsableFaltasCliente = "" Then
                            MsgBox("El contrato del asunto no tiene responsable_faltas_cliente.", MsgBoxStyle.Information)
                            Exit Sub
                        End If
                        ' El punch list del cliente se emite en inglés.
                        If descEn.Text.Trim() = "" Then
                            MsgBox("Indique la descripción en inglés." & vbCrLf & vbCrLf &
                                   "El punch list de MELMEBEX se emite en inglés y es el texto que aparece " &
                                   "en la columna «Punch item Description».", MsgBoxStyle.Information)
                            Exit Sub
                        End If
                    Else
                        abiertaPorId = IdSeleccionado(selAbierta)
                    End If
                    ' The "who opens" check applies only to the non-client origin, and the message
                    ' lists it only then.
                    If idDisc <= 0 OrElse desc = "" OrElse respCierre <= 0 _
                       OrElse (Not String.Equals(origen, "CLIENTE", StringComparison.OrdinalIgnoreCase) AndAlso abiertaPorId <= 0) Then
                        MsgBox("Indique disciplina, descripción" & If(String.Equals(origen, "CLIENTE", StringComparison.OrdinalIgnoreCase), "", ", quién abre") & " y el responsable de cierre.",
                               MsgBoxStyle.Information)
                        Exit Sub
                    End If
                    ' The unit is looked up from the matter and the isometric at save time. A
                    ' value of 0 leaves id_unidad out of the row.
                    resultado = New Datos With {
                        .Tipo = tipo, .Origen = origen, .IdDisciplina = idDisc,
                        .Descripcion = desc, .AbiertaPor = abiertaPorId, .RespCierre = respCierre,
                        .IdIsometrico = idIso, .Hoja = hojaTxt,
                        .IdUnidad = CircuitoFaltaUbicacion.UnidadDeIsometrico(fn, idAsunto, idIso),
                        .DescripcionEn = descEn.Text.Trim(), .Documento = ""}
                    ' Setting DialogResult before Close makes ShowDialog return OK, which is the
                    ' only path that keeps resultado.
                    dlg.DialogResult = DialogResult.OK
                    dlg.Close()
                End Sub

            ' When owner is Nothing, ShowDialog still works without a parent.
            If dlg.ShowDialog(owner) <> DialogResult.OK Then Return Nothing
        End Using
        Return resultado
    End Function

    ''' <summary>
    ''' Builds a flat dialog button with a white border on the report background colour.
    ''' </summary>
    Private Shared Function BotonDlg(texto As String) As Button
        Dim b As New Button With {
            .Text = texto, .Width = 90, .FlatStyle = FlatStyle.Flat,
            .BackColor = PorcentajeEndGridEstilo.ColorUiFondoInforme,
            .UseVisualStyleBackColor = False}
        b.FlatAppearance.BorderColor = Color.White
        b.FlatAppearance.BorderSize = 1
        Return b
    End Function

    ''' <summary>
    ''' Left-aligned label that fills its table cell, used for the form's first column.
    ''' </summary>
    Private Shared Function Etiqueta(texto As String) As Label
        Return New Label With {
            .Text = texto, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft,
            .BackColor = Color.Transparent}
    End Function

    ''' <summary>
    ''' Returns the contract's client fault owner for the matter, ignoring deleted contracts. The
    ''' SQL turns NULL or blank into an empty string, and a Nothing result is also mapped to "". An
    ''' empty string is what disables client origin.
    ''' </summary>
    Private Shared Function ResponsableFaltasClienteTexto(fn As Funciones, idAsunto As Integer) As String
        If idAsunto <= 0 Then Return ""
        Dim t = fn.Consulta_string("SELECT IFNULL(NULLIF(TRIM(c.responsable_faltas_cliente),''), '') AS txt " &
                                   "FROM DodoM_contrato_cliente c WHERE c.f_eliminar IS NULL AND c.id_asunto = " &
                                   idAsunto.ToString(Globalization.CultureInfo.InvariantCulture) & " LIMIT 1", "txt")
        Return If(t, "").Trim()
    End Function

    ''' <summary>
    ''' The discipline rows are copied into a fresh id/nombre table, keeping only rows whose id
    ''' parses as a positive integer. Sorting is numeric by the client's order number, then by code.
    ''' </summary>
    Private Shared Function ComboDisciplinas(fn As Funciones, idCliente As Integer) As ComboBox
        Dim c As New ComboBox With {
            .Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList, .BackColor = Color.White}
        Dim dt As New DataTable()
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("nombre", GetType(String))
        If idCliente > 0 Then
            Dim tbl = fn.Consulta_datatable_sin_aviso("SELECT d.id_disciplica_faltas AS id, TRIM(d.cod_cliente) AS nombre " &
                        "FROM DodoM_circuitos_faltas_disciplina d WHERE d.id_cliente = " & idCliente.ToString(Globalization.CultureInfo.InvariantCulture) &
                        " ORDER BY CAST(d.num_orden_cliente AS UNSIGNED), d.cod_cliente", 30)
            If tbl IsNot Nothing Then
                For Each r As DataRow In tbl.Rows
                    Dim idD As Integer
                    If Integer.TryParse(Convert.ToString(r("id")), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, idD) AndAlso idD > 0 Then
                        dt.Rows.Add(idD, Convert.ToString(r("nombre")))
                    End If
                Next
            End If
        End If
        fn.cargar_combobox2(c, dt, "nombre", "id")
        ' The default discipline is matched by name, ignoring case and spaces. If it is absent,
        ' the first item is chosen; an empty list leaves no selection, so EnteroCombo returns 0.
        SeleccionarComboPorTexto(c, DisciplinaPorDefecto)
        If c.SelectedIndex < 0 AndAlso c.Items.Count > 0 Then c.SelectedIndex = 0
        Return c
    End Function

    ''' <summary>
    ''' Employees whose code does not parse as an integer are skipped, because selectors identify
    ''' items by integer id.
    ''' </summary>
    Private Shared Function ItemsEmpleados(fn As Funciones) As List(Of SelectorLista.Item)
        Dim items As New List(Of SelectorLista.Item)()
        For Each em In MiActividadTareasConsultas.CargarEmpleadosAsignables(fn)
            Dim idEm As Integer
            If Integer.TryParse(em.Cod, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, idEm) Then
                items.Add(New SelectorLista.Item(idEm, em.Nombre))
            End If
        Next
        Return items
    End Function

    ''' <summary>
    ''' Builds a searchable employee selector with missing-value warnings enabled, loaded with the
    ''' given items.
    ''' </summary>
    Private Shared Function SelectorEmpleados(titulo As String, empleados As List(Of SelectorLista.Item)) As SelectorLista
        Dim sel As New SelectorLista(titulo, "Buscar empleado…", "empleados", False, 0, True, True)
        sel.Contenedor.Margin = New Padding(0, 0, 0, 2)
        sel.Contenedor.BackColor = PorcentajeEndGridEstilo.ColorUiFondoInforme
        sel.AvisarSinDato = True
        sel.Cargar(empleados)
        Return sel
    End Function

    ''' <summary>
    ''' Returns 0 when there is no selector or nothing is selected. The save checks treat 0 as a
    ''' missing value.
    ''' </summary>
    Private Shared Function IdSeleccionado(sel As SelectorLista) As Integer
        If sel Is Nothing OrElse sel.Seleccion Is Nothing Then Return 0
        Return sel.Seleccion.Id
    End Function

    ''' <summary>
    ''' Items are expected to be DataRowView rows with an "id" column, and other item types are
    ''' skipped. If no row matches, the selection is left unchanged, so callers check SelectedIndex
    ''' afterwards.
    ''' </summary>
    Private Shared Sub SeleccionarComboId(cbo As ComboBox, id As Integer)
        If cbo Is Nothing OrElse id <= 0 Then Exit Sub
        For i As Integer = 0 To cbo.Items.Count - 1
            Dim r = TryCast(cbo.Items(i), DataRowView)
            If r IsNot Nothing AndAlso Convert.ToInt32(r("id"), Globalization.CultureInfo.InvariantCulture) = id Then
                cbo.SelectedIndex = i
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns 0 for no selection, DBNull, or a value that does not parse as an integer.
    ''' </summary>
    Private Shared Function EnteroCombo(cbo As ComboBox) As Integer
        If cbo Is Nothing OrElse cbo.SelectedValue Is Nothing OrElse IsDBNull(cbo.SelectedValue) Then Return 0
        Dim v As Integer
        Return If(Integer.TryParse(Convert.ToString(cbo.SelectedValue, Globalization.CultureInfo.InvariantCulture),
                  Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, v), v, 0)
    End Function

    ''' <summary>Isométrico asociado a una unión (id_isometrico), para fijar el campo al marcar la unión.</summary>
    Private Shared Function IsometricoDeUnion(fn As Funciones, idUnion As Integer) As Integer
        If idUnion <= 0 Then Return 0
        Dim v As Integer
        Return If(Integer.TryParse(fn.Consulta_string("SELECT IFNULL(u.id_isometrico, 0) AS id FROM gstpr_wm_uniones u " &
                  "WHERE u.id_union = " & idUnion.ToString(Globalization.CultureInfo.InvariantCulture) &
                  " AND u.f_eliminar IS NULL LIMIT 1", "id"), v), v, 0)
    End Function

    ''' <summary>Isométricos de las uniones del circuito.</summary>
    Private Shared Function TablaIsometricosCircuito(fn As Funciones, idCircuito As Integer, idAsunto As Integer) As DataTable
        ' The empty id/nombre table is returned for a missing circuit or a Nothing query result,
        ' so the combo always gets a table with the expected columns.
        Dim sinDato = TablaIdNombre()
        If idCircuito <= 0 Then Return sinDato
        Dim join As String = CircuitoSpoolAsignacion.SqlLeftJoinUnionesPorCircuito("c", idAsunto, "trm")
        Dim dt = fn.Consulta_datatable_sin_aviso("SELECT DISTINCT i.id_isometrico AS id, " &
                  "       CONVERT(i.cod_isometrico USING latin1) AS nombre " &
                  "FROM gstpr_wm_circuitos c " & join &
                  "INNER JOIN gstpr_wm_isometricos i " &
                  "        ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL " &
                  "WHERE c.id_circuito = " & idCircuito.ToString(Globalization.CultureInfo.InvariantCulture) &
                  "  AND c.f_eliminar IS NULL ORDER BY 2", 30)
        Return If(dt, sinDato)
    End Function

    ''' <summary>Todos los isométricos del asunto: pool para la excepción "todo el asunto".</summary>
    Private Shared Function TablaIsometricosAsunto(fn As Funciones, idAsunto As Integer) As DataTable
        Dim sinDato = TablaIdNombre()
        If idAsunto <= 0 Then Return sinDato
        Dim dt = fn.Consulta_datatable_sin_aviso("SELECT i.id_isometrico AS id, " &
                  "       CONVERT(i.cod_isometrico USING latin1) AS nombre " &
                  "FROM gstpr_wm_isometricos i WHERE i.f_eliminar IS NULL " &
                  "AND i.id_asunto = " & idAsunto.ToString(Globalization.CultureInfo.InvariantCulture) & " ORDER BY 2", 30)
        Return If(dt, sinDato)
    End Function

    ''' <summary>
    ''' Returns the two-column id/nombre schema that every combo here binds to with
    ''' cargar_combobox2.
    ''' </summary>
    Private Shared Function TablaIdNombre() As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("nombre", GetType(String))
        Return dt
    End Function

    ''' <summary>
    ''' An auto-sized inline label whose top margin lines its text up with the adjacent text box.
    ''' </summary>
    Private Shared Function EtiquetaEnLinea(texto As String) As Label
        Return New Label With {
            .Text = texto, .AutoSize = True, .Margin = New Padding(0, 8, 6, 0),
            .BackColor = Color.Transparent}
    End Function

    ''' <summary>
    ''' Selects the first row whose trimmed name equals the text, ignoring case. Blank text or no
    ''' match leaves the selection as it was.
    ''' </summary>
    Private Shared Sub SeleccionarComboPorTexto(cbo As ComboBox, texto As String)
        If cbo Is Nothing OrElse String.IsNullOrWhiteSpace(texto) Then Exit Sub
        Dim objetivo = texto.Trim()
        For i As Integer = 0 To cbo.Items.Count - 1
            Dim r = TryCast(cbo.Items(i), DataRowView)
            If r IsNot Nothing AndAlso
               String.Equals(Convert.ToString(r("nombre")).Trim(), objetivo, StringComparison.OrdinalIgnoreCase) Then
                cbo.SelectedIndex = i
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>Id del isométrico según el texto escrito: el seleccionado si coincide con el texto;
    ''' si no, el primero de la lista con ese nombre. Devuelve 0 si el nombre no existe.</summary>
    Private Shared Function ResolverIdCombo(cbo As ComboBox) As Integer
        If cbo Is Nothing Then Return 0
        Dim id = EnteroCombo(cbo)
        Dim txt = cbo.Text.Trim()
        If id > 0 Then
            Dim sel = TryCast(cbo.SelectedItem, DataRowView)
            If sel Is Nothing OrElse txt = "" OrElse
               String.Equals(Convert.ToString(sel("nombre")).Trim(), txt, StringComparison.OrdinalIgnoreCase) Then
                Return id
            End If
        End If
        If txt = "" Then Return 0
        For i As Integer = 0 To cbo.Items.Count - 1
            Dim r = TryCast(cbo.Items(i), DataRowView)
            If r IsNot Nothing AndAlso
               String.Equals(Convert.ToString(r("nombre")).Trim(), txt, StringComparison.OrdinalIgnoreCase) Then
                Return Convert.ToInt32(r("id"), Globalization.CultureInfo.InvariantCulture)
            End If
        Next
        Return 0
    End Function

    ''' <summary>Normaliza la hoja del plano (p.ej. 4 o 2/5).</summary>
    Private Shared Function NormalizarHoja(texto As String) As String
        Return CircuitoFaltaUbicacion.NormalizarHoja(texto)
    End Function

    ''' <summary>
    ''' Checks whether the id appears in the table's "id" column, skipping DBNull values. A null
    ''' table or an id of 0 or less gives False, so an unlisted isometric triggers the confirmation.
    ''' </summary>
    Private Shared Function IdEnTabla(dt As DataTable, id As Integer) As Boolean
        If dt Is Nothing OrElse id <= 0 Then Return False
        For Each r As DataRow In dt.Rows
            If Not IsDBNull(r("id")) AndAlso Convert.ToInt32(r("id"), Globalization.CultureInfo.InvariantCulture) = id Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Holds the values validated by the save handler. AbiertaPor is 0 for client origin, and
    ''' IdUnidad is 0 when no unit is found.
    ''' </summary>
    Public NotInheritable Class Datos
        Public Property Tipo As String = ""
        Public Property Origen As String = ""
        Public Property IdDisciplina As Integer
        Public Property Descripcion As String = ""
        Public Property AbiertaPor As Integer
        Public Property RespCierre As Integer
        Public Property IdIsometrico As Integer
        Public Property Hoja As String = ""
        Public Property IdUnidad As Integer
        Public Property DescripcionEn As String = ""
        Public Property Documento As String = ""
    End Class

End Class
