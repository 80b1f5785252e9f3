' A text box search control: typing filters a string catalogue, the matches appear in a borderless
' popup form shown without activation, and choosing a match confirms it and derives the selected
' id from its text. Flags carry state across handlers. _suprimir keeps programmatic text writes
' from re-entering OnTbTextChanged, and _enModoBusqueda marks active typing. _idSeleccionado and
' _textoConfirmado record the last confirmed item, and _suprimirCierrePopup blocks focus-loss
' handling while a confirmation runs. Focus checks are queued with BeginInvoke so they run after
' the focus change has completed. The catalogue must be loaded and Funciones set before any id can
' resolve.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Runtime.InteropServices

Partial Public Class BuscadorListaColumnaControl
    ''' <summary>
    ''' List box message that sets the current item through the window handle; see
    ''' EstablecerSeleccionPopupSinFoco.
    ''' </summary>
    Private Const LB_SETCURSEL As Integer = &H186

    <DllImport("user32.dll", EntryPoint:="SendMessage", CharSet:=CharSet.Auto)>
    Private Shared Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As Integer, lParam As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' Raised only from ConfirmarTexto when notificar is True and the id changed. Clearing the id
    ''' by editing or through MostrarPlaceholder does not raise it.
    ''' </summary>
    Public Event SeleccionCambiada As EventHandler

    ''' <summary>
    ''' Full list filtered on each keystroke; the Cargar methods replace its contents in place.
    ''' </summary>
    Private ReadOnly _catalogo As New List(Of String)
    Private _placeholder As String = ""
    Private _funciones As Funciones

    ''' <summary>
    ''' True only inside EstablecerTexto, so programmatic text writes skip OnTbTextChanged.
    ''' </summary>
    Private _suprimir As Boolean
    Private _minCaracteres As Integer = 1
    ''' <summary>
    ''' A value above 0 means a confirmed selection; _textoConfirmado holds the exact text that
    ''' produced it, compared ordinally in OnTbTextChanged.
    ''' </summary>
    Private _idSeleccionado As Integer
    Private _textoConfirmado As String = ""

    Private _frmLista As ListaPopupSinFocoForm
    Private _lbxPopup As ListBox
    Private _suprimirCierrePopup As Boolean
    Private _enModoBusqueda As Boolean
    ''' <summary>
    ''' Caret start and length are saved on every user text change so RestaurarFocoTextBox can put
    ''' them back after focus returns.
    ''' </summary>
    Private _caretPos As Integer
    Private _caretLen As Integer
    ''' <summary>
    ''' Set when the popup is opened with the Down key so MantenerFocoTextoDuranteBusqueda leaves
    ''' focus in the list; CerrarPopupLista clears it.
    ''' </summary>
    Private _popupConFocoTeclado As Boolean

    Public Sub New()
        InitializeComponent()
        tb.BorderStyle = BorderStyle.FixedSingle
        tb.BackColor = SystemColors.Window
        WireEventos()
    End Sub

    <Browsable(False)>
    Public Property Funciones As Funciones
        Get
            Return _funciones
        End Get
        Set(value As Funciones)
            _funciones = value
        End Set
    End Property

    Public Property Placeholder As String
        Get
            Return _placeholder
        End Get
        Set(value As String)
            _placeholder = If(value, "")
            ' The placeholder is redrawn only when nothing is selected, the box is unfocused and
            ' no search is active, so changing it never wipes typed text.
            If _idSeleccionado <= 0 AndAlso Not tb.Focused AndAlso Not _enModoBusqueda Then
                MostrarPlaceholder()
            End If
        End Set
    End Property

    Public Property MinCaracteresFiltro As Integer
        Get
            Return _minCaracteres
        End Get
        Set(value As Integer)
            _minCaracteres = Math.Max(1, value)
        End Set
    End Property

    Public Overrides Property Text As String
        Get
            Return tb.Text
        End Get
        Set(value As String)
            ' Assigning Text writes the box through EstablecerTexto, so it neither filters nor
            ' changes the selected id.
            EstablecerTexto(value, False)
        End Set
    End Property

    Public ReadOnly Property TextoSeleccionado As String
        Get
            If _idSeleccionado > 0 Then
                ' Trimmed visible text, returned only while an id is selected; "" otherwise.
                Return tb.Text.Trim()
            End If
            Return ""
        End Get
    End Property

    Public ReadOnly Property TieneSeleccion As Boolean
        Get
            Return _idSeleccionado > 0
        End Get
    End Property

    Public Sub CargarDesdeTabla(dt As DataTable)
        ' AnadirFilasTabla clears first, so this replaces the catalogue; the displayed text and
        ' selection are left as they are.
        BuscadorListaColumna.AnadirFilasTabla(dt, _catalogo)
    End Sub

    Public Sub CargarCatalogo(lista As IEnumerable(Of String))
        _catalogo.Clear()
        If lista Is Nothing Then
            Return
        End If
        _catalogo.AddRange(lista)
    End Sub

    Public Sub MostrarPlaceholder()
        _idSeleccionado = 0
        _textoConfirmado = ""
        _enModoBusqueda = False
        ' The text write is suppressed, so OnTbTextChanged does not run; the grey colour and the
        ' popup close are done here instead.
        EstablecerTexto(_placeholder, True)
        tb.ForeColor = SystemColors.GrayText
        CerrarPopupLista()
    End Sub

    Public Sub SeleccionarPorId(id As Integer)
        ' Ids of 0 or below, or an id not found in the catalogue, fall back to the placeholder. A
        ' found item is confirmed with notification, so SeleccionCambiada fires if the id changed.
        If id <= 0 Then
            MostrarPlaceholder()
            Return
        End If

        Dim texto = BuscadorListaColumna.BuscarTextoPorId(_catalogo, _funciones, id)
        If texto = "" Then
            MostrarPlaceholder()
            Return
        End If

        ConfirmarTexto(texto, True)
    End Sub

    Public Function IdSeleccionado() As Integer
        Return _idSeleccionado
    End Function

    Public Overrides Property BackColor As Color
        Get
            Return MyBase.BackColor
        End Get
        Set(value As Color)
            MyBase.BackColor = value
        End Set
    End Property

    Private Sub WireEventos()
        AddHandler tb.TextChanged, AddressOf OnTbTextChanged
        AddHandler tb.Click, AddressOf OnTbClick
        AddHandler tb.GotFocus, Sub(s, e) IniciarEdicionDesdePlaceholder()
        AddHandler tb.KeyDown, AddressOf OnTbKeyDown
        AddHandler tb.LostFocus, AddressOf OnTbLostFocus
        ' Keeps an open popup directly under the control when its size changes.
        AddHandler Me.SizeChanged, Sub(s, e) ReposicionarPopupSiVisible()
    End Sub

    Private Sub OnTbClick(sender As Object, e As EventArgs)
        IniciarEdicionDesdePlaceholder()
    End Sub

    ''' <summary>
    ''' On click or focus, a shown placeholder is replaced by an empty box in normal colour and
    ''' search mode starts; real text is left alone.
    ''' </summary>
    Private Sub IniciarEdicionDesdePlaceholder()
        If BuscadorListaColumna.EsPlaceholder(tb.Text, _placeholder) Then
            _enModoBusqueda = True
            _idSeleccionado = 0
            _textoConfirmado = ""
            EstablecerTexto("", False)
            tb.ForeColor = SystemColors.WindowText
        End If
    End Sub

    Private Sub OnTbTextChanged(sender As Object, e As EventArgs)
        If _suprimir Then
            Return
        End If

        ' Typing text that equals the placeholder counts as empty: the selection is cleared and
        ' the popup closes.
        If BuscadorListaColumna.EsPlaceholder(tb.Text, _placeholder) Then
            _idSeleccionado = 0
            _textoConfirmado = ""
            _enModoBusqueda = False
            tb.ForeColor = SystemColors.GrayText
            CerrarPopupLista()
            Return
        End If

        _enModoBusqueda = True
        tb.ForeColor = SystemColors.WindowText

        ' Any edit that makes the text differ from the confirmed text drops the selection without
        ' raising SeleccionCambiada; e.g. confirmed "(5) X", then deleting one character leaves id
        ' 0.
        If _idSeleccionado > 0 AndAlso Not String.Equals(tb.Text, _textoConfirmado, StringComparison.Ordinal) Then
            _idSeleccionado = 0
            _textoConfirmado = ""
        End If

        _caretPos = tb.SelectionStart
        _caretLen = tb.SelectionLength

        ActualizarPopupFiltro()
    End Sub

    Private Sub ActualizarPopupFiltro()
        ' An empty result, such as text shorter than the minimum, closes the popup instead of
        ' showing an empty list.
        Dim coincidencias = BuscadorListaColumna.FiltrarCatalogo(tb.Text, _catalogo, _placeholder, _minCaracteres)

        If coincidencias.Length > 0 Then
            MostrarPopupLista(coincidencias, True)
        Else
            CerrarPopupLista()
        End If
    End Sub

    Private Sub OnTbKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Down Then
            ' Down opens the popup with keyboard focus; with no matches the key is passed on to
            ' the text box.
            If AbrirPopupDesdeTeclado() Then
                e.SuppressKeyPress = True
            End If
        ElseIf e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            ' Enter confirms the highlighted popup item (the first by default); with no popup it
            ' accepts the typed text only if it yields an id above 0.
            If PopupVisible() AndAlso _lbxPopup IsNot Nothing AndAlso _lbxPopup.Items.Count > 0 Then
                ConfirmarDesdePopup()
            ElseIf BuscadorListaColumna.IdDesdeTexto(tb.Text, _funciones, _placeholder) > 0 Then
                ConfirmarTexto(tb.Text.Trim(), True)
            End If
        ElseIf e.KeyCode = Keys.Escape Then
            ' Escape closes the popup and, when nothing is confirmed, restores the placeholder.
            e.SuppressKeyPress = True
            CerrarPopupLista()
            If _idSeleccionado <= 0 Then
                MostrarPlaceholder()
            End If
        End If
    End Sub

    Private Function AbrirPopupDesdeTeclado() As Boolean
        Dim coincidencias = BuscadorListaColumna.FiltrarCatalogo(tb.Text, _catalogo, _placeholder, _minCaracteres)
        If coincidencias.Length = 0 Then
            Return False
        End If

        ' The flag and mantenerFocoEnTexto False let focus move into the list so arrow keys
        ' navigate it, and keep it from being pulled back to the text box.
        _popupConFocoTeclado = True
        MostrarPopupLista(coincidencias, False)
        _lbxPopup.Focus()

        If _lbxPopup.SelectedIndex < 0 Then
            EstablecerSeleccionPopupSinFoco(0)
        End If

        Return True
    End Function

    Private Sub OnTbLostFocus(sender As Object, e As EventArgs)
        ' While a search has the popup open, focus is pulled back to the text box; in every other
        ' case the end of editing is evaluated. Both run after the focus change via BeginInvoke.
        If _enModoBusqueda AndAlso PopupVisible() AndAlso Not _suprimirCierrePopup Then
            Me.BeginInvoke(New Action(AddressOf MantenerFocoTextoDuranteBusqueda))
            Return
        End If

        Me.BeginInvoke(New Action(AddressOf EvaluarCierreEdicion))
    End Sub

    Private Sub MantenerFocoTextoDuranteBusqueda()
        ' Nothing to do once the search ended, the popup closed, or the user moved into the list
        ' by keyboard.
        If Me.IsDisposed OrElse Not _enModoBusqueda OrElse Not PopupVisible() OrElse _popupConFocoTeclado Then
            Return
        End If

        If PopupTieneFoco() OrElse Not tb.Focused Then
            RestaurarFocoTextBox()
        End If
    End Sub

    Private Sub EvaluarCierreEdicion()
        ' Nothing changes if focus came back, the popup is still shown or focused, or a
        ' confirmation is under way.
        If Me.IsDisposed OrElse tb Is Nothing OrElse _suprimirCierrePopup OrElse tb.Focused OrElse PopupTieneFoco() OrElse PopupVisible() Then
            Return
        End If

        CerrarPopupLista()

        If _idSeleccionado <= 0 Then
            ' Empty text goes back to the placeholder; unconfirmed typed text stays visible and
            ' leaves search mode with id 0.
            If String.IsNullOrWhiteSpace(tb.Text) OrElse BuscadorListaColumna.EsPlaceholder(tb.Text, _placeholder) Then
                MostrarPlaceholder()
            Else
                _enModoBusqueda = False
            End If
        End If
    End Sub

    Private Function PopupVisible() As Boolean
        Return _frmLista IsNot Nothing AndAlso _frmLista.Visible
    End Function

    Private Function PopupTieneFoco() As Boolean
        Return PopupVisible() AndAlso _lbxPopup IsNot Nothing AndAlso _lbxPopup.Focused
    End Function

    Private Sub MostrarPopupLista(items() As String, Optional mantenerFocoEnTexto As Boolean = True)
        If items Is Nothing OrElse items.Length = 0 Then
            CerrarPopupLista()
            Return
        End If

        ' The popup form and list box are created on first use and reused afterwards.
        If _frmLista Is Nothing Then
            _frmLista = New ListaPopupSinFocoForm()
            _lbxPopup = New ListBox() With {
                .BorderStyle = BorderStyle.FixedSingle,
                .IntegralHeight = False,
                .Dock = DockStyle.Fill,
                .TabStop = False
            }
            AddHandler _lbxPopup.MouseDown, AddressOf OnPopupMouseDown
            AddHandler _lbxPopup.DoubleClick, AddressOf OnPopupSeleccion
            AddHandler _lbxPopup.KeyUp, AddressOf OnPopupKeyUp
            _frmLista.Controls.Add(_lbxPopup)
        End If

        _lbxPopup.BeginUpdate()
        Try
            _lbxPopup.Items.Clear()
            ' BeginUpdate/EndUpdate batch the repaint; the first item is preselected so Enter
            ' confirms it.
            _lbxPopup.Items.AddRange(items)

            If _lbxPopup.Items.Count > 0 Then
                EstablecerSeleccionPopupSinFoco(0)
            End If
        Finally
            _lbxPopup.EndUpdate()
        End Try

        ' Height is ItemHeight times min(count, 8) plus 4, kept between 60 and 180. Example:
        ' ItemHeight 15 with 3 items gives 49, raised to 60; 20 items give 124; ItemHeight 25 with
        ' 8 items gives 204, capped at 180.
        Dim h = Math.Min(BuscadorListaColumna.AlturaListaMaxima,
                         Math.Max(60, _lbxPopup.ItemHeight * Math.Min(_lbxPopup.Items.Count, 8) + 4))
        Dim w = Math.Max(Me.Width, 200)
        ' Placed directly below the control in screen coordinates and at least 200 pixels wide.
        Dim loc = Me.PointToScreen(New Point(0, Me.Height))

        _frmLista.SetBounds(loc.X, loc.Y, w, h)

        If Not PopupVisible() Then
            _frmLista.Show()
        Else
            ReposicionarPopupSiVisible()
        End If

        If _enModoBusqueda AndAlso mantenerFocoEnTexto Then
            ' After showing, focus and caret return to the text box in a queued call, but only for
            ' popups opened from typing.
            Me.BeginInvoke(New Action(AddressOf RestaurarFocoTextBox))
        End If
    End Sub

    Private Sub EstablecerSeleccionPopupSinFoco(indice As Integer)
        If _lbxPopup Is Nothing OrElse indice < 0 Then
            Return
        End If

        ' Before the list box has a handle the message cannot be sent, so the SelectedIndex
        ' property is used instead.
        If _lbxPopup.IsHandleCreated Then
            SendMessage(_lbxPopup.Handle, LB_SETCURSEL, indice, 0)
        Else
            _lbxPopup.SelectedIndex = indice
        End If
    End Sub

    Private Sub RestaurarFocoTextBox()
        If Me.IsDisposed OrElse tb Is Nothing OrElse Not _enModoBusqueda Then
            Return
        End If

        ' Returns early when the text box already holds focus and the list does not. Otherwise the
        ' saved caret is restored, clamped to the current text: saved start 10, length 3 with 8
        ' characters gives start 8, length 0.
        If tb.Focused AndAlso Not PopupTieneFoco() Then
            Return
        End If

        Dim pos = Math.Max(0, _caretPos)
        Dim len = Math.Max(0, _caretLen)

        If Not tb.Focused Then
            tb.Focus()
        End If

        Dim total = tb.Text.Length
        tb.SelectionStart = Math.Min(pos, total)
        tb.SelectionLength = Math.Min(len, Math.Max(0, total - tb.SelectionStart))
    End Sub

    Private Sub ReposicionarPopupSiVisible()
        If Not PopupVisible() Then
            Return
        End If

        Dim loc = Me.PointToScreen(New Point(0, Me.Height))
        ' Only position and width are updated; the height from MostrarPopupLista is kept.
        _frmLista.Location = loc
        _frmLista.Width = Math.Max(Me.Width, 200)
    End Sub

    Private Sub OnPopupMouseDown(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Left OrElse _lbxPopup Is Nothing Then
            Return
        End If

        ' A single left click confirms on MouseDown; clicks below the last item give an index
        ' outside the range and are ignored.
        Dim idx = _lbxPopup.IndexFromPoint(e.Location)
        If idx >= 0 AndAlso idx < _lbxPopup.Items.Count Then
            _lbxPopup.SelectedIndex = idx
            ConfirmarDesdePopup()
        End If
    End Sub

    Private Sub OnPopupKeyUp(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            ConfirmarDesdePopup()
        ElseIf e.KeyCode = Keys.Escape Then
            e.SuppressKeyPress = True
            ' Escape in the list closes it and returns focus to the text box without changing the
            ' selection.
            _popupConFocoTeclado = False
            CerrarPopupLista()
            tb.Focus()
        End If
    End Sub

    Private Sub OnPopupSeleccion(sender As Object, e As EventArgs)
        ConfirmarDesdePopup()
    End Sub

    Private Sub ConfirmarDesdePopup()
        If _lbxPopup Is Nothing OrElse _lbxPopup.Items.Count = 0 Then
            Return
        End If

        ' With no highlight, the first item is taken.
        If _lbxPopup.SelectedIndex < 0 Then
            _lbxPopup.SelectedIndex = 0
        End If

        Dim sel = Convert.ToString(_lbxPopup.Items(_lbxPopup.SelectedIndex), CultureInfo.InvariantCulture)
        If String.IsNullOrWhiteSpace(sel) Then
            Return
        End If

        ' The flag is set only for the duration of the confirmation, so focus-loss handlers that
        ' check it meanwhile skip their cleanup; Finally resets it even if confirming throws.
        _suprimirCierrePopup = True
        Try
            ConfirmarTexto(sel.Trim(), True)
            CerrarPopupLista()
            tb.Focus()
        Finally
            _suprimirCierrePopup = False
        End Try
    End Sub

    Private Sub ConfirmarTexto(texto As String, notificar As Boolean)
        Dim idPrevio = _idSeleccionado

        EstablecerTexto(texto, False)
        tb.ForeColor = SystemColors.WindowText
        _textoConfirmado = texto
        ' The id is derived from the text, so an item with no parsable id is confirmed with id 0.
        ' The event fires only when notificar is set and the id actually changed; confirming the
        ' same item again is silent.
        _idSeleccionado = BuscadorListaColumna.IdDesdeTexto(texto, _funciones, _placeholder)
        _enModoBusqueda = False

        CerrarPopupLista()

        If notificar AndAlso _idSeleccionado <> idPrevio Then
            RaiseEvent SeleccionCambiada(Me, EventArgs.Empty)
        End If
    End Sub

    Private Sub EstablecerTexto(texto As String, esPlaceholder As Boolean)
        ' Hides the assignment from OnTbTextChanged, and Finally resets the flag even if it
        ' throws. Placeholder writes also clear the selection.
        _suprimir = True
        Try
            tb.Text = texto
            If esPlaceholder Then
                _idSeleccionado = 0
                _textoConfirmado = ""
            End If
        Finally
            _suprimir = False
        End Try
    End Sub

    Private Sub CerrarPopupLista()
        ' Cleared even when the popup is already hidden, so keyboard mode never outlives a close.
        _popupConFocoTeclado = False

        If PopupVisible() Then
            _frmLista.Hide()
        End If
    End Sub

    ''' <summary>
    ''' Borderless topmost popup that shows without activating, through both ShowWithoutActivation
    ''' and the WS_EX_NOACTIVATE style, so the host form stays active and the text box can keep
    ''' focus.
    ''' </summary>
    Private NotInheritable Class ListaPopupSinFocoForm
        Inherits Form

        Private Const WS_EX_NOACTIVATE As Integer = &H8000000

        Public Sub New()
            MyBase.New()
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
            Me.ShowInTaskbar = False
            Me.StartPosition = FormStartPosition.Manual
            Me.TopMost = True
            Me.BackColor = SystemColors.Window
        End Sub

        Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides ReadOnly Property CreateParams As CreateParams
            Get
                Dim cp = MyBase.CreateParams
                cp.ExStyle = cp.ExStyle Or WS_EX_NOACTIVATE
                Return cp
            End Get
        End Property
    End Class
End Class
