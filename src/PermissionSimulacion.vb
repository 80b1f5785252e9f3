Option Strict On

''' <summary>
''' Módulo compartido para "simular" permisos/roles de un empleado:
''' carga los permisos generales y de rol de un empleado distinto del
''' logueado. Opera sobre la BD, no sobre la UI.
''' </summary>
Public Module PermissionSimulacion

    ''' <summary>
    ''' Devuelve el listado de slugs de permisos explícitos del empleado
    ''' (a través de permission_user) más los heredados de sus roles
    ''' (permission_role). Uso: permisos generales del sistema.
    ''' </summary>
    Public Function CargarPermisosEmpleado(userId As Integer) As ArrayList
        Dim resultado As New ArrayList()
        ' Ids of zero or less skip the database, so the caller gets the same empty list as for
        ' an employee with no permissions.
        If userId <= 0 Then Return resultado

        ' UNION merges direct and role-derived permission ids without duplicates. For example,
        ' permission 5 granted directly and also through a role appears once. The LEFT JOIN
        ' with "slug IS NOT NULL" drops ids that have no permissions row. Because the id is an
        ' Integer in invariant format, only digits and a minus sign enter the SQL.
        Dim sql As String = "SELECT p.slug FROM (" &
            "  SELECT p.permission_id FROM permission_user AS p WHERE p.user_id = " & userId.ToString(Globalization.CultureInfo.InvariantCulture) &
            "  UNION " &
            "  SELECT pr.permission_id FROM permission_role AS pr " &
            "  WHERE pr.role_id IN (SELECT role_id FROM role_user WHERE user_id = " & userId.ToString(Globalization.CultureInfo.InvariantCulture) & ")" &
            ") AS s LEFT JOIN permissions AS p ON p.id = s.permission_id " &
            "WHERE p.slug IS NOT NULL GROUP BY s.permission_id, p.slug ORDER BY p.slug"

        RellenarSlugs(sql, resultado)
        Return resultado
    End Function

    ''' <summary>
    ''' Devuelve los slugs de permiso asignados específicamente a un rol.
    ''' </summary>
    Public Function CargarPermisosRol(roleId As Integer) As ArrayList
        Dim resultado As New ArrayList()
        If roleId <= 0 Then Return resultado

        ' GROUP BY collapses repeated assignments of the same permission to this role.
        Dim sql As String = "SELECT p.slug FROM permission_role pr " &
                            "INNER JOIN permissions p ON p.id = pr.permission_id " &
                            "WHERE pr.role_id = " & roleId.ToString(Globalization.CultureInfo.InvariantCulture) &
                            " AND p.slug IS NOT NULL GROUP BY p.id, p.slug ORDER BY p.slug"

        RellenarSlugs(sql, resultado)
        Return resultado
    End Function

    ''' <summary>True si el empleado tiene asignado (role_user → roles)
    ''' el rol con slug 'admin'.</summary>
    Public Function EmpleadoEsAdministrador(codEmpleado As Integer) As Boolean
        If codEmpleado <= 0 Then Return False
        Dim bd As New Funciones(CStr(0), codEmpleado.ToString(Globalization.CultureInfo.InvariantCulture), "0")
        Dim sql As String = "SELECT COUNT(*) AS n FROM role_user ru " &
                            "INNER JOIN roles r ON r.id = ru.role_id " &
                            "WHERE ru.user_id = " & codEmpleado.ToString(Globalization.CultureInfo.InvariantCulture) &
                            " AND r.slug = 'admin'"
        Dim n As Integer
        ' Any result that doesn't parse as an integer counts as not admin. A count of 1 or
        ' more means admin.
        Return Integer.TryParse(bd.Consulta_string(sql, "n"), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, n) AndAlso n > 0
    End Function

    ''' <summary>Devuelve un DataTable con columnas id, slug, name, texto
    ''' de los roles que se ofrecen en el diálogo de simular.
    ''' texto = "Nombre (slug)" para el combo.</summary>
    Public Function ListarRolesParaSimulacion() As DataTable
        Dim dt As New DataTable()
        Dim bdM As New Conexion()
        Try
            If Not bdM.IsOpen() Then bdM.AbrirConexion(True)
            ' The offered roles are the fixed slugs plus every slug starting with 'dodo'. A
            ' role that matches both conditions still comes back as one row.
            Dim dr As MySqlConnector.MySqlDataReader = bdM.Consulta(
                "SELECT id, slug, name FROM roles " &
                "WHERE slug IN ('admin','Admin_Dodo','dodo_usuario','dodo_calidad_elevado','calidad_jefe'," &
                "'dodo_tecnico','dodo_produccion_elevado','jefe_produccion') " &
                "OR slug LIKE 'dodo%' " &
                "ORDER BY name, slug")
            dt.Columns.Add("id", GetType(Integer))
            dt.Columns.Add("slug", GetType(String))
            dt.Columns.Add("name", GetType(String))
            dt.Columns.Add("texto", GetType(String))
            While dr.Read()
                ' Convert.ToString turns a NULL column into an empty string, so a role with no
                ' name gets texto " (slug)".
                Dim idr As Integer = Convert.ToInt32(dr("id"), Globalization.CultureInfo.InvariantCulture)
                Dim sl As String = Convert.ToString(dr("slug"), Globalization.CultureInfo.InvariantCulture)
                Dim nm As String = Convert.ToString(dr("name"), Globalization.CultureInfo.InvariantCulture)
                ' Name "Jefe producción" with slug "jefe_produccion" gives "Jefe producción
                ' (jefe_produccion)".
                dt.Rows.Add(idr, sl, nm, nm & " (" & sl & ")")
            End While
            dr.Close()
        Finally
            ' Runs even when the query or a conversion throws, so the connection is always
            ' released.
            bdM.CerrarConexion()
        End Try
        Return dt
    End Function

    ''' <summary>Nombre completo del empleado. Vacío si no se resuelve.</summary>
    Public Function NombreEmpleado(codEmpleado As Integer) As String
        If codEmpleado <= 0 Then Return ""
        Dim bd As New Funciones(CStr(0), codEmpleado.ToString(Globalization.CultureInfo.InvariantCulture), "0")
        ' Concatenating with "" turns a Nothing result into an empty string before Trim, so an
        ' unknown employee returns "" instead of throwing.
        Return (bd.Consulta_string("SELECT nombre_completo FROM empleados WHERE cod_empleado = " & codEmpleado.ToString(Globalization.CultureInfo.InvariantCulture), "nombre_completo") & "").Trim()
    End Function

#Region " Interno "
    ''' <summary>Rellena la colección con los slugs no vacíos devueltos
    ''' por el SELECT. Compartido por las dos cargas públicas.</summary>
    Private Sub RellenarSlugs(sql As String, lista As ArrayList)
        Dim bdM As New Conexion()
        Try
            ' Opens a connection only if the Conexion isn't already open.
            If Not bdM.IsOpen() Then bdM.AbrirConexion(True)
            Dim dr As MySqlConnector.MySqlDataReader = bdM.Consulta(sql)
            While dr.Read()
                Dim s As String = Convert.ToString(dr("slug"), Globalization.CultureInfo.InvariantCulture)
                ' Blank slugs and repeats are skipped. Slugs are added in first-seen order,
                ' which keeps the SQL ORDER BY.
                If Not String.IsNullOrWhiteSpace(s) AndAlso Not lista.Contains(s) Then
                    lista.Add(s)
                End If
            End While
            dr.Close()
        Finally
            bdM.CerrarConexion()
        End Try
    End Sub
#End Region

End Module
