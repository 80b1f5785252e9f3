Imports System.Text

''' <summary>
''' Selector de un material único para UN extremo del paso «Configuración de
''' uniones»: un <see cref="TextBox"/> de filtro por código O DESCRIPCIÓN sobre
''' el catálogo de piezas/perfiles que carga el llamador y debajo su lista
''' desplegable de <see cref="PorcentajeEndConfigUnionesPersistencia.ItemCat"/>,
''' filtrada en vivo. Una vez elegido, en el cuadro queda sólo el código.
''' <para>
''' Al entrar en el cuadro se selecciona todo su texto para poder sobrescribirlo,
''' y si se sale con el cuadro vacío vuelve el rótulo guía (lo que va ahí:
''' «Pieza 1», «Perfil 1»…), en gris.
''' </para>
''' <para>
''' Autocontenido: en <see cref="Contenedor"/> (vertical: la caja de texto y la
''' lista debajo) mete el cuadro de texto, la X de quitar, la lista y la línea de
''' conteo. Plegado deja a la vista el cuadro; al desplegar, la lista alarga el
''' bloque hacia abajo: avisa por <see cref="AlturaCambiada"/> al abrirse o
''' recogerse. <see cref="Seleccionar"/> sólo marca internamente sin avisar;
''' sólo la elección HECHA por el usuario en pantalla levanta
''' <see cref="SeleccionCambiada"/>.
''' </para>
''' </summary>
Public NotInheritable Class SelectorMaterialExtremo

    ' -- MEDIDAS de la caja (en píxeles). -------------------------------------
    ''' <summary>Alto del bloque con la lista PLEGADA.</summary>
    Public Const AltoPlegado As Integer = 42

    ''' <summary>Alto del bloque con la lista DESPLEGADA: caja de texto + lista de
    ''' candidatos + línea de conteo.</summary>
    Public Const AltoDesplegado As Integer = 116

    Private Const AltoCuadro As Integer = 23
    Private Const AltoConteo As Integer = 15

    ' -- CONTROL PÚBLICO: lo mete el llamador tal cual en su layout. ----------
    Public ReadOnly Contenedor As Control

    ''' <summary>El usuario (no el código) ha cambiado el material de este extremo.</summary>
    Public Event SeleccionCambiada As EventHandler

    ''' <summary>La caja ha cambiado de tamaño al desplegarse o al plegarse.</summary>
    Public Event AlturaCambiada As EventHandler

    ' -- PARTES DE LA CAJA. ---------------------------------------------------
    Private ReadOnly _tb As TextBox
    Private ReadOnly _lbx As ListBox
    Private ReadOnly _lblConteo As Label
    Private ReadOnly _tip As New ToolTip()

    ''' <summary>Rótulo guía del bloque (lo que pide este extremo): «Pieza 1», «Perfil 1»…
    ''' Se muestra en gris en el cuadro mientras no hay texto.</summary>
    Private ReadOnly _placeholder As String

    ' -- ESTADO DEL CATÁLOGO. -------------------------------------------------
    Private _estado As String = ""     ' situación del catálogo, la pone el llamador
    Private _estadoPendiente As Boolean
    Private _ayudaConteo As String = ""
    Private _catalogo As New List(Of PorcentajeEndConfigUnionesPersistencia.ItemCat)
    Private _visibles As New List(Of PorcentajeEndConfigUnionesPersistencia.ItemCat)
    Private _seleccion As PorcentajeEndConfigUnionesPersistencia.ItemCat

    ''' <summary>Evita que el evento de texto/selección de la lista recurra mientras se
    ''' repinta por programa.</summary>
    Private _suprimir As Boolean

    ' -- CONSTRUCTOR: monta las partes y cablea los eventos. ------------------

    Public Sub New(placeholder As String)
        _placeholder = If(placeholder, "")

        _tb = New TextBox() With {
            .Dock = DockStyle.Fill,
            .Font = New Font("Tahoma", 8.25F),
            .Margin = New Padding(0, 1, 2, 1),
            .ForeColor = Color.Gray,
            .Text = _placeholder}
        AddHandler _tb.Enter, AddressOf OnEntrarEnCuadro
        AddHandler _tb.Leave, AddressOf OnSalirDeCuadro
        AddHandler _tb.TextChanged, AddressOf OnTextoCambiado
        AddHandler _tb.KeyDown, AddressOf OnTeclaCuadro

        _lbx = New ListBox() With {
            .Dock = DockStyle.Fill,
            .Font = New Font("Tahoma", 8.0F),
            .BorderStyle = BorderStyle.FixedSingle,
            .IntegralHeight = False,
            .Margin = New Padding(0, 0, 0, 1),
            .Visible = False}
        AddHandler _lbx.SelectedIndexChanged, AddressOf OnSeleccionLista

        _lblConteo = New Label() With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Tahoma", 7.0F, FontStyle.Italic),
            .ForeColor = Color.FromArgb(90, 90, 90),
            .Margin = New Padding(0),
            .AutoEllipsis = True}

        ' Aspa para quitar el material de este extremo.
        Dim btnQuitar As New Button() With {.Text = "×", .Width = 20, .Height = 20, .Margin = New Padding(0, 1, 0, 1), .Font = New Font("Tahoma", 8.25F, FontStyle.Bold), .TabStop = False}
        AddHandler btnQuitar.Click, Sub() Limpiar(True)

        ' La caja vertical del bloque.
        Dim panel As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 3, .Margin = New Padding(0), .Padding = New Padding(0)}
        panel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100)) ' la caja de texto (ancho del extremo menos la X de quitar)
        panel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 22)) ' la X de quitar
        ' Open, the list row gets 116 − 23 − 15 = 78 px.
        panel.RowStyles.Add(New RowStyle(SizeType.Absolute, AltoCuadro))
        panel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))      ' la lista
        panel.RowStyles.Add(New RowStyle(SizeType.Absolute, AltoConteo))
        ' El cuadro y la X lado a lado (fila de arriba).
        panel.Controls.Add(_tb, 0, 0)
        panel.Controls.Add(btnQuitar, 1, 0)
        ' La lista (justo debajo) y el conteo (al pie) ocupan todo el ancho del bloque.
        panel.Controls.Add(_lbx, 0, 1)
        panel.SetColumnSpan(_lbx, 2)
        panel.Controls.Add(_lblConteo, 0, 2)
        panel.SetColumnSpan(_lblConteo, 2)
        Contenedor = panel

        ' Twenty seconds, so the longer help texts stay readable.
        _tip.AutoPopDelay = 20000
        _tip.SetToolTip(btnQuitar, "Quitar el material de este extremo")
        _tip.SetToolTip(_tb, "Filtra por código o por descripción; la lista enseña los códigos")
    End Sub

    ' -- OPERAR DESDE FUERA: pintar, elegir, y poner estado. ------------------

    ''' <summary>Lo que hay elegido ahora mismo (o Nothing si nada).</summary>
    Public ReadOnly Property Seleccion As PorcentajeEndConfigUnionesPersistencia.ItemCat
        Get
            Return _seleccion
        End Get
    End Property

    Public ReadOnly Property IdSeleccionado As Integer
        Get
            ' 0 stands for nothing chosen, the same value that Seleccionar treats as none.
            Return If(_seleccion Is Nothing, 0, _seleccion.Id)
        End Get
    End Property

    Public ReadOnly Property DescripcionSeleccionada As String
        Get
            Return If(_seleccion?.Descripcion, "")
        End Get
    End Property

    ''' <summary>Cuántos hay ahora mismo (antes del filtro).</summary>
    Public ReadOnly Property Candidatos As Integer
        Get
            Return _catalogo.Count
        End Get
    End Property

    ''' <summary>Plegado → AltoPlegado. Desplegado → AltoDesplegado
    ''' (caja de texto + lista + conteo).</summary>
    Public ReadOnly Property Alto As Integer
        Get
            Return If(_lbx.Visible, AltoDesplegado, AltoPlegado)
        End Get
    End Property

    ''' <summary>Sufijo del conteo tipo «N candidatos»: cada pieza/perfil concreto lo fija
    ''' («candidatos», «perfiles laterales»…).</summary>
    Public Property Sufijo As String = "candidatos"

    ''' <summary>Texto del conteo cuando el catálogo está vacío.</summary>
    Public Property TextoVacio As String = "sin candidatos"

    ''' <summary>El paso del llamador avisa de la situación actual del catálogo (Cargando /
    ''' N candidatos / Sin candidatos…); si está pendiente se pinta en otro color.</summary>
    Public Sub PonerEstado(texto As String, pendiente As Boolean, ayuda As String)
        _estado = If(texto, "")
        _estadoPendiente = pendiente
        _ayudaConteo = If(ayuda, "")
        ActualizarConteo()
    End Sub

    ''' <summary>Carga el catálogo, quita el filtro escrito y apaga lo elegido.
    ''' No notifica la selección cambiada porque el llamador pinta derivado del modelo.</summary>
    Public Sub Cargar(items As IEnumerable(Of PorcentajeEndConfigUnionesPersistencia.ItemCat))
        ' ToList takes a copy, so later changes to the caller's sequence do not reach the list.
        _catalogo = If(items Is Nothing,
            New List(Of PorcentajeEndConfigUnionesPersistencia.ItemCat),
            items.ToList())
        _seleccion = Nothing
        ' The text change is suppressed here, so the list refill and folding must be done
        ' explicitly.
        PonerTextoFiltro("")                 ' lista y filtro quedan a cero
        Rellenar(_catalogo)
        VerLista(False)
    End Sub

    ''' <summary>Mete ya ese material como el elegido mandando el idMaterial del catálogo;
    ''' si no está en el catálogo actual, lo apaga. No levanta SeleccionCambiada.</summary>
    Public Sub Seleccionar(idMaterial As Integer)
        ' Zero or a negative id means nothing chosen; an id not in the current catalog also leaves
        ' nothing chosen.
        _seleccion = If(idMaterial <= 0, Nothing, _catalogo.FirstOrDefault(Function(x) x.Id = idMaterial))
        MarcarEnLista()
        MostrarSeleccionEnCuadro()
        ActualizarConteo()
    End Sub

    ''' <summary>Apaga lo elegido y vuelve el cuadro a su sitio natural. Si se pide,
    ''' avisa del cambio cuando realmente se ha borrado un material.</summary>
    Public Sub Limpiar(notificar As Boolean)
        ' Raise the event only when a material was really removed, not on an already empty end.
        Dim tenia As Boolean = _seleccion IsNot Nothing
        _seleccion = Nothing
        PonerTextoFiltro("")
        Rellenar(_catalogo)
        VerLista(False)
        If notificar AndAlso tenia Then RaiseEvent SeleccionCambiada(Me, EventArgs.Empty)
    End Sub

    Public Sub Habilitar(activo As Boolean)
        Contenedor.Enabled = activo
        ' A disabled block folds so no open list is left hanging below it.
        If Not activo Then VerLista(False)
    End Sub

    Public Sub AjustarAncho(ancho As Integer)
        ' Zero or negative widths are ignored. Docking is turned off so the given width is kept.
        If ancho <= 0 Then Return
        Contenedor.Dock = DockStyle.None
        Contenedor.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        Contenedor.Width = ancho
    End Sub

    Private Sub VerLista(visible As Boolean)
        ' The list only opens if there is something to show, so a filter with zero matches keeps
        ' the block folded.
        Dim subir As Boolean = visible AndAlso _lbx.Items.Count > 0
        If _lbx.Visible <> subir Then
            ' Move focus back to the box before hiding the list, so a focused list does not take
            ' the keyboard focus away with it.
            If Not subir AndAlso _lbx.Focused Then _tb.Focus()
            _lbx.Visible = subir
            ' Alto reads _lbx.Visible, so the height must be set after the visibility change or it
            ' would take the old size.
            Contenedor.Height = Alto
            RaiseEvent AlturaCambiada(Me, EventArgs.Empty)
        End If
    End Sub

    ' -- CUADRO DE TEXTO: estados enfocado / seleccionado. --------------------

    Private Sub MostrarSeleccionEnCuadro()
        If _seleccion Is Nothing Then
            PonerTextoFiltro("")
            Return
        End If
        ' Showing the chosen code must not trigger a new filter through TextChanged.
        _suprimir = True
        _tb.ForeColor = Color.Black
        _tb.Text = If(_seleccion.Cod, "")
        _suprimir = False
    End Sub

    Private Sub PonerTextoFiltro(texto As String)
        _suprimir = True
        If String.IsNullOrEmpty(texto) Then
            _tb.ForeColor = Color.Gray
            _tb.Text = _placeholder
        Else
            _tb.ForeColor = Color.Black
            _tb.Text = texto
        End If
        _suprimir = False
    End Sub

    Private Function EsPlaceholder() As Boolean
        ' The comparison is ordinal, so a typed text equal to the guide label is treated as empty.
        Return String.Equals(_tb.Text, _placeholder, StringComparison.Ordinal)
    End Function

    Private Sub OnEntrarEnCuadro(sender As Object, e As EventArgs)
        ' Entering over the guide label empties the box instead of selecting it, so the first key
        ' starts a fresh filter.
        If EsPlaceholder() Then
            _suprimir = True
            _tb.Text = ""
            _tb.ForeColor = Color.Black
            _suprimir = False
        Else
            _tb.SelectAll()
        End If
    End Sub

    Private Sub OnSalirDeCuadro(sender As Object, e As EventArgs)
        ' A box left with only spaces goes back to the grey guide label.
        If _tb.Text.Trim() = "" Then PonerTextoFiltro("")
    End Sub

    ' -- FILTRO en directo. ---------------------------------------------------

    Private Sub OnTextoCambiado(sender As Object, e As EventArgs)
        If _suprimir Then Return
        ' Text typed by the user is always black, even if it started from the grey label.
        _tb.ForeColor = Color.Black
        Filtrar()
    End Sub

    Private Sub Filtrar()
        ' The guide label is not a filter; an empty or blank box shows the whole catalog folded.
        Dim texto As String = If(EsPlaceholder(), "", _tb.Text.Trim())
        If texto = "" Then
            Rellenar(_catalogo)
            VerLista(False)
            Return
        End If
        ' Cada palabra ha de cuadrar con el CÓDIGO o con la DESCRIPCIÓN.
        Dim it As IEnumerable(Of PorcentajeEndConfigUnionesPersistencia.ItemCat) = _catalogo
        ' Words are ANDed and each may hit a different field: "tubo 40" keeps items where both
        ' "TUBO" and "40" appear in the code or the description.
        For Each tk As String In texto.ToUpperInvariant().Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            ' Each Where only runs at ToList, so every lambda needs its own copy of the word.
            Dim t As String = tk
            it = it.Where(Function(x) Coincide(x, t))
        Next
        Rellenar(it.ToList())
        VerLista(True)
    End Sub

    Private Shared Function Coincide(it As PorcentajeEndConfigUnionesPersistencia.ItemCat, token As String) As Boolean
        Return If(it.Cod, "").ToUpperInvariant().Contains(token) _
            OrElse If(it.Descripcion, "").ToUpperInvariant().Contains(token)
    End Function

    ''' <summary>
    ''' Cargar and Limpiar pass _catalogo itself, so _visibles is then the same list and no "N de"
    ''' prefix is shown.
    ''' </summary>
    Private Sub Rellenar(items As List(Of PorcentajeEndConfigUnionesPersistencia.ItemCat))
        _visibles = items
        _suprimir = True
        _lbx.BeginUpdate()
        _lbx.Items.Clear()
        For Each it As PorcentajeEndConfigUnionesPersistencia.ItemCat In items
            _lbx.Items.Add(it)
        Next
        _lbx.EndUpdate()
        _suprimir = False
        ' Items.Clear drops the highlight, so the chosen item is marked again if it survived the
        ' filter.
        MarcarEnLista()
        ActualizarConteo()
    End Sub

    Private Sub ActualizarConteo()
        Dim sb As New StringBuilder()
        If _estado <> "" Then sb.Append(_estado).Append(" · ")
        ' An empty catalog shows TextoVacio whatever the filter says.
        If _catalogo.Count = 0 Then
            sb.Append(TextoVacio)
        Else
            ' Con filtro puesto cuenta los que enseña y de cuántos candidatos que hay en total.
            If _visibles.Count < _catalogo.Count Then
                ' With 12 of 1234 shown and no state this reads "12 de 1,234 candidatos"; N0 uses
                ' the current culture's group separator.
                sb.Append(_visibles.Count.ToString("N0", Globalization.CultureInfo.CurrentCulture)).Append(" de ")
            End If
            sb.Append(_catalogo.Count.ToString("N0", Globalization.CultureInfo.CurrentCulture)).Append(" ").Append(Sufijo)
        End If
        _lblConteo.Text = sb.ToString()
        _lblConteo.ForeColor = If(_estadoPendiente, Color.FromArgb(160, 60, 20), Color.FromArgb(90, 90, 90))
        ' Without help text the tooltip repeats the count, so a line cut by AutoEllipsis can still
        ' be read in full.
        _tip.SetToolTip(_lblConteo, If(_ayudaConteo = "", _lblConteo.Text, _ayudaConteo))
    End Sub

    Private Sub MarcarEnLista()
        _suprimir = True
        Try
            If _seleccion Is Nothing Then
                _lbx.SelectedIndex = -1
            Else
                Dim idx As Integer = -1
                For k As Integer = 0 To _lbx.Items.Count - 1
                    Dim it As PorcentajeEndConfigUnionesPersistencia.ItemCat = TryCast(_lbx.Items(k), PorcentajeEndConfigUnionesPersistencia.ItemCat)
                    If it IsNot Nothing AndAlso it.Id = _seleccion.Id Then
                        idx = k
                        Exit For
                    End If
                Next
                ' An index of -1 clears the highlight when the chosen item is filtered out.
                _lbx.SelectedIndex = idx
                ' Keeps two rows above the chosen one in view, for example idx 10 gives TopIndex 8
                ' and idx 1 gives 0.
                If idx >= 0 Then _lbx.TopIndex = Math.Max(0, idx - 2)
            End If
        Finally
            _suprimir = False
        End Try
    End Sub

    Private Sub OnSeleccionLista(sender As Object, e As EventArgs)
        ' Refills and MarcarEnLista change the index with _suprimir on; only real clicks or keys
        ' get past this.
        If _suprimir Then Return
        Dim it As PorcentajeEndConfigUnionesPersistencia.ItemCat = TryCast(_lbx.SelectedItem, PorcentajeEndConfigUnionesPersistencia.ItemCat)
        If it Is Nothing Then Return
        ' Picking the item that is already chosen raises nothing.
        If _seleccion IsNot Nothing AndAlso _seleccion.Id = it.Id Then Return
        _seleccion = it
        MostrarSeleccionEnCuadro()
        VerLista(False)
        ActualizarConteo()
        RaiseEvent SeleccionCambiada(Me, EventArgs.Empty)
    End Sub

    ' -- TECLADO en el cuadro. ------------------------------------------------

    Private Sub OnTeclaCuadro(sender As Object, e As KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Down
                e.SuppressKeyPress = True
                If _lbx.Items.Count = 0 Then Return
                VerLista(True)
                _lbx.Focus()
            Case Keys.Return
                e.SuppressKeyPress = True
                ' Enter picks only when exactly one item is left. Setting SelectedIndex here runs
                ' OnSeleccionLista with _suprimir off, so SeleccionCambiada is raised as a user
                ' pick.
                If _lbx.Items.Count = 1 Then _lbx.SelectedIndex = 0
            Case Keys.Escape
                e.SuppressKeyPress = True
                ' Escape clears the filter text but not _seleccion. Filtrar then sees the guide
                ' label, shows the full catalog and folds the list.
                PonerTextoFiltro("")
                Filtrar()
        End Select
    End Sub
End Class
