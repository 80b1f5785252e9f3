''' <summary>Consultas de base de datos de uso compartido.</summary>
Public Module BD
    ''' <summary>
    ''' Ejecuta la consulta con una conexión propia del asunto/usuario y devuelve la tabla. Pensada
    ''' para hilos de fondo: no muestra mensajes; un error devuelve Nothing.
    ''' </summary>
    Public Function Consulta_DOTNET(sql As String, asunto As Object, authId As Object, idCliente As Object) As DataTable
        Dim f As New Funciones(asunto, authId, idCliente)
        Return f.Consulta_datatable_sin_aviso(sql)
    End Function
End Module
