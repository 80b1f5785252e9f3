Imports System.Text
Imports System.Globalization

' ============================================================================
'  SelectorLista.vb — control reutilizable "buscador + lista"
'
'  Un buscador de texto plano encima de una lista en la que se puede escoger
'  una fila (modo simple) o marcar varias con casillas (modo multiple). No sabe
'  de SQL ni de grids: el que lo usa le pasa una lista de items, cada uno con un
'  Id (la clave interna) y un texto Cod (lo que el usuario ve y teclea).
'
'   - Con Cargar(lista) se pone la plantilla; el texto tecleado se borra y las
'     marcas que ya no estan en la plantilla se sueltan. Con Cargar(entradas)
'     se le pasan cadenas "(Id) COD" y el control las trocea.
'   - En modo SIMPLE: al teclear se filtra; al escoger, en el cuadro queda el COD.
'   - En modo MULTIPLE: la lista lleva casillas; se filtra por el cuadro y las
'     marcas se conservan aunque se filtre entre medias.
'   - Con ratón, solo la pulsación sobre la casilla cambia la marca.
' ============================================================================

''' <summary>
''' SelectorLista: cuadro buscador + lista marcable.
''' 1. SIMPLE: buscador para escoger uno, con la flecha abajo para pasar a la lista.
''' 2. MULTIPLE: buscador para ver y marcar varios, que se quedan marcados aun habiendo filtrado entre medias.
''' </summary>
Public NotInheritable Class SelectorLista
    ''' <summary>No pintar miles de filas; el filtro ya está para afinar</summary>
    Private Const MaxItemsLista As Integer = 500

    ''' <summary>Envase del control: marco con buscador, lista, contador y acciones.</summary>
    Public ReadOnly Contenedor As Control

    Private _Seleccion As Item
    ''' <summary>El item escogido actualmente; Nothing si no hay.</summary>
    Public ReadOnly Property Seleccion As Item
        Get
            Return Me._Seleccion
        End Get
    End Property

    ''' <summary>
    ''' Raised when the chosen item changes through the list, SeleccionarPorId or the clear
    ''' button.
    ''' </summary>
    Public Event SeleccionCambiada As EventHandler
    ''' <summary>
    ''' Raised only in multiple mode, after marks change through the list or the Marcar methods.
    ''' </summary>
    Public Event MarcadosCambiados As EventHandler

    Private ReadOnly _tb As TextBox            ' el cuadro buscador / entrada
    Private ReadOnly _lbx As ListBox           ' la lista (simple) o la lista con casillas (multiple)
    Private ReadOnly _clb As CheckedListBox    ' las casillas (Nothing en modo simple)
    Private ReadOnly _lblConteo As Label       ' "X de N ... · M marcados"
    Private ReadOnly _acciones As FlowLayoutPanel ' Zona donde se añaden los botones.
    Private ReadOnly _tip As New ToolTip
    Private ReadOnly _placeholder As String
    Private ReadOnly _nombrePlural As String
    Private ReadOnly _multiple As Boolean
    Private ReadOnly _listaOculta As Boolean     ' la lista solo se ve mientras se busca

    ''' <summary>Plantilla completa que se pasó</summary>
    Private _catalogo As New List(Of Item)
    Private ReadOnly _marcados As New HashSet(Of Integer)   ' Ids marcados (sobreviven al filtrado)
    Private _visibles As New List(Of Item)                  ' las filtradas que caben en la lista

    ''' <summary>true mientras yo mismo toco el texto del buscador, para que el manejador no se reentre</summary>
    Private _suprimirTexto As Boolean
    ''' <summary>true mientras yo mismo recargo la lista, para que los manejadores no se reentren</summary>
    Private _recargando As Boolean
    ''' <summary>true si la última pulsación sobre la lista fue con el botón izquierdo del ratón</summary>
    Private _conRaton As Boolean
    ''' <summary>true si la última pulsación con ratón cayó sobre la casilla (no en el resto del item)</summary>
    Private _enCasilla As Boolean

    Private _avisarSinDato As Boolean
    Private Const MaxMarcadosEnAyuda As Integer = 40

    ' Menú contextual de la lista y el item sobre el que se abrió.
    Private _menu As ContextMenuStrip
    Private _itemMenu As Item

    ''' <summary>Color de fondo que delata cuadro sin dato</summary>
    Private Shared ReadOnly ColorSinDato As Color = Color.FromArgb(255, 235, 235)

    ''' <summary>Si está habilitado, el fondo del cuadro se pinta en rojo claro cuando no hay dato (nada escogido o marcado)</summary>
    Public Property AvisarSinDato As Boolean
        Get
            Return Me._avisarSinDato
        End Get
        Set(valor As Boolean)
            Me._avisarSinDato = valor
            ActualizarAviso()
        End Set
    End Property

    ''' <param name="titulo">Título del marco</param>
    ''' <param name="placeholder">Texto de ayuda del cuadro vacío</param>
    ''' <param name="nombrePlural">Plural del elemento a buscar</param>
    ''' <param name="multiple">False para el modo simple, True para el modo multiple (con casillas)</param>
    ''' <param name="altoAcciones">Alto en px de la zona de acciones (botones)</param>
    ''' <param name="conMarco">True para meterlo en un GroupBox con título; False para un Panel sin marco.</param>
    ''' <param name="listaOculta">En True la lista solo se muestra mientras se busca</param>
    Public Sub New(titulo As String, placeholder As String, nombrePlural As String,
                       Optional multiple As Boolean = False, Optional altoAcciones As Integer = 0,
                       Optional conMarco As Boolean = True, Optional listaOculta As Boolean = False)
        Me._placeholder = placeholder
        Me._nombrePlural = nombrePlural
        Me._multiple = multiple
        Me._listaOculta = listaOculta

        ' 1) El cuadro buscador.
        Me._tb = New TextBox With {.Dock = DockStyle.Fill, .Font = New Font("Tahoma", 8.25F),
                                   .Margin = New Padding(0, 1, 2, 2),
                                   .ForeColor = Color.Gray, .Text = placeholder}
        AddHandler Me._tb.TextChanged, AddressOf AlCambiarTexto
        AddHandler Me._tb.Enter, AddressOf AlEntrarEnCuadro
        AddHandler Me._tb.Click, AddressOf AlPulsarEnCuadro
        AddHandler Me._tb.Leave, AddressOf AlSalirDelBuscador
        AddHandler Me._tb.KeyDown, AddressOf AlTeclearEnCuadro

        ' 2) La lista: con casillas en modo multiple, normal en modo simple.
        If multiple Then
            ' In multiple mode the same control is both _clb and _lbx, so the handlers added
            ' to _lbx below apply to it too.
            Me._clb = New CheckedListBox With {.Dock = DockStyle.Fill, .Font = New Font("Tahoma", 8),
                                               .BorderStyle = BorderStyle.FixedSingle, .IntegralHeight = False,
                                               .CheckOnClick = True, .ThreeDCheckBoxes = False}
            AddHandler Me._clb.MouseDown, AddressOf AlPulsarEnLista
            AddHandler Me._clb.KeyDown, AddressOf AlTeclearEnLista
            AddHandler Me._clb.ItemCheck, AddressOf AlMarcarItem
            Me._lbx = Me._clb
        Else
            ' ListBox normal para el modo simple.
            Me._lbx = New ListBox With {.Dock = DockStyle.Fill, .Font = New Font("Tahoma", 8),
                                        .BorderStyle = BorderStyle.FixedSingle, .IntegralHeight = False}
        End If
        AddHandler Me._lbx.SelectedIndexChanged, AddressOf AlCambiarSeleccion
        AddHandler Me._lbx.Leave, AddressOf AlSalirDelBuscador

        ' 3) Botón para vaciar la búsqueda. En modo simple, si había algo escogido,
        '    también suelta la selección y avisa.
        Dim btLimpiar As New Button With {.Text = "×", .Width = 22, .Height = 21,
                                          .Font = New Font("Tahoma", 8.25F, FontStyle.Bold),
                                          .Margin = New Padding(0, 1, 0, 2)}
        AddHandler btLimpiar.Click, Sub()
                                        ' Only this path and a pick in the list or
                                        ' SeleccionarPorId raise SeleccionCambiada.
                                        ' LimpiarSeleccion and Cargar drop or keep the
                                        ' selection silently.
                                        If Not Me._multiple AndAlso Me.Seleccion IsNot Nothing Then
                                            Me._Seleccion = Nothing
                                            Me.LimpiarBusqueda()
                                            RaiseEvent SeleccionCambiada(Me, EventArgs.Empty)
                                        Else
                                            Me.LimpiarBusqueda()
                                        End If
                                    End Sub

        ' 4) La etiqueta con el conteo y la zona donde se añaden los botones.
        Me._lblConteo = New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft,
                                        .Font = New Font("Tahoma", 7, FontStyle.Italic),
                                        .ForeColor = Color.FromArgb(90, 90, 90),
                                        .Margin = New Padding(0), .AutoEllipsis = True}
        Me._acciones = New FlowLayoutPanel With {.Dock = DockStyle.Fill,
                                                 .FlowDirection = FlowDirection.LeftToRight, .WrapContents = True,
                                                 .Margin = New Padding(0), .Padding = New Padding(0)}

        ' 5) Tabla de 2 columnas y 4 filas: buscador + botón, lista, conteo y acciones.
        Dim socle As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 4,
                                                .Padding = New Padding(0), .Margin = New Padding(0)}
        socle.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        ' 24 px holds the 22 px clear button plus its margin.
        socle.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 24))
        socle.RowStyles.Add(New RowStyle(SizeType.Absolute, 25))
        socle.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        socle.RowStyles.Add(New RowStyle(SizeType.Absolute, 16))
        ' With the default altoAcciones of 0 the actions row has no height, so buttons added
        ' later are not visible.
        socle.RowStyles.Add(New RowStyle(SizeType.Absolute, altoAcciones))
        socle.Controls.Add(Me._tb, 0, 0)
        socle.Controls.Add(btLimpiar, 1, 0)
        socle.Controls.Add(Me._lbx, 0, 1)
        socle.SetColumnSpan(Me._lbx, 2)
        If Me._listaOculta Then Me._lbx.Visible = False      ' la lista se abre al buscar
        socle.Controls.Add(Me._lblConteo, 0, 2)
        socle.SetColumnSpan(Me._lblConteo, 2)
        socle.Controls.Add(Me._acciones, 0, 3)
        socle.SetColumnSpan(Me._acciones, 2)

        ' 6) El marco: GroupBox con título o Panel sin marco.
        Dim marco As Control
        If conMarco Then
            marco = New GroupBox With {.Text = titulo, .Dock = DockStyle.Fill, .Padding = New Padding(4, 2, 4, 4),
                                       .Margin = New Padding(1, 0, 1, 0), .Font = New Font("Tahoma", 8.25F, FontStyle.Bold)}
            ' Child controls inherit the GroupBox font, which would make all contents bold.
            socle.Font = New Font("Tahoma", 8.25F)     ' para que el contenido no herede la negrita del título
        Else
            ' Sin título y sin márgenes.
            marco = New Panel With {.Dock = DockStyle.Fill, .Margin = New Padding(0), .Padding = New Padding(0)}
        End If
        marco.Controls.Add(socle)
        Me.Contenedor = marco

        ' 7) Ayudas flotantes.
        Me._tip.AutoPopDelay = 30000
        Me._tip.SetToolTip(btLimpiar, "Vaciar la busqueda")
    End Sub

    ''' <summary>
    ''' Pasa la plantilla a partir de entradas de texto. Las entradas vacías o sin COD se descartan.
    ''' </summary>
    ''' <param name="entradas">Entradas con formato "(Id) COD".</param>
    Public Sub Cargar(entradas As List(Of String))
        Dim items As New List(Of Item)
        If entradas IsNot Nothing Then
            For Each e As String In entradas
                Dim it As Item = Item.Desde(e)
                ' Entries that yield no COD, such as "(7)" alone, are skipped. Entries without
                ' parentheses all get Id 0, so they share one mark and one selection Id.
                If it IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(it.Cod) Then items.Add(it)
            Next
        End If
        Cargar(items)
    End Sub

    ''' <summary>
    ''' Pasa la plantilla. Borra el texto tecleado y conserva solo las marcas cuyo Id sigue en la plantilla.
    ''' </summary>
    ''' <param name="items">Plantilla con los elementos.</param>
    Public Sub Cargar(items As List(Of Item))
        ' Nothing is taken as an empty catalogue.
        Me._catalogo = If(items, New List(Of Item))
        ' Marks whose Id is no longer in the new catalogue are dropped. MarcadosCambiados is
        ' not raised for that.
        Me._marcados.IntersectWith(From x In Me._catalogo Select x.Id)
        LimpiarBusqueda()
    End Sub

    ''' <summary>Lo que hay tecleado en el buscador, vacío si solo está el texto de ayuda.</summary>
    Public Function TextoBuscado() As String
        If Me.EsPlaceholder Then Return ""
        Return Me._tb.Text.Trim
    End Function


    ''' <summary>Cuántos items hay en la plantilla total</summary>
    Public ReadOnly Property Total As Integer
        Get
            Return Me._catalogo.Count
        End Get
    End Property

    ''' <summary>Items marcados.</summary>
    Public Function Marcados() As List(Of Item)
        ' Items are returned in catalogue order, not in the order they were marked.
        Return (From x In Me._catalogo Where Me._marcados.Contains(x.Id)).ToList
    End Function

    ''' <summary>Ids de los items marcados</summary>
    Public Function IdsMarcados() As List(Of String)
        ' Invariant culture gives plain digits with no group separator. For example, -5
        ' becomes "-5".
        Return (From x In Me.Marcados() Select x.Id.ToString(CultureInfo.InvariantCulture)).ToList()
    End Function

    ''' <summary>
    ''' Si hay varios marcados, devuelve los marcados más la selección (si no estaba entre ellos).
    ''' Si hay uno o ninguno marcado, devuelve solo la selección (o una lista vacía).
    ''' </summary>
    Public Function MarcadosOSeleccion() As List(Of Item)
        Dim listaMarcados As List(Of Item) = Me.Marcados()
        If listaMarcados.Count <= 1 Then
            ' With zero or one mark, only the selection is returned. A single mark on its own
            ' yields an empty list.
            Return If(Me.Seleccion IsNot Nothing, New List(Of Item) From {Me.Seleccion}, New List(Of Item))
        Else
            Dim marcadosIds As HashSet(Of Integer) = New HashSet(Of Integer)(From x In listaMarcados Select x.Id)
            Dim sqlWhere As List(Of Item) = New List(Of Item)(listaMarcados)
            ' The selection is added last and only if its Id is not already marked, so no Id
            ' appears twice from this step.
            If Me.Seleccion IsNot Nothing AndAlso Not marcadosIds.Contains(Me.Seleccion.Id) Then sqlWhere.Add(Me.Seleccion)
            Return sqlWhere
        End If
    End Function




    ''' <summary>
    ''' Selecciona un item concreto por su Id. Solo dispara SeleccionCambiada si la selección cambia.
    ''' </summary>
    ''' <param name="id">Id del item.</param>
    Public Sub SeleccionarPorId(id As Integer)
        Dim it As Item = Me._catalogo.FirstOrDefault(Function(x) x.Id = id)
        If it IsNot Nothing Then
            ' True when there was no selection or it had another Id.
            Dim entrada As Boolean = (Me.Seleccion Is Nothing OrElse Me.Seleccion.Id <> it.Id)
            Me._Seleccion = it
            Dim vi As Integer = Me._visibles.FindIndex(Function(x) x.Id = id)
            ' The guard keeps AlCambiarSeleccion from raising SeleccionCambiada a second time.
            ' The event is raised once below, and only if the Id changed.
            If vi >= 0 AndAlso Me._lbx.SelectedIndex <> vi Then
                Me._recargando = True
                Try
                    Me._lbx.SelectedIndex = vi
                Finally
                    Me._recargando = False
                End Try
            End If
            Me.MostrarEnCuadro(it)
            If entrada Then RaiseEvent SeleccionCambiada(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Suelta la selección y vacía la búsqueda (sin disparar eventos).
    ''' </summary>
    Public Sub LimpiarSeleccion()
        Me._Seleccion = Nothing
        LimpiarBusqueda()
    End Sub

    ''' <summary>Marca un item por su Id. Dispara <see cref="MarcadosCambiados"/> si cambia algo.</summary>
    Public Sub Marcar(id As Integer)
        ' Ids not in the catalogue are ignored, and so are Ids already marked. In simple mode
        ' the set changes, but RefrescarMarcas neither repaints nor raises the event.
        If Me._catalogo.Any(Function(x) x.Id = id) AndAlso Me._marcados.Add(id) Then RefrescarMarcas()
    End Sub

    ''' <summary>Marca todos los items de la plantilla.</summary>
    Public Sub MarcarTodos()
        For Each it As Item In Me._catalogo
            Me._marcados.Add(it.Id)
        Next
        RefrescarMarcas()
    End Sub
    ''' <summary>Marca los items que se ven en la lista.</summary>
    Public Sub MarcarVisibles()
        ' Only the visible rows are marked, so at most 500 even when more items match the
        ' filter.
        For Each it As Item In Me._visibles
            Me._marcados.Add(it.Id)
        Next
        RefrescarMarcas()
    End Sub
    ''' <summary>Quita todas las marcas.</summary>
    Public Sub LimpiarMarcas()
        Me._marcados.Clear()
        Me.RefrescarMarcas()
    End Sub

    ''' <summary>
    ''' Repinta las casillas y el conteo, y dispara MarcadosCambiados (solo en modo multiple).
    ''' </summary>
    Private Sub RefrescarMarcas()
        ' Only the multiple mode has checkboxes, so MarcadosCambiados is raised only in that
        ' mode.
        If Me._clb IsNot Nothing Then
            Me._recargando = True
            Try
                For i As Integer = 0 To Me._visibles.Count - 1
                    Me._clb.SetItemChecked(i, Me._marcados.Contains(Me._visibles(i).Id))
                Next
            Finally
                Me._recargando = False
            End Try
            Me.ActualizarConteo()
            RaiseEvent MarcadosCambiados(Me, EventArgs.Empty)
        End If
    End Sub

    ' === Interpretación de la pulsación sobre la lista con casillas ===
    Private Function AnchoCasilla() As Integer
        ' Never below 14 px, even with a smaller ItemHeight.
        Return Math.Max(14, Me._clb.ItemHeight)
    End Function
    Private Sub AlPulsarEnLista(sender As Object, e As MouseEventArgs)
        ' A right click leaves _conRaton False, so the next ItemCheck is treated like a
        ' keyboard change.
        Me._conRaton = (e.Button = MouseButtons.Left)
        ' The checkbox is taken to be the leftmost AnchoCasilla pixels of the row. For
        ' example, an ItemHeight of 13 gives a 14 px strip, so only clicks with X <= 14 change
        ' marks.
        Me._enCasilla = (e.X <= Me.AnchoCasilla())
    End Sub
    Private Sub AlTeclearEnLista(sender As Object, e As KeyEventArgs)
        ' Keyboard input clears the mouse flag, so a space toggle is applied whatever the last
        ' click position was.
        Me._conRaton = False
    End Sub
    Private Sub RestaurarResaltado()
        ' -1 clears the highlight. That happens when nothing is chosen or when the chosen item
        ' is filtered out of the visible rows.
        Dim sel As Integer = If(Me.Seleccion Is Nothing, -1, Me._visibles.FindIndex(Function(x) x.Id = Me.Seleccion.Id))
        If Me._clb.SelectedIndex = sel Then Exit Sub
        ' Deferred so the highlight is put back after the click's own selection handling ends.
        ' _recargando makes AlCambiarSeleccion ignore this programmatic change.
        Me._clb.BeginInvoke(New Action(Sub()
                                           Me._recargando = True
                                           Try
                                               Me._clb.SelectedIndex = sel
                                           Finally
                                               Me._recargando = False
                                           End Try
                                       End Sub))
    End Sub

    ''' <summary>
    ''' Ancho que la lista pide para ver sin recortes: el del código más largo, más la casilla
    ''' en modo multiple, la barra de desplazamiento y un margen.
    ''' </summary>
    Public Function AnchoContenido() As Integer
        ' Worked example: the longest COD is 120 px, the checkbox 14 and the scrollbar 17. The
        ' result is 120 + 14 + 17 + 6 + 12 + 24 = 193.
        Dim ancho As Integer = AnchoTextos((From x In Me._catalogo Select x.Cod), Me._lbx.Font)
        If Me._clb IsNot Nothing Then ancho += Me.AnchoCasilla()
        Return ancho + SystemInformation.VerticalScrollBarWidth + 6 + 12 + 24
    End Function

    ''' <summary>Ancho en pixeles que piden los textos en la fuente dada: se miden solo los 8 más largos.</summary>
    Public Shared Function AnchoTextos(textos As IEnumerable(Of String), fuente As Font) As Integer
        If textos Is Nothing Then Return 0
        ' Candidates are chosen by character count. Only those eight are measured in pixels,
        ' and empty or null texts are skipped.
        Dim maxLongTextos As List(Of String) = (From t In textos
                                               Where Not String.IsNullOrEmpty(t)
                                               Order By t.Length Descending Take 8).ToList()
        Dim ancho As Integer = 0

        For Each texto As String In maxLongTextos
            ancho = Math.Max(ancho, TextRenderer.MeasureText(texto, fuente).Width)
        Next
        Return ancho
    End Function

    Private Sub AlMarcarItem(sender As Object, e As ItemCheckEventArgs)
        ' Index checks guard against events for rows beyond the current _visibles.
        If Me._recargando OrElse e.Index < 0 OrElse e.Index >= Me._visibles.Count Then Exit Sub
        ' CheckOnClick makes a click anywhere on the row toggle the mark. Resetting NewValue
        ' to CurrentValue cancels the toggle when the left button landed outside the checkbox
        ' strip. Keyboard toggles (space) are never cancelled here.
        If Me._conRaton AndAlso Not Me._enCasilla Then      ' con ratón solo marca la pulsación sobre la casilla
            e.NewValue = e.CurrentValue
            Exit Sub
        End If
        Dim id As Integer = Me._visibles(e.Index).Id
        If e.NewValue = CheckState.Checked Then Me._marcados.Add(id) Else Me._marcados.Remove(id)
        ' ItemCheck fires before the list applies the new state. The counter and
        ' MarcadosCambiados are deferred so they run once the checkbox shows the change.
        ' _marcados is already updated at this point.
        Me._lbx.BeginInvoke(New Action(Sub()
                                           Me.ActualizarConteo()
                                           RaiseEvent MarcadosCambiados(Me, EventArgs.Empty)
                                       End Sub))
    End Sub

    ' Borra el texto, pone el texto de ayuda, desfiltra la lista y la recoge si es oculta.
    Public Sub LimpiarBusqueda()
        ' The flag stops AlCambiarTexto from filtering by the placeholder text or dropping the
        ' selection.
        Me._suprimirTexto = True
        Me._tb.ForeColor = Color.Gray
        Me._tb.Text = Me._placeholder
        Me._suprimirTexto = False
        Me.Rellenar(Me._catalogo)
        ' The list is unfiltered and, in hidden-list mode, hidden. In simple mode Seleccion is
        ' kept unless the caller cleared it.
        Me.VerLista(False)
    End Sub

    ' Muestra u oculta la lista (solo en modo lista oculta).
    Private Sub VerLista(visible As Boolean)
        If Me._listaOculta Then Me._lbx.Visible = visible
    End Sub

    ' En modo lista oculta, rellena la lista según el texto buscado y la muestra.
    Private Sub AbrirListaBusqueda()
        If Not Me._listaOculta Then Exit Sub
        Dim t As String = Me.TextoBuscado()
        If t.Length = 0 Then Me.Rellenar(Me._catalogo) Else Me.AplicarFiltroTexto(t)
        Me.VerLista(True)
    End Sub

    Private Function EsPlaceholder() As Boolean
        ' Ordinal comparison: if the user types exactly the placeholder text, the box counts
        ' as empty.
        Return String.Equals(Me._tb.Text, Me._placeholder, StringComparison.Ordinal)
    End Function

    Private Sub AlEntrarEnCuadro(sender As Object, e As EventArgs)
        If Me.EsPlaceholder() Then
            Me._suprimirTexto = True
            Me._tb.Text = ""
            Me._tb.ForeColor = Color.Black
            Me._suprimirTexto = False
        Else
            ' Selecting the existing text lets the next keystroke replace it in one go.
            Me._tb.SelectAll()      ' para sobrescribir de un golpe lo que ya hubiera
        End If
        Me.AbrirListaBusqueda()
    End Sub
    Private Sub AlPulsarEnCuadro(sender As Object, e As EventArgs)
        Me.AbrirListaBusqueda()
    End Sub

    ' Al salir del buscador o de la lista, mira después si hay que recoger la lista
    Private Sub AlSalirDelBuscador(sender As Object, e As EventArgs)
        ' At Leave time the focus may only be moving between the box and the list. Checking
        ' after the message is processed sees where it finally went. BeginInvoke needs a
        ' window handle, hence the IsHandleCreated guard.
        If Me._listaOculta AndAlso Me.Contenedor.IsHandleCreated Then Me.Contenedor.BeginInvoke(New Action(AddressOf Me.RecogerListaSiFuera))
    End Sub

    ' Recoge la lista solo si el foco ya se fue del todo del control.
    Private Sub RecogerListaSiFuera()
        ' Hides the list only when neither the box nor the list, nor anything else inside
        ' Contenedor, holds focus.
        If Me._listaOculta AndAlso Me._lbx.Visible AndAlso Not Me.Contenedor.ContainsFocus Then Me.VerLista(False)
    End Sub

    Private Sub AplicarFiltroTexto(texto As String)
        ' Upper-casing both sides with the invariant culture makes the match case-insensitive.
        ' Words are split on spaces only, and every word must appear somewhere in the COD, in
        ' any order. For example, "ab 12" matches "AB-012" and "12XAB".
        Dim keyWords As String() = texto.ToUpperInvariant.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim lista As IEnumerable(Of Item) = Me._catalogo.AsEnumerable()      ' cada palabra tiene que estar en el COD
        For Each keyWord As String In keyWords
            lista = lista.Where(Function(x As Item) x.Cod.ToUpperInvariant().Contains(keyWord))
        Next
        ' The chained Where clauses only run here, over the whole catalogue, before Rellenar
        ' caps the result.
        Me.Rellenar(lista.ToList())
    End Sub

    Private Sub AlCambiarTexto(sender As Object, e As EventArgs)
        If Me._suprimirTexto Then Exit Sub
        Me._tb.ForeColor = Color.Black
        Dim query As String = Me._tb.Text.Trim
        ' In simple mode, any text other than the exact chosen COD (ordinal comparison, after
        ' trimming) drops the selection. SeleccionCambiada is not raised here.
        If Not Me._multiple AndAlso (Me.Seleccion IsNot Nothing) AndAlso Not String.Equals(query, Me.Seleccion.Cod, StringComparison.Ordinal) Then
            Me._Seleccion = Nothing     ' el texto ya no es el COD escogido
        End If
        If query = "" Then
            Me.Rellenar(Me._catalogo)
            ' With an empty query the whole catalogue is listed. In hidden-list mode it is
            ' shown only while the box has focus.
            Me.VerLista(Me._tb.Focused) : Exit Sub
        End If
        Me.AplicarFiltroTexto(query)
        Me.VerLista(True)
    End Sub

    Private Sub AlTeclearEnCuadro(sender As Object, e As KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Down
                e.SuppressKeyPress = True
                If Me._lbx.Items.Count = 0 Then Exit Sub
                ' Down does nothing when the list has no rows. It also shows the list in
                ' hidden-list mode before moving focus to it.
                Me.VerLista(True) : Me._lbx.Focus()     ' flecha abajo: a la lista
            Case Keys.Escape                            ' escape: vacía la búsqueda
                e.SuppressKeyPress = True
                Me.LimpiarBusqueda()
                Me._suprimirTexto = True
                Me._tb.Text = ""
                Me._tb.ForeColor = Color.Black
                Me._suprimirTexto = False
        End Select
    End Sub

    ' === Repintar la lista desde la plantilla filtrada (sin disparar eventos) ===

    Private Sub Rellenar(items As List(Of Item))
        ' At most MaxItemsLista rows are shown. With 1200 items and no filter, _visibles holds
        ' the first 500 and the counter reads "500 de 1200 ..." using the culture's group
        ' separator.
        Me._visibles = items.Take(MaxItemsLista).ToList()
        ' Everything below changes items, checks and SelectedIndex. _recargando keeps
        ' AlMarcarItem and AlCambiarSeleccion from treating these changes as user actions.
        Me._recargando = True
        Me._lbx.BeginUpdate()
        Try
            Me._lbx.Items.Clear()
            For Each it As Item In Me._visibles
                Me._lbx.Items.Add(it)
            Next
            If Me._clb IsNot Nothing Then       ' se repintan las casillas
                For i As Integer = 0 To Me._visibles.Count - 1
                    ' After Items.Clear every new row starts unchecked, so only the marked
                    ' rows need setting.
                    If Me._marcados.Contains(Me._visibles(i).Id) Then Me._clb.SetItemChecked(i, True)
                Next
            End If
            If Me.Seleccion IsNot Nothing Then      ' se repinta la selección
                Dim vi As Integer = Me._visibles.FindIndex(Function(x) x.Id = Me.Seleccion.Id)
                ' The selection is highlighted again only if it is among the visible rows.
                ' Otherwise the list stays without a highlight while Seleccion is kept.
                If vi >= 0 Then Me._lbx.SelectedIndex = vi
            End If
        Finally
            Me._lbx.EndUpdate()
            Me._recargando = False
        End Try
        Me.ActualizarConteo()
    End Sub

    ' === Selección: al escoger, el COD va al cuadro (modo simple) ===

    Private Sub AlCambiarSeleccion(sender As Object, e As EventArgs)
        If Me._recargando Then Exit Sub
        ' A click on the checkbox changes only the mark. The highlight is put back on the
        ' current selection instead of choosing the clicked row.
        If Me._clb IsNot Nothing AndAlso Me._conRaton AndAlso Me._enCasilla Then    ' pulsar en la casilla marca, no escoge:
            Me.RestaurarResaltado()                                                 ' se devuelve el resalte a la selección
            Exit Sub
        End If
        Dim it As Item = TryCast(Me._lbx.SelectedItem, Item)
        If it Is Nothing Then Exit Sub
        If Me.Seleccion Is Nothing OrElse Me.Seleccion.Id <> it.Id Then
            Me._Seleccion = it
            Me.MostrarEnCuadro(it)
            RaiseEvent SeleccionCambiada(Me, EventArgs.Empty)
        End If
    End Sub

    Private Sub MostrarEnCuadro(it As Item)
        ' En modo simple pone el COD en el cuadro y, si la lista es oculta, la recoge.
        If Not Me._multiple AndAlso it IsNot Nothing Then
            Me._suprimirTexto = True
            Me._tb.ForeColor = Color.Black
            Me._tb.Text = it.Cod
            Me._suprimirTexto = False
            ActualizarAviso()
            If Me._listaOculta Then
                ' Focus goes back to the box before the list is hidden, so it stays inside the
                ' control instead of leaving with the hidden list.
                If Me._lbx.Focused Then Me._tb.Focus()
                Me.VerLista(False)
            End If
        End If
    End Sub

    ' === La etiqueta de estado:  X de N plurales · M marcados ===

    Private Sub ActualizarConteo()
        Dim sb As New StringBuilder
        ' The "X de" prefix appears only when filtering or the 500-row cap hides some items.
        If Me._visibles.Count < Me._catalogo.Count Then
            sb.Append(Me._visibles.Count.ToString("N0", CultureInfo.CurrentCulture)).Append(" de ")
        End If
        sb.Append(Me._catalogo.Count.ToString("N0", CultureInfo.CurrentCulture)).Append(" ").Append(Me._nombrePlural)
        If Me._multiple Then sb.Append(" · ").Append(Me._marcados.Count.ToString("N0", CultureInfo.CurrentCulture)).Append(" marcados")
        Me._lblConteo.Text = sb.ToString()
        If Me._multiple Then Me._tip.SetToolTip(Me._lblConteo, Me.TextoMarcados())
        ActualizarAviso()
    End Sub

    Private Function SinDato() As Boolean
        If Me._multiple Then Return Me._marcados.Count = 0
        ' In simple mode, typed text with no selection still counts as data, so the warning
        ' colour shows only for the bare placeholder.
        Return Me.Seleccion Is Nothing AndAlso Me.EsPlaceholder()
    End Function

    Private Sub ActualizarAviso()
        Dim fondo As Color = If(Me._avisarSinDato AndAlso Me.SinDato(), ColorSinDato, SystemColors.Window)
        ' The colour is assigned only when it differs, to avoid a repaint on every count
        ' update.
        If Me._tb.BackColor <> fondo Then Me._tb.BackColor = fondo
    End Sub

    ' El desglose de lo marcado para la ayuda flotante: los COD ordenados alfabéticamente,
    ' hasta MaxMarcadosEnAyuda, y cuántos más quedan.
    Private Function TextoMarcados() As String
        ' TrimEnd removes all trailing "s" characters. For example, "codigos" gives "Ningun
        ' codigo marcado".
        If Me._marcados.Count = 0 Then Return "Ningun " & Me._nombrePlural.TrimEnd("s"c) & " marcado"
        ' The CODs come from the catalogue, one per catalogue entry whose Id is marked, sorted
        ' ordinally ignoring case.
        Dim cods As List(Of String) = (From x In Me._catalogo Where Me._marcados.Contains(x.Id) Select x.Cod).OrderBy(Function(x) x, StringComparer.OrdinalIgnoreCase).ToList()
        Dim sb As New StringBuilder
        sb.Append(Me._marcados.Count.ToString("N0", CultureInfo.CurrentCulture)).Append(" ").Append(Me._nombrePlural).AppendLine(" marcados:")
        For Each cod As String In cods.Take(MaxMarcadosEnAyuda)
            sb.AppendLine("  " & cod)
        Next
        ' With 45 marked items, 40 CODs are listed followed by "… y 5 mas".
        If cods.Count > MaxMarcadosEnAyuda Then
            sb.Append("  … y ").Append((cods.Count - MaxMarcadosEnAyuda).ToString("N0", CultureInfo.CurrentCulture)).Append(" mas")
        End If
        Return sb.ToString().TrimEnd()
    End Function

    ' === Menú contextual de la lista ===

    ''' <summary>
    ''' Añade una orden al menú contextual de la lista (lo crea la primera vez). Al pulsarla se
    ''' llama a alPulsar con el item sobre el que se abrió el menú. Devuelve la orden creada.
    ''' </summary>
    Public Function AnadirMenuContextual(texto As String, ayuda As String, alPulsar As Action(Of Item)) As ToolStripMenuItem
        If Me._menu Is Nothing Then
            Me._menu = New ContextMenuStrip
            ' The menu does not open when the right click hit no row.
            AddHandler Me._menu.Opening, Sub(s As Object, e As System.ComponentModel.CancelEventArgs) e.Cancel = (Me._itemMenu Is Nothing)
            ' MouseDown runs before the menu opens, so _itemMenu already holds the row under
            ' the pointer.
            AddHandler Me._lbx.MouseDown, AddressOf Me.AnotarItemDelMenu
            Me._lbx.ContextMenuStrip = Me._menu
        End If
        Dim it As New ToolStripMenuItem(texto)
        If Not String.IsNullOrEmpty(ayuda) Then it.ToolTipText = ayuda
        If alPulsar IsNot Nothing Then AddHandler it.Click, Sub(s As Object, e As EventArgs)
                                                                ' The item is read when the order is clicked, not
                                                                ' when it was added.
                                                                Dim itemMenu As Item = Me._itemMenu
                                                                If itemMenu IsNot Nothing Then alPulsar(itemMenu)
                                                            End Sub
        Me._menu.Items.Add(it)
        Return it
    End Function

    ''' <summary>
    ''' Con el botón derecho anota el item que hay bajo el puntero (o Nothing), para el menú contextual.
    ''' </summary>
    Private Sub AnotarItemDelMenu(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Right Then Exit Sub
        ' IndexFromPoint returns -1 below the last row, which leaves _itemMenu as Nothing.
        Dim idx As Integer = Me._lbx.IndexFromPoint(e.Location)
        Me._itemMenu = If(idx >= 0 AndAlso idx < Me._visibles.Count, Me._visibles(idx), Nothing)
    End Sub

    ''' <summary>Añade un botón a la zona de acciones, con su ayuda flotante y su manejador. Devuelve el botón.</summary>
    Public Function AnadirBoton(texto As String, ancho As Integer, ayuda As String, alPulsar As EventHandler) As Button
        Dim bt As New Button With {.Text = texto, .Width = ancho, .Height = 23,
                                   .Font = New Font("Tahoma", 7.5F),
                                   .Margin = New Padding(0, 1, 3, 1)}
        If alPulsar IsNot Nothing Then AddHandler bt.Click, alPulsar
        If Not String.IsNullOrEmpty(ayuda) Then Me._tip.SetToolTip(bt, ayuda)
        Me._acciones.Controls.Add(bt)
        Return bt
    End Function

    ' === Un item de la plantilla: Id (la clave) + Cod (lo que ve y teclea el usuario) ===
    Public NotInheritable Class Item
        Public ReadOnly Id As Integer
        Public ReadOnly Cod As String
        Public Sub New(id As Integer, cod As String)
            Me.Id = id
            ' A null COD becomes empty, so filtering and sorting never meet Nothing.
            Me.Cod = If(cod, "")
        End Sub
        Public Overrides Function ToString() As String
            Return Me.Cod
        End Function

        ''' <summary>
        ''' Trocea una entrada tipo "(Id) COD" en un Item. Sin paréntesis, toda la entrada es el COD con Id 0;
        ''' si el Id no es numérico, queda 0.
        ''' </summary>
        ''' <param name="entrada">Entrada con formato "(Id) COD".</param>
        Public Shared Function Desde(entrada As String) As Item
            If String.IsNullOrWhiteSpace(entrada) Then Return Nothing
            Dim s As String = entrada.Trim()
            Dim p As Integer = s.IndexOf("("c), q As Integer = s.IndexOf(")"c)
            ' Without a "(" before the first ")", the whole trimmed entry is the COD with Id
            ' 0. The text ") (3" is such a case.
            If p < 0 OrElse q <= p Then Return New Item(0, s)
            Dim numId As Integer
            ' For "(12) ABC" the Id is 12 and the COD is "ABC". For "(x) ABC" the Id is 0. Any
            ' text before "(" is discarded: "Z (5) A" gives Id 5 and COD "A".
            If Not Integer.TryParse(s.Substring(p + 1, q - p - 1).Trim(), numId) Then numId = 0
            Return New Item(numId, s.Substring(q + 1).Trim())
        End Function
    End Class

End Class
