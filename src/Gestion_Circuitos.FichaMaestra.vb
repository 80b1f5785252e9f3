' Builds the circuit master sheet tab and loads one circuit into it. The builders create six list
' selectors, a notes block, a button bar, a dates panel with one button and date label per stage,
' and an activity split of notes over log. They keep every control in form fields for later
' lookup. Loading a circuit first clears the sheet, then fetches one row through a cache keyed by
' circuit id, fills the header bar, the pressure box and the selectors, and marks the gauges. The
' builders must run first: both load routines do nothing while their controls are still Nothing.
Imports System.Globalization

Partial Public Class Gestion_Circuitos
    Inherits System.Windows.Forms.Form

#Region "Ficha maestra de la pestana - ordenar recursos"

    '                                          cada limpieza de la ficha la incrementa)

    '-FICHA UNIFICADA DEL CIRCUITO----------------------------------------------
    'La fila unica de la consulta maestra del circuito se guarda entera aqui: los 
    'consumidores posteriores sacan cada dato de esta cache sin volver a golpear la base. 

#End Region

#Region "Ficha maestra de la pestana - actividad del circuito"

#End Region

#Region "Ficha maestra de la pestana - marcar fechas"

    'Familias padre con sus etapas hijas: cada etapa lleva un boton que lanza 
    'guardar_fechas() pasandole el numero de etapa por AccessibleName. 

#End Region

#Region "Montaje de la ficha maestra"

    ''' <summary>
    ''' Creates the six selectors and stores them in form fields, loading each one as soon as it is
    ''' created. The lookup lists come from id/cod queries, so every selector holds pairs of an
    ''' integer id and display text. Returns a 3x2 table with test type, fluid and category in the
    ''' top row, and the two people and the gauges in the bottom row.
    ''' </summary>
    Private Function CrearRejillaSelectores() As Control
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim disposicion As New TableLayoutPanel With {
            .Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 2,
            .Margin = New Padding(0, 3, 0, 0), .Padding = New Padding(0)}
        ' Three equal columns of 100/3 ≈ 33.33 percent each, over two rows of 50 percent each, so
        ' the six selectors split the space evenly.
        For c = 1 To 3
            disposicion.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F / 3))
        Next
        disposicion.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
        disposicion.RowStyles.Add(New RowStyle(SizeType.Percent, 50))

        ' The SQL aliases every key as id and every label as cod so that every selector can load
        ' from the same query shape.
        _selPrueba = New SelectorLista("Tipo de prueba", "Buscar prueba...", "pruebas", False, 0, True, True)
        _selPrueba.Cargar(fn.consulta_lista_string("SELECT id_prueba as id, nombre_prueba as cod FROM gstpr_wm_circuitos_tipo_pruebas"))
        _selFluido = New SelectorLista("Fluido de prueba", "Buscar fluido...", "fluidos", False, 0, True, True)
        _selFluido.Cargar(fn.consulta_lista_string("SELECT id_tipo_fluido_prueba_circuito as id, cod_tipo_fluido_prueba_circuito as cod FROM DodoM_circuitos_tipo_fluido_prueba_circuito"))
        _selCategoria = New SelectorLista("Categoria", "Buscar categoria...", "categorias", False, 0, True, True)
        _selCategoria.Cargar(fn.consulta_lista_string("SELECT id_circ_categoria as id, categoria as cod FROM DodoM_circuitos_categoria"))

        'Responsables: la lista de personal sale del padron de soldadores, dejada 
        'solo en "apellidos, nombre".
        Dim personal = SoloApellidosNombre(New Empleado(_auth_id, New List(Of String), Now.ToShortDateString).getSoldadores)
        ' The same list object, personal, is loaded into both responsible selectors, so both offer
        ' exactly the same people in the same sorted order.
        _selRespProd = New SelectorLista("Responsable produccion", "Buscar persona...", "empleados", False, 0, True, True)
        _selRespProd.Cargar(personal)
        _selRespCal = New SelectorLista("Responsable calidad", "Buscar persona...", "empleados", False, 0, True, True)
        _selRespCal.Cargar(personal)
        ' This is the only selector created with True as its fourth argument. It is the one that
        ' LimpiarFicha and CargarManometros handle through LimpiarMarcas and Marcar instead of a
        ' single selection. Its list holds only inventory items whose siglas_prev is in the listed
        ' set.
        _selManometros = New SelectorLista("Manometros", "Buscar equipo...", "equipos", True, 0, True, True)
        _selManometros.Cargar(fn.consulta_lista_string("SELECT idProducto as id, num_inv as cod FROM inventario WHERE siglas_prev IN ('MP','MND','MA','MAC','MH','CHMAE')"))

        ' SelectoresFicha covers all six selectors, so each of them gets AvisarSinDato.
        For Each sel In SelectoresFicha()
            sel.AvisarSinDato = True
        Next

        disposicion.Controls.Add(_selPrueba.Contenedor, 0, 0)
        disposicion.Controls.Add(_selFluido.Contenedor, 1, 0)
        disposicion.Controls.Add(_selCategoria.Contenedor, 2, 0)
        disposicion.Controls.Add(_selRespProd.Contenedor, 0, 1)
        disposicion.Controls.Add(_selRespCal.Contenedor, 1, 1)
        disposicion.Controls.Add(_selManometros.Contenedor, 2, 1)
        Return disposicion
    End Function

    ''' <summary>
    ''' Returns the six selector fields in a fixed order. Before CrearRejillaSelectores has run,
    ''' every element is Nothing.
    ''' </summary>
    Private Function SelectoresFicha() As SelectorLista()
        Return {_selPrueba, _selFluido, _selCategoria, _selRespProd, _selRespCal, _selManometros}
    End Function

    'Las entradas del padron llegan con sus codigos delante del nombre; la ficha 
    'se queda solo con el nombre del empleado, ordenado alfabeticamente.
    Private Shared Function SoloApellidosNombre(entradas As List(Of String)) As List(Of SelectorLista.Item)
        ' A Nothing input is treated as an empty list. Entries that SelectorLista.Item.Desde
        ' cannot parse, where it returns Nothing, are skipped instead of failing.
        Dim items As New List(Of SelectorLista.Item)
        For Each entrada In If(entradas, New List(Of String))
            Dim linea = SelectorLista.Item.Desde(entrada)
            If linea IsNot Nothing Then items.Add(New SelectorLista.Item(linea.Id, SinCodigosHomologacion(linea.Cod)))
        Next
        ' Each item keeps its original Id and only the text is cleaned. The sort ignores case and
        ' uses the current culture, so "álvarez" and "Alvarez" sort the way the user's locale
        ' expects.
        Return items.OrderBy(Function(x) x.Cod, StringComparer.CurrentCultureIgnoreCase).ToList
    End Function
    '"CODIGO / OTROS CODIGOS - PERSONAL" se deja en "PERSONAL"; lo que no tenga 
    'esa forma se devuelve tal cual.
    Private Shared Function SinCodigosHomologacion(cod As String) As String
        ' Only the first " - " counts, and it is cut only when a " / " appears before it. Example:
        ' "A12 / B7 - GARCIA, LUIS" has " / " in its prefix, so it returns "GARCIA, LUIS". "GARCIA
        ' - LUIS" has no slash before the dash, so it comes back unchanged. Nothing becomes "".
        Dim texto As String = If(cod, "").Trim
        Dim posGuion As Integer = texto.IndexOf(" - ", StringComparison.Ordinal)
        If posGuion >= 0 AndAlso texto.Substring(0, posGuion).IndexOf(" / ", StringComparison.Ordinal) >= 0 _
            Then Return texto.Substring(posGuion + 3).Trim
        Return texto
    End Function

    ''' <summary>
    ''' Builds a 3x3 layout. Row 0 holds the scope combo, Ver and Concluir. Row 1 holds the notes
    ''' grid spanning all three columns. Row 2 holds the new-note text box and Anadir spanning both
    ''' button columns. The button columns are a fixed 58 px and the edge rows a fixed 23 px, so
    ''' only the grid grows with the box.
    ''' </summary>
    Private Function CrearBloqueNotas() As Control
        Dim marco As New GroupBox With {
            .Text = "Notas del circuito",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(4, 2, 4, 3),
            .Font = New Font("Tahoma", 8.25F, FontStyle.Bold)}

        Dim disposicion As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 3,
            .Margin = New Padding(0),
            .Padding = New Padding(0)}
        disposicion.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        disposicion.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 58))
        disposicion.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 58))
        disposicion.RowStyles.Add(New RowStyle(SizeType.Absolute, 23))
        disposicion.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        disposicion.RowStyles.Add(New RowStyle(SizeType.Absolute, 23))

        _cbAmbitoNotas = New ComboBox With {
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Margin = New Padding(0, 1, 3, 2),
            .Font = New Font("Tahoma", 8.25F)}
        _cbAmbitoNotas.Items.AddRange({"Circuito", "Isometricos del circuito", "Uniones del circuito", "Todos los ambitos"})
        ' The first scope is selected before the handler is attached, so this initial selection
        ' does not trigger CargarLogCircuito. Only later changes by the user reload.
        _cbAmbitoNotas.SelectedIndex = 0
        AddHandler _cbAmbitoNotas.SelectedIndexChanged, AddressOf CargarLogCircuito

        Dim btnConcluir = Boton("Concluir", 55, "Marca como concluida la nota seleccionada")
        AddHandler btnConcluir.Click, AddressOf ConcluirNotaSeleccionada

        Dim btnVerNotas = Boton("Ver", 55, "Vuelve a leer las notas del circuito")
        AddHandler btnVerNotas.Click, AddressOf llenar_grid_notas_circuito

        ' The grid is read-only, has no add or delete rows, and allows one full-row selection at a
        ' time, so there is at most one selected note.
        _dgvNotas = New DataGridView With {
            .Name = "dtg_notas_circuito",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 0, 0, 2),
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False,
            .RowHeadersVisible = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}

        _tbNotaNueva = New TextBox With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 1, 3, 0),
            .Font = New Font("Tahoma", 8.25F)}

        Dim btnAnadirNota = Boton("Anadir", 55, "Crea una nota sobre los circuitos marcados")
        AddHandler btnAnadirNota.Click, AddressOf AnadirNotaCircuito

        disposicion.Controls.Add(_cbAmbitoNotas, 0, 0)
        disposicion.Controls.Add(btnVerNotas, 1, 0)
        disposicion.Controls.Add(btnConcluir, 2, 0)
        disposicion.Controls.Add(_dgvNotas, 0, 1)
        disposicion.SetColumnSpan(_dgvNotas, 3)
        disposicion.Controls.Add(_tbNotaNueva, 0, 2)
        disposicion.Controls.Add(btnAnadirNota, 1, 2)
        disposicion.SetColumnSpan(btnAnadirNota, 2)
        marco.Controls.Add(disposicion)
        Return marco
    End Function

    ''' <summary>
    ''' The three buttons flow left to right with fixed widths of 92, 100 and 92 px. WrapContents is
    ''' off, so they stay on one line even if the panel is narrower.
    ''' </summary>
    Private Function CrearBotoneraFicha() As Control
        Dim disposicion As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .Margin = New Padding(0, 3, 0, 0),
            .Padding = New Padding(0)}
        Dim btnGuardarFicha = Boton("Guardar ficha", 92, "Guarda prueba, fluido, categoria, presion, responsables y manometros en los circuitos marcados")
        AddHandler btnGuardarFicha.Click, AddressOf GuardarFichaCircuito
        Dim btnFiltrarPrueba = Boton("Filtrar por prueba", 100, "Deja en la rejilla de resumen solo los circuitos del tipo de prueba elegido")
        AddHandler btnFiltrarPrueba.Click, AddressOf aplicar_filtro_datos_circuito
        Dim btnNuevaRevision = Boton("Nueva revision", 92, "Abre una revision del circuito dejando constancia del motivo")
        AddHandler btnNuevaRevision.Click, AddressOf NuevaRevisionCircuito
        disposicion.Controls.AddRange(New Control() {btnGuardarFicha, btnFiltrarPrueba, btnNuevaRevision})
        Return disposicion
    End Function

    ''' <summary>
    ''' A 16 px hint row spans both columns. Below it, PRODUCCION and ENTREGA stack in the left
    ''' column and CALIDAD and CLIENTE stack in the right.
    ''' </summary>
    Private Function CrearTercioFechas() As Control
        Dim disposicion As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 2,
            .Margin = New Padding(0),
            .Padding = New Padding(2, 2, 2, 2)}
        disposicion.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        disposicion.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        disposicion.RowStyles.Add(New RowStyle(SizeType.Absolute, 16))
        disposicion.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim aviso As New Label With {
            .Text = "Se guarda la fecha de la barra superior · boton derecho la borra",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .AutoEllipsis = True,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Tahoma", 7.0F, FontStyle.Italic),
            .ForeColor = ColorHint}
        disposicion.Controls.Add(aviso, 0, 0)
        disposicion.SetColumnSpan(aviso, 2)
        disposicion.Controls.Add(CrearColumnaFamilias("PRODUCCION", "ENTREGA"), 0, 1)
        disposicion.Controls.Add(CrearColumnaFamilias("CALIDAD", "CLIENTE"), 1, 1)
        Return disposicion
    End Function

    ''' <summary>
    ''' Each family row is weighted by its number of stages. For example, 6 PRODUCCION stages and 3
    ''' ENTREGA stages give weights 6 and 3, so the rows get 2/3 and 1/3 of the height. Math.Max(1,
    ''' …) gives a family with no stages weight 1, so it still gets a visible row.
    ''' </summary>
    Private Function CrearColumnaFamilias(ParamArray familias As String()) As Control
        Dim disposicion As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = familias.Length,
            .Margin = New Padding(0),
            .Padding = New Padding(0)}
        disposicion.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        Dim fila As Integer = 0
        For Each familia In familias
            Dim cuantas As Integer = _etapas.Where(Function(et) et.Familia = familia).Count()
            disposicion.RowStyles.Add(New RowStyle(SizeType.Percent, Math.Max(1, cuantas)))
            disposicion.Controls.Add(CrearBloqueFamilia(familia), 0, fila)
            fila += 1
        Next
        Return disposicion
    End Function

    ''' <summary>
    ''' Measures every stage label across all families in Tahoma 8, adds 14 px and never goes below
    ''' 90. A widest text of 70 px gives 90; one of 120 px gives 134. Because the widest label over
    ''' all families is used, a single width fits every family's button column.
    ''' </summary>
    Private Function AnchoBotonEtapa() As Integer
        Dim ancho As Integer = 0
        Using fuente As New Font("Tahoma", 8.0F)
            For Each etapa In _etapas
                ancho = Math.Max(ancho, TextRenderer.MeasureText(etapa.Etiqueta, fuente).Width)
            Next
        End Using
        Return Math.Max(90, ancho + 14)
    End Function

    ''' <summary>
    ''' The stage table is docked to the top and sizes itself to its rows. It sits inside an
    ''' AutoScroll panel, so a family with more 25 px rows than its box can show scrolls instead of
    ''' clipping. The box is stored in _marcoFamilia under the family name, and rebuilding
    ''' overwrites the entry.
    ''' </summary>
    Private Function CrearBloqueFamilia(familia As String) As Control
        Dim etapasFamilia = _etapas.Where(Function(et) et.Familia = familia).ToList
        Dim marco As New GroupBox With {
            .Text = CircuitoFechasCatalogo.TituloFamilia(familia),
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 0, 3, 4),
            .Padding = New Padding(4, 2, 4, 3),
            .Font = New Font("Tahoma", 8.25F, FontStyle.Bold),
            .BackColor = TonoFamilia(familia)}

        Dim disposicion As New TableLayoutPanel With {
            .Dock = DockStyle.Top,
            .ColumnCount = 2,
            .RowCount = etapasFamilia.Count,
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .AutoSize = True,
            .AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink}
        ' The button column uses the stored width from _anchoBotonEtapa, so it is equal in every
        ' family. The date column takes the rest.
        disposicion.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, _anchoBotonEtapa))
        disposicion.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        Dim fila As Integer = 0
        Dim desplazable As Panel
        For Each etapa In etapasFamilia
            ' Every stage takes one fixed 25 px row, with its button in column 0 and its date
            ' label in column 1.
            disposicion.RowStyles.Add(New RowStyle(SizeType.Absolute, 25))
            disposicion.Controls.Add(CrearBotonEtapa(etapa), 0, fila)
            disposicion.Controls.Add(CrearFechaEtapa(etapa), 1, fila)
            fila += 1
        Next

        desplazable = New Panel With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .Margin = New Padding(0),
            .Padding = New Padding(0)}
        desplazable.Controls.Add(disposicion)
        marco.Controls.Add(desplazable)
        _marcoFamilia(familia) = marco
        Return marco
    End Function

    ''' <summary>
    ''' The stage id is written with the invariant culture into both the Name, as
    ''' "bt_etapa_&lt;id&gt;", and the AccessibleName, so the text does not depend on the user's
    ''' locale. Every button starts in the pending colour and is registered in _botonEtapa under its
    ''' id, where a later stage button with the same id replaces it.
    ''' </summary>
    Private Function CrearBotonEtapa(etapa As CircuitoFechasCatalogo.Etapa) As Button
        Dim btnEtapa As New Button With {
            .Name = "bt_etapa_" & etapa.Id.ToString(CultureInfo.InvariantCulture),
            .Text = etapa.Etiqueta,
            .AccessibleName = etapa.Id.ToString(CultureInfo.InvariantCulture),
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 1, 4, 1),
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Tahoma", 8.0F),
            .UseVisualStyleBackColor = False,
            .BackColor = ColorEtapaPendiente}
        ' A single MouseDown handler serves both mouse buttons, which matches the tooltip's
        ' left-click save and right-click clear.
        AddHandler btnEtapa.MouseDown, AddressOf guardar_fechas
        If EsEtapaRearme(etapa) Then
            ' Rearm stages also handle MouseUp. WinForms raises MouseUp after MouseDown, so the
            ' save in guardar_fechas runs before AbrirRearmeTrasFecha.
            AddHandler btnEtapa.MouseUp, AddressOf AbrirRearmeTrasFecha
            _ayudaCircuito.SetToolTip(btnEtapa, etapa.Etiqueta & " — clic guarda la fecha y abre los discos ciegos para marcar los rearmados")
        Else
            _ayudaCircuito.SetToolTip(btnEtapa, etapa.Etiqueta & " — clic guarda la fecha elegida, clic derecho la borra")
        End If
        _botonEtapa(etapa.Id) = btnEtapa
        Return btnEtapa
    End Function

    ''' <summary>
    ''' Creates an empty date label for the stage and registers it in _fechaEtapa under the same id
    ''' as its button, so the button and its date can be looked up in pairs.
    ''' </summary>
    Private Function CrearFechaEtapa(etapa As CircuitoFechasCatalogo.Etapa) As Label
        Dim fecha As New Label With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .TextAlign = ContentAlignment.MiddleLeft,
            .AutoEllipsis = True,
            .Font = New Font("Tahoma", 8.25F),
            .ForeColor = ColorPieTexto}
        _fechaEtapa(etapa.Id) = fecha
        Return fecha
    End Function

    ''' <summary>
    ''' Splits notes on top and the log below, each kept at 90 px or more. The initial split is left
    ''' to a one-shot Layout handler, because the real height is not known during construction.
    ''' </summary>
    Private Function CrearTercioActividad() As Control
        Dim division As New SplitContainer With {
            .Dock = DockStyle.Fill,
            .Orientation = Orientation.Horizontal,
            .Margin = New Padding(0),
            .SplitterWidth = 5,
            .Panel1MinSize = 90,
            .Panel2MinSize = 90}
        AddHandler division.Layout, AddressOf RepartirActividadUnaVez
        division.Panel1.Controls.Add(CrearBloqueNotas())
        division.Panel2.Controls.Add(CrearBloqueLog())
        Return division
    End Function

    ''' <summary>
    ''' Acts only once the container is at least 260 px tall; smaller layout passes are ignored. It
    ''' then puts 45 percent of the height on the notes: a height of 400 gives a splitter distance
    ''' of 180. The flag and the handler removal stop later layouts from moving a splitter the user
    ''' has dragged.
    ''' </summary>
    Private Sub RepartirActividadUnaVez(sender As Object, e As LayoutEventArgs)
        Dim division = TryCast(sender, SplitContainer)
        If division IsNot Nothing AndAlso Not _repartoActividadHecho AndAlso division.Height >= 260 Then
            _repartoActividadHecho = True
            RemoveHandler division.Layout, AddressOf RepartirActividadUnaVez
            division.SplitterDistance = CInt(division.Height * 0.45)
        End If
    End Sub

    ''' <summary>
    ''' The header row holds the status label, which starts as "Sin circuito seleccionado", and a 66
    ''' px Actualizar button. Below them, a read-only monospaced RichTextBox spans both columns,
    ''' with no word wrap and no URL detection, so log columns line up.
    ''' </summary>
    Private Function CrearBloqueLog() As Control
        Dim marco As New GroupBox With {
            .Text = "Actividad",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(4, 2, 4, 3),
            .Font = New Font("Tahoma", 8.25F, FontStyle.Bold)}

        Dim disposicion As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 2,
            .Margin = New Padding(0),
            .Padding = New Padding(0)}
        disposicion.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        disposicion.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 66))
        disposicion.RowStyles.Add(New RowStyle(SizeType.Absolute, 23))
        disposicion.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        _lbLog = New Label With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .TextAlign = ContentAlignment.MiddleLeft,
            .AutoEllipsis = True,
            .Font = New Font("Tahoma", 7.0F, FontStyle.Italic),
            .ForeColor = ColorHint,
            .Text = "Sin circuito seleccionado"}

        Dim btnActualizar = Boton("Actualizar", 62, "Vuelve a leer el historial de los circuitos marcados")
        btnActualizar.Dock = DockStyle.Fill
        AddHandler btnActualizar.Click, AddressOf actualizar_log_circuitos

        _txtLog = New RichTextBox With {
            .Name = "txt_log_circuito",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 2, 0, 0),
            .ReadOnly = True,
            .DetectUrls = False,
            .WordWrap = False,
            .TabStop = False,
            .BorderStyle = BorderStyle.FixedSingle,
            .Font = New Font("Consolas", 8.5F),
            .BackColor = Color.White}

        disposicion.Controls.Add(_lbLog, 0, 0)
        disposicion.Controls.Add(btnActualizar, 1, 0)
        disposicion.Controls.Add(_txtLog, 0, 1)
        disposicion.SetColumnSpan(_txtLog, 2)
        marco.Controls.Add(disposicion)
        Return marco
    End Function

#End Region

#Region "Carga de la ficha del circuito"

    ''' <summary>
    ''' Does nothing until the alias box exists. Both fields are cleared first, so an id of 0 or
    ''' less, or a circuit with no row, leaves them empty. IFNULL in the query turns NULL alias and
    ''' code into "". The pink background appears only for a real circuit whose alias is blank or
    ''' whitespace.
    ''' </summary>
    Public Sub datos_circuitos_individuales_alias(id_circuito As Integer)
        If _tbAlias IsNot Nothing Then
            _tbAlias.Text = ""
            _lbCodCircuito.Text = ""
            If id_circuito > 0 Then
                Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
                Dim dt As DataTable = fn.Consulta_datatable_sin_aviso("SELECT IFNULL(c.alias, '') AS alias, IFNULL(c.cod_circuito, '') AS cod FROM gstpr_wm_circuitos c WHERE c.id_circuito = " & id_circuito.ToString(CultureInfo.InvariantCulture), 30)
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    _tbAlias.Text = fn.GetStr(dt.Rows(0), "alias")
                    _lbCodCircuito.Text = fn.GetStr(dt.Rows(0), "cod")
                End If
            End If
            _tbAlias.BackColor = If(id_circuito > 0 AndAlso _tbAlias.Text.Trim.Length = 0, Color.FromArgb(255, 235, 235), SystemColors.Window)
        End If
    End Sub

    ''' <summary>
    ''' Clears the whole sheet before reading, so a circuit without a row never shows the previous
    ''' circuit's values. The pressure and category line labels are set to "…" as placeholders until
    ''' CargarLineasPruebaEnFondo fills them.
    ''' </summary>
    Public Sub datos_circuitos_individuales_pruebas(id_circuito As Integer)
        If _selPrueba IsNot Nothing Then
            Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
            LimpiarFicha()
            If id_circuito > 0 Then
                Dim fila As DataRow = ObtenerFilaFichaUnificada(fn, id_circuito)
                If fila IsNot Nothing Then
                    RotularFichaEnBarra(fn, fila)
                    _lbPresionLineas.Text = "…"
                    _lbCategoriaLineas.Text = "…"
                    _tbPresionPrueba.Text = fn.GetStr(fila, "presion_prueba")
                    ' Each selector was already cleared by LimpiarFicha, so a missing, null or
                    ' non-positive id leaves that selector empty.
                    SeleccionarSiHay(_selPrueba, fila, "id_prueba")
                    SeleccionarSiHay(_selFluido, fila, "id_tipo_fluido_prueba_circuito")
                    SeleccionarSiHay(_selCategoria, fila, "id_circ_categoria")
                    SeleccionarSiHay(_selRespProd, fila, "responsable_produccion")
                    SeleccionarSiHay(_selRespCal, fila, "responsable_calidad")
                    CargarManometros(fn, fila)
                    CargarLineasPruebaEnFondo(id_circuito)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the cached row only when the id matches and the cached table has rows. A Nothing or
    ''' empty result is still cached, but the Rows.Count check makes the next call for that same id
    ''' query again.
    ''' </summary>
    Private Function ObtenerFilaFichaUnificada(fn As Funciones, idCircuito As Integer) As DataRow
        If idCircuito <= 0 Then Return Nothing
        If _fichaUnificadaId = idCircuito AndAlso _fichaUnificadaTabla IsNot Nothing AndAlso _fichaUnificadaTabla.Rows.Count > 0 Then
            Return _fichaUnificadaTabla.Rows(0)
        End If
        Dim dt As DataTable = fn.Consulta_datatable_sin_aviso(SqlFichaUnificada(idCircuito), 30)
        GuardarCacheFichaUnificada(idCircuito, dt)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return Nothing
        Return dt.Rows(0)
    End Function

    Private Sub GuardarCacheFichaUnificada(idCircuito As Integer, dt As DataTable)
        _fichaUnificadaId = idCircuito
        _fichaUnificadaTabla = dt
    End Sub

    ''' <summary>
    ''' Resets the cache id to -1. ObtenerFilaFichaUnificada rejects ids of 0 or less before
    ''' checking the cache, so -1 can never produce a hit.
    ''' </summary>
    Private Sub InvalidarCacheFichaUnificada()
        _fichaUnificadaId = -1
        _fichaUnificadaTabla = Nothing
    End Sub

    ''' <summary>
    ''' Example: presion "10", nom_prueba "Hidraulica", an empty nom_fluido and nom_categoria "II"
    ''' give "10 bar   ·   Hidraulica   ·   sin fluido   ·   II". A blank pressure shows "sin
    ''' presión".
    ''' </summary>
    Private Sub RotularFichaEnBarra(fn As Funciones, r As DataRow)
        Dim presion As String = fn.GetStr(r, "presion_prueba").Trim
        Dim partes As New List(Of String) From {
            If(presion.Length = 0, "sin presión", presion & " bar"),
            Dato(fn.GetStr(r, "nom_prueba"), "sin tipo de prueba"),
            Dato(fn.GetStr(r, "nom_fluido"), "sin fluido"),
            Dato(fn.GetStr(r, "nom_categoria"), "sin categoría")}
        lb_circuito_ficha.Text = String.Join("   ·   ", partes)
    End Sub

    ''' <summary>
    ''' Nothing or whitespace-only input returns the fallback; anything else comes back trimmed.
    ''' </summary>
    Private Shared Function Dato(valor As String, siFalta As String) As String
        Dim texto As String = If(valor, "").Trim
        If texto.Length <> 0 Then Return texto
        Return siFalta
    End Function

    ''' <summary>
    ''' Increments _lineasPruebaGen before clearing. Five selectors lose their single selection,
    ''' while the gauges selector only has its marks removed, because it is handled by marking.
    ''' </summary>
    Private Sub LimpiarFicha()
        _lineasPruebaGen += 1
        lb_circuito_ficha.Text = ""
        _lbPresionLineas.Text = ""
        _lbCategoriaLineas.Text = ""
        _tbPresionPrueba.Text = ""
        For Each sel In {_selPrueba, _selFluido, _selCategoria, _selRespProd, _selRespCal}
            sel.LimpiarSeleccion()
        Next
        _selManometros.LimpiarMarcas()
    End Sub

    ''' <summary>
    ''' Skips the selection when the column is absent, the value is DBNull, the text does not parse
    ''' as an integer (such as "12.5"), or the id is 0 or less. A value of "12" calls
    ''' SeleccionarPorId(12).
    ''' </summary>
    Private Shared Sub SeleccionarSiHay(sel As SelectorLista, r As DataRow, col As String)
        Dim id As Integer
        If r.Table.Columns.Contains(col) AndAlso Not IsDBNull(r(col)) AndAlso
            Integer.TryParse(Convert.ToString(r(col), CultureInfo.InvariantCulture), id) AndAlso id > 0 Then
            sel.SeleccionarPorId(id)
        End If
    End Sub

    ''' <summary>
    ''' A null id_circ_datos_prueba means no gauges are linked. Otherwise, every row whose
    ''' f_eliminar is still NULL marks its idProducto. Null ids and a Nothing table are skipped, and
    ''' the marks add to the cleared state left by LimpiarFicha.
    ''' </summary>
    Private Sub CargarManometros(fn As Funciones, r As DataRow)
        If IsDBNull(r("id_circ_datos_prueba")) Then Return
        Dim idDatosPrueba As Integer = Convert.ToInt32(r("id_circ_datos_prueba"), CultureInfo.InvariantCulture)
        Dim dt As DataTable = fn.Consulta_datatable_sin_aviso("SELECT idProducto FROM DodoM_circuitos_manometros WHERE f_eliminar IS NULL AND id_circ_datos_prueba = " & idDatosPrueba.ToString(CultureInfo.InvariantCulture), 30)
        If dt Is Nothing Then Return
        For Each fila As DataRow In dt.Rows
            If Not IsDBNull(fila("idProducto")) Then
                _selManometros.Marcar(Convert.ToInt32(fila("idProducto"), CultureInfo.InvariantCulture))
            End If
        Next
    End Sub

#End Region

End Class
