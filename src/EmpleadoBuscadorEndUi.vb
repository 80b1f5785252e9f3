' Provides a type-to-filter employee picker, built as a TableLayoutPanel holding a TextBox, a
' ListBox and, optionally, a button that opens EmpleadoAltaTecnicoDlg. While the TextBox is
' editable, its TextChanged handler filters the shared catalogue into the ListBox. Enter, a click
' or a double click confirms an item through ConfirmarItem, which locks the TextBox as read-only
' until it is clicked or focused again. A newly created employee is added to the catalogue, which
' is re-sorted, and then confirmed the same way. The stored selection text is what later gets
' turned back into an employee code.
Imports MySqlConnector

''' <summary>Interfaz del buscador alfabético de empleados con alta opcional mediante <see cref="EmpleadoAltaTecnicoDlg"/>.</summary>
Public NotInheritable Class EmpleadoBuscadorEndUi

  ''' <summary>Crea el panel TextBox + ListBox + (opcional) botón alta con el catálogo de técnicos de asunto/consultas END.</summary>
  Public Shared Function Crear(funciones As Funciones,
                               catalogo As List(Of String),
                               authId As String,
                               owner As Form,
                               Optional permitirAlta As Boolean = True) As ControlBuscador
    Return New ControlBuscador(funciones, catalogo, authId, owner, permitirAlta)
  End Function

  ''' <summary>
  ''' Any null argument makes the call do nothing.
  ''' </summary>
  Private Shared Sub FiltrarListado(tb As TextBox, lbx As ListBox, catalogo As List(Of String))
    If tb Is Nothing Then Exit Sub
    If lbx Is Nothing Then Exit Sub
    If catalogo Is Nothing Then Exit Sub

    Dim criterioB As String = tb.Text.Trim
    lbx.Items.Clear()
    ' The list is cleared first, so searches of zero or one character leave it empty and hidden.
    If criterioB.Length <= 1 Then
      lbx.Visible = False
      Exit Sub
    End If

    ' Each space-separated word must appear somewhere in an entry: for "gar lo" an entry is kept
    ' only if it contains both "gar" and "lo". Letter case is ignored, and both sides go through
    ' Empleado.RemoveDiacritics.
    Dim criterios() As String = criterioB.ToLowerInvariant.
      Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)

    Dim catalogoTmp() As String = catalogo.ToArray

    For Each c In criterios
      Dim crit As String = c
      ' ToArray runs the filter on every pass, so each word narrows what the previous word left.
      catalogoTmp = catalogoTmp.
        Where(Function(s) Empleado.RemoveDiacritics(s.ToLowerInvariant).Contains(
          Empleado.RemoveDiacritics(crit))).ToArray
    Next

    If catalogoTmp.Length <> 0 Then
      lbx.Items.AddRange(catalogoTmp)
      lbx.Visible = True
      lbx.BringToFront()
      ' One spare row of height, capped at 140: with ItemHeight 13 and 3 matches the list is 52
      ' pixels high, and with 20 matches it stays at 140.
      lbx.Height = Math.Min(lbx.ItemHeight * (lbx.Items.Count + 1), 140)
      ' Items.Clear reset the selection to -1, so the first match is preselected and Enter can
      ' confirm it at once.
      If lbx.SelectedIndex < 0 Then lbx.SelectedIndex = 0
    Else
      lbx.Visible = False
    End If
  End Sub

  ''' <summary>
  ''' Blank text leaves the box unchanged. The handler is detached while the text is written so the
  ''' change does not re-run the search. ReadOnly marks the value as confirmed, and the white
  ''' background keeps it from looking disabled.
  ''' </summary>
  Private Shared Sub ConfirmarItem(lbx As ListBox, tb As TextBox, texto As String, handlerTextChanged As EventHandler)
    If tb Is Nothing Then Exit Sub
    If String.IsNullOrWhiteSpace(texto) Then Exit Sub

    If handlerTextChanged IsNot Nothing Then RemoveHandler tb.TextChanged, handlerTextChanged
    tb.ReadOnly = True
    tb.BackColor = Color.White
    tb.Text = texto.Trim
    If handlerTextChanged IsNot Nothing Then AddHandler tb.TextChanged, handlerTextChanged

    If lbx IsNot Nothing Then
      lbx.Items.Clear()
      lbx.Visible = False
    End If
  End Sub

  ''' <summary>
  ''' Keeps the public controls together with the state that the event lambdas capture; the
  ''' catalogue is the caller's list instance, not a copy.
  ''' </summary>
  Public NotInheritable Class ControlBuscador
    Public ReadOnly Panel As TableLayoutPanel
    Public ReadOnly TextBox As TextBox
    Public ReadOnly ListBox As ListBox
    Public ReadOnly ButtonNuevo As Button

    Private ReadOnly _catalogo As List(Of String)
    Private ReadOnly _funciones As Funciones
    Private ReadOnly _authId As String
    Private ReadOnly _owner As Form
    ''' <summary>
    ''' Kept as a field because RemoveHandler in ConfirmarItem needs the same delegate instance that
    ''' was attached.
    ''' </summary>
    Private ReadOnly _handlerText As EventHandler

    Friend Sub New(funciones As Funciones, catalogo As List(Of String), authId As String,
                   owner As Form, permitirAlta As Boolean)
      _funciones = funciones
      _catalogo = catalogo
      _authId = authId
      _owner = owner

      Panel = New TableLayoutPanel With {
        .ColumnCount = 1,
        .RowCount = If(permitirAlta, 3, 2),
        .Dock = DockStyle.Fill
      }
      ' A fixed 28-pixel row for the TextBox, the rest for the ListBox, and another 28-pixel row
      ' for the button when adding employees is allowed.
      Panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
      Panel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
      If permitirAlta Then
        Panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
      End If

      TextBox = CType(funciones.crear_cuadro_herramienta(2, "tb_empleado_end", "", "", 1), TextBox)
      TextBox.Dock = DockStyle.Fill
      ListBox = CType(funciones.crear_cuadro_herramienta(9, "lbx_empleado_end", "", "", 1), ListBox)
      ListBox.Visible = False
      ListBox.Dock = DockStyle.Fill

      Dim btn As New Button With {.Text = "Nuevo empleado…"}
      btn.Dock = DockStyle.Left
      btn.Width = 140
      btn.Height = 26
      btn.Visible = permitirAlta
      ButtonNuevo = btn

      _handlerText = Sub(sender, e)
                       ' Filtering happens only while the box is editable, which prevents searches
                       ' after a confirmation.
                       If TextBox.ReadOnly = False Then
                         EmpleadoBuscadorEndUi.FiltrarListado(TextBox, ListBox, _catalogo)
                       End If
                     End Sub
      AddHandler TextBox.TextChanged, _handlerText

      ' Clicking or focusing unlocks the box and selects its whole text, so the next keystroke
      ' replaces the confirmed value.
      Dim handlerEntrarBuscar As EventHandler =
        Sub()
          TextBox.ReadOnly = False
          If Not String.IsNullOrEmpty(TextBox.Text) Then
            TextBox.SelectionStart = 0
            TextBox.SelectionLength = TextBox.Text.Length
          End If
        End Sub
      AddHandler TextBox.Click, handlerEntrarBuscar
      AddHandler TextBox.GotFocus, handlerEntrarBuscar

      Dim handlerConfirmar As EventHandler =
        Sub()
          ' With no explicit selection, the first match is taken; an empty list confirms nothing.
          If ListBox.SelectedIndex < 0 AndAlso ListBox.Items.Count > 0 Then
            ListBox.SelectedIndex = 0
          End If
          If ListBox.SelectedIndex >= 0 AndAlso ListBox.SelectedIndex < ListBox.Items.Count Then
            Dim txt As String = Convert.ToString(ListBox.Items(ListBox.SelectedIndex),
                                                 Globalization.CultureInfo.InvariantCulture)
            EmpleadoBuscadorEndUi.ConfirmarItem(ListBox, TextBox, txt, _handlerText)
          End If
        End Sub

      AddHandler TextBox.KeyDown,
        Sub(sender, e)
          If e.KeyCode = Keys.Return Then
            ' Suppressing the key press stops Enter from being processed further once it has
            ' confirmed the item.
            e.SuppressKeyPress = True
            handlerConfirmar.Invoke(sender, EventArgs.Empty)
          End If
        End Sub
      AddHandler ListBox.KeyUp,
        Sub(sender, e)
          If e.KeyCode = Keys.Return Then
            e.SuppressKeyPress = True
            handlerConfirmar.Invoke(sender, EventArgs.Empty)
          End If
        End Sub
      ' A single click in the list already confirms the item, so DoubleClick only confirms it
      ' again.
      AddHandler ListBox.Click, handlerConfirmar
      AddHandler ListBox.DoubleClick, handlerConfirmar

      If permitirAlta Then
        AddHandler ButtonNuevo.Click, AddressOf OnNuevoEmpleado
      End If

      Panel.Controls.Add(TextBox, 0, 0)
      Panel.Controls.Add(ListBox, 0, 1)
      If permitirAlta Then
        Panel.Controls.Add(ButtonNuevo, 0, 2)
      End If
    End Sub

    Private Sub OnNuevoEmpleado(sender As Object, e As EventArgs)
      ' Using disposes the dialog once its result has been read.
      Using dlg As New EmpleadoAltaTecnicoDlg(_authId, _owner)
        If dlg.ShowDialog(_owner) <> DialogResult.OK Then Exit Sub

        Dim texto As String = dlg.Resultado.TextoEmpleado
        ' Falls back to looking the text up by code when the dialog returned a code but no text.
        If texto.Length = 0 AndAlso dlg.Resultado.CodEmpleado > 0 Then
          texto = PorcentajeEndAsuntoConsultas.TextoEmpleadoPorCodigo(dlg.Resultado.CodEmpleado)
        End If
        If texto.Length = 0 Then Exit Sub

        ' Adding to the shared list makes the new employee searchable at once, and the caller's
        ' list changes too; the sort keeps it in case-insensitive ordinal order.
        If Not _catalogo.Contains(texto) Then
          _catalogo.Add(texto)
        End If
        _catalogo.Sort(StringComparer.OrdinalIgnoreCase)

        EmpleadoBuscadorEndUi.ConfirmarItem(ListBox, TextBox, texto, _handlerText)
      End Using
    End Sub

    ''' <summary>Establece la selección mostrando el texto indicado sin disparar búsquedas.</summary>
    Public Sub EstablecerPorTexto(texto As String)
      ' A null or blank argument leaves the current text unchanged, because ConfirmarItem ignores
      ' empty text.
      EmpleadoBuscadorEndUi.ConfirmarItem(ListBox, TextBox, If(texto, "").Trim, _handlerText)
    End Sub

    ''' <summary>Establece la selección a partir de un código de empleado END.</summary>
    Public Sub EstablecerPorCodigo(codEmpleado As Integer)
      If codEmpleado <= 0 Then Exit Sub
      Dim texto As String = PorcentajeEndAsuntoConsultas.TextoEmpleadoPorCodigo(codEmpleado)
      If texto.Length = 0 Then Exit Sub
      EstablecerPorTexto(texto)
    End Sub

    ''' <summary>Código del empleado seleccionado (0 si no hay selección válida).</summary>
    Public Function CodEmpleadoSeleccionado() As Integer
      If _funciones Is Nothing Then Return 0
      Dim codigo As Integer
      ' The code comes from the displayed text through Funciones.id_dato; if TryParse fails,
      ' codigo stays 0.
      Integer.TryParse(_funciones.id_dato(TextBox.Text), codigo)
      Return codigo
    End Function

    ''' <summary>Nombre corto del técnico seleccionado.</summary>
    Public Function NombreTecnicoCorto() As String
      Dim codigo As Integer = CodEmpleadoSeleccionado()
      If codigo <= 0 Then Return ""
      Return PorcentajeEndAsuntoConsultas.ResolverNombreTecnicoCorto(codigo)
    End Function

    ''' <summary>Sustituye el catálogo interno.</summary>
    Public Sub RefrescarCatalogo(nuevaLista As List(Of String))
      If nuevaLista Is Nothing Then Exit Sub
      ' The list is refilled in place, so the filter lambda sees the new entries; the items
      ' currently shown are not filtered again.
      _catalogo.Clear()
      _catalogo.AddRange(nuevaLista)
    End Sub

  End Class

End Class
