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

''' <summary>
''' Deja los catálogos globales como estaban al empezar la pasada: al acabar cada prueba, la tabla de la lista
''' cuya suma (CHECKSUM TABLE) ha cambiado —filas que la prueba o el programa añadió, cambió o borró— se vuelve
''' a llenar con la copia que se tomó antes de la primera prueba.
''' </summary>
<AttributeUsage(AttributeTargets.Assembly)>
Friend NotInheritable Class RestaurarCatalogosAttribute
    Inherits Sdk.BeforeAfterTestAttribute

    ' Tablas globales (sus filas no son de ningún asunto, ni por sí ni por su fila padre) que escriben las pruebas o el programa en ellas.
    Private Shared ReadOnly Tablas As String() = {
        "gstpr_wm_end", "gstpr_iso_diametros", "gstpr_iso_material", "gstpr_iso_tipo_union", "gstpr_iso_rating", "gstpr_iso_schedule",
        "gstpr_wm_ubicacion", "gstpr_wm_uniones_especificacion", "gstpr_calidad_wps", "gstpr_calidad_wps_capacidad_plantilla",
        "gstpr_calidad_laboratorios", "gstpr_calidad_material_base", "gstpr_wm_end_ventanas", "gstpr_wm_sectores_rx",
        "gstpr_wm_bridas_datos_par_apriete", "gstpr_wm_bridas_dinamometricas", "gstpr_wm_bridas_tipos_juntas", "gstpr_wm_circuitos_tipo_pruebas",
        "gstpr_prod_categorias_clientes", "gstpr_prod_list_material_cliente", "gstpr_prod_list_tipos_piezas", "gstpr_prod_supervisores",
        "DodoM_norravex_tipo_equipo", "DodoM_norravex_fases", "DodoM_norravex_unidad", "DodoM_norravex_equipos", "DodoM_tipificado_tareas_tipo",
        "DodoM_motivos_genericos_nueva_union", "DodoM_ImportarExcel_tiposFicheros", "DodoM_ImportarExcel_ficheros_campos", "DodoM_ImportarExcel_pestanas",
        "DodoM_laboratorio_inspector", "DodoM_combinaciones_wps_hash", "DodoM_HomologacionSoldadores", "DodoM_HomologacionSoldadores_capacidad",
        "clientes", "empresas", "centros_trabajo", "centros_cotizacion", "contratos_centros_trabajo", "fr_puestos", "horas_convenio",
        "excel_empleados_categoria_superior", "historico_contratos", "cptcn_listados", "empleados", "emails_zimbra", "permission_user", "role_user",
        "auth_externos_autorizados", "rutas", "gestorDocumental_gestion_upload", "DodoM_informes_config_usuario", "DodoM_lornerel_credenciales_usuario",
        "DodoM_log", "gstpr_acceso", "gstpr_iso_linea_copy1", "DodoM_lineaswm_fluidos"}
    ' Abierta toda la pasada: sus tablas TEMPORARY copia_<tabla> guardan las filas de antes (y desaparecen si el proceso muere).
    Private Shared cn As MySqlConnection
    Private Shared inicial As Dictionary(Of String, Object)

    Public Overrides Sub Before(metodo As Reflection.MethodInfo)
        If cn IsNot Nothing Then Return
        cn = New MySqlConnection(CadenaConexion)
        cn.Open()
        ' Sin modo estricto, INSERT … SELECT * recalcula la columna generada de auth_externos_autorizados en lugar de fallar.
        Using cmd As New MySqlCommand("SET SESSION sql_mode=''; " & String.Join(" ", Tablas.Select(Function(t) "CREATE TEMPORARY TABLE copia_" & t & " AS SELECT * FROM " & t & ";")), cn)
            cmd.ExecuteNonQuery()
        End Using
        inicial = Sumas()
    End Sub

    Public Overrides Sub After(metodo As Reflection.MethodInfo)
        Dim cambiadas = Sumas().Where(Function(s) Not Equals(s.Value, inicial(s.Key))).Select(Function(s) s.Key).ToList()
        If cambiadas.Count = 0 Then Return
        ' En una transacción: quien lea la base a la vez no ve la tabla vacía.
        Using tx = cn.BeginTransaction(), cmd As New MySqlCommand(String.Join(" ", cambiadas.Select(Function(t) "DELETE FROM " & t & "; INSERT INTO " & t & " SELECT * FROM copia_" & t & ";")), cn, tx)
            cmd.ExecuteNonQuery()
            tx.Commit()
        End Using
    End Sub

    Private Shared Function Sumas() As Dictionary(Of String, Object)
        Dim r As New Dictionary(Of String, Object)
        Using cmd As New MySqlCommand("CHECKSUM TABLE " & String.Join(", ", Tablas), cn), lector = cmd.ExecuteReader()
            While lector.Read()
                r(lector.GetString(0).Substring("intranet.".Length)) = lector(1)
            End While
        End Using
        Return r
    End Function
End Class
