' Keeps named DataSet copies in a dictionary the caller passes to every method; the class itself
' holds no state.
Imports System.Data

Public Class GestorEjecuciones

    Public Sub Agregar(ByVal dic As Dictionary(Of String, DataSet), ByVal nombre As String, ByVal ds As DataSet)
        If dic.ContainsKey(nombre) Then
            ' Saves a copy of schema and data, so later edits to the caller's DataSet leave the
            ' stored entry unchanged.
            dic(nombre) = ds.Copy()
        Else
            dic.Add(nombre, ds.Copy())
        End If
    End Sub

    Public Function Obtener(ByVal dic As Dictionary(Of String, DataSet), ByVal nombre As String) As DataSet
        If dic.ContainsKey(nombre) Then
            ' Hands back the stored instance itself, so edits by the caller change the saved
            ' entry.
            Return dic(nombre)
        Else
            Return Nothing
        End If
    End Function

    Public Sub Eliminar(ByVal dic As Dictionary(Of String, DataSet), ByVal nombre As String)
        If dic.ContainsKey(nombre) Then dic.Remove(nombre)
    End Sub

    Public Sub EliminarVarias(ByVal dic As Dictionary(Of String, DataSet), ByVal nombres As List(Of String))
        For Each nombre As String In nombres
            If dic.ContainsKey(nombre) Then dic.Remove(nombre)
        Next
    End Sub

    Public Sub Limpiar(ByVal dic As Dictionary(Of String, DataSet))
        dic.Clear()
    End Sub

    Public Function Listar(ByVal dic As Dictionary(Of String, DataSet)) As List(Of String)
        ' Returns a new list, unaffected by later changes to the dictionary.
        Return dic.Keys.ToList()
    End Function

End Class
