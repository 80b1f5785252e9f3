' Static helpers that turn a DataTable of id/cod rows into display strings of the form "(id) cod",
' filter such a list by typed words, and map between display strings and integer ids. IdDesdeTexto
' and BuscarTextoPorId both read the id back out of an item through Funciones.id_dato, so lookups
' by id only succeed for item texts that call can parse. Placeholder text counts as no input
' throughout, and 0 stands for no id.
Imports System.Globalization

Public NotInheritable Class BuscadorListaColumna
    ''' <summary>
    ''' Upper bound in pixels on the popup list height that the control computes in
    ''' MostrarPopupLista.
    ''' </summary>
    Public Const AlturaListaMaxima As Integer = 180

    ''' <summary>
    ''' Private constructor: every member is Shared, so the class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Example: id 42 and cod "ABC" give "(42) ABC"; the invariant culture keeps the digits free of
    ''' culture-specific formatting.
    ''' </summary>
    Public Shared Function FormatoItem(id As Integer, cod As String) As String
        Return "(" & id.ToString(CultureInfo.InvariantCulture) & ") " & cod
    End Function

    Public Shared Sub AnadirFilasTabla(dt As DataTable, lista As IList(Of String))
        If lista Is Nothing Then
            Return
        End If

        ' The list is cleared before the table is checked, so a Nothing table empties the
        ' catalogue instead of leaving stale entries; a Nothing list is ignored.
        lista.Clear()

        If dt Is Nothing Then
            Return
        End If

        For Each row As DataRow In dt.Rows
            ' Each row needs columns named id and cod; an id value Convert.ToInt32 cannot convert,
            ' such as DBNull, raises an exception.
            Dim id = Convert.ToInt32(row("id"), CultureInfo.InvariantCulture)
            Dim cod = Convert.ToString(row("cod"), CultureInfo.InvariantCulture)
            lista.Add(FormatoItem(id, cod))
        Next
    End Sub

    ''' <summary>
    ''' Returns 0 when the helper is Nothing, the trimmed text is empty or equals the placeholder
    ''' ignoring case, or the id_dato result does not parse or is not above 0.
    ''' </summary>
    Public Shared Function IdDesdeTexto(texto As String, funciones As Funciones, placeholder As String) As Integer
        If funciones Is Nothing Then
            Return 0
        End If

        Dim t = (If(texto, "")).Trim()
        If t.Length = 0 OrElse String.Equals(t, placeholder, StringComparison.OrdinalIgnoreCase) Then
            Return 0
        End If

        Dim id As Integer
        If Integer.TryParse(funciones.id_dato(t), NumberStyles.Integer, CultureInfo.InvariantCulture, id) AndAlso id > 0 Then
            Return id
        End If

        Return 0
    End Function

    Public Shared Function EsPlaceholder(texto As String, placeholder As String) As Boolean
        ' Only texto is trimmed; the placeholder is compared as given, so a placeholder with
        ' surrounding spaces never matches.
        Return String.Equals((If(texto, "")).Trim(), If(placeholder, ""), StringComparison.OrdinalIgnoreCase)
    End Function

    Public Shared Function FiltrarCatalogo(texto As String,
                                           catalogo As IList(Of String),
                                           placeholder As String,
                                           minCaracteres As Integer) As String()
        If catalogo Is Nothing Then
            Return Array.Empty(Of String)()
        End If

        Dim t = (If(texto, "")).Trim()
        If t.Length = 0 OrElse EsPlaceholder(t, placeholder) Then
            Return Array.Empty(Of String)()
        End If

        ' Tokens are lower-cased space-separated words, and every token must occur as a substring
        ' of an item (AND). Example: "per 7" keeps "(7) Juan Perez" because both "per" and "7"
        ' occur in it.
        Dim tokens = t.ToLowerInvariant().
            Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)

        If tokens.Length = 0 Then
            Return Array.Empty(Of String)()
        End If

        ' Filtering starts only once at least one token reaches the minimum length, with values
        ' below 1 treated as 1; with a minimum of 3, "ab c" returns nothing, while "abc d" filters
        ' by both tokens.
        If tokens.All(Function(tk) tk.Length < Math.Max(1, minCaracteres)) Then
            Return Array.Empty(Of String)()
        End If

        Dim coincidencias = catalogo.ToArray()

        For Each token In tokens
            ' Both the item and the token go through Empleado.RemoveDiacritics before the
            ' substring test.
            coincidencias = coincidencias.
                Where(Function(s) Empleado.RemoveDiacritics(s.ToLowerInvariant()).Contains(Empleado.RemoveDiacritics(token))).
                ToArray()
        Next

        Return coincidencias
    End Function

    Public Shared Function BuscarTextoPorId(catalogo As IList(Of String),
                                            funciones As Funciones,
                                            id As Integer) As String
        If catalogo Is Nothing OrElse funciones Is Nothing OrElse id <= 0 Then
            Return ""
        End If

        ' Linear scan that returns the first item whose parsed id equals id. It returns "" when
        ' nothing matches or the input is invalid.
        For Each s In catalogo
            Dim parsedId As Integer
            If Integer.TryParse(funciones.id_dato(s), NumberStyles.Integer, CultureInfo.InvariantCulture, parsedId) AndAlso parsedId = id Then
                Return s
            End If
        Next

        Return ""
    End Function
End Class
