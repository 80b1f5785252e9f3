Imports MySqlConnector

''' <summary>
''' Acceso directo a la base intranet local (la que cargan scripts/servicios.sh y src/db/load.sh)
''' para que cada prueba cree sus propias filas y compruebe lo que el programa deja escrito.
''' </summary>
Friend Module Bd
    Friend Const CadenaConexion As String = "Server=127.0.0.1;Port=3306;Database=intranet;User ID=jalnovio;Password=jalnovio;AllowUserVariables=True;Allow Zero Datetime=True"

    Friend Function Ejecutar(sql As String, ParamArray parametros() As Object) As Integer
        Using cn As New MySqlConnection(CadenaConexion)
            cn.Open()
            Using cmd As New MySqlCommand(sql, cn)
                For i = 0 To parametros.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, parametros(i))
                Next
                Return cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

    Friend Function Escalar(sql As String, ParamArray parametros() As Object) As Object
        Using cn As New MySqlConnection(CadenaConexion)
            cn.Open()
            Using cmd As New MySqlCommand(sql, cn)
                For i = 0 To parametros.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, parametros(i))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function
End Module
