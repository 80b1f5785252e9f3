' Builds this form's whole control tree in code. The form gets a five-row root table: a status
' line, a top split with the filter and option groups beside the scope grid and its batch summary,
' a 198 px action band, a notes row filled by ConstruirUiNotas, and the joint detail area.
' ConstruirUi creates each control, stores most of them in form fields, and wires their events to
' handler methods of this class, so it has to run before any handler or other code reads those
' fields. Order inside the method matters in places: visibility helpers run only after the
' controls they touch exist, and the order of Adds decides which docked child claims space first.
' It ends by creating, but not starting, a 300 ms filter timer.
Partial Class PorcentajeEnd_Marcaje
    Inherits Form

    ''' <summary>
    ''' Every call creates a new root table, adds it to Me.Controls, and overwrites the control
    ''' fields with fresh instances. Running it a second time would leave the first tree on the
    ''' form, still wired to the same handlers, so it is meant to run once per form instance.
    ''' </summary>
    Private Sub ConstruirUi()
        ' The root is the form's only direct child and fills the client area. Each of its five
        ' rows gets exactly one child, added near the end of this method.
        Dim root As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 5
        }
        ' The percent rows share whatever height the absolute rows leave: 28 + 198 + 36 = 262 px.
        ' For example, with an 862 px client area, 600 px remain, so the top split gets 38% (228
        ' px) and the detail area gets 62% (372 px).
        With root.RowStyles
            ' Row 0 holds lblEstado. It stays 28 px whatever the form size.
            .Add(New RowStyle(SizeType.Absolute, 28))
            .Add(New RowStyle(SizeType.Percent, 38))
            ' This 198 px row holds tplAcciones. Inside it, tplCenter needs 36 + 68 + 68 = 172 px,
            ' plus the group box caption and padding. Shrinking this row clips the bottom tool
            ' row.
            .Add(New RowStyle(SizeType.Absolute, 198))
            ' This is row 3. Its height is fixed, so whatever ConstruirUiNotas puts there has to
            ' fit 36 px.
            .Add(New RowStyle(SizeType.Absolute, 36))
            .Add(New RowStyle(SizeType.Percent, 62))
        End With

        ' Only alignment is set here. The label is placed in root row 0 at the end of the method
        ' and starts with no text.
        lblEstado = New Label() With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}

        ' splitTop fills root row 1, the 38% band. Its left cell gets topLeft and its right cell
        ' gets gbAmbitoMarcaje.
        Dim splitTop As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1
        }
        With splitTop.ColumnStyles
            ' The left 28% holds the global filters and option groups. The right 72% holds the
            ' scope grid.
            .Add(New ColumnStyle(SizeType.Percent, 28))
            .Add(New ColumnStyle(SizeType.Percent, 72))
        End With

        ' topLeft stacks the global filter strip above the 2×2 grid of option groups. Only the
        ' grid stretches when the form is resized.
        Dim topLeft As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
        With topLeft.RowStyles
            .Add(New RowStyle(SizeType.Absolute, 34))
            .Add(New RowStyle(SizeType.Percent, 100))
        End With

        ' WrapContents is False and AutoScroll keeps its default, so the three controls stay on
        ' one 34 px line. Any control that does not fit the 28% column is cut off, not wrapped.
        Dim filtrosGlobal As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(2, 4, 2, 2),
            .WrapContents = False
        }
        btLimpiarFiltrosCalidad = New Button() With {
            .Text = "Limpiar filtros",
            .Width = 100,
            .Height = 26
        }
        AddHandler btLimpiarFiltrosCalidad.Click, AddressOf OnLimpiarFiltrosCalidad

        ' Checked is set in the initializer before the handler is attached, so the starting True
        ' value does not call OnFiltroCalidadChanged.
        chkFiltroConjunto = New CheckBox() With {
            .Text = "Filtro conjunto (AND)",
            .AutoSize = True,
            .Checked = True,
            .Margin = New Padding(8, 6, 0, 0)
        }
        AddHandler chkFiltroConjunto.CheckedChanged, AddressOf OnFiltroCalidadChanged

        ' The stop button starts hidden. Nothing in this method shows it, so only code elsewhere
        ' in the class makes it reachable.
        btDetener = New Button() With {
            .Text = "Detener",
            .Width = 72,
            .Height = 26,
            .Margin = New Padding(8, 3, 0, 0),
            .Visible = False,
            .ForeColor = Color.DarkRed
        }
        AddHandler btDetener.Click, AddressOf OnDetenerOperaciones

        ' Add order is display order in the left-to-right flow: clear filters, the AND checkbox,
        ' then the stop button.
        filtrosGlobal.Controls.Add(btLimpiarFiltrosCalidad)
        filtrosGlobal.Controls.Add(chkFiltroConjunto)
        filtrosGlobal.Controls.Add(btDetener)

        ' grids fills the lower row of topLeft, which is whatever height remains below the 34 px
        ' strip.
        Dim grids As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 2
        }
        ' Two columns and two rows at 50% each give the four option groups equal quarters of the
        ' left panel below the 34 px global filter strip.
        For i As Integer = 0 To 1
            grids.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
            grids.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
        Next

        ' Each group box gets a Name equal to its field name, so it can also be found through a
        ' parent's Controls collection by that key.
        gbSeleccionarUnidad = New GroupBox() With {.Name = "gbSeleccionarUnidad", .Text = "Seleccionar unidad", .Dock = DockStyle.Fill}
        gbSeleccionarTecnico = New GroupBox() With {.Name = "gbSeleccionarTecnico", .Text = "Seleccionar tecnico_calidad", .Dock = DockStyle.Fill}
        gbCampoTaller = New GroupBox() With {.Name = "gbCampoTaller", .Text = "Campo / taller", .Dock = DockStyle.Fill}
        gbReservado = New GroupBox() With {
            .Name = "gbReservado",
            .Text = "Opciones",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(6)
        }

        ' The options are stacked top to bottom without wrapping. If the quarter cell is too
        ' short, the lower options are cut off, not moved into a new column.
        Dim pnlOpcionesAmbito As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .Padding = New Padding(2, 4, 2, 2)
        }
        ' As with chkFiltroConjunto, the True start value is set before the handler is attached,
        ' so it raises no OnSoloConProduccionChanged call.
        chkSoloConProduccion = New CheckBox() With {
            .Text = "Aplicar solo con producción",
            .AutoSize = True,
            .Checked = True,
            .Margin = New Padding(0, 0, 0, 6)
        }
        AddHandler chkSoloConProduccion.CheckedChanged, AddressOf OnSoloConProduccionChanged
        pnlOpcionesAmbito.Controls.Add(chkSoloConProduccion)

        ' Fila con fecha de producción
        Dim pnlFila1 As New FlowLayoutPanel() With {
            .FlowDirection = FlowDirection.LeftToRight,
            .AutoSize = True,
            .WrapContents = False,
            .Margin = New Padding(0, 0, 0, 4)
        }
        ' pnlFila1 is AutoSize and does not wrap, so it is as wide as the label plus the 120 px
        ' picker. It keeps the two on one line inside the vertical stack.
        With pnlFila1.Controls
            .Add(New Label() With {.Text = "Fecha:", .AutoSize = True, .Margin = New Padding(0, 4, 4, 0)})
            ' No ValueChanged handler is attached to the picker here. A date change alone triggers
            ' nothing in this method; only toggling chkFiltrarFechaProduccion is wired.
            dtpFechaProduccion = New DateTimePicker() With {
                .Width = 120,
                .Format = DateTimePickerFormat.Short,
                .ShowCheckBox = False,
                .Value = Date.Today,
                .Margin = New Padding(0, 0, 0, 0)
            }
            .Add(dtpFechaProduccion)
        End With
        ' The date row is one item of the vertical stack. It sits below the production checkbox
        ' and above the date-filter checkbox.
        pnlOpcionesAmbito.Controls.Add(pnlFila1)

        ' "Filtrar por fecha prod." en su propia fila — no se recorta
        chkFiltrarFechaProduccion = New CheckBox() With {
            .Text = "Filtrar por fecha prod.",
            .AutoSize = True,
            .Checked = False,
            .Margin = New Padding(0, 0, 0, 0)
        }
        ' OnFiltroDetalleChanged is also the handler for chkSoloSugeridas and chkSoloBatchPend
        ' further down. Toggling any of the three goes through the same method.
        AddHandler chkFiltrarFechaProduccion.CheckedChanged, AddressOf OnFiltroDetalleChanged
        pnlOpcionesAmbito.Controls.Add(chkFiltrarFechaProduccion)


        ' Checked is never set, so this option starts False.
        chkRemesaInformeIgnorarFiltros = New CheckBox() With {
            .Text = "Remesa/informe: ignorar filtros generales",
            .AutoSize = True,
            .Margin = New Padding(0, 8, 0, 0)
        }
        AddHandler chkRemesaInformeIgnorarFiltros.CheckedChanged, AddressOf OnRemesaInformeIgnorarFiltrosChanged
        pnlOpcionesAmbito.Controls.Add(chkRemesaInformeIgnorarFiltros)


        ' The option stack goes into the bottom-right quarter. The box's 6 px padding keeps it off
        ' the caption and the borders.
        gbReservado.Controls.Add(pnlOpcionesAmbito)
        ' Controls.Add takes column then row. The unit box goes top-left, technician top-right,
        ' Campo/taller bottom-left and options bottom-right.
        grids.Controls.Add(gbSeleccionarUnidad, 0, 0)
        grids.Controls.Add(gbSeleccionarTecnico, 1, 0)
        grids.Controls.Add(gbCampoTaller, 0, 1)
        grids.Controls.Add(gbReservado, 1, 1)

        ' Panel Campo / Taller con Ver circuitos / Ver isométricos
        Dim splitCampo As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2
        }
        ' The AutoSize first row takes only the height of the radio strip, and the 100% second row
        ' gives the rest to the two checkboxes.
        splitCampo.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        splitCampo.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim pnlCampoCab As New FlowLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .Padding = New Padding(6, 4, 4, 2)
        }
        rbCampoTodo = New RadioButton() With {.Text = "Todo", .AutoSize = True, .Checked = True, .Margin = New Padding(0, 0, 10, 0)}
        rbCampo = New RadioButton() With {.Text = "Campo", .AutoSize = True, .Margin = New Padding(0, 0, 10, 0)}
        rbTaller = New RadioButton() With {.Text = "Taller", .AutoSize = True, .Margin = New Padding(0, 0, 0, 0)}
        pnlCampoCab.Controls.Add(rbCampoTodo)
        pnlCampoCab.Controls.Add(rbCampo)
        pnlCampoCab.Controls.Add(rbTaller)
        ' All three radio buttons share one handler. A single click fires CheckedChanged on the
        ' button being unchecked and on the one being checked, so OnFiltroCalidadChanged runs
        ' twice per change.
        AddHandler rbCampoTodo.CheckedChanged, AddressOf OnFiltroCalidadChanged
        AddHandler rbCampo.CheckedChanged, AddressOf OnFiltroCalidadChanged
        AddHandler rbTaller.CheckedChanged, AddressOf OnFiltroCalidadChanged

        Dim pnlCampoOps As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .Padding = New Padding(6, 0, 4, 2)
        }
        ' Ver circuitos starts unchecked and Ver isométricos starts checked (below). Both values
        ' are set before their handlers are attached, so neither handler runs for the start state.
        chkVerCircuitos = New CheckBox() With {.Text = "Ver circuitos", .AutoSize = True, .Margin = New Padding(0, 0, 0, 2)}
        AddHandler chkVerCircuitos.CheckedChanged, AddressOf OnVerCircuitosChanged

        chkVerIsometricos = New CheckBox() With {.Text = "Ver isométricos", .AutoSize = True, .Margin = New Padding(0, 0, 0, 0), .Checked = True}
        AddHandler chkVerIsometricos.CheckedChanged, AddressOf OnVerIsometricosChanged

        pnlCampoOps.Controls.Add(chkVerCircuitos)
        pnlCampoOps.Controls.Add(chkVerIsometricos)
        ' The radio strip goes in the AutoSize row 0, and the checkbox stack goes in the
        ' stretching row 1.
        splitCampo.Controls.Add(pnlCampoCab, 0, 0)
        splitCampo.Controls.Add(pnlCampoOps, 0, 1)
        gbCampoTaller.Controls.Add(splitCampo)

        ' The strip goes in the fixed 34 px row and the 2×2 grid goes in the percent row. topLeft
        ' then fills the left 28% of splitTop.
        topLeft.Controls.Add(filtrosGlobal, 0, 0)
        topLeft.Controls.Add(grids, 0, 1)
        splitTop.Controls.Add(topLeft, 0, 0)

        ' This table stacks the search toolbar, the loading label and the scope grid inside
        ' gbAmbitoMarcaje. Only the grid row stretches.
        Dim groupMarcaje As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3
        }
        With groupMarcaje.RowStyles
            ' The search row height comes from the AltNotasToolbar value, defined outside this
            ' method. Changing that value also changes the space pnlRow1 has.
            .Add(New RowStyle(SizeType.Absolute, AltNotasToolbar))
            ' This row is a fixed 20 px, so the space stays reserved while lblCargaAmbito is
            ' hidden. The grid does not jump when the label shows.
            .Add(New RowStyle(SizeType.Absolute, 20))
            .Add(New RowStyle(SizeType.Percent, 100))
        End With

        ' The label starts hidden. Its 20 px row is reserved anyway, so showing it from elsewhere
        ' does not move the grid.
        lblCargaAmbito = New Label() With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = Color.SteelBlue,
            .Font = New Font("Tahoma", 8.25F, FontStyle.Italic),
            .Visible = False,
            .Text = "Cargando ámbito..."
        }

        ' WrapContents keeps its default of True. When the scope area is narrower than these seven
        ' controls, they wrap to a further line inside the fixed-height toolbar row.
        Dim pnlRow1 As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .Padding = New Padding(4)}
        With pnlRow1.Controls
            ' .Add inside this With and the explicit pnlRow1.Controls.Add calls target the same
            ' collection. The resulting order is: circuit label, text box, button, iso label, text
            ' box, button, clear button.
            .Add(New Label() With {.Text = "Circuito:", .AutoSize = True, .Margin = New Padding(0, 6, 0, 0)})
            txtBuscarCircuito = New TextBox() With {.Width = 130}
            ' The search can start from a key in the text box through this KeyDown handler or from
            ' the button through OnBuscarCircuito. Each path has its own handler method.
            AddHandler txtBuscarCircuito.KeyDown, AddressOf OnBuscarCircuitoKeyDown
            ' The search button is a local, not a field. Once added to the panel, it is reachable
            ' only through its Click handler and the control tree.
            Dim btnBuscarCirc As Button = New Button() With {.Text = "Buscar", .Width = 70, .Height = 24}
            AddHandler btnBuscarCirc.Click, AddressOf OnBuscarCircuito

            pnlRow1.Controls.Add(txtBuscarCircuito)
            pnlRow1.Controls.Add(btnBuscarCirc)
            .Add(New Label() With {.Text = "Isométrico:", .AutoSize = True, .Margin = New Padding(8, 6, 0, 0)})
            txtBuscarIso = New TextBox() With {.Width = 156}
            ' The isometric search follows the circuit pattern: KeyDown on the text box plus a
            ' separate Click handler on its own button.
            AddHandler txtBuscarIso.KeyDown, AddressOf OnBuscarIsoKeyDown
            Dim btnBuscarIso As Button = New Button() With {.Text = "Buscar", .Width = 70, .Height = 24}
            AddHandler btnBuscarIso.Click, AddressOf OnBuscarIso

            pnlRow1.Controls.Add(txtBuscarIso)
            pnlRow1.Controls.Add(btnBuscarIso)

            ' This button differs from btLimpiarFiltrosCalidad in the global strip. It clears only
            ' the scope filter, through OnLimpiarFiltroAmbito.
            btLimpiarFiltroAmbito = New Button() With {.Text = "Limpiar filtro", .Width = 90, .Height = 24, .Margin = New Padding(8, 2, 0, 0)}
            AddHandler btLimpiarFiltroAmbito.Click, AddressOf OnLimpiarFiltroAmbito
            pnlRow1.Controls.Add(btLimpiarFiltroAmbito)
        End With


        ' CrearGrid is given a string key and returns the grid stored in dgvAmbito. The same
        ' helper builds the batch summary and detail grids with their own keys.
        dgvAmbito = CrearGrid("pe_ambito_end")
        ' Double-clicking a scope row goes to OnAmbitoDoubleClick. The group caption set below
        ' tells the user this filters the detail grid.
        AddHandler dgvAmbito.CellDoubleClick, AddressOf OnAmbitoDoubleClick

        groupMarcaje.Controls.Add(pnlRow1, 0, 0)
        groupMarcaje.Controls.Add(lblCargaAmbito, 0, 1)
        groupMarcaje.Controls.Add(dgvAmbito, 0, 2)

        ' gbAmbitoMarcaje fills the right 72% of splitTop. It receives two docked children: the
        ' search/grid table and, to its right, the batch summary box.
        gbAmbitoMarcaje = New GroupBox() With {
            .Text = "Liberación teórica por END (doble clic filtra detalle)",
            .Dock = DockStyle.Fill
        }
        gbAmbitoMarcaje.Controls.Add(groupMarcaje)
        splitTop.Controls.Add(gbAmbitoMarcaje, 1, 0)

        ' The summary grid reacts to a single click through CellClick, not to a double click like
        ' the scope grid.
        dgvResumenBatchAmbito = CrearGrid("pe_resumen_batch_total")
        AddHandler dgvResumenBatchAmbito.CellClick, AddressOf OnResumenBatchCellClick
        ' Cabecera con botón "← Resumen" + grid resumen
        Dim pnlResumenBatchCont As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2
        }
        ' A fixed 28 px header row for the back button keeps the grid's top edge in place whether
        ' the button is shown or hidden.
        pnlResumenBatchCont.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        pnlResumenBatchCont.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        ' The button starts hidden. Docked Left with AutoSize, it is as wide as its text, not as
        ' wide as the header.
        btVolverResumenBatch = New Button() With {
            .Text = "← Resumen",
            .AutoSize = True,
            .Height = 24,
            .Visible = False,
            .FlatStyle = FlatStyle.Flat,
            .Dock = DockStyle.Left,
            .Font = New Font("Tahoma", 8.25F, FontStyle.Bold)
        }
        AddHandler btVolverResumenBatch.Click, AddressOf OnVolverResumenBatch

        ' The button sits in a plain panel that fills the header cell, so its left docking applies
        ' within that panel and not to the table cell.
        Dim pnlHeaderRb As New Panel() With {.Dock = DockStyle.Fill}
        pnlHeaderRb.Controls.Add(btVolverResumenBatch)

        pnlResumenBatchCont.Controls.Add(pnlHeaderRb, 0, 0)
        pnlResumenBatchCont.Controls.Add(dgvResumenBatchAmbito, 0, 1)

        ' The box has a fixed 280 px width docked Right, so only the scope grid beside it shrinks
        ' or grows with the form.
        gbResumenBatchAmbito = New GroupBox() With {
            .Text = "Resumen batches (asunto completo)",
            .Dock = DockStyle.Right,
            .Width = 280,
            .Padding = New Padding(6)
        }
        ' It is added to gbAmbitoMarcaje after groupMarcaje. WinForms docks later-added children
        ' first, so this box claims its 280 px before the Fill table takes what is left.
        gbResumenBatchAmbito.Controls.Add(pnlResumenBatchCont)
        ' The batch summary sits at the right of the scope group, whose grid fills the rest.
        ' btVolverResumenBatch inside it starts hidden.
        gbAmbitoMarcaje.Controls.Add(gbResumenBatchAmbito)

        ' The buttons from here to btVerEspecificacion are created first and get their Click
        ' handlers in one block further down. They are placed into pnlActionsLeft and
        ' pnlMarcajeZone later.
        btRecalcular = New Button() With {
            .Text = "Recalcular ahora",
            .Width = 112,
            .Height = 28,
            .Margin = New Padding(2, 3, 2, 0)
        }
        btRecargar = New Button() With {
            .Text = "Recargar",
            .Width = 82,
            .Height = 28,
            .Margin = New Padding(0, 3, 2, 0)
        }

        ' Deshacer starts disabled. Nothing in this method enables it.
        btDeshacer = New Button() With {
            .Text = "Deshacer",
            .Width = 82,
            .Height = 28,
            .Margin = New Padding(0, 3, 2, 0),
            .Enabled = False
        }

        btEnsayos = New Button() With {
            .Text = "Abrir Ensayos",
            .Width = 102,
            .Height = 28,
            .Margin = New Padding(0, 3, 2, 0)
        }

        btInformeAreas = New Button() With {
            .Text = "Dashboard",
            .Width = 88,
            .Height = 28,
            .Margin = New Padding(0, 3, 2, 0)
        }

        ' Cargar detalle starts hidden. The placeholder text in lblDetalleSinScope names it, so
        ' the user can use it only after code elsewhere makes it visible.
        btCargarDetalle = New Button() With {
            .Text = "Cargar detalle",
            .Width = 96,
            .Height = 28,
            .Visible = False,
            .Margin = New Padding(0, 3, 2, 0)
        }
        btVerEspecificacion = New Button() With {
            .Text = "Ver especificación",
            .Width = 112,
            .Height = 28,
            .Margin = New Padding(0, 3, 2, 0)
        }

        ' All seven Click handlers are attached together once every button exists. Each button
        ' maps to one handler method.
        AddHandler btCargarDetalle.Click, AddressOf OnCargarDetalle
        AddHandler btVerEspecificacion.Click, AddressOf OnAbrirEspecificacion
        AddHandler btRecalcular.Click, AddressOf OnRecalcular
        AddHandler btRecargar.Click, AddressOf OnRecargar
        AddHandler btDeshacer.Click, AddressOf OnDeshacer
        AddHandler btEnsayos.Click, AddressOf OnAbrirEnsayos
        AddHandler btInformeAreas.Click, AddressOf OnAbrirInformeAreas
        ' DropDownList blocks typed text, so only items added elsewhere can be chosen.
        ' SelectedIndexChanged also fires when the selection is changed from code.
        cboEndPct100 = New ComboBox() With {
            .Width = 82,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Margin = New Padding(8, 4, 2, 0)
        }
        ' No items are added here. With the DropDownList style, the box offers nothing to pick
        ' until code elsewhere fills its Items.
        AddHandler cboEndPct100.SelectedIndexChanged, AddressOf OnEndPct100SeleccionChanged

        ' Created enabled but hidden. AplicarVisibilidadExcelDetalleProyecto, called below, runs
        ' after both this button and btWeldingBook exist.
        btExcelDetalleProyecto = New Button() With {
            .Text = "Excel detalle",
            .Width = 96,
            .Height = 28,
            .Margin = New Padding(0, 3, 2, 0),
            .Enabled = True,
            .Visible = False
        }

        ' Each tooltip is a separate ToolTip held only in a local. SetToolTip registers the
        ' control with that component, so the text still shows after the method returns.
        Dim ttExcelDetalleProyecto As New ToolTip()
        ttExcelDetalleProyecto.SetToolTip(btExcelDetalleProyecto,
            "Exporta a Excel el detalle de uniones del proyecto completo (2º plano)." &
            vbCrLf &
            "Misma estructura de columnas que el grid; puede tardar en asuntos grandes.")
        AddHandler btExcelDetalleProyecto.Click, AddressOf OnExcelDetalleProyecto

        btWeldingBook = New Button() With {
            .Text = "Welding Book",
            .Width = 96,
            .Height = 28,
            .Margin = New Padding(0, 3, 2, 0),
            .Enabled = True,
            .Visible = False
        }

        Dim ttWeldingBook As New ToolTip()
        ttWeldingBook.SetToolTip(btWeldingBook,
            "Genera el Welding Book completo (formato SOLVIREL, plantilla A..CO) en segundo plano." &
            vbCrLf &
            "Consulta única + volcado directo, sin abrir Excel: segundos en lugar de minutos." &
            vbCrLf &
            "También genera SELRIRA Repair Rate (LorneRel) junto al libro." &
            vbCrLf &
            "Rechazos soldadores: menu Calidad END.")
        AddHandler btWeldingBook.Click, AddressOf OnWeldingBookRapido
        ' This runs once btExcelDetalleProyecto and btWeldingBook both exist. Both are created
        ' with Visible = False, so in this method this call is the only thing that can show them.
        AplicarVisibilidadExcelDetalleProyecto()

        ' The mark-all button starts disabled. Nothing in this method enables it.
        btMarcarTodasPct100 = New Button() With {
            .Text = "Marcar todas 100%",
            .Width = 112,
            .Height = 28,
            .Margin = New Padding(0, 3, 2, 0),
            .Enabled = False
        }
        AddHandler btMarcarTodasPct100.Click, AddressOf OnMarcarTodasPct100

        btUnionMarcada = New Button() With {
            .Text = "Unión marcada",
            .Width = 102,
            .Height = 28,
            .Margin = New Padding(0, 3, 2, 0)
        }
        AddHandler btUnionMarcada.Click, AddressOf OnUnionMarcada

        ' Created here, but it is not placed until the informe filter row further down, where its
        ' margin is also reset.
        btSubirPdfInforme = New Button() With {
            .Text = "Subir PDF",
            .Height = 28,
            .Width = 72,
            .Margin = New Padding(0, 3, 2, 0)
        }
        AddHandler btSubirPdfInforme.Click, AddressOf OnSubirPdfInformeSeleccionado
        ' The context menu has one item. It is attached to the PDF upload button below, not to a
        ' grid.
        Dim ctxSubirPdfMasivo As New ContextMenuStrip()
        Dim mnuSubirPdfCarpeta As New ToolStripMenuItem("Subir carpeta de PDFs (masivo)…")
        AddHandler mnuSubirPdfCarpeta.Click, AddressOf OnSubirPdfCarpetaMasivo
        ctxSubirPdfMasivo.Items.Add(mnuSubirPdfCarpeta)
        ' A left click uploads one PDF for the selected informe. The bulk folder upload is
        ' reachable only through this right-click menu.
        btSubirPdfInforme.ContextMenuStrip = ctxSubirPdfMasivo
        Dim ttSubirPdfInforme As New ToolTip()
        ttSubirPdfInforme.SetToolTip(btSubirPdfInforme,
            "Clic: subir el PDF del informe seleccionado." &
            vbCrLf &
            "Clic derecho: subida masiva desde carpeta (cada fichero se vincula al informe con su mismo nombre).")

        ' Like btSubirPdfInforme, this button is created here but placed in the informe filter row
        ' further down.
        btVerInforme = New Button() With {
            .Text = "Ver PDF",
            .Height = 28,
            .Width = 68,
            .Margin = New Padding(0, 3, 2, 0)
        }
        AddHandler btVerInforme.Click, AddressOf OnVerInformeSeleccionado

        ' No CheckedChanged handler is attached in this method, so toggling the box triggers
        ' nothing here. Its Checked value starts False.
        chkHistorialPdfInforme = New CheckBox() With {
            .Text = "Hist. PDF",
            .AutoSize = True,
            .Margin = New Padding(0, 7, 0, 0)
        }

        ' This starts visible but disabled, with lblLimiteGrids empty. That leaves the right-hand
        ' action column blank until something changes both.
        btCargarTodoGrids = New Button() With {
            .Text = "Cargar todo",
            .Width = 90,
            .Height = 26,
            .Visible = True,
            .Enabled = False,
            .Margin = New Padding(2, 4, 0, 0)
        }
        AddHandler btCargarTodoGrids.Click, AddressOf OnCargarTodoGrids

        lblLimiteGrids = New Label() With {
            .AutoSize = True,
            .ForeColor = Color.DarkOrange,
            .Margin = New Padding(2, 8, 4, 0),
            .Text = ""
        }

        ' The label fills the 10% END column with centered bold text. Its "-" stands for no END
        ' selected until it is set elsewhere.
        lblEndSeleccionado = New Label() With {
            .Text = "-",
            .Visible = True,
            .AutoSize = False,
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Tahoma", 9, FontStyle.Bold),
            .Margin = New Padding(0)
        }

        ' tplAcciones fills the 198 px root row 2. Padding of 2 px on each side leaves 194 px, so
        ' each of its two 50% rows gets 97 px.
        Dim tplAcciones As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 2,
            .Padding = New Padding(2, 2, 2, 2),
            .Margin = New Padding(0)
        }
        ' Column widths are 78%, 12% and 10% of the band's width. Example: at 1200 px inner width,
        ' that gives about 936, 144 and 120 px.
        tplAcciones.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 78))
        tplAcciones.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 12))
        tplAcciones.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 10))
        tplAcciones.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
        tplAcciones.RowStyles.Add(New RowStyle(SizeType.Percent, 50))

        ' This group box gets tplCenter, so all marcaje, remesa and informe tools sit in the wide
        ' left column.
        Dim gbMarcajeAcciones As New GroupBox() With {
            .Text = "Marcaje y acciones",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(4, 2, 4, 2)
        }
        ' Quick filters go in column 1, row 0 of tplAcciones. The narrow 12% column leaves little
        ' room for what ConstruirUiFiltrosRapidos adds.
        Dim gbFiltrosRapidos As New GroupBox() With {
            .Text = "Filtros rápidos",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(2, 0, 2, 0)
        }
        ' The END box holds only lblEndSeleccionado. Its 1 px side padding lets the centered text
        ' use almost the full 10% column.
        Dim gbEnd As New GroupBox() With {
            .Text = "END",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(1, 0, 1, 0)
        }
        gbEnd.Controls.Add(lblEndSeleccionado)
        ' The Alcance box spans columns 1 and 2 in row 1 of tplAcciones, under the quick filters
        ' and END.
        Dim gbAlcance As New GroupBox() With {
            .Text = "Alcance",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(2, 0, 2, 0)
        }

        ' No wrapping and no autosize, so whatever ConstruirUiFiltrosRapidos puts here must fit
        ' the fixed width of the group box.
        Dim pnlFiltrosRapidos As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .WrapContents = False,
            .FlowDirection = FlowDirection.LeftToRight,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        gbFiltrosRapidos.Controls.Add(pnlFiltrosRapidos)
        ' The quick-filter controls are built into the panel after it is already parented to its
        ' group box.
        ConstruirUiFiltrosRapidos(pnlFiltrosRapidos)

        ' tplCenter is a 4×3 grid. Column 0 holds the marcaje zone and the batch block, column 1
        ' holds the action row and the remesa and informe tools, column 2 is empty spacers, and
        ' column 3 holds the right-hand buttons.
        Dim tplCenter As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 4,
            .RowCount = 3,
            .Padding = New Padding(0),
            .AutoScroll = False
        }
        ' This AutoSize column takes the width of its widest child: pnlMarcajeZone in row 0, or
        ' pnlBatchContainer spanning rows 1–2, which never goes below 280 px.
        tplCenter.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        ' The 100% column takes all width left after the AutoSize column and the 0 px and 112 px
        ' fixed columns.
        tplCenter.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        ' This column is zero width. The three spacer panels placed in it take no space, and
        ' column 3 (112 px) sits directly after the stretching column 1.
        tplCenter.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 0))
        ' Column 3 is fixed at 112 px for pnlActionsRight, btOkSinInforme and btNaSinInforme, one
        ' per row.
        tplCenter.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 112))
        For rIdx As Integer = 0 To 2
            ' This gives row heights 36, 68, 68. Row 0 holds the action buttons. Rows 1 and 2 hold
            ' the remesa and informe tool blocks, each split into two 34 px halves for its button
            ' row and filter row.
            Dim rowH As Single = CSng(If(rIdx = 0, 36, 68))
            ' All three rows are Absolute. 36 + 68 + 68 = 172 px must fit inside
            ' gbMarcajeAcciones, or the lower rows are cut off.
            tplCenter.RowStyles.Add(New RowStyle(SizeType.Absolute, rowH))
        Next
        ' gbMarcajeAcciones already fills its tplAcciones cell. tplCenter fills the box inside its
        ' caption and 4/2 px padding.
        gbMarcajeAcciones.Controls.Add(tplCenter)

        ' The zone sizes to its contents. Whatever width these four controls take sets the
        ' AutoSize width of column 0, unless pnlBatchContainer is wider.
        Dim pnlMarcajeZone As New FlowLayoutPanel() With {
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .WrapContents = False,
            .FlowDirection = FlowDirection.LeftToRight,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        pnlMarcajeZone.Controls.Add(btMarcarTodasPct100)
        pnlMarcajeZone.Controls.Add(btUnionMarcada)
        ' CrearComboUtRxOverride returns the control placed between the mark buttons and
        ' btCargarDetalle. The same Rx/PAUT choice is also offered in the detail context menu
        ' further down.
        pnlMarcajeZone.Controls.Add(CrearComboUtRxOverride())
        pnlMarcajeZone.Controls.Add(btCargarDetalle)


        ' Wrapping is off, so buttons that don't fit the stretching column make this panel scroll
        ' horizontally instead of moving to a second line.
        Dim pnlActionsLeft As New FlowLayoutPanel() With {
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .WrapContents = False,
            .AutoScroll = True,
            .FlowDirection = FlowDirection.LeftToRight,
            .Margin = New Padding(0),
            .Padding = New Padding(0, 0, 4, 0),
            .Dock = DockStyle.Fill
        }
        ' The nine action controls appear in this left-to-right order in column 1, row 0. The END
        ' 100% combo and the two hidden export buttons come last.
        pnlActionsLeft.Controls.Add(btRecalcular)
        pnlActionsLeft.Controls.Add(btRecargar)
        pnlActionsLeft.Controls.Add(btDeshacer)
        pnlActionsLeft.Controls.Add(btEnsayos)
        pnlActionsLeft.Controls.Add(btInformeAreas)
        pnlActionsLeft.Controls.Add(btVerEspecificacion)
        pnlActionsLeft.Controls.Add(cboEndPct100)
        pnlActionsLeft.Controls.Add(btExcelDetalleProyecto)
        pnlActionsLeft.Controls.Add(btWeldingBook)

        Dim pnlActionsRight As New FlowLayoutPanel() With {
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .WrapContents = False,
            .FlowDirection = FlowDirection.LeftToRight,
            .Margin = New Padding(8, 0, 0, 0),
            .Padding = New Padding(0),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left
        }
        pnlActionsRight.Controls.Add(lblLimiteGrids)
        pnlActionsRight.Controls.Add(btCargarTodoGrids)

        ' Row 0: marcaje zone, stretching actions, a zero-width spacer panel, then the right-hand
        ' pair.
        tplCenter.Controls.Add(pnlMarcajeZone, 0, 0)
        tplCenter.Controls.Add(pnlActionsLeft, 1, 0)
        tplCenter.Controls.Add(New Panel() With {.Dock = DockStyle.Fill, .Margin = New Padding(0)}, 2, 0)
        tplCenter.Controls.Add(pnlActionsRight, 3, 0)

        ' tplAlcance fills the Alcance box. The scope search stretches, and the 92 px column holds
        ' the 88 px button plus its 2 px left margin.
        Dim tplAlcance As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Margin = New Padding(0),
            .Padding = New Padding(2, 2, 2, 2),
            .BackColor = PorcentajeEndGridEstilo.ColorUiFondoAlcance
        }
        tplAlcance.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        tplAlcance.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 92))
        tplAlcance.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        ' The scope search shares the _funciones object with the remesa and informe search
        ' controls created further down.
        busAlcance = New BuscadorListaColumnaControl() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 0, 2, 0),
            .Placeholder = PlaceholderAlcance,
            .BackColor = PorcentajeEndGridEstilo.ColorUiFondoAlcance,
            .Funciones = _funciones
        }
        ' Placeholder is set in the initializer first, then MostrarPlaceholder is called, so the
        ' control can show the placeholder text at once.
        busAlcance.MostrarPlaceholder()
        AddHandler busAlcance.SeleccionCambiada, AddressOf OnBusAlcanceSeleccionCambiada

        ' The button stays anchored top-left in its 92 px cell. UseVisualStyleBackColor is False
        ' so the scope background colour actually paints.
        btFiltrarUnionesAlcance = New Button() With {
            .Text = "Ver uniones",
            .Height = 28,
            .Width = 88,
            .Margin = New Padding(2, 2, 0, 0),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left,
            .BackColor = PorcentajeEndGridEstilo.ColorUiFondoAlcance,
            .UseVisualStyleBackColor = False
        }
        AddHandler btFiltrarUnionesAlcance.Click, AddressOf OnFiltrarDetalleAlcance

        tplAlcance.Controls.Add(busAlcance, 0, 0)
        tplAlcance.Controls.Add(btFiltrarUnionesAlcance, 1, 0)
        gbAlcance.Controls.Add(tplAlcance)

        ' Adding the marcaje group at (0, 0) first, before its row span, puts it in the cell the
        ' span extends from.
        tplAcciones.Controls.Add(gbMarcajeAcciones, 0, 0)
        ' The marcaje group spans both rows of the 78% column. In the right-hand 22%, row 0 is
        ' split between quick filters (12%) and END (10%). In row 1, the Alcance group spans both
        ' of those columns.
        tplAcciones.SetRowSpan(gbMarcajeAcciones, 2)
        tplAcciones.Controls.Add(gbFiltrosRapidos, 1, 0)
        tplAcciones.Controls.Add(gbEnd, 2, 0)
        tplAcciones.Controls.Add(gbAlcance, 1, 1)
        tplAcciones.SetColumnSpan(gbAlcance, 2)

        ' Only selBatch.Contenedor is placed in the layout. Margin, minimum size and colour are
        ' set on it, while the selection event comes from selBatch itself.
        selBatch = New SelectorLista("Batch_No EP", "Buscar batch...", "batches", False, 0, True, True)
        selBatch.Contenedor.Margin = New Padding(0, 0, 4, 0)
        ' This matches pnlBatchContainer's 280 px minimum, so the selector never drives the
        ' AutoSize column narrower than its host.
        selBatch.Contenedor.MinimumSize = New Size(280, 0)
        selBatch.Contenedor.BackColor = PorcentajeEndGridEstilo.ColorUiFondoBatch
        AddHandler selBatch.SeleccionCambiada, AddressOf OnBatchChanged

        ' The remesa label's margin here is replaced further down, like the other remesa controls.
        Dim lblRemesa As New Label() With {.Text = "Remesa:", .AutoSize = True, .Margin = New Padding(4, 8, 4, 0)}

        ' The remesa search has a fixed 200 × 28 px size inside the lower half-row of the remesa
        ' block.
        Dim remBus As New BuscadorListaColumnaControl() With {
            .Width = 200, .Height = 28, .Margin = New Padding(0, 4, 0, 0),
            .Placeholder = PlaceholderRemesa, .BackColor = PorcentajeEndGridEstilo.ColorUiFondoRemesa,
            .Funciones = _funciones
        }
        remBus.MostrarPlaceholder()
        ' The handler is attached through the field after this assignment. Both names refer to the
        ' same control.
        busRemesa = remBus
        AddHandler busRemesa.SeleccionCambiada, AddressOf OnBusRemesaSeleccionCambiada

        ' The checkbox starts unchecked. Per its tooltip, the remesa selector then lists only open
        ' remesas.
        chkRemesasCerradas = New CheckBox() With {.Text = "+ cerradas", .AutoSize = True, .Margin = New Padding(4, 8, 2, 0)}
        Dim ttRemesasCerradas As New ToolTip()
        ttRemesasCerradas.SetToolTip(chkRemesasCerradas,
            "El selector solo lista las remesas abiertas (alguna unión sin informe)." & vbCrLf &
            "Marca esto para que salgan también las cerradas, con informe en todos sus requeridos.")
        ' Toggling the closed-remesas option goes to OnRemesasCerradasChanged, not to the shared
        ' filter handlers.
        AddHandler chkRemesasCerradas.CheckedChanged, AddressOf OnRemesasCerradasChanged

        ' UseVisualStyleBackColor is False so the remesa background colour paints on the button.
        btFiltrarUnionesRemesa = New Button() With {
            .Text = "Ver uniones", .Height = 28, .Width = 88,
            .Margin = New Padding(2, 3, 0, 0), .BackColor = PorcentajeEndGridEstilo.ColorUiFondoRemesa,
            .UseVisualStyleBackColor = False
        }
        AddHandler btFiltrarUnionesRemesa.Click, AddressOf OnFiltrarDetalleRemesa

        btAnadirSeleccionRemesa = New Button() With {.Text = "Añadir a remesa", .Height = 28, .Width = 118, .Margin = New Padding(0, 3, 2, 0)}
        ' btAnadirSeleccionRemesa shares OnAnadirSeleccionRemesa with the "Añadir selección a
        ' remesa..." item of the detail context menu.
        AddHandler btAnadirSeleccionRemesa.Click, AddressOf OnAnadirSeleccionRemesa

        btCambiarRemesaSeleccion = New Button() With {.Text = "Cambiar remesa", .Height = 28, .Width = 108, .Margin = New Padding(0, 3, 2, 0)}
        AddHandler btCambiarRemesaSeleccion.Click, AddressOf OnCambiarRemesaSeleccion

        btEditarRemesa = New Button() With {.Text = "Editar remesa", .Height = 28, .Width = 96, .Margin = New Padding(0, 3, 2, 0)}
        AddHandler btEditarRemesa.Click, AddressOf OnEditarRemesaSeleccionada

        btAsignarInspectorRemesa = New Button() With {.Text = "Asignar inspector…", .Height = 28, .Width = 120, .Margin = New Padding(0, 3, 2, 0)}
        ' This handler also serves the detail context menu item "Asignar inspector a ensayos…".
        AddHandler btAsignarInspectorRemesa.Click, AddressOf OnAsignarInspectorRemesa

        btSacarDeRemesa = New Button() With {.Text = "Sacar de remesa", .Height = 28, .Width = 112, .Margin = New Padding(0, 3, 2, 0)}
        AddHandler btSacarDeRemesa.Click, AddressOf OnSacarDeRemesaSeleccion

        btExcelRemesa = New Button() With {.Text = "Excel remesa", .Height = 28, .Width = 96, .Margin = New Padding(0, 3, 4, 0)}
        AddHandler btExcelRemesa.Click, AddressOf OnExcelRemesaSeleccionada

        btAbrirItemRemesa = New Button() With {.Text = "Abrir ITEM", .Height = 28, .Width = 90, .Margin = New Padding(0, 3, 0, 0)}
        AddHandler btAbrirItemRemesa.Click, AddressOf OnAbrirItemRemesaSeleccionada

        Dim ttAbrirItemRemesa As New ToolTip()
        ttAbrirItemRemesa.SetToolTip(btAbrirItemRemesa, "Asignar/editar el ITEM alfanumérico (cod_item) de los ensayos de la remesa seleccionada")
        ' A single ToolTip component holds text for several controls, so this one also serves
        ' btAsignarInspectorRemesa.
        ttAbrirItemRemesa.SetToolTip(btAsignarInspectorRemesa,
            "Asigna inspector de laboratorio a ensayos sin inspector (histórico NULL) de la remesa; si hay filas seleccionadas en remesa, solo a esas")

        ' Two 50% rows inside the 68 px tplCenter row: buttons on top, search and filter controls
        ' below.
        Dim tplRemesaTools As New TableLayoutPanel() With {
            .ColumnCount = 1, .RowCount = 2, .Margin = New Padding(0),
            .Padding = New Padding(2, 0, 2, 0), .BackColor = PorcentajeEndGridEstilo.ColorUiFondoRemesa,
            .Dock = DockStyle.Fill
        }
        tplRemesaTools.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        tplRemesaTools.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
        tplRemesaTools.RowStyles.Add(New RowStyle(SizeType.Percent, 50))

        ' The seven remesa buttons are 118 + 108 + 96 + 120 + 112 + 96 + 90 = 740 px, plus 14 px
        ' of right margins, so 754 px. With no wrap and no scroll, anything past the column edge
        ' is cut off.
        Dim pnlRemesaBtns As New FlowLayoutPanel() With {
            .AutoSize = False, .WrapContents = False, .AutoScroll = False,
            .FlowDirection = FlowDirection.LeftToRight, .Margin = New Padding(0),
            .Padding = New Padding(0), .BackColor = PorcentajeEndGridEstilo.ColorUiFondoRemesa,
            .Dock = DockStyle.Fill
        }
        ' The filter row holds the label, the 200 px remesa search, the closed-remesas checkbox
        ' and the 88 px Ver uniones button.
        Dim pnlRemesaFiltros As New FlowLayoutPanel() With {
            .AutoSize = False, .WrapContents = False, .AutoScroll = False,
            .FlowDirection = FlowDirection.LeftToRight, .Margin = New Padding(0),
            .Padding = New Padding(0), .BackColor = PorcentajeEndGridEstilo.ColorUiFondoRemesa,
            .Dock = DockStyle.Fill
        }

        ' These margins override the ones given in the initializers above (top 3 → 2, so the
        ' buttons fit the 34 px half-rows). The last assignment wins, so edits belong here.
        btAnadirSeleccionRemesa.Margin = New Padding(0, 2, 2, 0)
        btCambiarRemesaSeleccion.Margin = New Padding(0, 2, 2, 0)
        btEditarRemesa.Margin = New Padding(0, 2, 2, 0)
        btAsignarInspectorRemesa.Margin = New Padding(0, 2, 2, 0)
        btSacarDeRemesa.Margin = New Padding(0, 2, 2, 0)
        btExcelRemesa.Margin = New Padding(0, 2, 4, 0)
        btAbrirItemRemesa.Margin = New Padding(0, 2, 0, 0)
        lblRemesa.Margin = New Padding(4, 6, 4, 0)
        busRemesa.Margin = New Padding(0, 2, 0, 0)
        chkRemesasCerradas.Margin = New Padding(4, 5, 2, 0)
        btFiltrarUnionesRemesa.Margin = New Padding(2, 2, 0, 0)
        pnlRemesaBtns.Controls.Add(btAnadirSeleccionRemesa)
        pnlRemesaBtns.Controls.Add(btCambiarRemesaSeleccion)
        pnlRemesaBtns.Controls.Add(btEditarRemesa)
        pnlRemesaBtns.Controls.Add(btAsignarInspectorRemesa)
        pnlRemesaBtns.Controls.Add(btSacarDeRemesa)
        pnlRemesaBtns.Controls.Add(btExcelRemesa)
        pnlRemesaBtns.Controls.Add(btAbrirItemRemesa)
        pnlRemesaFiltros.Controls.Add(lblRemesa)
        pnlRemesaFiltros.Controls.Add(busRemesa)
        pnlRemesaFiltros.Controls.Add(chkRemesasCerradas)
        pnlRemesaFiltros.Controls.Add(btFiltrarUnionesRemesa)
        tplRemesaTools.Controls.Add(pnlRemesaBtns, 0, 0)
        tplRemesaTools.Controls.Add(pnlRemesaFiltros, 0, 1)

        ' Styling runs after margins and placement are final. The array includes both row panels,
        ' so the helper reaches the containers as well as the controls in them.
        AplicarEstiloGrupoRemesa(New Control() {lblRemesa, busRemesa, chkRemesasCerradas, btFiltrarUnionesRemesa,
            btAnadirSeleccionRemesa, btCambiarRemesaSeleccion, btEditarRemesa, btAsignarInspectorRemesa,
            btSacarDeRemesa, btExcelRemesa, btAbrirItemRemesa, pnlRemesaBtns, pnlRemesaFiltros})

        ' Docked Fill in the 112 px column 3 of row 1, so the button takes the cell's full width.
        btOkSinInforme = New Button() With {
            .Text = "OK sin informe",
            .Height = 28,
            .Margin = New Padding(0, 3, 0, 0),
            .Dock = DockStyle.Fill,
            .Font = New Font("Tahoma", 8.25F)
        }
        AddHandler btOkSinInforme.Click, AddressOf OnOkSinInforme

        ' Row 1: remesa tools in the stretching column, a zero-width spacer, then OK sin informe.
        tplCenter.Controls.Add(tplRemesaTools, 1, 1)
        tplCenter.Controls.Add(New Panel() With {.Dock = DockStyle.Fill, .Margin = New Padding(0)}, 2, 1)
        tplCenter.Controls.Add(btOkSinInforme, 3, 1)

        ' Both batch filters start unchecked and share OnFiltroDetalleChanged with
        ' chkFiltrarFechaProduccion.
        chkSoloSugeridas = New CheckBox() With {.Text = "Solo sugeridas", .AutoSize = True, .Margin = New Padding(2, 2, 8, 0), .BackColor = PorcentajeEndGridEstilo.ColorUiFondoBatch}
        chkSoloBatchPend = New CheckBox() With {.Text = "Solo batch pend. ensayo", .AutoSize = True, .Margin = New Padding(2, 2, 0, 0), .BackColor = PorcentajeEndGridEstilo.ColorUiFondoBatch}
        AddHandler chkSoloSugeridas.CheckedChanged, AddressOf OnFiltroDetalleChanged
        AddHandler chkSoloBatchPend.CheckedChanged, AddressOf OnFiltroDetalleChanged

        ' The checkbox strip fills the 26 px bottom row of pnlBatchContainer. Without wrapping,
        ' both boxes stay on one line.
        Dim pnlBatchChecks As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill, .AutoSize = False, .WrapContents = False,
            .FlowDirection = FlowDirection.LeftToRight, .Margin = New Padding(0),
            .Padding = New Padding(0), .BackColor = PorcentajeEndGridEstilo.ColorUiFondoBatch
        }
        pnlBatchChecks.Controls.Add(chkSoloSugeridas)
        pnlBatchChecks.Controls.Add(chkSoloBatchPend)

        ' The 280 px minimum keeps the AutoSize column 0 at least that wide while the batch block
        ' is in it.
        Dim pnlBatchContainer As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2,
            .Margin = New Padding(0, 0, 4, 0), .Padding = New Padding(0),
            .MinimumSize = New Size(280, 0), .BackColor = PorcentajeEndGridEstilo.ColorUiFondoBatch
        }
        pnlBatchContainer.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        ' Row 0 stretches for the selector and row 1 is fixed at 26 px. With the 136 px span from
        ' tplCenter, the selector gets about 110 px.
        pnlBatchContainer.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        pnlBatchContainer.RowStyles.Add(New RowStyle(SizeType.Absolute, 26))
        pnlBatchContainer.Controls.Add(selBatch.Contenedor, 0, 0)
        pnlBatchContainer.Controls.Add(pnlBatchChecks, 0, 1)

        ' Batch styling covers the container, the selector's Contenedor, the checkbox strip and
        ' both checkboxes.
        AplicarEstiloGrupoBatch(New Control() {pnlBatchContainer, selBatch.Contenedor, pnlBatchChecks,
            chkSoloSugeridas, chkSoloBatchPend})

        ' The batch block goes in column 0, row 1, beside the remesa tools. Its row span is set
        ' just below.
        tplCenter.Controls.Add(pnlBatchContainer, 0, 1)
        ' The batch block spans both tool rows (68 + 68 = 136 px). Its checkbox strip is pinned to
        ' the last 26 px, and selBatch gets the rest.
        tplCenter.SetRowSpan(pnlBatchContainer, 2)

        Dim lblInf As New Label() With {.Text = "Informe:", .AutoSize = True, .Margin = New Padding(4, 8, 4, 0)}

        ' Same pattern as the remesa search: fixed 200 × 28 px, informe colour, the shared
        ' _funciones, and a placeholder shown right away.
        Dim infBus As New BuscadorListaColumnaControl() With {
            .Width = 200, .Height = 28, .Margin = New Padding(0, 4, 0, 0),
            .Placeholder = PlaceholderInforme, .BackColor = PorcentajeEndGridEstilo.ColorUiFondoInforme,
            .Funciones = _funciones
        }
        infBus.MostrarPlaceholder()
        busInforme = infBus
        AddHandler busInforme.SeleccionCambiada, AddressOf OnBusInformeSeleccionCambiada
        ' This runs after busInforme has been assigned from infBus, so the context menu is
        ' configured on the control that was actually placed.
        ConfigurarMenuContextualBusInforme()

        ' UseVisualStyleBackColor is False so the informe colour paints on the button.
        btFiltrarUnionesInforme = New Button() With {
            .Text = "Ver uniones", .Height = 28, .Width = 88,
            .Margin = New Padding(2, 3, 0, 0), .BackColor = PorcentajeEndGridEstilo.ColorUiFondoInforme,
            .UseVisualStyleBackColor = False
        }
        AddHandler btFiltrarUnionesInforme.Click, AddressOf OnFiltrarDetalleInforme

        ' This button shares the same Add-then-override margin pattern as the remesa buttons.
        btAnadirSeleccionInforme = New Button() With {.Text = "Añadir selección a informe", .Height = 28, .Width = 158, .Margin = New Padding(0, 3, 2, 0)}
        AddHandler btAnadirSeleccionInforme.Click, AddressOf OnAnadirSeleccionInforme

        btCambiarInformeSeleccion = New Button() With {.Text = "Cambiar informe", .Height = 28, .Width = 108, .Margin = New Padding(0, 3, 2, 0)}
        AddHandler btCambiarInformeSeleccion.Click, AddressOf OnCambiarInformeSeleccion

        btSacarDeInforme = New Button() With {.Text = "Sacar de informe", .Height = 28, .Width = 118, .Margin = New Padding(0, 3, 2, 0)}
        AddHandler btSacarDeInforme.Click, AddressOf OnSacarDeInformeSeleccion

        btRegistrarInformeInterno = New Button() With {.Text = "Registro QA interno", .Height = 28, .Width = 128, .Margin = New Padding(0, 3, 2, 0)}
        AddHandler btRegistrarInformeInterno.Click, AddressOf OnRegistrarInformeInterno

        btEditarInforme = New Button() With {.Text = "Editar informe", .Height = 28, .Width = 96, .Margin = New Padding(0, 3, 2, 0)}
        AddHandler btEditarInforme.Click, AddressOf OnEditarInformeSeleccionado

        btRevertirRechazo = New Button() With {.Text = "Revertir rechazo", .Height = 28, .Width = 110, .Margin = New Padding(0, 3, 0, 0)}
        AddHandler btRevertirRechazo.Click, AddressOf OnRevertirRechazoInforme
        Dim ttRevertirRechazo As New ToolTip()
        ttRevertirRechazo.SetToolTip(btRevertirRechazo, "Devolver a aceptado los ensayos rechazados del informe seleccionado (corrección de administración)")

        ' Same two-row layout as tplRemesaTools, coloured for informe. It goes in column 1, row 2
        ' of tplCenter.
        Dim tplInfTools As New TableLayoutPanel() With {
            .ColumnCount = 1, .RowCount = 2, .Margin = New Padding(0),
            .Padding = New Padding(2, 0, 2, 0), .BackColor = PorcentajeEndGridEstilo.ColorUiFondoInforme,
            .Dock = DockStyle.Fill
        }
        tplInfTools.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        tplInfTools.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
        tplInfTools.RowStyles.Add(New RowStyle(SizeType.Percent, 50))

        ' The six informe buttons are 158 + 108 + 118 + 128 + 96 + 110 = 718 px, plus 10 px of
        ' right margins, so 728 px on one line. Anything past the column edge is cut off.
        Dim pnlInfBtns As New FlowLayoutPanel() With {
            .AutoSize = False, .WrapContents = False, .AutoScroll = False,
            .FlowDirection = FlowDirection.LeftToRight, .Margin = New Padding(0),
            .Padding = New Padding(0), .BackColor = PorcentajeEndGridEstilo.ColorUiFondoInforme,
            .Dock = DockStyle.Fill
        }
        ' The informe filter row also receives the PDF upload and view buttons and the PDF history
        ' checkbox created much earlier.
        Dim pnlInfFiltros As New FlowLayoutPanel() With {
            .AutoSize = False, .WrapContents = False, .AutoScroll = False,
            .FlowDirection = FlowDirection.LeftToRight, .Margin = New Padding(0),
            .Padding = New Padding(0), .BackColor = PorcentajeEndGridEstilo.ColorUiFondoInforme,
            .Dock = DockStyle.Fill
        }

        ' Same override as in the remesa block. The initializer margins for these buttons have no
        ' effect.
        btAnadirSeleccionInforme.Margin = New Padding(0, 2, 2, 0)
        btCambiarInformeSeleccion.Margin = New Padding(0, 2, 2, 0)
        btSacarDeInforme.Margin = New Padding(0, 2, 2, 0)
        btRegistrarInformeInterno.Margin = New Padding(0, 2, 2, 0)
        btEditarInforme.Margin = New Padding(0, 2, 2, 0)
        btRevertirRechazo.Margin = New Padding(0, 2, 0, 0)
        lblInf.Margin = New Padding(4, 6, 4, 0)
        busInforme.Margin = New Padding(0, 2, 0, 0)
        btFiltrarUnionesInforme.Margin = New Padding(2, 2, 0, 0)
        ' The PDF buttons and the history checkbox are re-margined here to match the 34 px
        ' half-row, not where they were created.
        btSubirPdfInforme.Margin = New Padding(0, 2, 2, 0)
        btVerInforme.Margin = New Padding(0, 2, 2, 0)
        chkHistorialPdfInforme.Margin = New Padding(0, 5, 0, 0)
        pnlInfBtns.Controls.Add(btAnadirSeleccionInforme)
        pnlInfBtns.Controls.Add(btCambiarInformeSeleccion)
        pnlInfBtns.Controls.Add(btSacarDeInforme)
        pnlInfBtns.Controls.Add(btRegistrarInformeInterno)
        pnlInfBtns.Controls.Add(btEditarInforme)
        pnlInfBtns.Controls.Add(btRevertirRechazo)
        pnlInfFiltros.Controls.Add(lblInf)
        pnlInfFiltros.Controls.Add(busInforme)
        pnlInfFiltros.Controls.Add(btFiltrarUnionesInforme)
        pnlInfFiltros.Controls.Add(btSubirPdfInforme)
        pnlInfFiltros.Controls.Add(btVerInforme)
        pnlInfFiltros.Controls.Add(chkHistorialPdfInforme)
        tplInfTools.Controls.Add(pnlInfBtns, 0, 0)
        tplInfTools.Controls.Add(pnlInfFiltros, 0, 1)

        ' Styling covers every informe control, including the two PDF buttons and the history
        ' checkbox, plus both row panels.
        AplicarEstiloGrupoInforme(New Control() {lblInf, busInforme, btFiltrarUnionesInforme, btAnadirSeleccionInforme,
            btCambiarInformeSeleccion, btSacarDeInforme, btRegistrarInformeInterno, btEditarInforme, btRevertirRechazo,
            btSubirPdfInforme, btVerInforme, chkHistorialPdfInforme, pnlInfBtns, pnlInfFiltros})
        ' This runs after btRevertirRechazo has been created and placed in pnlInfBtns. Moving it
        ' earlier would hand it an unset field.
        AplicarVisibilidadRevertirRechazo()

        ' Same Fill docking in the 112 px column as btOkSinInforme, one row lower.
        btNaSinInforme = New Button() With {
            .Text = "N/A sin informe",
            .Height = 28,
            .Margin = New Padding(0, 3, 0, 0),
            .Dock = DockStyle.Fill,
            .Font = New Font("Tahoma", 8.25F)
        }
        AddHandler btNaSinInforme.Click, AddressOf OnNaSinInforme

        ' Row 2: informe tools, a zero-width spacer, then N/A sin informe.
        tplCenter.Controls.Add(tplInfTools, 1, 2)
        tplCenter.Controls.Add(New Panel() With {.Dock = DockStyle.Fill, .Margin = New Padding(0)}, 2, 2)
        tplCenter.Controls.Add(btNaSinInforme, 3, 2)

        ' A one-cell table fills root row 4 and holds only gbDetalle.
        Dim pnlCenter As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 1
        }
        pnlCenter.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        ' The detail grid uses the same CrearGrid helper as the scope and summary grids, with its
        ' own key.
        dgvDetalle = CrearGrid("pe_detalle")
        ' dgvDetalle gets its own copy entries in _ctxDetalle below. The same call is made again
        ' after the menu is built.
        DataGridViewMenuCopiar.Excluir(dgvDetalle)

        ' With full-row multi-select, the selection-based actions (add to remesa or informe, take
        ' out, mark) work on whole joints, never on single cells.
        dgvDetalle.MultiSelect = True
        dgvDetalle.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        ' Click, double-click and selection changes each have their own handler.
        AddHandler dgvDetalle.CellClick, AddressOf OnDetalleCellClick
        AddHandler dgvDetalle.CellDoubleClick, AddressOf OnDetalleCellDoubleClick
        AddHandler dgvDetalle.SelectionChanged, AddressOf OnDetalleSelectionChanged

        ' Menú contextual del grid de detalle
        _ctxDetalle = New ContextMenuStrip()
        ' _ctxDetalle is built here. It is attached to dgvDetalle outside this method, but its
        ' Opening and the grid's CellMouseDown handlers are wired below.
        Dim mnuCopiarTexto As New ToolStripMenuItem("Copiar celda")
        ' Named items can be found through _ctxDetalle.Items by key. mnuAnadirNota,
        ' mnuAnadirSeleccionRem and mnuCorregirProduccion get no Name, so they cannot be found
        ' that way.
        mnuCopiarTexto.Name = "mnuCopiarTexto"
        AddHandler mnuCopiarTexto.Click, AddressOf OnCopiarTextoDetalle
        _ctxDetalle.Items.Add(mnuCopiarTexto)
        Dim mnuCopiarFilas As New ToolStripMenuItem("Copiar filas seleccionadas (Excel)")
        mnuCopiarFilas.Name = "mnuCopiarFilas"
        AddHandler mnuCopiarFilas.Click, AddressOf OnCopiarFilasDetalle
        _ctxDetalle.Items.Add(mnuCopiarFilas)
        Dim mnuCopiarTodoGrid As New ToolStripMenuItem("Copiar todo el grid (Excel)")
        mnuCopiarTodoGrid.Name = "mnuCopiarTodoGrid"
        AddHandler mnuCopiarTodoGrid.Click, AddressOf OnCopiarTodoGridDetalle
        _ctxDetalle.Items.Add(mnuCopiarTodoGrid)
        _ctxDetalle.Items.Add(New ToolStripSeparator())
        Dim mnuVerId As New ToolStripMenuItem("Ver Id")
        mnuVerId.Name = "mnuVerId"
        AddHandler mnuVerId.Click, AddressOf OnVerIdDetalleContextual
        _ctxDetalle.Items.Add(mnuVerId)
        _ctxDetalle.Items.Add(New ToolStripSeparator())
        ' The marking items act on the detail rows. Their handlers are separate from the toolbar
        ' buttons.
        Dim mnuMarcarSolo As New ToolStripMenuItem("Marcar END (solo)")
        mnuMarcarSolo.Name = "mnuMarcarSolo"
        AddHandler mnuMarcarSolo.Click, AddressOf OnMarcarSoloDetalleContextual
        _ctxDetalle.Items.Add(mnuMarcarSolo)
        Dim mnuMarcarYRemesa As New ToolStripMenuItem("Marcar y enviar a remesa")
        mnuMarcarYRemesa.Name = "mnuMarcarYRemesa"
        AddHandler mnuMarcarYRemesa.Click, AddressOf OnMarcarYRemesaDetalleContextual
        _ctxDetalle.Items.Add(mnuMarcarYRemesa)
        Dim mnuAnadirFilaRemesa As New ToolStripMenuItem("Añadir fila a remesa")
        mnuAnadirFilaRemesa.Name = "mnuAnadirFilaRemesa"
        AddHandler mnuAnadirFilaRemesa.Click, AddressOf OnAnadirFilaRemesaDetalleContextual
        _ctxDetalle.Items.Add(mnuAnadirFilaRemesa)
        ' The confirm item's text matches the OK sin informe button, but it has its own handler,
        ' OnConfirmarEnsayoDetalleContextual, not OnOkSinInforme.
        Dim mnuConfirmarEnsayo As New ToolStripMenuItem("Confirmar ensayo (OK sin informe)")
        mnuConfirmarEnsayo.Name = "mnuConfirmarEnsayo"
        AddHandler mnuConfirmarEnsayo.Click, AddressOf OnConfirmarEnsayoDetalleContextual
        _ctxDetalle.Items.Add(mnuConfirmarEnsayo)
        _ctxDetalle.Items.Add(New ToolStripSeparator())
        Dim mnuAnadirNota As New ToolStripMenuItem("Añadir nota operativa...")
        AddHandler mnuAnadirNota.Click, AddressOf OnAnadirNotaContextual
        _ctxDetalle.Items.Add(mnuAnadirNota)
        Dim mnuAnadirTarea As New ToolStripMenuItem("Añadir tarea pendiente...")
        mnuAnadirTarea.Name = "mnuAnadirTarea"
        AddHandler mnuAnadirTarea.Click, AddressOf OnAnadirTareaPendienteContextual
        _ctxDetalle.Items.Add(mnuAnadirTarea)
        _ctxDetalle.Items.Add(New ToolStripSeparator())
        Dim mnuAnadirSeleccionRem As New ToolStripMenuItem("Añadir selección a remesa...")
        ' Choosing this item calls the same handler as btAnadirSeleccionRemesa, so both paths
        ' behave the same way.
        AddHandler mnuAnadirSeleccionRem.Click, AddressOf OnAnadirSeleccionRemesa
        _ctxDetalle.Items.Add(mnuAnadirSeleccionRem)
        Dim mnuAsignarInspectorRemesa As New ToolStripMenuItem("Asignar inspector a ensayos…")
        mnuAsignarInspectorRemesa.Name = "mnuAsignarInspectorRemesa"
        ' Shares OnAsignarInspectorRemesa with btAsignarInspectorRemesa.
        AddHandler mnuAsignarInspectorRemesa.Click, AddressOf OnAsignarInspectorRemesa
        _ctxDetalle.Items.Add(mnuAsignarInspectorRemesa)
        Dim mnuCorregirProduccion As New ToolStripMenuItem("Corregir soldador/WPS en producción...")
        AddHandler mnuCorregirProduccion.Click, AddressOf OnCorregirProduccionClick
        _ctxDetalle.Items.Add(mnuCorregirProduccion)
        _ctxDetalle.Items.Add(New ToolStripSeparator())
        ' The three Rx/PAUT items give a per-row choice: automatic, forced PAUT, forced Rx. Each
        ' has its own handler.
        Dim mnuUtRxAuto As New ToolStripMenuItem("Rx/PAUT: automático")
        mnuUtRxAuto.Name = "mnuUtRxAuto"
        AddHandler mnuUtRxAuto.Click, AddressOf OnUtRxOverrideAutomatico
        _ctxDetalle.Items.Add(mnuUtRxAuto)

        Dim mnuUtRxUt As New ToolStripMenuItem("Forzar PAUT")
        mnuUtRxUt.Name = "mnuUtRxUt"
        AddHandler mnuUtRxUt.Click, AddressOf OnUtRxOverrideUt
        _ctxDetalle.Items.Add(mnuUtRxUt)

        Dim mnuUtRxRx As New ToolStripMenuItem("Forzar Rx")
        mnuUtRxRx.Name = "mnuUtRxRx"
        AddHandler mnuUtRxRx.Click, AddressOf OnUtRxOverrideRx
        _ctxDetalle.Items.Add(mnuUtRxRx)
        ' Opening is raised before the menu is shown, so OnCtxDetalleOpening can change items by
        ' Name or cancel the menu.
        AddHandler _ctxDetalle.Opening, AddressOf OnCtxDetalleOpening

        ' CellMouseDown runs before the context menu opens on a right-click, so its handler can
        ' act on the clicked cell first.
        AddHandler dgvDetalle.CellMouseDown, AddressOf OnDetalleCellMouseDown
        DataGridViewMenuCopiar.Excluir(dgvDetalle)
        ' _selTextoDetalle is built on the finished grid, after its selection settings and
        ' handlers are in place.
        _selTextoDetalle = New PorcentajeEndGridTextoSeleccion(dgvDetalle)

        ' gbDetalle holds the loading label over the host panel. It fills the single cell of
        ' pnlCenter.
        gbDetalle = New GroupBox() With {
        .Text = "Detalle uniones (filtros parciales · seleccionar todo · Ctrl+C → Excel · clic derecho: acciones)",
        .Dock = DockStyle.Fill
    }
        ' The host holds the grid, the detail filter panel and the no-scope label as siblings.
        pnlDetalleHost = New Panel() With {.Dock = DockStyle.Fill}

        ' Docked Top at 20 px and hidden at start. Its strip is claimed only when code elsewhere
        ' makes it visible.
        lblCargaDetalle = New Label() With {
            .Dock = DockStyle.Top,
            .Height = 20,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = Color.SteelBlue,
            .Font = New Font("Tahoma", 8.25F, FontStyle.Italic),
            .Visible = False,
            .Text = "Cargando detalle..."
        }

        ' Estado cerrado del panel: el grid no se usa hasta que el usuario filtre
        ' por batch / circuito / isometrico / area (o, en otro caso, cargue a pelo).
        lblDetalleSinScope = New Label() With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleCenter,
            .ForeColor = Color.Gray,
            .Text = "Seleccione batch, circuito, isométrico o área (unidad/técnico) para cargar el detalle." & vbCrLf &
                    "También puede usar «Cargar detalle» (puede ser lento sin filtro)."
        }

        ' Docking is set after CrearGrid, so whatever docking the helper applies is replaced by
        ' Fill inside pnlDetalleHost.
        dgvDetalle.Dock = DockStyle.Fill

        ' pnlFiltrosDetalle is added to the host a few lines below, so this call has to come
        ' before that Add.
        InicializarPanelFiltrosDetalle()
        ' These four events share one handler. Layout is also raised by Resize and by column
        ' changes, so the handler can run several times for a single user action.
        AddHandler dgvDetalle.Scroll, AddressOf OnDetalleGridLayoutChanged
        AddHandler dgvDetalle.ColumnWidthChanged, AddressOf OnDetalleGridLayoutChanged
        ' Column state changes, such as visibility or freezing, go to their own handler, not to
        ' the shared layout one.
        AddHandler dgvDetalle.ColumnStateChanged, AddressOf OnDetalleColumnStateChanged
        AddHandler dgvDetalle.Resize, AddressOf OnDetalleGridLayoutChanged
        AddHandler dgvDetalle.Layout, AddressOf OnDetalleGridLayoutChanged

        ' lblDetalleSinScope and dgvDetalle are both Dock Fill in the same host. Which one shows
        ' depends only on z-order, so any later code that swaps between them has to change z-order
        ' or Visible, not Dock.
        pnlDetalleHost.Controls.Add(dgvDetalle)
        ' The filter panel sits between the grid and the label in z-order. Its docking comes from
        ' InicializarPanelFiltrosDetalle.
        pnlDetalleHost.Controls.Add(pnlFiltrosDetalle)
        pnlDetalleHost.Controls.Add(lblDetalleSinScope)
        ' BringToFront moves the label to index 0 of the collection. It is then docked last and
        ' painted over the grid and pnlFiltrosDetalle, whatever order they were added in.
        lblDetalleSinScope.BringToFront()   ' visible por encima del grid/filtros

        ' The order of these two Adds matters. WinForms docks children from the last one in the
        ' collection to the first. lblCargaDetalle is added second, so it takes its 20 px strip at
        ' the top first, and pnlDetalleHost fills what is left. If the two Adds are swapped, the
        ' fill panel takes the whole box and the loading label is covered.
        gbDetalle.Controls.Add(pnlDetalleHost)
        gbDetalle.Controls.Add(lblCargaDetalle)

        ' The detail box fills pnlCenter's only cell, which becomes root row 4.
        pnlCenter.Controls.Add(gbDetalle, 0, 0)

        ' Rows 0–2 get the status label, the top split and the action band, in that order.
        root.Controls.Add(lblEstado, 0, 0)
        root.Controls.Add(splitTop, 0, 1)
        root.Controls.Add(tplAcciones, 0, 2)
        ' Rows 0, 1, 2 and 4 are filled in this method. Only row 3 (36 px) is left, and
        ' ConstruirUiNotas receives root before pnlCenter goes into row 4.
        ConstruirUiNotas(root)
        ' The detail area goes last, into the 62% row.
        root.Controls.Add(pnlCenter, 0, 4)

        ' Adding root attaches the whole finished tree to the form in one step.
        Me.Controls.Add(root)

        ' The timer is created but not started here. Being a Windows Forms Timer, its Tick runs on
        ' the UI thread, 300 ms after it is enabled.
        _timerFiltros = New Timer() With {.Interval = 300}
        ' OnTimerFiltrosTick is attached now. It runs only once code elsewhere enables
        ' _timerFiltros.
        AddHandler _timerFiltros.Tick, AddressOf OnTimerFiltrosTick

    End Sub

End Class
