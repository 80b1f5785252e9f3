''' <summary>
''' Supports an editable, searchable ComboBox whose items are strings of the form "(id) cod" built
''' from a DataTable. AnadirFilasTabla fills a caller-owned list. Restablecer and Filtrar rebuild
''' the combo items from that list, with the placeholder first. SeleccionarPorId and IdDesdeTexto
''' convert between ids and combo text through funciones.id_dato. A ByRef flag shared with the
''' caller is True while items or text are being changed, and Filtrar does nothing while the flag is
''' set.
''' </summary>
Public NotInheritable Class PorcentajeEndComboBusqueda
    ''' <summary>Margen horizontal extra en <see cref="ComboBox.DropDownWidth"/>.</summary>
    Public Const AnchoExtraDesplegable As Integer = 28

    ''' <summary>
    ''' The private constructor means only the shared members are used.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function FormatoItem(ByVal id As Integer, ByVal cod As String) As String
        ' For example, id 7 and cod "AB" give "(7) AB". The invariant culture keeps the digits
        ' independent of the current culture.
        Return "(" & id.ToString(Globalization.CultureInfo.InvariantCulture) & ") " & cod
    End Function

    Public Shared Sub AnadirFilasTabla(ByVal dt As DataTable, ByVal lista As IList(Of String))
        If lista Is Nothing Then
            Return
        End If
        ' The list is cleared even when dt is Nothing, so a missing table leaves an empty list
        ' rather than stale entries.
        lista.Clear()
        If dt Is Nothing Then
            Return
        End If
        For Each fila As DataRow In dt.Rows
            ' Each row needs "id" and "cod" columns. Convert.ToInt32 throws on DBNull or on
            ' non-numeric values.
            Dim id As Integer = Convert.ToInt32(fila("id"), Globalization.CultureInfo.InvariantCulture)
            Dim cod As String = Convert.ToString(fila("cod"), Globalization.CultureInfo.InvariantCulture)
            lista.Add(FormatoItem(id, cod))
        Next
    End Sub

    Public Shared Sub ConfigurarEditable(ByVal cbo As ComboBox, Optional ByVal anchoControl As Integer = 0)
        If cbo Is Nothing Then
            Return
        End If
        cbo.DropDownStyle = ComboBoxStyle.DropDown
        ' Built-in autocomplete is off; Filtrar rebuilds the item list instead.
        cbo.AutoCompleteMode = AutoCompleteMode.None
        ' A zero or negative value keeps the current width.
        If anchoControl > 0 Then
            cbo.Width = anchoControl
        End If
    End Sub

    Public Shared Sub AjustarAnchoDesplegable(ByVal cbo As ComboBox, ByVal lista As IList(Of String),
                                              ByVal placeholder As String)
        If cbo Is Nothing Then
            Return
        End If
        ' The placeholder's width is the starting minimum, and Nothing is measured as an empty
        ' string.
        Dim anchoMax As Integer = TextRenderer.MeasureText(If(placeholder, ""), cbo.Font).Width
        If lista IsNot Nothing Then
            For Each t As String In lista
                Dim w As Integer = TextRenderer.MeasureText(t, cbo.Font).Width
                If w > anchoMax Then
                    anchoMax = w
                End If
            Next
        End If
        ' For example, with Width 120 and a widest text of 150, Max(128, 178) gives 178. With a
        ' widest text of 80, Max(128, 108) keeps 128.
        cbo.DropDownWidth = Math.Max(cbo.Width + 8, anchoMax + AnchoExtraDesplegable)
    End Sub

    ''' <param name="suprimir">Bandera que controla la reentrada.</param>
    Public Shared Sub Restablecer(ByVal cbo As ComboBox, ByVal lista As IList(Of String), ByVal placeholder As String,
                                  ByRef suprimir As Boolean)
        If cbo Is Nothing Then
            Return
        End If
        ' The Finally block sets the flag back to False, not to its earlier value, even if adding
        ' items throws.
        suprimir = True
        Try
            cbo.BeginUpdate()
            cbo.Items.Clear()
            ' The placeholder is always at index 0.
            cbo.Items.Add(placeholder)
            If lista IsNot Nothing Then
                For Each t As String In lista
                    cbo.Items.Add(t)
                Next
            End If
        Finally
            cbo.EndUpdate()
            suprimir = False
        End Try
    End Sub

    Public Shared Sub Filtrar(ByVal cbo As ComboBox, ByVal lista As IList(Of String), ByVal placeholder As String,
                              ByRef suprimir As Boolean)
        If cbo Is Nothing OrElse suprimir Then
            Return
        End If
        ' Text and caret are captured before Items.Clear so they can be restored afterwards.
        Dim texto As String = Convert.ToString(cbo.Text, Globalization.CultureInfo.InvariantCulture)
        Dim selStart As Integer = cbo.SelectionStart
        Dim selLen As Integer = cbo.SelectionLength
        ' Only the trimmed text filters, but the untrimmed text is written back.
        Dim filtro As String = texto.Trim()

        suprimir = True
        Try
            cbo.BeginUpdate()
            cbo.Items.Clear()

            If filtro.Length = 0 Then
                cbo.Items.Add(placeholder)
                If lista IsNot Nothing Then
                    For Each t As String In lista
                        cbo.Items.Add(t)
                    Next
                End If
            Else
                ' This is a case-insensitive substring match. For example, "ab" keeps "(7) AB" and
                ' drops "(8) CD". The placeholder stays only if it also contains the filter.
                If placeholder.IndexOf(filtro, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    cbo.Items.Add(placeholder)
                End If
                If lista IsNot Nothing Then
                    For Each t As String In lista
                        If t.IndexOf(filtro, StringComparison.OrdinalIgnoreCase) >= 0 Then
                            cbo.Items.Add(t)
                        End If
                    Next
                End If
            End If

            cbo.Text = texto
            ' The caret is restored only when it falls within the restored text.
            If selStart >= 0 AndAlso selStart <= texto.Length Then
                cbo.SelectionStart = selStart
                cbo.SelectionLength = selLen
            End If
            ' The dropdown opens only when something was typed and at least one item matched.
            If filtro.Length > 0 AndAlso cbo.Items.Count > 0 Then
                cbo.DroppedDown = True
            End If
        Finally
            cbo.EndUpdate()
            suprimir = False
        End Try
    End Sub

    Public Shared Sub SeleccionarPorId(ByVal cbo As ComboBox, ByVal lista As IList(Of String), ByVal placeholder As String,
                                       ByVal id As Integer, ByVal funciones As Funciones, ByRef suprimir As Boolean)
        ' Non-positive ids and a missing list leave the combo unchanged.
        If cbo Is Nothing OrElse funciones Is Nothing OrElse id <= 0 OrElse lista Is Nothing Then
            Return
        End If
        For Each t As String In lista
            Dim tid As Integer
            ' Each entry's text goes through funciones.id_dato, and the result is parsed with
            ' invariant culture. The first entry whose value equals id is used.
            If Integer.TryParse(funciones.id_dato(t), Globalization.NumberStyles.Integer,
                                Globalization.CultureInfo.InvariantCulture, tid) AndAlso tid = id Then
                ' The full unfiltered list is restored first so the matching item exists.
                ' Restablecer leaves the flag False, so it is set True again here.
                Restablecer(cbo, lista, placeholder, suprimir)
                suprimir = True
                Try
                    cbo.Text = t
                    For i As Integer = 0 To cbo.Items.Count - 1
                        ' An exact ordinal comparison finds the item's index, so SelectedIndex
                        ' points at the same string.
                        If String.Equals(Convert.ToString(cbo.Items(i), Globalization.CultureInfo.InvariantCulture), t, StringComparison.Ordinal) Then
                            cbo.SelectedIndex = i
                            Exit For
                        End If
                    Next
                Finally
                    suprimir = False
                End Try
                Exit For
            End If
        Next
    End Sub

    ''' <summary>Devuelve el id asociado al texto actual del combo, o 0 si no hay coincidencia exacta válida.</summary>
    Public Shared Function IdDesdeTexto(ByVal cbo As ComboBox, ByVal funciones As Funciones,
                                        ByVal placeholder As String) As Integer
        If cbo Is Nothing OrElse funciones Is Nothing Then
            Return 0
        End If
        ' An empty text, or a text equal to the placeholder ignoring case, gives 0.
        Dim t As String = Convert.ToString(cbo.Text, Globalization.CultureInfo.InvariantCulture).Trim()
        If t.Length = 0 OrElse String.Equals(t, placeholder, StringComparison.OrdinalIgnoreCase) Then
            Return 0
        End If
        Dim id As Integer
        ' The text is not looked up among the items. The result depends only on what
        ' funciones.id_dato returns, and unparsable or non-positive values give 0.
        If Integer.TryParse(funciones.id_dato(t), Globalization.NumberStyles.Integer,
                            Globalization.CultureInfo.InvariantCulture, id) AndAlso id > 0 Then
            Return id
        End If
        Return 0
    End Function
End Class
