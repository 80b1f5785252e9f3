' Adds a CampoTaller property to InfoDimensionUnion, pairs two DataTables in
' AnalisisAgregadoBundle, and splits integer ids into consecutive batches.
Partial Public Module PorcentajeEndLiberacionConsultas

    Partial Public NotInheritable Class InfoDimensionUnion
        Public Property CampoTaller As String
    End Class

    Public NotInheritable Class AnalisisAgregadoBundle
        Public Property FilasUnidadEnd As DataTable
        Public Property UnionesPorArea As DataTable
    End Class

    ''' <summary>
    ''' With 5 ids and tam 2 it yields [1,2], [3,4], [5]; empty ids yields nothing, and a tam of
    ''' zero or less yields one id per batch.
    ''' </summary>
    Private Iterator Function TrocearIds(ids As IList(Of Integer), tam As Integer) As IEnumerable(Of List(Of Integer))
        Dim lote As New List(Of Integer)()
        For Each id As Integer In ids
            lote.Add(id)
            If lote.Count >= tam Then
                Yield lote
                ' This needs a fresh list because the yielded one now belongs to the caller.
                lote = New List(Of Integer)()
            End If
        Next
        If lote.Count > 0 Then
            Yield lote
        End If
    End Function
End Module
