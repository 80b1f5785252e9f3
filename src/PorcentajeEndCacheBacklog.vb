' Builds a comma-separated list of distinct positive ids and passes it, with a positive subject
' id, to one stored procedure call. PatchEstado checks its input, builds the list with
' CsvIdsUnion, opens the connection only if it is not already open, and closes it in Finally
' whether or not the call fails.
Imports MySqlConnector
Imports System.Text

''' <summary>Actualización rápida (CSV ids) vía sp_cache_backlog_union_patch_estado.</summary>
Public Module PorcentajeEndCacheBacklog

    Private Const TimeoutPatchSeg As Integer = 60

    Public Sub PatchEstado(idAsunto As Integer, idsUnion As IEnumerable(Of Integer))
        If idAsunto <= 0 OrElse idsUnion Is Nothing Then Return
        Dim csv = CsvIdsUnion(idsUnion)
        ' All ids were non-positive or repeated, so no call is made.
        If csv.Length = 0 Then Return

        Dim origen As New Conexion(Nothing)
        Try
            If Not origen.IsOpen Then origen.AbrirConexion(True)
            Using cmd As New MySqlCommand("CALL sp_cache_backlog_union_patch_estado(@a, @ids)", origen.conexion)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                cmd.Parameters.AddWithValue("@ids", csv)
                cmd.CommandTimeout = TimeoutPatchSeg
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' best-effort
        Finally
            origen.CerrarConexion()
        End Try
    End Sub

    Private Function CsvIdsUnion(idsUnion As IEnumerable(Of Integer)) As String
        Dim sb As New StringBuilder()
        Dim visto As New HashSet(Of Integer)
        For Each id In idsUnion
            ' HashSet.Add returns False for a repeat, so input 3,0,3,5 yields "3,5".
            If id <= 0 OrElse Not visto.Add(id) Then Continue For
            If sb.Length > 0 Then sb.Append(","c)
            ' Invariant culture keeps the digits free of culture-specific formatting.
            sb.Append(id.ToString(Globalization.CultureInfo.InvariantCulture))
        Next
        Return sb.ToString()
    End Function

End Module
