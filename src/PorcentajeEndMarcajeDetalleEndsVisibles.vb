''' <summary>
''' Stores, in application settings, the set of END codes whose detail block is hidden, as one
''' pipe-separated string, and answers visibility checks against it. Any code not in the set counts
''' as visible. ConstruirOcultosDesdeVisibles derives the set from a visible selection,
''' GuardarEndsOcultos writes it and CargarEndsOcultos reads it back, all ignoring case.
''' </summary>
Public NotInheritable Class PorcentajeEndMarcajeDetalleEndsVisibles
    Private Const Separador As Char = "|"c

    ''' <summary>END de bloque de detalle ocultos (persistido; lista negra). Vacía la primera vez.</summary>
    Public Shared Function CargarEndsOcultos() As HashSet(Of String)
        Dim s As String = If(My.Settings.MarcajeEndDetalleEndsOcultos, "").Trim()
        Dim h As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If s.Length = 0 Then Return h
        ' Pieces are trimmed and empty pieces dropped, so "A||b " loads as {A, b}.
        For Each p In s.Split(Separador)
            Dim c = p.Trim()
            If c.Length > 0 Then h.Add(c)
        Next
        Return h
    End Function

    Public Shared Sub GuardarEndsOcultos(ocultos As IEnumerable(Of String))
        Dim src = If(ocultos, Enumerable.Empty(Of String)())
        ' Trims, drops blanks, removes case-insensitive duplicates keeping the first, and sorts,
        ' so {" b", "A", "a"} is stored as "A|b".
        Dim limpios = src.Select(Function(s) If(s, "").Trim()).Where(Function(s) s.Length > 0).Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(Function(s) s, StringComparer.OrdinalIgnoreCase).ToList()
        My.Settings.MarcajeEndDetalleEndsOcultos = String.Join("|", limpios)
        My.Settings.Save()
    End Sub

    Public Shared Function BloqueEndEsVisible(codEnd As String, ocultos As ICollection(Of String)) As Boolean
        ' A blank code, or a null or empty set, always counts as visible.
        If String.IsNullOrWhiteSpace(codEnd) Then Return True
        If ocultos Is Nothing OrElse ocultos.Count = 0 Then Return True
        For Each h In ocultos
            ' Only the code is trimmed here. Sets from CargarEndsOcultos are already trimmed.
            If String.Equals(h, codEnd.Trim(), StringComparison.OrdinalIgnoreCase) Then Return False
        Next
        Return True
    End Function

    ''' <summary>A partir de los END y el conjunto visible, devuelve el conjunto a esconder (lista negra).</summary>
    Public Shared Function ConstruirOcultosDesdeVisibles(codEnds As IList(Of String), visibles As ICollection(Of String)) As HashSet(Of String)
        Dim vSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If visibles IsNot Nothing Then
            For Each v In visibles
                If Not String.IsNullOrWhiteSpace(v) Then vSet.Add(v.Trim())
            Next
        End If
        Dim ocultos As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If codEnds Is Nothing Then Return ocultos
        For Each c In codEnds
            ' Every non-blank code missing from the visible set becomes hidden; e.g. codes E1, E2
            ' and E3 with visibles {"e2 "} give {E1, E3}.
            If Not String.IsNullOrWhiteSpace(c) AndAlso Not vSet.Contains(c.Trim()) Then ocultos.Add(c.Trim())
        Next
        Return ocultos
    End Function
End Class
