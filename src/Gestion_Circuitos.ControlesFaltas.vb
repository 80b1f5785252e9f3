' Builds the controls of the faults tab of the circuit-management form and exposes, through Friend
' getters, the values the user picks in them. The Crear functions each return a docked GroupBox or
' selector container laid out with a TableLayoutPanel, keep the interactive controls in form
' fields (_cboIsoFalta, _tbHojaFalta, _selDisciplinaFalta, _selEmpleadosFalta, the responsible
' boxes, description boxes and print radios), and wire their clicks to handlers such as
' guardar_faltas, cambiar_fechas_falta and imprimir_excel_lista_faltas. Those fields must be
' created before CargarFiltrosFaltas, CargarUbicacionFalta and the getters run; the getters that
' read a control return "", 0 or True while it is Nothing. CargarUbicacionFalta remembers the
' circuit last loaded in _idCircuitoIsoCargado, so a repeated call for the same circuit keeps what
' the user typed. Database reads go through Funciones built from _asunto, _auth_id and
' _id_cliente.
Partial Public Class Gestion_Circuitos
    Inherits System.Windows.Forms.Form

    ' Cajas del grupo "Responsables" de la pestaña de Faltas: al hacer clic se copia el empleado
    ' seleccionado en el filtro "Empleados".
    ' Descripción de la falta en castellano y en inglés.
    ' Opciones de impresión de la punch list: Solo cliente (por defecto) o Todas.
    ' Ubicación de la falta: isométrico (filtrado por el circuito) y hoja.

    'Sedes

    'declaro variables públicas

#Region "Construcción visual de la pestaña de Faltas"
    ''' <summary>Grupo "Ubicación de la falta": isométrico (desplegable) y hoja (texto libre).</summary>
    Private Function CrearGrupoUbicacionFalta() As System.Windows.Forms.Control
        Dim gb As New System.Windows.Forms.GroupBox() With {
            .Name = "gb_ubicacion_falta",
            .Text = "Ubicación de la falta",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 0, 3, 3),
            .Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold),
            .BackColor = PorcentajeEndGridEstilo.ColorUiFondoAlcance,
            .Padding = New Padding(4, 2, 4, 4)
        }
        ' The group box title is bold; giving the inner table its own regular font stops the bold
        ' ambient font from reaching the labels and inputs placed inside it.
        Dim tlp As New System.Windows.Forms.TableLayoutPanel() With {
            .Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 2, .Margin = New Padding(0),
            .Font = New System.Drawing.Font("Tahoma", 8.25!)
        }
        ' Column 0 is a fixed 62 px label column, column 1 takes all remaining width for the
        ' inputs, and column 2 is sized to its content, which is only the Nueva button.
        tlp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 62.0))
        tlp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0))
        tlp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.AutoSize))
        ' Two equal rows: the isometric row and the sheet row each get half the inner height.
        tlp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0))
        tlp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0))

        ' DropDown style lets the user type as well as pick; autocomplete suggests only names
        ' already in the list. Typed text is checked against the items later by IsometricoFaltaId,
        ' so text that matches no item yields id 0.
        _cboIsoFalta = New System.Windows.Forms.ComboBox() With {
            .Name = "cbo_iso_falta", .Dock = DockStyle.Fill, .DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDown,
            .AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend,
            .AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems,
            .BackColor = System.Drawing.Color.White, .Margin = New Padding(0, 2, 0, 2),
            .Font = New System.Drawing.Font("Tahoma", 8.25!)
        }
        ' Free-text sheet box; its value is read through HojaFaltaTexto, which passes it to
        ' CircuitoFaltaUbicacion.NormalizarHoja instead of returning it raw.
        _tbHojaFalta = New System.Windows.Forms.TextBox() With {
            .Name = "tb_hoja_falta", .Dock = DockStyle.Fill, .BackColor = System.Drawing.Color.White,
            .Margin = New Padding(0, 2, 0, 2), .Font = New System.Drawing.Font("Tahoma", 8.25!)
        }

        ' Botón "Nueva" (oculto por defecto).
        Dim btNuevaFalta As New System.Windows.Forms.Button() With {
            .Name = "bt_nueva_falta", .Text = "Nueva", .Width = 62, .Visible = False, .Dock = DockStyle.Fill,
            .Margin = New Padding(6, 2, 0, 2), .FlatStyle = System.Windows.Forms.FlatStyle.Flat,
            .Font = New System.Drawing.Font("Tahoma", 8.25!), .BackColor = PorcentajeEndGridEstilo.ColorUiFondoInforme,
            .UseVisualStyleBackColor = False, .Cursor = System.Windows.Forms.Cursors.Hand
        }
        btNuevaFalta.FlatAppearance.BorderColor = System.Drawing.Color.White
        ' The handler is attached even though the button starts hidden, so it only receives clicks
        ' once its Visible property is set to True.
        AddHandler btNuevaFalta.Click, AddressOf OnNuevaFalta

        ' Layout: captions in column 0, the combo and sheet box in column 1, and the Nueva button
        ' in column 2 of the second row, beside the sheet box.
        tlp.Controls.Add(EtiquetaUbicacion("Isométrico"), 0, 0)
        tlp.Controls.Add(_cboIsoFalta, 1, 0)
        tlp.Controls.Add(EtiquetaUbicacion("Hoja"), 0, 1)
        tlp.Controls.Add(_tbHojaFalta, 1, 1)
        tlp.Controls.Add(btNuevaFalta, 2, 1)
        gb.Controls.Add(tlp)
        Return gb
    End Function

    ''' <summary>
    ''' Shared caption builder for the location group; Dock Fill with MiddleLeft alignment keeps the
    ''' text vertically centred in its half-height row.
    ''' </summary>
    Private Shared Function EtiquetaUbicacion(texto As String) As System.Windows.Forms.Label
        Return New System.Windows.Forms.Label() With {
            .Text = texto, .Dock = DockStyle.Fill, .TextAlign = System.Drawing.ContentAlignment.MiddleLeft,
            .Font = New System.Drawing.Font("Tahoma", 8.25!), .BackColor = System.Drawing.Color.Transparent
        }
    End Function

    ''' <summary>
    ''' Origin group: two buttons stacked in one column, each filling half the height.
    ''' </summary>
    Private Function CrearGrupoOrigenFalta() As System.Windows.Forms.Control
        Dim gb As New System.Windows.Forms.GroupBox() With {
            .Name = "gb_origen_falta",
            .Text = "Origen",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 0, 3, 3),
            .Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold),
            .BackColor = PorcentajeEndGridEstilo.ColorUiFondoInforme,
            .Padding = New Padding(4, 2, 4, 4)
        }
        Dim tlp As New System.Windows.Forms.TableLayoutPanel() With {
            .Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2, .Margin = New Padding(0),
            .Font = New System.Drawing.Font("Tahoma", 8.25!)
        }
        tlp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0))
        tlp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0))
        tlp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0))

        ' Botón SOLVIREL: registra la falta con origen SOLVIREL (guardar_faltas).
        Dim origenSolvirel As System.Windows.Forms.Button = BotonFaltaMarcaje("bt_solvirel", "SOLVIREL", "Registra la falta con origen SOLVIREL")
        ' SOLVIREL, CLIENTE and the X button all call guardar_faltas. The clicked button arrives
        ' as sender and differs from the others only by Name, Text and Tag.
        AddHandler origenSolvirel.Click, AddressOf guardar_faltas
        ' Top row, the first origin option; the CLIENTE button goes in the row below.
        tlp.Controls.Add(origenSolvirel, 0, 0)

        ' Botón CLIENTE: registra la falta con origen CLIENTE.
        Dim origenCliente As System.Windows.Forms.Button = BotonFaltaMarcaje("bt_cliente", "CLIENTE", "Registra la falta con origen CLIENTE (responsable del contrato)")
        ' Same handler as the button above; guardar_faltas tells them apart only through the
        ' sender it receives.
        AddHandler origenCliente.Click, AddressOf guardar_faltas
        tlp.Controls.Add(origenCliente, 0, 1)

        gb.Controls.Add(tlp)
        Return gb
    End Function

    ''' <summary>Selector de disciplina de la falta (catalogo propio de faltas). Sin multiseleccion.</summary>
    Private Function CrearSelectorDisciplinaFalta() As System.Windows.Forms.Control
        ' Kept in a field because CargarFiltrosFaltas fills it and DisciplinaFaltaId reads its
        ' Seleccion; only its Contenedor is placed in the layout.
        _selDisciplinaFalta = New SelectorLista("Disciplina", "Buscar disciplina…", "disciplinas", False, 0, True, True)
        _selDisciplinaFalta.Contenedor.Margin = New Padding(0, 0, 3, 3)
        _selDisciplinaFalta.Contenedor.BackColor = PorcentajeEndGridEstilo.ColorUiFondoInforme
        ' Only the discipline selector sets AvisarSinDato; the employees selector below leaves it
        ' at its default.
        _selDisciplinaFalta.AvisarSinDato = True
        Return _selDisciplinaFalta.Contenedor
    End Function

    Private Function CrearSelectorEmpleadosFalta() As System.Windows.Forms.Control
        ' The employees selector's Seleccion is what CopiarEmpleadoFiltroA copies into the
        ' responsible boxes.
        _selEmpleadosFalta = New SelectorLista("Empleados", "Buscar empleado…", "empleados", False, 0, True, True)
        _selEmpleadosFalta.Contenedor.Margin = New Padding(0, 0, 3, 3)
        _selEmpleadosFalta.Contenedor.BackColor = PorcentajeEndGridEstilo.ColorUiFondoInforme
        Return _selEmpleadosFalta.Contenedor
    End Function

    Private Function CrearGrupoPersonasFalta() As System.Windows.Forms.Control
        Dim gb As New System.Windows.Forms.GroupBox() With {
            .Name = "gb_personas_falta",
            .Text = "Responsables",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 0, 3, 3),
            .Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold),
            .BackColor = PorcentajeEndGridEstilo.ColorUiFondoInforme,
            .Padding = New Padding(4, 2, 4, 4)
        }
        Dim tlp As New System.Windows.Forms.TableLayoutPanel() With {
            .Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 4, .Margin = New Padding(0),
            .Font = New System.Drawing.Font("Tahoma", 8.25!)
        }
        tlp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0))
        ' Rows alternate: a 16 px caption, then a box taking half of the remaining height; the
        ' same pattern repeats for the second person.
        tlp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 16.0))
        tlp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0))
        tlp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 16.0))
        tlp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0))
        tlp.Controls.Add(EtiquetaFaltaCampo("Abierta por"), 0, 0)
        _tbAbiertaPorFalta = TextBoxPersonaFalta("tb_abierta_por")
        ' The box is read-only, so from the user's side a click is the only way to fill it;
        ' AplicarResponsableFaltasClienteEnUi can also write it.
        AddHandler _tbAbiertaPorFalta.Click, AddressOf AlPulsarAbiertaPorFalta
        tlp.Controls.Add(_tbAbiertaPorFalta, 0, 1)
        tlp.Controls.Add(EtiquetaFaltaCampo("Responsable cierre"), 0, 2)
        _tbRespCierreFalta = TextBoxPersonaFalta("tb_resp_cierre")
        AddHandler _tbRespCierreFalta.Click, AddressOf AlPulsarRespCierreFalta
        tlp.Controls.Add(_tbRespCierreFalta, 0, 3)
        gb.Controls.Add(tlp)
        Return gb
    End Function

    ''' <summary>Descripción de la falta en castellano y en inglés.</summary>
    Private Function CrearGrupoDescripcionFalta() As System.Windows.Forms.Control
        Dim gb As New System.Windows.Forms.GroupBox() With {
            .Name = "gb_descripcion_falta",
            .Text = "Descripción",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 0, 3, 0),
            .Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold),
            .BackColor = PorcentajeEndGridEstilo.ColorUiFondoNotaUnion,
            .Padding = New Padding(4, 2, 4, 4)
        }
        Dim tlp As New System.Windows.Forms.TableLayoutPanel() With {
            .Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 2, .Margin = New Padding(0),
            .Font = New System.Drawing.Font("Tahoma", 8.25!)
        }
        tlp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0))
        tlp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0))
        ' Fila 0: cabeceras de idioma. Fila 1: las dos cajas de texto lado a lado.
        tlp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 15.0))
        tlp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0))

        ' Spanish description box; multiline with a vertical scroll bar so long texts stay inside
        ' the half-width column.
        _tbDescripcionFalta = New System.Windows.Forms.TextBox() With {
            .Name = "tb_descripcion", .Dock = DockStyle.Fill, .Multiline = True,
            .ScrollBars = System.Windows.Forms.ScrollBars.Vertical,
            .Font = New System.Drawing.Font("Tahoma", 8.25!), .BackColor = System.Drawing.Color.White
        }
        ' English description box in the right column; its trimmed text is returned by
        ' DescripcionEnFaltaTexto.
        _tbDescripcionEnFalta = New System.Windows.Forms.TextBox() With {
            .Name = "tb_descripcion_en", .Dock = DockStyle.Fill, .Multiline = True,
            .ScrollBars = System.Windows.Forms.ScrollBars.Vertical,
            .Font = New System.Drawing.Font("Tahoma", 8.25!), .BackColor = System.Drawing.Color.White
        }
        tlp.Controls.Add(EtiquetaIdiomaDescripcion("Castellano"), 0, 0)
        tlp.Controls.Add(EtiquetaIdiomaDescripcion("Inglés  ·  es el que ve MELMEBEX en el PL10"), 1, 0)
        tlp.Controls.Add(_tbDescripcionFalta, 0, 1)
        tlp.Controls.Add(_tbDescripcionEnFalta, 1, 1)
        gb.Controls.Add(tlp)
        Return gb
    End Function

    Private Shared Function EtiquetaIdiomaDescripcion(texto As String) As System.Windows.Forms.Label
        Return New System.Windows.Forms.Label() With {
            .Text = texto, .Dock = DockStyle.Fill, .TextAlign = System.Drawing.ContentAlignment.MiddleLeft,
            .Font = New System.Drawing.Font("Tahoma", 7.5!),
            .ForeColor = System.Drawing.Color.FromArgb(90, 100, 110),
            .BackColor = System.Drawing.Color.Transparent, .Margin = New Padding(0)
        }
    End Function

    ''' <summary>Texto de la descripción en inglés. Cadena vacía si la caja no existe.</summary>
    Friend Function DescripcionEnFaltaTexto() As String
        ' Trims surrounding spaces, e.g. "  Leak at weld  " becomes "Leak at weld"; a box not yet
        ' created yields "".
        Return If(_tbDescripcionEnFalta Is Nothing, "", _tbDescripcionEnFalta.Text.Trim())
    End Function

    ''' <summary>Grupo "Acciones": eliminar faltas, actualizar fecha, marcar corregidas / OK calidad
    ''' y opciones de impresión de la punch list.</summary>
    Private Function CrearGrupoAccionesFalta() As System.Windows.Forms.Control
        Dim gb As New System.Windows.Forms.GroupBox() With {
            .Name = "gb_acciones_falta",
            .Text = "Acciones",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold),
            .BackColor = PorcentajeEndGridEstilo.ColorUiFondoInforme,
            .Padding = New Padding(4, 2, 4, 4)
        }
        ' Six rows, two columns: the icon buttons share row 0, and the other controls span both
        ' columns.
        Dim tlp As New System.Windows.Forms.TableLayoutPanel() With {
            .Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 6, .Margin = New Padding(0),
            .Font = New System.Drawing.Font("Tahoma", 8.25!)
        }
        tlp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0))
        tlp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0))
        ' Fila compartida: el botón X y el botón calendario, lado a lado.
        tlp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28.0))
        ' The fixed rows take 28 px and 36 px; the four 22 % rows share the rest equally because
        ' their percentages are equal, e.g. 200 px inner height leaves 136 px, so 34 px each.
        tlp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 22.0))
        tlp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 22.0))
        tlp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 36.0))
        tlp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 22.0))
        tlp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 22.0))
        ' Botón X para eliminar las faltas seleccionadas.
        Dim btQuitarFalta As System.Windows.Forms.Button = IconoFaltaMarcaje("bt_menos", "menos1", "Elimina las faltas seleccionadas")
        ' The X button shares guardar_faltas with the origin buttons; the handler distinguishes
        ' them by the sender.
        AddHandler btQuitarFalta.Click, AddressOf guardar_faltas
        tlp.Controls.Add(btQuitarFalta, 0, 0)
        Dim btActualizarFecha As System.Windows.Forms.Button = IconoFaltaMarcaje("bt_actualizar", "calendario", "Actualiza la fecha de las faltas seleccionadas")
        ' Attached to MouseClick rather than Click, so it fires on a mouse click but not when the
        ' button is activated from the keyboard.
        AddHandler btActualizarFecha.MouseClick, AddressOf Me.cambiar_fechas_falta
        tlp.Controls.Add(btActualizarFecha, 1, 0)
        Dim btCorregida As System.Windows.Forms.Button = BotonFaltaMarcaje("bt_corregida", "Corregida", "Marca las faltas seleccionadas como corregidas")
        ' Corregida and OK Calidad share one handler; which action applies is decided from the
        ' sender button inside guardar_fechas_corregido_okcalidad.
        AddHandler btCorregida.Click, AddressOf guardar_fechas_corregido_okcalidad
        tlp.Controls.Add(btCorregida, 0, 1)
        ' Spanning both columns makes the button as wide as the X and calendar pair above it.
        tlp.SetColumnSpan(btCorregida, 2)
        Dim btOkCalidad As System.Windows.Forms.Button = BotonFaltaMarcaje("bt_ok_calidad", "OK Calidad", "Marca OK calidad en las faltas seleccionadas")
        AddHandler btOkCalidad.Click, AddressOf guardar_fechas_corregido_okcalidad
        tlp.Controls.Add(btOkCalidad, 0, 2)
        tlp.SetColumnSpan(btOkCalidad, 2)
        ' Dos opciones de imprimir, una debajo de otra: Solo cliente | Todas.
        Dim pnlOpcionesImpresion As New System.Windows.Forms.Panel() With {.Dock = DockStyle.Fill, .Margin = New Padding(0)}
        ' Checked by default, so printing starts in client-only mode; SoloClienteImpresionFaltas
        ' only checks whether Todas is selected.
        _rbImpFaltasCliente = New System.Windows.Forms.RadioButton() With {
            .Name = "rb_imp_faltas_cliente", .Text = "Solo cliente", .Checked = True, .AutoSize = True,
            .Font = New System.Drawing.Font("Tahoma", 7.5!), .Location = New System.Drawing.Point(2, 2),
            .BackColor = System.Drawing.Color.Transparent
        }
        ' Placed at y = 18, 16 px below the first radio, so both fit in the 36 px row.
        _rbImpFaltasTodas = New System.Windows.Forms.RadioButton() With {
            .Name = "rb_imp_faltas_todas", .Text = "Todas", .Checked = False, .AutoSize = True,
            .Font = New System.Drawing.Font("Tahoma", 7.5!), .Location = New System.Drawing.Point(2, 18),
            .BackColor = System.Drawing.Color.Transparent
        }
        pnlOpcionesImpresion.Controls.Add(_rbImpFaltasCliente)
        pnlOpcionesImpresion.Controls.Add(_rbImpFaltasTodas)
        tlp.Controls.Add(pnlOpcionesImpresion, 0, 3)
        tlp.SetColumnSpan(pnlOpcionesImpresion, 2)
        Dim btImprimir As System.Windows.Forms.Button = BotonFaltaMarcaje("bt_imprimir", "Imprimir", "Punch list del asunto (formato del cliente)")
        ' Uses MouseClick like the calendar button, so keyboard activation does not start the
        ' print.
        AddHandler btImprimir.MouseClick, AddressOf imprimir_excel_lista_faltas
        tlp.Controls.Add(btImprimir, 0, 4)
        tlp.SetColumnSpan(btImprimir, 2)
        gb.Controls.Add(tlp)
        Return gb
    End Function

    ''' <summary>Panel del resumen de faltas del circuito (se crea vacío).</summary>
    Private Function CrearPanelListadoFaltas() As System.Windows.Forms.Control
        ' Returned with no child controls; the top margin of 4 px separates it from the groups
        ' above.
        Return New System.Windows.Forms.GroupBox() With {
            .Name = "gb_listado",
            .Text = "Resumen de faltas del circuito",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 4, 0, 0),
            .Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold),
            .BackColor = PorcentajeEndGridEstilo.ColorUiFondoNotaCircuito,
            .Padding = New Padding(4)
        }
    End Function

    ''' <summary>Rellena las listas de Disciplina y Empleados de la pestaña de faltas: catálogo de
    ''' disciplinas de faltas del cliente y soldadores.</summary>
    Private Sub CargarFiltrosFaltas()
        ' Exits silently if the selectors have not been built, so the Crear selector functions
        ' must run first.
        If _selDisciplinaFalta Is Nothing OrElse _selEmpleadosFalta Is Nothing Then Exit Sub
        Dim Func As New Funciones(CStr(_asunto), _auth_id, _id_cliente)
        Dim idClienteFalta As Integer = 0
        ' _id_cliente is converted to text and parsed; a missing or non-numeric value leaves 0,
        ' which takes the empty-list branch.
        Integer.TryParse(Convert.ToString(_id_cliente), idClienteFalta)
        If idClienteFalta > 0 Then
            ' The catalogue is sorted numerically by num_orden_cliente through the UNSIGNED cast,
            ' so order "10" comes after "9" instead of after "1"; equal orders fall back to the
            ' client code.
            _selDisciplinaFalta.Cargar(Func.consulta_lista_string(
                "SELECT d.id_disciplica_faltas AS id, TRIM(d.cod_cliente) AS cod " &
                "FROM DodoM_circuitos_faltas_disciplina d " &
                "WHERE d.id_cliente = " & idClienteFalta.ToString(Globalization.CultureInfo.InvariantCulture) & " " &
                "ORDER BY CAST(d.num_orden_cliente AS UNSIGNED), d.cod_cliente"))
            Dim idDisFalta As Integer
            ' Preselects the client's discipline whose num_orden_cliente is 5; if the query
            ' returns nothing, non-numeric text or an id of 0 or less, the selection is left as
            ' Cargar left it.
            If Integer.TryParse(Func.Consulta_string(
                    "SELECT d.id_disciplica_faltas AS id FROM DodoM_circuitos_faltas_disciplina d " &
                    "WHERE d.id_cliente = " & idClienteFalta.ToString(Globalization.CultureInfo.InvariantCulture) &
                    "  AND d.num_orden_cliente = 5 LIMIT 1", "id"), idDisFalta) AndAlso idDisFalta > 0 Then
                _selDisciplinaFalta.SeleccionarPorId(idDisFalta)
            End If
        Else
            ' Without a valid client the discipline selector gets an empty list, so no discipline
            ' can be chosen and DisciplinaFaltaId returns 0.
            _selDisciplinaFalta.Cargar(New List(Of SelectorLista.Item))
        End If
        ' Employees are loaded whatever the client is: the welders returned by Empleado for the
        ' current date, reduced by SoloApellidosNombre to selector items.
        Dim itemsEmp As List(Of SelectorLista.Item) = SoloApellidosNombre(
            (New Empleado(_auth_id, New List(Of String), Now.ToShortDateString).getSoldadores))
        _selEmpleadosFalta.Cargar(itemsEmp)
    End Sub

    ''' <summary>Al hacer clic en las cajas de responsables se copia el empleado elegido en el
    ''' filtro Empleados.</summary>
    Private Sub AlPulsarAbiertaPorFalta(sender As Object, e As EventArgs)
        ' Both responsible boxes go through CopiarEmpleadoFiltroA, which does the checks and
        ' formatting.
        CopiarEmpleadoFiltroA(_tbAbiertaPorFalta)
    End Sub

    Private Sub AlPulsarRespCierreFalta(sender As Object, e As EventArgs)
        CopiarEmpleadoFiltroA(_tbRespCierreFalta)
    End Sub

    Private Sub CopiarEmpleadoFiltroA(destino As System.Windows.Forms.TextBox)
        ' Does nothing while the target box or the employees selector is not created.
        If destino Is Nothing OrElse _selEmpleadosFalta Is Nothing Then Exit Sub
        Dim sel As SelectorLista.Item = _selEmpleadosFalta.Seleccion
        If sel Is Nothing Then
            ' With no employee selected the user is told to pick one first and the target box
            ' keeps its current text.
            MsgBox("Elija antes un empleado en el filtro Empleados.", vbInformation)
            Exit Sub
        End If
        ' Writes the selected item as "(id) code", e.g. Id 42 with Cod "ABC" gives "(42) ABC"; the
        ' invariant culture keeps the id free of group separators.
        destino.Text = "(" & sel.Id.ToString(Globalization.CultureInfo.InvariantCulture) & ") " & sel.Cod
        ' White replaces the pale red background set by TextBoxPersonaFalta, showing that the box
        ' now has a value.
        destino.BackColor = System.Drawing.Color.White
    End Sub

    ''' <summary>Id de la disciplina de la falta elegida (lista Disciplina). 0 si no hay selección.</summary>
    Friend Function DisciplinaFaltaId() As Integer
        ' Returns 0 both when the selector is missing and when nothing is selected, so callers can
        ' treat 0 as no discipline.
        Return If(_selDisciplinaFalta Is Nothing OrElse _selDisciplinaFalta.Seleccion Is Nothing, 0, _selDisciplinaFalta.Seleccion.Id)
    End Function

#End Region

#Region "Ubicación de la falta (iso + hoja)"
    ''' <summary>Rellena el combo de isométricos de la pestaña Faltas con los isométricos del circuito
    ''' indicado y deja vacía la hoja.</summary>
    Private Sub CargarUbicacionFalta(idCircuito As Integer)
        ' Returns early when the combo does not exist or the same circuit is already loaded, so
        ' reselecting a circuit does not wipe the isometric and sheet the user entered.
        If _cboIsoFalta Is Nothing OrElse idCircuito = _idCircuitoIsoCargado Then Exit Sub
        ' Stored before querying, so a later call with the same id returns early even when this
        ' load found no rows.
        _idCircuitoIsoCargado = idCircuito
        Dim Func As New Funciones(CStr(_asunto), _auth_id, _id_cliente)
        ' The table is built with fixed id and nombre columns so the combo always binds the same
        ' members, even for circuit 0, which leaves the list empty.
        Dim dtIso As New DataTable()
        dtIso.Columns.Add("id", GetType(Integer))
        dtIso.Columns.Add("nombre", GetType(String))
        If idCircuito > 0 Then
            ' Isométricos de las uniones del circuito.
            Dim joinsIso As String = CircuitoSpoolAsignacion.SqlLeftJoinUnionesPorCircuito("c", _asunto, "trm")
            ' DISTINCT is needed because several unions can share one isometric; ORDER BY 2 sorts
            ' by the name column. A Nothing result is handled below and leaves the list empty.
            Dim dtIsos As System.Data.DataTable = Func.Consulta_datatable_sin_aviso(
                "SELECT DISTINCT i.id_isometrico AS id, " &
                "       CONVERT(i.cod_isometrico USING latin1) AS nombre " &
                "FROM gstpr_wm_circuitos c " & joinsIso &
                "INNER JOIN gstpr_wm_isometricos i " &
                "        ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL " &
                "WHERE c.id_circuito = " & idCircuito.ToString(Globalization.CultureInfo.InvariantCulture) & " " &
                " AND c.f_eliminar IS NULL ORDER BY 2", 30)
            If dtIsos IsNot Nothing Then
                For Each r As DataRow In dtIsos.Rows
                    ' Rows are copied into the local table with invariant integer conversion so
                    ' the bound values are plain Integers.
                    dtIso.Rows.Add(Convert.ToInt32(r("id"), Globalization.CultureInfo.InvariantCulture), Convert.ToString(r("nombre")))
                Next
            End If
        End If
        ' Binding a list to a ComboBox selects its first item, so the selection and text are
        ' cleared right after to start with no isometric chosen.
        Func.cargar_combobox2(_cboIsoFalta, dtIso, "nombre", "id")
        _cboIsoFalta.SelectedIndex = -1
        _cboIsoFalta.Text = ""
        ' The sheet is cleared together with the isometric because it refers to a sheet of the
        ' previous circuit's isometric.
        If _tbHojaFalta IsNot Nothing Then _tbHojaFalta.Text = ""
    End Sub


    ''' <summary>Id del isométrico elegido en el combo de la ubicación de la falta. 0 si no hay ninguno o
    ''' si el texto no coincide con un elemento de la lista.</summary>
    Friend Function IsometricoFaltaId() As Integer
        If _cboIsoFalta Is Nothing Then Return 0
        ' Example: items {12 "ISO-A", 15 "ISO-B"}, ISO-A selected but the text edited to "iso-b":
        ' the selected name does not match, the loop finds ISO-B case-insensitively and returns
        ' 15; "ISO-C" returns 0.
        Dim txt As String = _cboIsoFalta.Text.Trim()
        Dim idSel As Integer = EnteroComboFalta(_cboIsoFalta)
        ' Se acepta el elemento seleccionado si el texto está vacío o coincide con su nombre.
        If idSel > 0 Then
            ' counNomSel starts True, so a selected item is accepted when its row cannot be read
            ' or the text is empty.
            Dim counNomSel As Boolean = True
            Dim drvSel As System.Data.DataRowView = TryCast(_cboIsoFalta.SelectedItem, System.Data.DataRowView)
            If drvSel IsNot Nothing AndAlso txt <> "" Then
                counNomSel = String.Equals(Convert.ToString(drvSel("nombre")).Trim(), txt, StringComparison.OrdinalIgnoreCase)
            End If
            If counNomSel Then Return idSel
        End If
        ' Texto escrito: debe coincidir con un elemento existente del combo.
        If txt = "" Then Return 0
        ' Scans every item because typed text does not set SelectedValue; the first
        ' case-insensitive name match wins.
        For i As Integer = 0 To _cboIsoFalta.Items.Count - 1
            Dim drvIt As System.Data.DataRowView = TryCast(_cboIsoFalta.Items(i), System.Data.DataRowView)
            If drvIt Is Nothing Then Continue For
            If String.Equals(Convert.ToString(drvIt("nombre")).Trim(), txt, StringComparison.OrdinalIgnoreCase) Then
                Return Convert.ToInt32(drvIt("id"), Globalization.CultureInfo.InvariantCulture)
            End If
        Next
        Return 0
    End Function

    ''' <summary>Texto normalizado de la hoja escrita. Cadena vacía si la caja no existe.</summary>
    Friend Function HojaFaltaTexto() As String
        ' A missing box gives ""; otherwise the raw text goes through NormalizarHoja before being
        ' returned.
        Return If(_tbHojaFalta Is Nothing, "", CircuitoFaltaUbicacion.NormalizarHoja(_tbHojaFalta.Text))
    End Function

    Private Shared Function EnteroComboFalta(cbo As System.Windows.Forms.ComboBox) As Integer
        ' SelectedValue is Nothing when no item is selected, and DBNull when the bound id cell is
        ' null; both mean no value.
        If cbo Is Nothing OrElse cbo.SelectedValue Is Nothing OrElse IsDBNull(cbo.SelectedValue) Then Return 0
        Dim v As Integer
        ' Parses with the invariant culture; a value that is not an integer returns 0 instead of
        ' throwing.
        Return If(Integer.TryParse(Convert.ToString(cbo.SelectedValue, Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, v), v, 0)
    End Function

    ''' <summary>True si, al imprimir, debe salir la punch list del cliente.</summary>
    Friend Function SoloClienteImpresionFaltas() As Boolean
        ' True unless the Todas radio exists and is checked, so a tab not yet built prints the
        ' client-only list.
        Return If(_rbImpFaltasTodas IsNot Nothing AndAlso _rbImpFaltasTodas.Checked, False, True)
    End Function

    ''' <summary>Texto de "Responsables Cliente" del contrato del asunto (DodoM_contrato_cliente).
    ''' Cadena vacía si no hay dato.</summary>
    Friend Function ResponsableFaltasClienteTexto() As String
        Dim Func As New Funciones(CStr(_asunto), _auth_id, _id_cliente)
        ' NULLIF and IFNULL turn a null or blank column into ''; appending "" turns a Nothing
        ' result into "", and Trim removes surrounding spaces.
        Return (Func.Consulta_string("SELECT IFNULL(NULLIF(TRIM(c.responsable_faltas_cliente),''), '') AS txt " &
                        "FROM DodoM_contrato_cliente c WHERE c.f_eliminar IS NULL " &
                        "AND c.id_asunto = " & _asunto.ToString(Globalization.CultureInfo.InvariantCulture) & " LIMIT 1",
                        "txt") & "").Trim()
    End Function

    ''' <summary>Pone el responsable del cliente como valor del campo "Abierta por". No hace nada si
    ''' el contrato no lo indica.</summary>
    Friend Sub AplicarResponsableFaltasClienteEnUi()
        Dim txt As String = ResponsableFaltasClienteTexto()
        ' Leaves the current "Abierta por" text alone when the contract gives no responsible or
        ' the box does not exist.
        If txt = "" OrElse _tbAbiertaPorFalta Is Nothing Then Exit Sub
        ' The contract text is written as is, not in the "(id) code" form that
        ' CopiarEmpleadoFiltroA uses.
        _tbAbiertaPorFalta.Text = txt
        _tbAbiertaPorFalta.BackColor = System.Drawing.Color.White
    End Sub

#End Region

#Region "Fábrica de controles comunes a la pestaña de Faltas"
    ''' <summary>
    ''' Small italic grey caption placed in the 16 px rows above each responsible box.
    ''' </summary>
    Private Shared Function EtiquetaFaltaCampo(texto As String) As System.Windows.Forms.Label
        Return New System.Windows.Forms.Label() With {
            .Text = texto, .Dock = DockStyle.Fill, .TextAlign = System.Drawing.ContentAlignment.MiddleLeft,
            .Font = New System.Drawing.Font("Tahoma", 7.5!, System.Drawing.FontStyle.Italic),
            .ForeColor = System.Drawing.Color.FromArgb(60, 70, 80),
            .Margin = New Padding(0)
        }
    End Function

    ''' <summary>
    ''' Builds a radio button docked to the left with the given name, caption and initial checked
    ''' state.
    ''' </summary>
    Private Shared Function RadioFalta(nombre As String, texto As String, marcado As Boolean) As System.Windows.Forms.RadioButton
        Return New System.Windows.Forms.RadioButton() With {
            .Name = nombre, .Text = texto, .AutoSize = True, .Checked = marcado, .Dock = DockStyle.Left,
            .Margin = New Padding(2, 2, 0, 0), .Font = New System.Drawing.Font("Tahoma", 8.25!),
            .BackColor = System.Drawing.Color.Transparent
        }
    End Function

    ''' <summary>Caja de persona del grupo "Responsables" (solo lectura; se rellena al hacer clic).</summary>
    Private Shared Function TextBoxPersonaFalta(nombre As String) As System.Windows.Forms.TextBox
        ' ReadOnly blocks typing; the pale red background marks the box as empty until a value is
        ' copied in, and the hand cursor signals that clicking fills it.
        Return New System.Windows.Forms.TextBox() With {
            .Name = nombre, .Dock = DockStyle.Fill, .Font = New System.Drawing.Font("Tahoma", 8.25!),
            .Margin = New Padding(0, 0, 0, 4), .ReadOnly = True,
            .BackColor = System.Drawing.Color.FromArgb(255, 235, 235), .Cursor = System.Windows.Forms.Cursors.Hand
        }
    End Function

    Private Shared Function BotonFaltaMarcaje(nombre As String, texto As String, ayuda As String) As System.Windows.Forms.Button
        ' The help text passed in is stored in Tag, not shown on the button; the white 1 px border
        ' set below is the only outline of the flat button.
        Dim bt As New System.Windows.Forms.Button() With {
            .Name = nombre, .Text = texto, .Tag = ayuda, .Dock = DockStyle.Fill, .Margin = New Padding(1),
            .Font = New System.Drawing.Font("Tahoma", 8.25!), .FlatStyle = System.Windows.Forms.FlatStyle.Flat,
            .BackColor = PorcentajeEndGridEstilo.ColorUiFondoInforme, .UseVisualStyleBackColor = False,
            .ForeColor = System.Drawing.Color.FromArgb(40, 40, 40), .Visible = True
        }
        bt.FlatAppearance.BorderSize = 1
        bt.FlatAppearance.BorderColor = System.Drawing.Color.White
        Return bt
    End Function

    ''' <summary>Botón de marcaje con icono de fondo; el texto de ayuda se guarda en Tag.</summary>
    Private Shared Function IconoFaltaMarcaje(nombre As String, imagen As String, ayuda As String) As System.Windows.Forms.Button
        Dim bt As New System.Windows.Forms.Button() With {
            .Name = nombre, .Tag = ayuda, .Dock = DockStyle.Fill, .Margin = New Padding(1),
            .FlatStyle = System.Windows.Forms.FlatStyle.Flat,
            .BackColor = PorcentajeEndGridEstilo.ColorUiFondoInforme, .UseVisualStyleBackColor = False,
            .TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText,
            .BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom, .Visible = True
        }
        bt.FlatAppearance.BorderSize = 1
        bt.FlatAppearance.BorderColor = System.Drawing.Color.White
        ' The image is looked up by resource name; GetObject returns Nothing for a name not in the
        ' resources, leaving the button without an icon.
        bt.BackgroundImage = CType(My.Resources.Resources.ResourceManager.GetObject(imagen), System.Drawing.Image)
        Return bt
    End Function
#End Region

End Class
