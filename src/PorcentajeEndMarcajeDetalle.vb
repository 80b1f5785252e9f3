Imports System.Globalization

Public NotInheritable Class PorcentajeEndMarcajeDetalle

    ' Fusiona filas nuevas sobre un DataTable existente (clave: id_union).
    ' Si ya existe la unión en el actual, actualiza sus columnas con las nuevas; si no, la añade.
    Public Shared Sub FusionarPorUnion(dtActual As DataTable, dtNuevo As DataTable)
        If dtActual Is Nothing OrElse dtNuevo Is Nothing Then Return
        If Not dtActual.Columns.Contains("id_union") OrElse Not dtNuevo.Columns.Contains("id_union") Then Return
        Dim mapaActual As New Dictionary(Of Integer, DataRow)
        For Each drAct As DataRow In dtActual.Rows
            ' Reading a deleted row's fields throws, so deleted rows are left out of the map.
            If drAct.RowState = DataRowState.Deleted Then Continue For
            If drAct.IsNull("id_union") Then Continue For
            Dim idU As Integer = Convert.ToInt32(drAct("id_union"), CultureInfo.InvariantCulture)
            ' If the current table repeats an id_union, the last row wins and only that one gets
            ' updated.
            If idU > 0 Then mapaActual(idU) = drAct
        Next
        For Each drN As DataRow In dtNuevo.Rows
            If drN.IsNull("id_union") Then Continue For
            Dim idUNuevo As Integer = Convert.ToInt32(drN("id_union"), CultureInfo.InvariantCulture)
            If idUNuevo <= 0 Then Continue For
            Dim drExistente As DataRow = Nothing
            If mapaActual.TryGetValue(idUNuevo, drExistente) Then
                ' Actualiza columnas de la fila existente con las de la nueva
                For Each colN As DataColumn In dtActual.Columns
                    ' Only columns present in both tables are copied; columns only in the current
                    ' table keep their value, or the default on added rows.
                    If dtNuevo.Columns.Contains(colN.ColumnName) Then
                        drExistente(colN.ColumnName) = drN(colN.ColumnName)
                    End If
                Next
            Else
                Dim drAdd As DataRow = dtActual.NewRow
                For Each colN As DataColumn In dtActual.Columns
                    If dtNuevo.Columns.Contains(colN.ColumnName) Then
                        drAdd(colN.ColumnName) = drN(colN.ColumnName)
                    End If
                Next
                ' Added rows are not put in the map, so a repeated id_union in the new table adds
                ' one row per repeat.
                dtActual.Rows.Add(drAdd)
            End If
        Next
    End Sub

End Class
