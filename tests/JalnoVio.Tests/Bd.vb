Imports MySqlConnector

''' <summary>
''' Acceso directo a la base intranet local (la que cargan scripts/servicios.sh y src/db/load.sh)
''' para que cada prueba cree sus propias filas y compruebe lo que el programa deja escrito.
''' </summary>
Friend Module Bd
    ' Las mismas claves de App.config con las que Conexion apunta el programa a esta máquina.
    Friend ReadOnly CadenaConexion As String = String.Format("Server={0};Port={1};Database=intranet;User ID={2};Password={3};AllowUserVariables=True;Allow Zero Datetime=True",
        Configuration.ConfigurationManager.AppSettings("DB_HOST"), Configuration.ConfigurationManager.AppSettings("DB_PORT_PRO"),
        Configuration.ConfigurationManager.AppSettings("DB_USER"), Configuration.ConfigurationManager.AppSettings("DB_PASS"))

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

    Friend Function Id(sql As String, ParamArray p() As Object) As Integer
        Return Convert.ToInt32(Escalar(sql, p))
    End Function

    Friend Function Txt(sql As String, ParamArray p() As Object) As String
        Return Convert.ToString(Escalar(sql, p))
    End Function

    ''' <summary>INSERT … RETURNING de la clave autoincremental de la tabla.</summary>
    Friend Function Nuevo(tabla As String, campos As String, ParamArray valores() As Object) As Integer
        Dim marcas = String.Join(",", Enumerable.Range(0, valores.Length).Select(Function(i) "@p" & i))
        Dim clave = Escalar("SELECT column_name FROM information_schema.columns WHERE table_schema='intranet' AND table_name=@p0 AND extra LIKE '%auto_increment%'", tabla)
        Return Id("INSERT INTO " & tabla & " (" & campos & ") VALUES (" & marcas & ") RETURNING " & Convert.ToString(clave), valores)
    End Function
End Module
