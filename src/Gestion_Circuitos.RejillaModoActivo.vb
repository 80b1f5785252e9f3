Imports System.Globalization

Partial Public Class Gestion_Circuitos
    Inherits System.Windows.Forms.Form

    ' ============================================================
    '  PESTAÑA «ISOMÉTRICOS» DEL CIRCUITO
    ' ============================================================
    '   Tres bloques hermanos bajo la cabecera del circuito, con la misma
    '   mecánica visual (barra de acciones arriba + rejilla debajo):
    '       · Alcance del circuito          — qué entra y qué queda fuera.
    '       · Isométricos del circuito.
    '       · Isométricos HUÉRFANOS del alcance.
    ' ============================================================

    '   Filtros PROPIOS de la pestaña Detalle (no los de la gestión de isométricos).

    ' Alto de la fila de la barra de acciones de cada bloque.

    ' -- Selector de circuitos.

    ' -- Colores de la rejilla de detalle del circuito.

    ''' <summary>
    ''' Arma el panel del modo ACTIVO: tarjetas de circuito o el detalle del
    ''' circuito elegido — uniones sombreadas con sus END, isométricos, spools
    ''' o materiales.
    ''' </summary>
    Private Function CrearTlpModoActivo() As TableLayoutPanel
        ' The cards view needs no active circuit, so it is built before CircuitoActivoId is read.
        If _modoGrid = ModoGrid.Circuitos Then Return crear_tlp_datos_circuito()

        Dim circuito = CircuitoActivoId()
        ' ResaltarTarjetaActiva runs after the mode is reset so that the card highlight matches
        ' the cards view that is returned.
        If circuito <= 0 Then
            ' Se ocultó el circuito que se estaba viendo: vuelta a las tarjetas.
            _modoGrid = ModoGrid.Circuitos
            ResaltarTarjetaActiva()
            Return crear_tlp_datos_circuito()
        End If

        ' The same asunto, auth and client triple builds Funciones wherever a query or a dialog
        ' needs it.
        Dim p = New Funciones(CStr(_asunto), _auth_id, _id_cliente)
        ' ends stays Nothing in every mode but Uniones. PrepararColumnasUniones is only called
        ' when conUniones is true, so its loops never see Nothing.
        Dim ends As List(Of CircuitoDetalleConsultas.TipoEnd) = Nothing
        Dim sql As String
        Select Case _modoGrid
            Case ModoGrid.Isometricos : sql = CircuitoDetalleConsultas.SqlResumenIsometricos(circuito, _asunto, _idIsoFiltroDetalle)
            Case ModoGrid.Spools : sql = CircuitoDetalleConsultas.SqlResumenSpools(circuito, _asunto, _idIsoFiltroDetalle)
            Case ModoGrid.Materiales : sql = CircuitoMaterialesConsultas.SqlLineas(circuito, _asunto, _estadoMaterial, _idIsoFiltroDetalle)
            Case Else
                ' Los END del circuito se cargan antes y la consulta de uniones
                ' recibe la lista ya hecha.
                ends = CircuitoDetalleConsultas.CargarEnds(p, circuito, _asunto)
                ' SqlUniones gets the same list that PrepararColumnasUniones later uses for titles
                ' and widths, so the end_* columns of the result and the headers stay in step.
                sql = CircuitoDetalleConsultas.SqlUniones(circuito, _asunto, ends, _filtroUniones, _ocultarSinEnd, _idIsoFiltroDetalle)
        End Select

        Dim conUniones = (_modoGrid = ModoGrid.Uniones)
        Dim tlp = New TableLayoutPanel With {
            .Name = "tlp_datos_circuito",
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = If(conUniones, 2, 1),
            .Margin = New Padding(0)
        }
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        ' The fixed 26 px filter row exists only in the unions view. In the other views the grid
        ' sits in row 0.
        If conUniones Then tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 26)) ' barra de filtros
        tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim dgc = New DataGridView With {
            .Name = "dtg_datos_circuito",
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .RowHeadersVisible = False,
            .MultiSelect = True,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
        }
        ' The table is bound first; every later step only adjusts columns and cells that came from
        ' it.
        dgc.DataSource = p.Consulta_datatable_sin_aviso(sql, 120)

        Dim preparar As Action
        If conUniones Then
            preparar = Sub() PrepararColumnasUniones(dgc, ends)
            tlp.Controls.Add(CrearBarraUniones(), 0, 0)
            tlp.Controls.Add(dgc, 0, 1)
        ElseIf _modoGrid = ModoGrid.Materiales Then
            preparar = Sub() PrepararColumnasMateriales(dgc)
            tlp.Controls.Add(dgc, 0, 0)
        Else
            ' Isométricos y spools se muestran como resumen.
            preparar = Sub() PrepararColumnasResumen(dgc)
            tlp.Controls.Add(dgc, 0, 0)
        End If
        ' The grid only generates its columns once it is bound inside the form, so the column
        ' setup waits for the first bind that brings them, and runs once.
        Dim preparada As Boolean = False
        AddHandler dgc.DataBindingComplete, Sub()
                                                If preparada OrElse dgc.Columns.Count = 0 Then Exit Sub
                                                preparada = True
                                                preparar()
                                                ' El identificador de cada fila (id_tramo, id_union…) va leído en
                                                ' la consulta pero no se enseña.
                                                OcultarColumnasClave(dgc)
                                            End Sub
        ' Menú contextual de tareas y faltas sobre la fila pulsada.
        InstalarMenuTareaRejilla(dgc)
        PorcentajeEndGridEstilo.AplicarPielGrid(dgc)
        Return tlp
    End Function

    ' Oculta las columnas de identificadores de la rejilla.
    Private Shared Sub OcultarColumnasClave(dgv As DataGridView)
        PorcentajeEndGridEstilo.OcultarColumnasId(dgv)
    End Sub

    ' ------------------------------------------------------------------
    ' UNIONES: barra de filtros.
    ' ------------------------------------------------------------------
    ''' <summary>Arma la barra que gobierna la rejilla de uniones: la casilla
    ''' para ocultar las uniones sin ningún END y, si hay un filtro activo, el
    ''' botón que lo quita para ver todas las uniones.</summary>
    Private Function CrearBarraUniones() As Control
        Dim FlpBarra = New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .AutoScroll = False,
            .Margin = New Padding(0, 0, 0, 3),
            .Padding = New Padding(0),
            .BackColor = Color.Transparent
        }
        Dim ckSinEnd = New CheckBox With {
            .Text = "Ocultar las uniones sin END",
            .AutoSize = True,
            .Checked = _ocultarSinEnd,
            .Margin = New Padding(2, 4, 14, 0),
            .Font = New Font("Tahoma", 8.25F),
            .ForeColor = ColorRotulo
        }
        _ayudaCircuito.SetToolTip(ckSinEnd, "Las uniones sin ningún END salen sombreadas; márquelo para dejarlas fuera")
        AddHandler ckSinEnd.CheckedChanged, Sub()
                                                 _ocultarSinEnd = ckSinEnd.Checked
                                                 ' _ocultarSinEnd is what CrearTlpModoActivo passes
                                                 ' to SqlUniones, so it is updated before the handler
                                                 ' call.
                                                 Boton_circuito_gestion_boton(ckSinEnd, EventArgs.Empty)
                                             End Sub
        FlpBarra.Controls.Add(ckSinEnd)


        ' The button only appears while a unions filter is active, and its text carries that
        ' filter's label.
        If Not _filtroUniones.EsTodas Then
            Dim btnVerTodas = New Button With {
               .Text = "Ver todas  ✕  " & _filtroUniones.Etiqueta,
               .AutoSize = True,
               .Margin = New Padding(0, 1, 0, 0),
               .Padding = New Padding(6, 0, 6, 0),
               .Font = New Font("Tahoma", 8.25F),
               .FlatStyle = FlatStyle.Flat,
               .BackColor = ColorTarjetaActiva
           }
            btnVerTodas.FlatAppearance.BorderColor = Color.FromArgb(180, 195, 210)
            _ayudaCircuito.SetToolTip(btnVerTodas, "Quitar el filtro y ver todas las uniones del circuito")
            AddHandler btnVerTodas.Click, Sub() VerTodasUniones()
            FlpBarra.Controls.Add(btnVerTodas)
        End If


        Return FlpBarra
    End Function

    ' Rotula las columnas del resumen de isométricos y spools y pinta cada fila
    ' según lo que le queda pendiente.
    Private Sub PrepararColumnasResumen(dgv As DataGridView)
        AplicarTitulos(dgv, New Dictionary(Of String, String) From {
            {"isometrico", "Isométrico"},
            {"spool", "Spool"},
            {"uniones", "Uniones"},
            {"fabricadas", "Fabricadas"},
            {"sin_fabricar", "Pendientes"},
            {"pulgadas_sold", "Pulg. sold."},
            {"pulgadas", "Pulg. total"},
            {"soldada", "Soldadas"},
            {"soporte", "Soportes"},
            {"roscada", "Roscadas"},
            {"bridada", "Bridadas"},
            {"end_req", "END req."},
            {"end_ok", "Ejecutados"},
            {"end_remesa", "En remesa"},
            {"end_pdte", "Sin enviar"}
        })
        For Each c In {"pulgadas", "pulgadas_sold"}
            ' N0 rounds to whole units, so 1234.6 shows as "1,235" in an English culture. The
            ' separators follow the current culture.
            If dgv.Columns.Contains(c) Then dgv.Columns(c).DefaultCellStyle.Format = "N0"
        Next
        AddHandler dgv.CellFormatting, AddressOf AlPintarCeldaResumen
    End Sub

    Private Sub PrepararColumnasMateriales(dgv As DataGridView)
        AplicarTitulos(dgv, New Dictionary(Of String, String) From {
            {"isometrico", "Isométrico"},
            {"spool", "Spool"},
            {"material", "Material"},
            {"descripcion", "Descripción"},
            {"tipo_pieza", "Tipo de pieza"},
            {"diametro", "Diám."},
            {"sch", "Schedule"},
            {"ud", "Ud"},
            {"necesario", "Necesario"},
            {"servido", "Servido"},
            {"pendiente", "Pendiente"},
            {"estado", "Suministro"}
        })
        If dgv.Columns.Contains("descripcion") Then _
            dgv.Columns("descripcion").ToolTipText = "Descripción completa del material en el catálogo del cliente"
        For Each c In {"necesario", "servido", "pendiente"}
            ' N2 keeps two decimals, so 3.5 shows as "3.50".
            If dgv.Columns.Contains(c) Then dgv.Columns(c).DefaultCellStyle.Format = "N2"
        Next
        ' El estado de suministro colorea la fila.
        AddHandler dgv.CellFormatting, AddressOf AlPintarCeldaMaterial
    End Sub


    ''' <param name="ends">Los END del circuito (las columnas end_* de la
    ''' consulta); se recibe ya resuelto en CrearTlpModoActivo.</param>
    Private Sub PrepararColumnasUniones(dgv As DataGridView, ends As IList(Of CircuitoDetalleConsultas.TipoEnd))
        Dim titulos = New Dictionary(Of String, String) From {
            {"isometrico", "Isométrico"},
            {"spool", "Spool"},
            {"union_cod", "Unión"},
            {"diametro", "Diám."},
            {"material", "Material"},
            {"especificacion", "Especificación"},
            {"tipo", "Tipo"},
            {"fabricada", "Fabr."}
        }
        ' Cada columna de END toma como cabecera el código de su tipo.
        For Each e In ends : titulos(e.Columna) = e.Cod : Next
        AplicarTitulos(dgv, titulos)
        ' The sin_end column is only hidden, not removed, because AlPintarCeldaUnion still reads
        ' it through EnteroCelda to shade the whole row.
        If dgv.Columns.Contains("sin_end") Then dgv.Columns("sin_end").Visible = False

        ' Columnas de END estrechas, centradas y con la leyenda de símbolos en
        ' la ayuda del encabezado.
        For Each c In ends
            ' END types that the query did not return as a column are skipped.
            If Not dgv.Columns.Contains(c.Columna) Then Continue For
            Dim col = dgv.Columns(c.Columna)
            col.Width = 46
            col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            col.DefaultCellStyle.Font = New Font("Tahoma", 9.0F, FontStyle.Bold)
            col.HeaderCell.ToolTipText = $"{c.Cod} — X sin enviar · O en remesa · ✓ ejecutado · ! rechazado"
        Next

        AddHandler dgv.CellFormatting, AddressOf AlPintarCeldaUnion
    End Sub

    Private Shared Sub AplicarTitulos(dgv As DataGridView, titulos As Dictionary(Of String, String))
        For Each t In titulos
            If dgv.Columns.Contains(t.Key) Then dgv.Columns(t.Key).HeaderText = t.Value
        Next
    End Sub

    ' AlPintarCeldaUnion sustituye el valor de cada celda end_* por su símbolo
    ' (1 → X sin enviar, 2 → O en remesa, 3 → ✓ ejecutado, 4 → ! rechazado) y
    ' lo colorea según el estado; el rechazado va en blanco sobre fondo de color.
    Private Sub AlPintarCeldaUnion(sender As Object, e As DataGridViewCellFormattingEventArgs)
        Dim dgv = TryCast(sender, DataGridView)
        If dgv Is Nothing OrElse e.RowIndex < 0 Then Exit Sub

        ' Toda la fila de una unión sin ningún END sale sombreada.
        If EnteroCelda(dgv.Rows(e.RowIndex), "sin_end") = 1 Then
            ' Rows with no END at all use the same grey text as the labels.
            e.CellStyle.BackColor = ColorSinEnd
            e.CellStyle.ForeColor = ColorRotulo
        End If

        ' Los valores del resultado (1 sin enviar, 2 en remesa, 3 ejecutado,
        ' 4 rechazado) son el estado del END de esa columna en la unión.
        Dim estado As Integer
        ' The prefix test is ordinal and case-sensitive, so only columns named exactly "end_…"
        ' become symbols. A value outside 1–4 is still replaced by SimboloEnd but gets no colour.
        If dgv.Columns(e.ColumnIndex).Name.StartsWith("end_", StringComparison.Ordinal) AndAlso
           e.Value IsNot Nothing AndAlso Not IsDBNull(e.Value) AndAlso
           Integer.TryParse(Convert.ToString(e.Value, CultureInfo.InvariantCulture), estado) Then

            e.Value = CircuitoDetalleConsultas.SimboloEnd(estado)
            ' FormattingApplied stops the grid from formatting the symbol text again against the
            ' column's numeric value type.
            e.FormattingApplied = True

            Select Case estado
                Case 1 : e.CellStyle.ForeColor = ColorEndPendiente
                Case 2 : e.CellStyle.ForeColor = ColorEndRemesa
                Case 3 : e.CellStyle.ForeColor = ColorEndEjecutado
                ' This runs after the sin_end shading, so a rejected END's background replaces the
                ' grey of the row.
                Case 4
                    e.CellStyle.ForeColor = Color.White
                    e.CellStyle.BackColor = ColorEndPendiente
            End Select

        End If
    End Sub

    ' ------------------------------------------------------------------
    ' MODOS ISOMÉTRICO Y SPOOL (resumen): avance por fila
    '   sin_fabricar = uniones sin fabricar
    '   end_pdte     = END pendientes (no enviados)
    ' ------------------------------------------------------------------
    ''' <summary>Verde si no queda nada por fabricar ni ningún END pendiente o
    ''' en remesa; ámbar si sólo quedan END en remesa. Basta analizar la fila,
    ''' sin ir a la base.</summary>
    Private Sub AlPintarCeldaResumen(sender As Object, e As DataGridViewCellFormattingEventArgs)
        Dim dgv = TryCast(sender, DataGridView)
        If dgv Is Nothing OrElse e.RowIndex < 0 Then Exit Sub
        Dim fila = dgv.Rows(e.RowIndex)
        ' Unbuilt joins and unsent ENDs count together. With sin_fabricar 0, end_pdte 0 and
        ' end_remesa 3 the row is amber. With end_pdte 2 it keeps the default colour. A row that
        ' lacks all three columns reads as all zeros and turns green.
        Dim aFabricar As Integer = EnteroCelda(fila, "sin_fabricar") + EnteroCelda(fila, "end_pdte")
        Dim enRemesa As Integer = EnteroCelda(fila, "end_remesa")
        If aFabricar = 0 AndAlso enRemesa = 0 Then
            ' The green here is the same one used for "completo" materials, and the amber matches
            ' "parcial".
            e.CellStyle.BackColor = Color.FromArgb(226, 240, 227)
        ElseIf aFabricar = 0 Then
            e.CellStyle.BackColor = Color.FromArgb(252, 244, 224)
        End If
    End Sub

    ' ------------------------------------------------------------------
    ' MATERIALES: color de estado por cobertura.
    ' ------------------------------------------------------------------
    Private Sub AlPintarCeldaMaterial(sender As Object, e As DataGridViewCellFormattingEventArgs)
        Dim dgv = TryCast(sender, DataGridView)
        ' CellFormatting fires for every cell, and each one reads the row's estado cell, so the
        ' whole row takes the colour.
        If dgv Is Nothing OrElse e.RowIndex < 0 OrElse Not dgv.Columns.Contains("estado") Then Exit Sub
        Dim v = dgv.Rows(e.RowIndex).Cells("estado").Value
        If v Is Nothing OrElse IsDBNull(v) Then Exit Sub
        ' The state is compared in lower case, so "Completo" and "COMPLETO" match. Any other state
        ' keeps the default background.
        Select Case Convert.ToString(v, CultureInfo.InvariantCulture).ToLowerInvariant()
            Case "completo" : e.CellStyle.BackColor = Color.FromArgb(226, 240, 227)
            Case "parcial" : e.CellStyle.BackColor = Color.FromArgb(252, 244, 224)
            Case "pendiente" : e.CellStyle.BackColor = Color.FromArgb(255, 235, 235)
        End Select
    End Sub

    ''' <summary>Valor entero de una celda por el nombre de su columna; 0 si la
    ''' columna no existe, la celda está vacía o el valor no es numérico.</summary>
    Private Shared Function EnteroCelda(fila As DataGridViewRow, columna As String) As Integer
        ' A decimal with a fraction or a scale, such as 3.5 or 3.00, fails Integer.TryParse and
        ' reads as 0, the same as DBNull or a missing column. For example "12" gives 12 and "3.00"
        ' gives 0.
        If Not fila.DataGridView.Columns.Contains(columna) Then Return 0
        Dim v = fila.Cells(columna).Value
        Dim n As Integer
        If v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso
           Integer.TryParse(Convert.ToString(v, CultureInfo.InvariantCulture), n) Then Return n
        Return 0
    End Function

    ' ------------------------------------------------------------------
    ' Rejillas del detalle: menú «Añadir tarea pendiente…» y «Añadir falta…»
    '   al pulsar el botón derecho sobre una fila; el clic derecho selecciona
    '   antes la fila pulsada para que el menú actúe sobre ella.
    ' ------------------------------------------------------------------
    ''' <summary>Cuelga del menú contextual de una rejilla (o de uno nuevo si no
    ''' tiene) las opciones «Añadir …» y la selección del clic derecho.</summary>
    Private Sub InstalarMenuTareaRejilla(dgv As DataGridView)
        If dgv Is Nothing Then Exit Sub
        Dim menu = dgv.ContextMenuStrip
        If menu Is Nothing Then
            ' A menu already present on the grid is kept, and its own items stay next to the new
            ' ones.
            menu = New ContextMenuStrip()
            dgv.ContextMenuStrip = menu
        End If

        ' Items are found by name before adding, so a menu that already carries them does not get
        ' a second copy.
        If menu.Items.Find("circ_nueva_tarea", True).Length = 0 Then
            Dim miTarea = New ToolStripMenuItem("Añadir tarea pendiente…") With {
            .Name = "circ_nueva_tarea"
        }
            AddHandler miTarea.Click, AddressOf AlPedirTareaDesdeRejilla
            menu.Items.Add(miTarea)
        End If

        If menu.Items.Find("circ_nueva_falta", True).Length = 0 Then
            Dim miFalta = New ToolStripMenuItem("Añadir falta…") With {
                .Name = "circ_nueva_falta"
                }
            AddHandler miFalta.Click, AddressOf AlPedirFaltaDesdeRejilla
            menu.Items.Add(miFalta)
        End If


        AddHandler menu.Opening, AddressOf AlAbrirMenuRejilla
        AddHandler dgv.CellMouseDown, AddressOf AlPulsarBotonDerechoEnRejilla
    End Sub

    ''' <summary>En cada apertura del menú ajusta el item de faltas a la vista
    ''' actual: sólo se puede registrar la falta de una unión; en cualquier otra
    ''' vista el item se oculta.</summary>
    Private Sub AlAbrirMenuRejilla(sender As Object, e As System.ComponentModel.CancelEventArgs)
        Dim menu = TryCast(sender, ContextMenuStrip)
        If menu Is Nothing Then Exit Sub
        Dim items = menu.Items.Find("circ_nueva_falta", True)
        If items.Length = 0 Then Exit Sub
        ' This is evaluated on every opening because _modoGrid can change while the same menu
        ' object stays attached to its grid.
        items(0).Visible = _modoGrid = ModoGrid.Uniones
        items(0).Enabled = _modoGrid = ModoGrid.Uniones
    End Sub

    ''' <summary>Registra una FALTA para la unión de la fila señalada y luego
    ''' redibuja la rejilla de faltas del circuito.</summary>
    Private Sub AlPedirFaltaDesdeRejilla(sender As Object, e As EventArgs)
        Dim fila = FilaDelMenu(sender)
        ' Without a target row no fault is registered.
        If fila Is Nothing Then MsgBox("Pulse sobre una unión para registrar la falta.", MsgBoxStyle.Information) : Exit Sub
        Dim idUni = EnteroCelda(fila, "id_union")
        ' The row must carry a positive id_union; other views may not have that column.
        If idUni <= 0 Then MsgBox("Esa fila no lleva id de unión.", MsgBoxStyle.Information) : Exit Sub
        Dim idCircuito = CircuitoActivoId()
        If idCircuito <= 0 Then MsgBox("Seleccione un circuito antes de registrar la falta.", MsgBoxStyle.Information) : Exit Sub

        ' Empty cells still leave the separator, so an empty union code gives "A · ". The Trim on
        ' the call removes only the outer whitespace.
        Dim ref As String = TextoCeldaTarea(fila, "isometrico") & " · " & TextoCeldaTarea(fila, "union_cod")
        Dim idUsuario As Integer
        ' A missing or non-numeric _auth_id leaves idUsuario at 0. For example " 42 " parses to
        ' 42.
        Integer.TryParse(If(_auth_id, "").Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, idUsuario)

        If CircuitoDlgFalta.Nueva(Me, New Funciones(CStr(_asunto), _auth_id, _id_cliente), idUsuario, _asunto, idCircuito, idUni, ref.Trim()) Then
            ' The faults grid is refreshed and its tab selected only when the dialog reports that
            ' a fault was saved.
            datos_circuitos_individuales_faltas(idCircuito)
            ' Se queda en la pestaña Faltas del bloque de abajo para ver el resultado.
            If Me.tab_circuito IsNot Nothing AndAlso Me.tp_faltas IsNot Nothing Then Me.tab_circuito.SelectedTab = Me.tp_faltas
        End If
    End Sub

    ''' <summary>Selecciona la fila bajo el puntero al pulsar el botón derecho,
    ''' antes de que se abra el menú.</summary>
    Private Sub AlPulsarBotonDerechoEnRejilla(sender As Object, e As DataGridViewCellMouseEventArgs)
        ' Only right clicks on data rows count. Header clicks come with row index -1.
        If e.Button <> MouseButtons.Right OrElse e.RowIndex < 0 Then Exit Sub
        Dim dgv = TryCast(sender, DataGridView)
        If dgv Is Nothing Then Exit Sub
        dgv.ClearSelection()
        dgv.Rows(e.RowIndex).Selected = True
        ' Math.Max keeps a click on the row header (column -1) valid. Setting CurrentCell makes
        ' CurrentRow the clicked row, and FilaDelMenu reads CurrentRow first.
        dgv.CurrentCell = dgv.Rows(e.RowIndex).Cells(Math.Max(0, e.ColumnIndex))
    End Sub

    ''' <summary>Localiza la rejilla de origen y la fila señalada para el clic
    ''' derecho (el elemento del menú apunta a ella).</summary>
    Private Shared Function FilaDelMenu(sender As Object) As DataGridViewRow
        Dim it = TryCast(sender, ToolStripMenuItem)
        If it Is Nothing Then Return Nothing
        Dim menu = TryCast(it.Owner, ContextMenuStrip)
        If menu Is Nothing Then Return Nothing
        ' SourceControl is the control that opened the menu. If it is not a grid, there is no row
        ' and the caller shows its message.
        Dim dgv = TryCast(menu.SourceControl, DataGridView)
        If dgv Is Nothing Then Return Nothing
        ' CurrentRow is preferred over the selection. With MultiSelect on, SelectedRows(0) need
        ' not be the row that was clicked.
        If dgv.CurrentRow IsNot Nothing Then Return dgv.CurrentRow
        If dgv.SelectedRows.Count > 0 Then Return dgv.SelectedRows(0)
        Return Nothing
    End Function

    ''' <summary>Construye el contexto de la tarea a partir de la fila pulsada en
    ''' la rejilla, según la vista activa. Anota el circuito y, si hace falta, el
    ''' isométrico o el spool para la trazabilidad, pero el destino de la tarea
    ''' es el nivel de la fila.</summary>
    Private Function ContextoDeLaFila(fila As DataGridViewRow) As MiActividadTareasConsultas.ContextoNuevaTarea
        ' In the cards view the row's own id_circuito is used instead of this value, because there
        ' the row itself is the circuit.
        Dim idCircuito = CircuitoActivoId()
        Select Case _modoGrid
            Case ModoGrid.Circuitos
                Dim idC = EnteroCelda(fila, "id_circuito")
                ' Every branch returns Nothing when the row has no positive id for its level, so
                ' callers must handle a Nothing context.
                If idC <= 0 Then Return Nothing
                Return New MiActividadTareasConsultas.ContextoNuevaTarea With {
                    .OrigenTipo = "CIRCUITO",
                    .IdCircuito = idC,
                    .Referencia = "Circuito " & TextoCeldaTarea(fila, "cod_circuito")}

            Case ModoGrid.Isometricos
                Dim idI = EnteroCelda(fila, "id_isometrico")
                If idI <= 0 Then Return Nothing
                Dim iso = TextoCeldaTarea(fila, "isometrico")
                Return New MiActividadTareasConsultas.ContextoNuevaTarea With {
                    .OrigenTipo = "ISOMETRICO",
                    .IdCircuito = idCircuito,
                    .IdIsometrico = idI,
                    .CodIsometrico = iso,
                    .Referencia = ReferenciaConCircuito("Isométrico " & iso)}

            Case ModoGrid.Spools
                Dim idT = EnteroCelda(fila, "id_tramo")
                Dim iso = TextoCeldaTarea(fila, "isometrico")
                If idT <= 0 Then Return Nothing
                Return New MiActividadTareasConsultas.ContextoNuevaTarea With {
                    .OrigenTipo = "SPOOL",
                    .IdCircuito = idCircuito,
                    .IdIsometrico = EnteroCelda(fila, "id_isometrico"),
                    .IdTramo = idT,
                    .CodIsometrico = iso,
                    .Referencia = ReferenciaConCircuito(iso & " · spool " & TextoCeldaTarea(fila, "spool"))}

            Case ModoGrid.Uniones
                Dim idU = EnteroCelda(fila, "id_union")
                If idU <= 0 Then Return Nothing
                Dim iso = TextoCeldaTarea(fila, "isometrico")
                Return New MiActividadTareasConsultas.ContextoNuevaTarea With {
                    .OrigenTipo = "UNION",
                    .IdCircuito = idCircuito,
                    .IdUnion = idU,
                    .IdIsometrico = EnteroCelda(fila, "id_isometrico"),
                    .IdTramo = EnteroCelda(fila, "id_tramo"),
                    .CodIsometrico = iso,
                    .Referencia = ReferenciaConCircuito(MiActividadTareasConsultas.ReferenciaUnion(
                        iso, TextoCeldaTarea(fila, "union_cod"), ""))}

            Case ModoGrid.Materiales
                Dim idM = EnteroCelda(fila, "id_material")
                If idM <= 0 Then Return Nothing
                Return New MiActividadTareasConsultas.ContextoNuevaTarea With {
                    .OrigenTipo = "MATERIAL",
                    .IdCircuito = idCircuito,
                    .IdMaterial = idM,
                    .IdIsometrico = EnteroCelda(fila, "id_isometrico"),
                    .IdTramo = EnteroCelda(fila, "id_tramo"),
                    .CodIsometrico = TextoCeldaTarea(fila, "isometrico"),
                    .Referencia = ReferenciaConCircuito("Material " & TextoCeldaTarea(fila, "material") & " · " & TextoCeldaTarea(fila, "spool"))}
        End Select
        ' Any mode not listed above gives no context.
        Return Nothing
    End Function

    ''' <summary>Antepone el rótulo del circuito activo a un texto de referencia;
    ''' si no hay rótulo, devuelve el texto tal cual.</summary>
    Private Function ReferenciaConCircuito(texto As String) As String
        ' With the label "C-12" and the text "Isométrico X" the result is "C-12 · Isométrico X".
        Dim circ = If(lb_circuito.Text, "").Trim()
        If circ = "" Then Return texto
        Return circ & " · " & texto
    End Function

    ''' <summary>Texto normalizado de una celda por el nombre de su columna;
    ''' vacío si la columna no existe o la celda está vacía.</summary>
    Private Shared Function TextoCeldaTarea(fila As DataGridViewRow, columna As String) As String
        If fila Is Nothing OrElse fila.DataGridView Is Nothing Then Return ""
        If Not fila.DataGridView.Columns.Contains(columna) Then Return ""
        Dim v = fila.Cells(columna).Value
        If v Is Nothing OrElse IsDBNull(v) Then Return ""
        ' This uses the current culture, unlike EnteroCelda, so a value of 2.5 is written "2,5"
        ' under a Spanish locale in the task reference.
        Return Convert.ToString(v, CultureInfo.CurrentCulture).Trim()
    End Function

    ''' <summary>Añade al menú contextual del selector de circuitos la opción de
    ''' crear una tarea sobre el circuito señalado.</summary>
    Private Sub InstalarMenuTareaSelectorCircuitos()
        If _selCircuitos Is Nothing Then Exit Sub
        ' The selected list item is handed to PedirTareaDeCircuito.
        _selCircuitos.AnadirMenuContextual("Añadir tarea pendiente…", "Crea una tarea sobre el circuito señalado",
                               Sub(it) PedirTareaDeCircuito(it))
    End Sub

    ''' <summary>
    ''' Monta la pestaña «Isométricos» del circuito: los bloques de alcance,
    ''' isométricos del circuito y huérfanas, y atiende el cambio de pestaña.
    ''' </summary>
    Public Sub ConstruirPestanaIsometricos()
        ' Each call adds another set of blocks and another SelectedIndexChanged handler, so this
        ' is meant to run once per form.
        gb_configurar.Controls.Add(CrearBloqueAlcance())
        gb_isometricos.Controls.Add(CrearBloqueIsometricosCircuito())
        gb_huerfanas.Controls.Add(CrearBloqueHuerfanas())

        AddHandler tab_circuito.SelectedIndexChanged, AddressOf AlCambiarPestanaCircuito

    End Sub


    ''' <summary>
    ''' Pestaña «Alcance del circuito»: barra de acciones (Añadir / Quitar)
    ''' arriba y la rejilla de selectores debajo.
    ''' </summary>
    Private Function CrearBloqueAlcance() As TableLayoutPanel
        Dim tlp = New TableLayoutPanel With {
            .Name = "tlp_configurar",
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2, ' barra de acciones fija + rejilla abajo
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        ' The action bar keeps a fixed height so that only the grid row grows with the panel.
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, AltoFilaBotones))
        tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        tlp.Controls.Add(CrearBarraAcciones(), 0, 0)
        tlp.Controls.Add(CrearRejillaSelectoresAlcance(), 0, 1)
        Return tlp
    End Function

    Private Function CrearBarraAcciones() As Control
        Dim fila = New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .AutoScroll = False,
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .BackColor = Color.Transparent
        }
        fila.Controls.Add(BotonTexto("Añadir", 74, "Mete en el circuito lo marcado en el buscador de menor nivel: uniones si las hay, si no spools y si no isométricos", AddressOf AlAnadirAlcance))
        fila.Controls.Add(BotonTexto("Quitar", 74, "Saca del circuito lo marcado en el buscador de menor nivel", AddressOf AlQuitarAlcance))
        _ckVerDatosCircuito = New CheckBox With {
            .Name = "ck_ver_datos_circuito",
            .Text = "Ver datos del circuito",
            .AutoSize = True,
            .Font = New Font("Tahoma", 8.25F),
            .Margin = New Padding(8, 6, 0, 0),
        .Checked = False
        }
        _tipIso.SetToolTip(_ckVerDatosCircuito, "Activado: lista de isométricos del circuito; al marcar uno, spools y uniones de ese iso (y spool) que están en el circuito. Huérfanas solo de esos isos. Desactivado: catálogo de toda la obra.")

        ' El manejador se engancha después de fijar Checked para no dispararlo al crear la casilla.
        AddHandler _ckVerDatosCircuito.CheckedChanged, AddressOf AlCambiarVerDatosCircuito

        fila.Controls.Add(_ckVerDatosCircuito)

        Return fila
    End Function
    ''' <summary>
    ''' Height 26 plus 4 px of top and bottom margin gives 34 px, which fits in the 40 px
    ''' AltoFilaBotones row.
    ''' </summary>
    Private Function BotonTexto(texto As String, ancho As Integer, ayuda As String, alPulsar As EventHandler) As Button
        Dim b = New Button With {
            .Text = texto,
            .Width = ancho,
            .Height = 26,
            .Font = New Font("Tahoma", 8.25F),
            .Margin = New Padding(0, 4, 4, 4)
        }
        AddHandler b.Click, alPulsar
        _tipIso.SetToolTip(b, ayuda)
        Return b
    End Function


End Class
