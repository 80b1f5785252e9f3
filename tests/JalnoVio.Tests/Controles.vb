''' <summary>Búsqueda de controles dentro de un formulario, común a las clases de pruebas.</summary>
Friend Module Controles
    ''' <summary>Primer control del tipo con ese nombre, a cualquier profundidad.</summary>
    Friend Function Buscar(Of T As Control)(raiz As Control, nombre As String) As T
        For Each c As Control In raiz.Controls
            If TypeOf c Is T AndAlso c.Name = nombre Then Return DirectCast(c, T)
            Dim h = Buscar(Of T)(c, nombre)
            If h IsNot Nothing Then Return h
        Next
        Return Nothing
    End Function

    ''' <summary>Todos los controles del tipo, a cualquier profundidad.</summary>
    Friend Function Todos(Of T As Control)(raiz As Control) As List(Of T)
        Dim l As New List(Of T)
        For Each c As Control In raiz.Controls
            If TypeOf c Is T Then l.Add(DirectCast(c, T))
            l.AddRange(Todos(Of T)(c))
        Next
        Return l
    End Function
End Module
