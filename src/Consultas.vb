Public Class Consultas

    Public _auth_id As String, _permisos As ArrayList, _asunto As Integer, _id_cliente As Integer

    ''' <summary>
    ''' The arguments are Strings but the fields they fill are Integers, so each assignment converts
    ''' implicitly. A non-numeric asunto or id_cliente throws InvalidCastException here, before any
    ''' query is built.
    ''' </summary>
    Sub New(asunto As String, auth_id As String, id_cliente As String)
        _asunto = asunto
        _auth_id = auth_id
        _id_cliente = id_cliente
    End Sub

    ''' <summary>
    ''' Makes a value fit inside a single-quoted MySQL literal: each backslash becomes two
    ''' backslashes and each quote becomes two quotes. For example, O'B\x becomes O''B\\x. Every
    ''' date or text parameter that the builders splice between quotes goes through this method.
    ''' </summary>
    Private Function EscaparSql(valor As String) As String
        Return Replace(Replace(valor, "\", "\\"), "'", "''")
    End Function

    ''' <summary>
    ''' Returns a one-column query (delegacion) for a single employee. The id is taken from the
    ''' first non-null source in this order: the employee's jr category delegation, then the
    ''' delegation whose name equals the employee's domicile delegation, then the open g management
    ''' delegation, and last the delegation of the cuenta de cotización on the latest contract. For
    ''' example, with no jr row and a domicile name that matches delegation 3, the query yields 3.
    ''' </summary>
    Public Overloads Function delegacion_empleado(cod_empleado As Integer) As String
        ' The cc CTE keeps, for each employee, the contract whose f_alta equals that employee's
        ' maximum f_alta. The hc CTE keeps contracts at company code 100 whose f_baja falls within
        ' the last 365*3 = 1095 days, or that have no f_baja.
        Return "WITH d as (SELECT d.id_delegacion, d.delegacion FROM delegaciones as d), 
		cc as (SELECT hc.cod_empleado, ccc.id_delegacion FROM historico_contratos as hc LEFT JOIN centros_cotizacion as cc on cc.id_centro_cotizacion=hc.id_centro_cotizacion 
					LEFT JOIN cuentas_cotizacion as ccc on ccc.id_cuenta_cotizacion=cc.id_cuenta_cotizacion WHERE hc.f_alta = (SELECT MAX(hc2.f_alta) As fecha FROM historico_contratos AS hc2 
					WHERE hc2.cod_empleado = hc.cod_empleado)),
		hc as (SELECT hc.* FROM historico_contratos as hc INNER JOIN centros_cotizacion as cc on cc.id_centro_cotizacion=hc.id_centro_cotizacion and cc.cod_empresa = 100 
					WHERE ((hc.f_baja > ADDDATE(NOW(),-365*3) or hc.f_baja IS NULL)))
SELECT 
IFNULL(d_jr.id_delegacion, IFNULL(d_dom.id_delegacion, IFNULL(d_g.id_delegacion, d_cc.id_delegacion))) as delegacion
FROM  empleados as e 
LEFT JOIN cptcn_categorias_jr AS jr on jr.cod_empleado=e.cod_empleado AND jr.f_eliminar IS NULL 
LEFT JOIN empleados_dlg_gestion AS g ON g.id_empleado=e.cod_empleado AND g.f_fin IS NULL 
LEFT JOIN cc ON cc.cod_empleado=e.cod_empleado 
LEFT JOIN d as d_jr on d_jr.id_delegacion=jr.id_delegacion 
LEFT JOIN d as d_dom on d_dom.delegacion=e.delegacion_domicilio 
LEFT JOIN d as d_g on d_g.id_delegacion=g.id_delegacion 
LEFT JOIN d as d_cc on d_cc.id_delegacion=cc.id_delegacion 
LEFT JOIN fr_hist_puestos_empleado as fr on fr.id_empleado=e.cod_empleado AND fr.f_fin IS NULL
LEFT JOIN hc on hc.cod_empleado = e.cod_empleado and hc.f_alta = (select max(h.f_alta) FROM historico_contratos as h where h.cod_empleado=e.cod_empleado)
LEFT JOIN excel_puestos_solvirel as pm_jr ON pm_jr.id_puesto=jr.id_puesto
LEFT JOIN excel_puestos_solvirel as pm_fr ON pm_fr.id_puesto=fr.id_puesto
WHERE e.cod_empleado = " & cod_empleado
    End Function

    ''' <summary>
    ''' Obtiene la lista de delegaciones para la que tiene permiso un empleado concreto
    ''' </summary>
    ''' <param name="cod_empleado">Empleado a consultar</param>
    ''' <returns>Sql que me da la lista de delegaciones que el responsable tiene permiso</returns>
    Public Function delegacion_empleado_permisos(cod_empleado As Integer) As String
        Dim fn As New JalnoVio.Funciones(_asunto, _auth_id, _id_cliente)
        ' Unlike the other builders, this method runs its query itself and returns a
        ' comma-separated id list that the visibility checks place inside an IN (...).
        Dim sql As String = "SELECT id_delegacion FROM relacion_empleado_delegacion WHERE cod_empleado = " & cod_empleado
        Dim arl As New Generic.List(Of String)
        ' Opens a connection of its own and opens it only when it is not already open; the
        ' connection is closed again before the method returns.
        Dim Conex As New Conexion(Nothing)
        If Not Conex.IsOpen Then
            Conex.AbrirConexion(True)
        End If
        Dim mdr2 As MySqlConnector.MySqlDataReader = Conex.Consulta(sql)
        While mdr2.Read
            Dim id_dlg As String = ""
            ' CStr on a NULL id_delegacion (DBNull) throws InvalidCastException, so the loop
            ' assumes that every row has an id.
            id_dlg = CStr(mdr2("id_delegacion"))
            ' Duplicate ids are dropped and first-seen order is kept. Rows 4, 7, 4 give the list
            ' 4, 7.
            If Not arl.Contains(id_dlg) Then
                arl.Add(id_dlg)
            End If
        End While
        mdr2.Close()
        Conex.CerrarConexion()
        ' The rows above yield "4,7". With no rows the result is an empty string, which
        ' SqlAsuntosVisiblesEmpleado and EmpleadoPuedeVerAsunto treat as having no delegations.
        Return String.Join(",", arl)
    End Function

    ''' <summary>Comprueba si un empleado dispone de registros en permission_asunto (marca que determina el acceso a los asuntos).</summary>
    Public Function EmpleadoTieneListaPermissionAsunto(cod_empleado As Integer) As Boolean
        ' A code of zero or less answers False without touching the database.
        If cod_empleado <= 0 Then Return False
        Dim fn As New JalnoVio.Funciones(_asunto, _auth_id, _id_cliente)
        Dim n As Integer
        ' The COUNT comes back as text from Consulta_string and is parsed with the invariant
        ' culture. A result of "3" gives True and "0" gives False. An empty or non-numeric result
        ' makes TryParse fail, and AndAlso then returns False without evaluating n > 0.
        Return Integer.TryParse(fn.Consulta_string("SELECT COUNT(*) AS n FROM permission_asunto WHERE cod_empleado = " & cod_empleado.ToString(Globalization.CultureInfo.InvariantCulture), "n"), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, n) AndAlso n > 0
    End Function

    ''' <summary>Construye el SQL con los asuntos que el empleado puede ver según permission_asunto o delegaciones.</summary>
    Public Function SqlAsuntosVisiblesEmpleado(cod_empleado As Integer) As String
        ' Visibility is decided in two tiers. When the employee has any permission_asunto rows,
        ' only those asuntos are returned (ordered by asunto) and delegations are ignored.
        ' Otherwise the asuntos whose id_delegacion_libro_asuntos is in the employee's delegation
        ' list are returned.
        Dim idsEmp As String = cod_empleado.ToString(Globalization.CultureInfo.InvariantCulture)
        If EmpleadoTieneListaPermissionAsunto(cod_empleado) Then
            Return "SELECT a.id_asunto AS id, a.asunto AS cod FROM permission_asunto pa INNER JOIN asuntos a ON a.id_asunto = pa.id_asunto WHERE pa.cod_empleado = " & idsEmp & " ORDER BY a.asunto;"
        End If
        Dim delegaciones As String = delegacion_empleado_permisos(cod_empleado)
        If String.IsNullOrWhiteSpace(delegaciones) Then
            ' WHERE 1=0 returns the same id and cod columns with no rows, so a caller that binds
            ' to those columns still works when the employee has no delegations.
            Return "SELECT id_asunto AS id, asunto AS cod FROM asuntos WHERE 1=0;"
        End If
        ' The delegation list is spliced in directly; "4,7" becomes IN (4,7). This branch adds no
        ' ORDER BY, unlike the permission_asunto branch.
        Return "SELECT id_asunto AS id, asunto AS cod FROM asuntos WHERE id_delegacion_libro_asuntos IN (" & delegaciones & ");"
    End Function

    ''' <summary>Indica si el empleado puede ver un asunto concreto (permission_asunto o delegación del asunto).</summary>
    Public Function EmpleadoPuedeVerAsunto(cod_empleado As Integer, id_asunto As Integer) As Boolean
        ' Either id at zero or below yields False before any query runs.
        If cod_empleado <= 0 OrElse id_asunto <= 0 Then Return False
        Dim fn As New JalnoVio.Funciones(_asunto, _auth_id, _id_cliente)
        Dim idsEmp As String = cod_empleado.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim idsAsunto As String = id_asunto.ToString(Globalization.CultureInfo.InvariantCulture)
        ' Uses the same precedence as SqlAsuntosVisiblesEmpleado. Once an employee has any
        ' permission_asunto row, only an exact (employee, asunto) row grants access. An asunto
        ' that belongs to one of their delegations but is missing from permission_asunto then
        ' yields False.
        If EmpleadoTieneListaPermissionAsunto(cod_empleado) Then
            Dim nd As Integer
            Return Integer.TryParse(fn.Consulta_string("SELECT COUNT(*) AS n FROM permission_asunto WHERE cod_empleado = " & idsEmp & " AND id_asunto = " & idsAsunto, "n"), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, nd) AndAlso nd > 0
        End If
        Dim delegaciones As String = delegacion_empleado_permisos(cod_empleado)
        ' An employee with neither permission rows nor delegations can see nothing.
        If String.IsNullOrWhiteSpace(delegaciones) Then Return False
        Dim m As Integer
        ' A count above zero means the asunto's delegation is in the employee's list; a parse
        ' failure counts as no access.
        Return Integer.TryParse(fn.Consulta_string("SELECT COUNT(*) AS n FROM asuntos WHERE id_asunto = " & idsAsunto & " AND id_delegacion_libro_asuntos IN (" & delegaciones & ")", "n"), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, m) AndAlso m > 0
    End Function

    ''' <summary>
    ''' Returns a multi-statement script: two SET statements followed by a SELECT. The caller must
    ''' run it on a connection that accepts several statements. The SELECT yields at most one row
    ''' per employee, built from the contract that is active on the given date.
    ''' </summary>
    Public Function datos_empleado(cod_empleado As Integer, fecha As String) As String
        ' A contract is active when f_alta <= @fecha and either @fecha <= f_baja or f_baja is
        ' NULL. dia_sem converts DAYOFWEEK (1 = Sunday ... 7 = Saturday) to a Monday = 1 scale:
        ' Sunday 1 becomes 7 and Wednesday 4 becomes 3. A matching festivos_convenio row forces 7.
        ' hora_max is 0 when dia_sem > 5, is 6 for centre id 9 when dia_sem = 5, and is otherwise
        ' the convenio value valid on @fecha, where an open f_ini or f_fin bound is replaced by
        ' NOW().
        Dim sql As String = "Set @fecha:='" & EscaparSql(fecha) & "'; SET @empleado:=" & cod_empleado & ";
SELECT c.cod_empleado, c.id_centro_cotizacion, c.centro_cotizacion, c.d_i, c.id_historico_contrato, c.dia_sem, IF( c.dia_sem>5, 0, IF(c.id_centro_cotizacion IN ( 9 ) AND c.dia_sem = 5, 6, c.hora_max )) as hora_max 
FROM (SELECT e.cod_empleado, cc.id_centro_cotizacion, IF(cc.centro_cotizacion IS NOT NULL, CONCAT(cc.centro_cotizacion, ' (', emp.empresa, ')'),NULL) AS centro_cotizacion, IF(hc.d_i <> 'I','D',hc.d_i) AS d_i, 
hc.id_historico_contrato, cct.id_centro_trabajo, If(hc.f_baja IS NULL, if(hc.f_alta > NOW(), 'Prevision de entrada', if(hc.f_alta < NOW(),'Alta', 'Sin Histórico')),if(hc.f_baja < NOW(),'En Cartera', 'Alta (con Baja planificada)')) as estado_empleado, hc.f_alta, hc.f_baja, 
cv.hora_max, IF(ISNULL(fc.fecha),IF(DAYOFWEEK(@fecha)=1, 7, DAYOFWEEK(@fecha)-1),7) as dia_sem FROM empleados AS e INNER JOIN historico_contratos AS hc ON hc.cod_empleado=e.cod_empleado AND (@fecha >= hc.f_alta AND (@fecha <= hc.f_baja OR hc.f_baja IS NULL))  
LEFT JOIN centros_cotizacion AS cc ON cc.id_centro_cotizacion = hc.id_centro_cotizacion LEFT JOIN empresas AS emp ON emp.cod_empresa = cc.cod_empresa LEFT JOIN contratos_centros_trabajo as cct on cct.id_historico_contrato=hc.id_historico_contrato 
LEFT JOIN horas_convenio as cv on cv.id_centro_trabajo=cct.id_centro_trabajo and cv.id_tipo_dia=1 AND cv.tipo_agrupacion='Convencionales' AND @fecha BETWEEN IFNULL(cv.f_ini, Now()) AND IFNULL(cv.f_fin, Now()) LEFT JOIN festivos_convenio as fc on fc.fecha=@fecha AND (fc.id_centro_trabajo=cct.id_centro_trabajo or ISNULL(fc.id_centro_trabajo)) 
WHERE e.cod_empleado = @empleado GROUP BY e.cod_empleado ORDER BY e.cod_empleado ASC) as c"
        Return sql
    End Function

    ''' <summary>
    ''' Sums hr and hcl for one employee on one date and splits them into the N and E groups by
    ''' id_tipo_hora. Hour types in neither list are counted in neither group.
    ''' </summary>
    Public Function horas_empleado(cod_empleado As Integer, fecha As String) As String
        ' p.fecha in the WHERE clause drops lines with no live parte, so the LEFT JOIN acts as an
        ' inner join here. With no GROUP BY the query returns one row, whose sums are NULL when
        ' nothing matches.
        Dim sql As String = "SELECT 
sum(IF(h.id_tipo_hora IN (1,6,7,8,9,10,11,12,13,14,15,18,19), h.hr, 0)) AS hr_N,
sum(IF(h.id_tipo_hora IN (1,6,7,8,9,10,11,12,13,14,15,18,19), h.hcl, 0)) AS hcl_N,
sum(IF(h.id_tipo_hora IN (2,3,4,5,16,17), h.hr, 0)) AS hr_E,
sum(IF(h.id_tipo_hora IN (2,3,4,5,16,17), h.hcl, 0)) AS hcl_E
FROM DodoM_partes_horas_datos as h
LEFT JOIN DodoM_partes_horas as p on p.id_parte=h.id_parte and p.f_eliminar IS NULL
WHERE p.fecha= '" & EscaparSql(fecha) & "' AND h.cod_empleado= " & cod_empleado & " AND h.f_eliminar IS NULL"
        Return sql
    End Function

    Public Function datosyhoras_empleado(cod_empleado As Integer, fecha As String) As String
        ' The derived h subquery has no GROUP BY, so it yields a single row. The LEFT JOIN
        ' together with IFNULL turns "no hour lines" into 0 for all four totals.
        Dim sql As String = "Set @fecha:='" & EscaparSql(fecha) & "'; SET @empleado:=" & cod_empleado & ";
SELECT c.cod_empleado, c.id_centro_cotizacion, c.centro_cotizacion, c.d_i, c.id_historico_contrato, c.dia_sem, IF( c.dia_sem>5, 0, IF(c.id_centro_cotizacion IN ( 9 ) AND c.dia_sem = 5, 6, c.hora_max )) as hora_max,
IFNULL(h.hr_N, 0) as hr_N,
IFNULL(h.hcl_N, 0) as hcl_N,
IFNULL(h.hr_E, 0) as hr_E,
IFNULL(h.hcl_E, 0) as hcl_E
FROM (SELECT e.cod_empleado, cc.id_centro_cotizacion, IF(cc.centro_cotizacion IS NOT NULL, CONCAT(cc.centro_cotizacion, ' (', emp.empresa, ')'),NULL) AS centro_cotizacion, IF(hc.d_i <> 'I','D',hc.d_i) AS d_i, 
hc.id_historico_contrato, cct.id_centro_trabajo, If(hc.f_baja IS NULL, if(hc.f_alta > NOW(), 'Prevision de entrada', if(hc.f_alta < NOW(),'Alta', 'Sin Histórico')),if(hc.f_baja < NOW(),'En Cartera', 'Alta (con Baja planificada)')) as estado_empleado, hc.f_alta, hc.f_baja, 
cv.hora_max, IF(ISNULL(fc.fecha),IF(DAYOFWEEK(@fecha)=1, 7, DAYOFWEEK(@fecha)-1),7) as dia_sem FROM empleados AS e INNER JOIN historico_contratos AS hc ON hc.cod_empleado=e.cod_empleado AND (@fecha >= hc.f_alta AND (@fecha <= hc.f_baja OR hc.f_baja IS NULL))  
LEFT JOIN centros_cotizacion AS cc ON cc.id_centro_cotizacion = hc.id_centro_cotizacion LEFT JOIN empresas AS emp ON emp.cod_empresa = cc.cod_empresa LEFT JOIN contratos_centros_trabajo as cct on cct.id_historico_contrato=hc.id_historico_contrato 
LEFT JOIN horas_convenio as cv on cv.id_centro_trabajo=cct.id_centro_trabajo and cv.id_tipo_dia=1 AND cv.tipo_agrupacion='Convencionales' AND @fecha BETWEEN IFNULL(cv.f_ini, Now()) AND IFNULL(cv.f_fin, Now()) LEFT JOIN festivos_convenio as fc on fc.fecha=@fecha AND (fc.id_centro_trabajo=cct.id_centro_trabajo or ISNULL(fc.id_centro_trabajo)) 
WHERE e.cod_empleado = @empleado GROUP BY e.cod_empleado ORDER BY e.cod_empleado ASC) as c
LEFT JOIN (SELECT
h.cod_empleado,
sum(IF(h.id_tipo_hora IN (1,6,7,8,9,10,11,12,13,14,15,18,19), h.hr, 0)) AS hr_N,
sum(IF(h.id_tipo_hora IN (1,6,7,8,9,10,11,12,13,14,15,18,19), h.hcl, 0)) AS hcl_N,
sum(IF(h.id_tipo_hora IN (2,3,4,5,16,17), h.hr, 0)) AS hr_E,
sum(IF(h.id_tipo_hora IN (2,3,4,5,16,17), h.hcl, 0)) AS hcl_E
FROM DodoM_partes_horas_datos as h
LEFT JOIN DodoM_partes_horas as p on p.id_parte=h.id_parte and p.f_eliminar IS NULL
WHERE p.fecha= @fecha AND h.cod_empleado= @empleado AND h.f_eliminar IS NULL) as h on h.cod_empleado=c.cod_empleado"
        Return sql
    End Function

    ''' <summary>
    ''' Lists the live lines of one parte, grouped by employee, hour type and subasunto, with hr and
    ''' hcl summed. Columns outside the GROUP BY, such as grabar and id_tipo_hora_cliente, take
    ''' their value from one row of each group.
    ''' </summary>
    Public Function datos_parte_nobita(id_parte As Integer) As String
        ' CONCAT_WS skips NULL parts but keeps empty ones, so an empty siglas_prev leaves a
        ' doubled dash that REPLACE then collapses. For example, 'A', '' and 'B' give 'A--B',
        ' which becomes 'A-B'.
        Dim sql As String = "SELECT 
a.asunto,
REPLACE(CONCAT_WS('-',s.subasunto, s.siglas_prev, s.nombre_subasunto), '--','-') as cod_subasunto,
e.nombre_completo,
th.descripcion as tipo_hora,
thc.tipo_hora_cliente,
d.grabar_cliente as grabar,
sum( d.hr) AS HR,
sum( d.hcl) AS HCL,
d.cod_empleado,
d.id_parte,
d.id_subasunto,
d.id_tipo_hora,
d.id_tipo_hora_cliente,
IF(d.plus = '1', 'PLUS', '') as Plus
FROM DodoM_partes_horas_datos as d
LEFT JOIN DodoM_partes_horas as p on p.id_parte=d.id_parte AND p.f_eliminar IS NULL
LEFT JOIN subasuntos as s on s.id_subasunto=d.id_subasunto
LEFT JOIN asuntos as a on a.id_asunto=s.id_asunto
LEFT JOIN tipos_horas as th on th.id_tipo_hora=d.id_tipo_hora
LEFT JOIN gstpr_prod_tipo_hora_cliente as thc on thc.id_tipo_hora_cliente=d.id_tipo_hora_cliente
LEFT JOIN DodoM_ots as o on o.id_ot=d.id_ot AND o.f_eliminar IS NULL
LEFT JOIN empleados as e on e.cod_empleado=d.cod_empleado
WHERE d.f_eliminar IS NULL AND d.id_parte = " & id_parte & " GROUP BY d.cod_empleado, d.id_tipo_hora, d.id_subasunto"
        Return sql
    End Function

    ''' <summary>
    ''' Same join shape as datos_parte_nobita, but grouped by id_parte_datos. It therefore returns
    ''' roughly one row per stored line and adds cod_ot and id_parte_datos so the caller can address
    ''' each line.
    ''' </summary>
    Public Function datos_parte(id_parte As Integer) As String
        Dim sql As String = "SELECT 
a.asunto,
REPLACE(CONCAT_WS('-',s.subasunto, s.siglas_prev, s.nombre_subasunto), '--','-') as cod_subasunto,
CONCAT_WS('-',o.cod_ot, o.indice) as cod_ot,
e.nombre_completo,
th.descripcion as tipo_hora,
thc.tipo_hora_cliente,
d.grabar_cliente as grabar,
sum( d.hr) AS HR,
sum( d.hcl) AS HCL,
d.cod_empleado,
d.id_parte,
d.id_subasunto,
d.id_tipo_hora,
d.id_tipo_hora_cliente,
d.id_parte_datos,
IF(d.plus = '1', 'PLUS', '') as Plus
FROM DodoM_partes_horas_datos as d
LEFT JOIN DodoM_partes_horas as p on p.id_parte=d.id_parte AND p.f_eliminar IS NULL
LEFT JOIN subasuntos as s on s.id_subasunto=d.id_subasunto
LEFT JOIN asuntos as a on a.id_asunto=s.id_asunto
LEFT JOIN tipos_horas as th on th.id_tipo_hora=d.id_tipo_hora
LEFT JOIN gstpr_prod_tipo_hora_cliente as thc on thc.id_tipo_hora_cliente=d.id_tipo_hora_cliente
LEFT JOIN DodoM_ots as o on o.id_ot=d.id_ot AND o.f_eliminar IS NULL
LEFT JOIN empleados as e on e.cod_empleado=d.cod_empleado
WHERE d.f_eliminar IS NULL AND d.id_parte = " & id_parte & " GROUP BY d.id_parte_datos, d.id_subasunto"
        Return sql
    End Function

    ''' <summary>
    ''' Lists one employee's lines on a given date across all partes. responsable_parte is the name
    ''' of the parte's responsable, because empleados is joined on p.responsable, not on the line's
    ''' employee. The OT join does not exclude deleted OTs, so a line still shows its OT code after
    ''' the OT is deleted.
    ''' </summary>
    Public Function ver_parte_empleado(cod_empleado As Integer, fecha As String) As String
        Dim sql As String = "SELECT 
a.asunto,
REPLACE(CONCAT_WS('-',s.subasunto, s.siglas_prev, s.nombre_subasunto), '--','-') as cod_subasunto,
CONCAT_WS('-',o.cod_ot, o.indice) as cod_ot,
e.nombre_completo as responsable_parte,
th.descripcion as tipo_hora,
thc.tipo_hora_cliente,
d.grabar_cliente as grabar,
sum( d.hr) AS HR,
sum( d.hcl) AS HCL,
d.cod_empleado,
d.id_parte,
d.id_subasunto,
d.id_tipo_hora,
d.id_tipo_hora_cliente,
d.id_parte_datos,
IF(d.plus = '1', 'PLUS', '') as Plus
FROM DodoM_partes_horas_datos as d
LEFT JOIN DodoM_partes_horas as p on p.id_parte=d.id_parte AND p.f_eliminar IS NULL
LEFT JOIN subasuntos as s on s.id_subasunto=d.id_subasunto
LEFT JOIN asuntos as a on a.id_asunto=s.id_asunto
LEFT JOIN tipos_horas as th on th.id_tipo_hora=d.id_tipo_hora
LEFT JOIN gstpr_prod_tipo_hora_cliente as thc on thc.id_tipo_hora_cliente=d.id_tipo_hora_cliente
LEFT JOIN DodoM_ots as o on o.id_ot=d.id_ot -- AND o.f_eliminar IS NULL
LEFT JOIN empleados as e on e.cod_empleado=p.responsable
WHERE d.f_eliminar IS NULL AND d.cod_empleado = " & cod_empleado & " AND p.fecha = '" & EscaparSql(fecha) & "' GROUP BY d.id_parte_datos"
        Return sql
    End Function

    ''' <summary>
    ''' Each argument equal to "#" means no filter for that field; any other value adds an AND
    ''' condition that reads the matching user variable. All four variables are always set, even
    ''' when unused. For example, a fecha with the other three at "#" adds only the p.fecha
    ''' condition.
    ''' </summary>
    Public Function partes_pendientes(responsable As String, fecha As String, id_parte As String, id_tipo_estado As String) As String
        Dim fn As New JalnoVio.Funciones(_asunto, _auth_id, _id_cliente)
        Dim rs As String = "", fs As String = "", ps As String = "", ts As String = ""
        ' The returned text is placed inside IN (...) on p.e_crear, so only partes created by the
        ' group that obtener_grupo_empleados reports for _auth_id are listed.
        Dim where_grupo As String = fn.obtener_grupo_empleados(_auth_id)

        If Not responsable = "#" Then
            rs = " AND p.responsable = @responsable "
        End If
        If Not fecha = "#" Then
            fs = " AND p.fecha = @fecha  "
        End If
        If Not id_parte = "#" Then
            ps = " AND p.id_parte = @id_parte "
        End If
        If Not id_tipo_estado = "#" Then
            ' This condition sits in WHERE, so an active state filter also drops partes that have
            ' no live estado row, even though that table is LEFT JOINed.
            ts = " AND e.id_tipo_estado = @id_tipo_estado "
        End If
        ' HAVING total_horas > 0 drops partes with no live hour lines, because their SUM is NULL,
        ' and also partes whose hours add up to zero.
        Dim sql As String = "SET @responsable := '" & EscaparSql(responsable) & "';
    SET @fecha := '" & EscaparSql(fecha) & "';
    SET @id_parte := '" & EscaparSql(id_parte) & "';
    SET @id_tipo_estado := '" & EscaparSql(id_tipo_estado) & "';
    SELECT
	    p.id_parte,
	    p.fecha,
	    p.responsable,
	    em.nombre_completo,
	    CONCAT_WS( ' / ', em.nombre_completo, p.fecha, p.id_parte ) AS parte,
        sum(d.hr) as total_horas
    FROM DodoM_partes_horas AS p
	LEFT JOIN DodoM_estados_parte AS e ON e.id_parte = p.id_parte AND e.f_eliminar IS NULL 
    LEFT JOIN DodoM_partes_horas_datos AS d ON d.id_parte=p.id_parte and d.f_eliminar IS NULL
	LEFT JOIN empleados AS em ON em.cod_empleado = p.responsable 
    WHERE
	    p.f_eliminar IS NULL AND p.e_crear IN (" & where_grupo & ") " & rs & ps & fs & ts & " GROUP BY em.nombre_completo, p.fecha, p.id_parte HAVING total_horas > 0 ORDER BY fecha ASC, responsable ASC"
        Return sql
    End Function

    ''' <summary>
    ''' Consulta que trae la tabla dinamica para el listado de registro de empleado por subasuntos
    ''' </summary>
    ''' <param name="id_parte">id parte del que quieren consultar el listado</param>
    ''' <returns>String</returns>
    Public Function consulta_subasuntos(id_parte As Integer) As String
        ' sql is assigned only inside the If, so the method returns Nothing when no undeleted
        ' parte with live lines has this id. It builds a pivot with one column per subasunto, each fed by its own
        ' tabla_N CTE.
        Dim sql As String
        ' Reads the distinct subasuntos used in the parte, ordered by asunto and then subasunto.
        ' That order becomes the left-to-right order of the pivot columns, and num_asunto becomes
        ' each column's header.
        Dim f As New JalnoVio.Funciones(_asunto, _auth_id, _id_cliente)
        Dim dt_subasuntos As DataTable = f.Consulta_datatable("SELECT DISTINCT d.id_subasunto, s.id_asunto, s.subasunto, a.asunto, REPLACE(CONCAT_WS('-',a.asunto, s.siglas_prev, s.subasunto), '--', '-') as num_asunto 
FROM DodoM_partes_horas as p INNER JOIN DodoM_partes_horas_datos as d on d.id_parte=p.id_parte AND d.f_eliminar IS NULL LEFT JOIN subasuntos as s on s.id_subasunto=d.id_subasunto LEFT JOIN asuntos as a on a.id_asunto=s.id_asunto 
WHERE p.f_eliminar IS NULL AND p.id_parte = " & id_parte & " ORDER BY id_asunto, id_subasunto")
        Dim arl_subasuntos As New ArrayList

        ' When the lookup returns no rows, none of the SQL pieces are built, and sql keeps its
        ' default Nothing.
        If Not dt_subasuntos.Rows.Count = 0 Then
            For Each dr In dt_subasuntos.Rows
                Dim ht_dr As New Hashtable
                ' The keys id_subasunto, id_asunto and num_asunto must match the keys that the
                ' three cursos_en_listado helpers read.
                ht_dr.Add("id_subasunto", dr("id_subasunto"))
                ht_dr.Add("id_asunto", dr("id_asunto"))
                ht_dr.Add("num_asunto", dr("num_asunto"))
                arl_subasuntos.Add(ht_dr)
            Next
            ' The helper leaves the literal XXX where the parte id belongs, and this call
            ' substitutes id_parte into every tabla_N CTE at once.
            Dim tabla_subasuntos As String = tablas_cursos_en_listado(arl_subasuntos).Replace("XXX", id_parte)

            ' The categoria CTE gives one delegation and one puesto per employee who has live
            ' lines in this parte. Puesto falls back in this order: jr puesto, fr puesto, the
            ' contract's oficio plus categoría text, then e.oficio. CONCAT returns NULL if either
            ' contract field is NULL, which moves the choice on to e.oficio.
            Dim categoria As String = "categoria as (WITH d as (SELECT d.id_delegacion, d.delegacion FROM delegaciones as d), 
		cc as (SELECT hc.cod_empleado, ccc.id_delegacion FROM historico_contratos as hc LEFT JOIN centros_cotizacion as cc on cc.id_centro_cotizacion=hc.id_centro_cotizacion 
					LEFT JOIN cuentas_cotizacion as ccc on ccc.id_cuenta_cotizacion=cc.id_cuenta_cotizacion WHERE hc.f_alta = (SELECT MAX(hc2.f_alta) As fecha FROM historico_contratos AS hc2 
					WHERE hc2.cod_empleado = hc.cod_empleado)),
		hc as (SELECT hc.* FROM historico_contratos as hc INNER JOIN centros_cotizacion as cc on cc.id_centro_cotizacion=hc.id_centro_cotizacion and cc.cod_empresa = 100 
					WHERE ((hc.f_baja > ADDDATE(NOW(),-365*3) or hc.f_baja IS NULL)))
SELECT DISTINCT e.cod_empleado, 
IFNULL(d_jr.delegacion, IFNULL(d_dom.delegacion, IFNULL(d_g.delegacion, d_cc.delegacion))) as delegacion, 
IFNULL(pm_jr.puesto, IFNULL(pm_fr.puesto, IFNULL(CONCAT(hc.oficio_gestoria,' ', hc.categoria_gestoria), e.oficio))) as puesto	
FROM  empleados as e 
LEFT JOIN cptcn_categorias_jr AS jr on jr.cod_empleado=e.cod_empleado AND jr.f_eliminar IS NULL 
LEFT JOIN empleados_dlg_gestion AS g ON g.id_empleado=e.cod_empleado AND g.f_fin IS NULL 
LEFT JOIN cc ON cc.cod_empleado=e.cod_empleado 
LEFT JOIN d as d_jr on d_jr.id_delegacion=jr.id_delegacion 
LEFT JOIN d as d_dom on d_dom.delegacion=e.delegacion_domicilio 
LEFT JOIN d as d_g on d_g.id_delegacion=g.id_delegacion 
LEFT JOIN d as d_cc on d_cc.id_delegacion=cc.id_delegacion 
LEFT JOIN fr_hist_puestos_empleado as fr on fr.id_empleado=e.cod_empleado AND fr.f_fin IS NULL
LEFT JOIN hc on hc.cod_empleado = e.cod_empleado and hc.f_alta = (select max(h.f_alta) FROM historico_contratos as h where h.cod_empleado=e.cod_empleado)
LEFT JOIN excel_puestos_solvirel as pm_jr ON pm_jr.id_puesto=jr.id_puesto
LEFT JOIN excel_puestos_solvirel as pm_fr ON pm_fr.id_puesto=fr.id_puesto
INNER JOIN DodoM_partes_horas_datos as dd on dd.cod_empleado=e.cod_empleado AND dd.f_eliminar IS NULL and dd.id_parte = " & id_parte & "
GROUP BY e.cod_empleado 
ORDER BY e.cod_empleado)"

            ' Joins each employee's distinct hour-type descriptions in this parte with '-' to form
            ' the OBSERVACIONES column.
            Dim the As String = "tipos_hora_empleado_dia as (SELECT d.cod_empleado, GROUP_CONCAT(DISTINCT th.descripcion SEPARATOR '-') as observaciones FROM DodoM_partes_horas_datos as d 
LEFT JOIN tipos_horas as th on th.id_tipo_hora=d.id_tipo_hora WHERE d.f_eliminar IS NULL AND d.id_parte= " & id_parte & " GROUP BY d.cod_empleado)"
            ' The columns and joins are built from the same list in the same order, so tabla_10,
            ' tabla_11 and so on line up with the CTEs built above.
            Dim columnas_tabla_subasuntos As String = columnas_cursos_en_listado(arl_subasuntos)
            Dim left_join_subasuntos As String = leftjoin_cursos_en_listado(arl_subasuntos)

            ' Returns one row per employee. TOTAL_HORAS is the text "N+E", for example "8.00+2.00"
            ' when the employee has 8 regular hours and 2 of the second group. Each subasunto
            ' column shows that employee's "N+E" for that subasunto, or NULL if they logged
            ' nothing there.
            sql = "WITH " & tabla_subasuntos & ", " & categoria & ", " & the &
                " SELECT DISTINCT CONCAT(CONCAT_WS(', ', e.apellidos, e.nombre), ' (', e.cod_empleado, ')') as `APELLIDOS, NOMBRE`, c.puesto as CATEGORIA, 
CAST(CONCAT(sum(IF(d.id_tipo_hora IN (1,6,7,8,9,10,11,12,13,14,15,18,19), d.hr, 0)), '+', sum(IF(d.id_tipo_hora IN (2,3,4,5,16,17), d.hr, 0))) AS CHAR) AS TOTAL_HORAS, " &
                columnas_tabla_subasuntos & ", the.observaciones AS OBSERVACIONES FROM 
DodoM_partes_horas_datos as d " & left_join_subasuntos & " LEFT JOIN empleados as e on e.cod_empleado=d.cod_empleado LEFT JOIN categoria as c on c.cod_empleado=e.cod_empleado LEFT JOIN tipos_hora_empleado_dia as the on the.cod_empleado=e.cod_empleado WHERE d.id_parte = " & id_parte & " and 
d.f_eliminar IS NULL GROUP BY e.cod_empleado"
        End If
        Return sql
    End Function

    ''' <summary>
    ''' Pone el left para las columnas con las horas distintas
    ''' </summary>
    ''' <param name="arl">lista de los subasuntos</param>
    ''' <returns>El left para el select</returns>
    Public Function leftjoin_cursos_en_listado(arl As ArrayList) As String
        ' Numbering starts at 10, which must match tablas_cursos_en_listado and
        ' columnas_cursos_en_listado. Two entries give "LEFT JOIN tabla_10 on ... LEFT JOIN
        ' tabla_11 on ...".
        Dim left_join As String = "", id_tabla As Integer = 10
        For Each ht As Hashtable In arl
            Dim ljoin As String = "LEFT JOIN tabla_" & id_tabla & " on tabla_" & id_tabla & ".cod_empleado = d.cod_empleado"
            left_join &= ljoin & " "
            id_tabla += 1
        Next
        ' Removes the one trailing space. An empty list would call Substring(0, -1) and throw
        ' ArgumentOutOfRangeException, so callers pass at least one entry; consulta_subasuntos
        ' only calls this method when rows exist.
        left_join = left_join.Substring(0, left_join.Length - 1)
        Return left_join
    End Function

    ''' <summary>
    ''' Crea el texto para las columnas de los subasuntos
    ''' </summary>
    ''' <param name="arl">lista de subasuntos</param>
    ''' <returns>texto de las columnas</returns>
    Public Function columnas_cursos_en_listado(arl As ArrayList) As String
        ' Produces "tabla_10.`name1`, tabla_11.`name2`". Each name is num_asunto wrapped in
        ' backticks, which must equal the alias that tablas_cursos_en_listado gives that CTE's
        ' column.
        Dim nfs As String = "", id_tabla As Integer = 10
        For Each ht As Hashtable In arl
            Dim nf As String = "tabla_" & id_tabla & ".`" & ht("num_asunto") & "`"
            nfs &= nf & ", "
            id_tabla += 1
        Next
        ' Strips the final ", " (two characters). An empty list would throw, as in
        ' leftjoin_cursos_en_listado.
        nfs = nfs.Substring(0, nfs.Length - 2)
        Return nfs
    End Function

    ''' <summary>
    ''' Consulta que pasandole la lista de los subasuntos, me devuelve los textos necesarios para poner las tablas de las consulta con la lista de las horas distintas
    ''' </summary>
    ''' <param name="arl">Lista de los subasuntos que cargan las horas en un parte de registro</param>
    ''' <returns>String que se usara en la columna de la consulta de los cursos</returns>
    Public Function tablas_cursos_en_listado(arl As ArrayList) As String
        ' Builds one CTE per subasunto, numbered from 10. Each CTE groups that subasunto's live
        ' lines in the parte by employee into an "N+E" text column named after num_asunto. The
        ' parte id is left as XXX for consulta_subasuntos to replace.
        Dim pts As String = "", id_subasunto As String = "", asunto As String = "", id_tabla As Integer = 10

        For Each ht As Hashtable In arl
            ' The Hashtable values are Objects, and the implicit conversion to String here is what
            ' places the id and the name into the SQL text.
            id_subasunto = ht("id_subasunto")
            asunto = ht("num_asunto")
            Dim pt As String = "tabla_" & id_tabla & " AS ( SELECT d.cod_empleado, CAST(CONCAT(sum(IF(d.id_tipo_hora IN (1,6,7,8,9,10,11,12,13,14,15,18,19), d.hr, 0)), '+', sum(IF(d.id_tipo_hora IN (2,3,4,5,16,17), d.hr, 0))) AS CHAR) AS `" & asunto & "`, 
d.id_subasunto FROM DodoM_partes_horas_datos as d WHERE d.f_eliminar IS NULL AND d.id_subasunto = " & id_subasunto & " AND d.id_parte = XXX GROUP BY d.cod_empleado)"
            pts &= pt & ", "
            id_tabla += 1
        Next
        ' Removes the trailing ", " so the CTEs can follow "WITH" directly. An empty list throws.
        pts = pts.Substring(0, pts.Length - 2)
        Return pts
    End Function

    ''' <summary>
    ''' With id_estado = -1 the query lists every live state type of the parte. With any other value
    ''' it returns the id_estado_parte of that specific state, and no rows means the parte is not in
    ''' that state.
    ''' </summary>
    Public Function consulta_estado_parte(id_parte As Integer, id_estado As Integer) As String
        Dim sql As String = ""
        If id_estado = -1 Then
            sql = "SELECT id_tipo_estado FROM DodoM_estados_parte WHERE f_eliminar IS NULL AND id_parte = " & id_parte
        Else
            sql = "SELECT id_estado_parte FROM DodoM_estados_parte WHERE f_eliminar IS NULL AND id_tipo_estado = " & id_estado & " and id_parte = " & id_parte
        End If
        Return sql
    End Function

    ''' <summary>
    ''' Builds a pivot of one employee's month. There is one row per subasunto and OT, and one
    ''' column per calendar day named yyyy-MM-dd. CDate parses fecha with the current culture.
    ''' </summary>
    Public Function Consulta_horas_mes_empleado(cod_empleado As Integer, fecha As String) As String
        Dim nuevas_cols As String = ""
        Dim anyo As Integer = Year(CDate(fecha))
        Dim mes As Integer = Month(CDate(fecha))
        Dim dia_ini As Integer = 1
        ' Sets the column count; a 29-day February, for example, yields 29 day columns.
        Dim dia_fin As Integer = Date.DaysInMonth(anyo, mes)

        For index = dia_ini To dia_fin
            ' Pads the month and day to two digits, so month 3 and day 7 give the column name anyo
            ' & "-03-07", which compares equal to DATE values in SQL.
            Dim f As String = anyo & "-" & IIf(mes.ToString.Length = 1, "0" & mes, mes) & "-" & IIf(index.ToString.Length = 1, "0" & index, index)
            ' For each group the CASE yields '' on other days. GROUP_CONCAT joins these with
            ' commas and REPLACE removes the commas, leaving only that day's total: '',
            ' '8.00+0.00', '' gives ",8.00+0.00," and then "8.00+0.00".
            nuevas_cols &= " REPLACE ( GROUP_CONCAT( CASE WHEN z.fecha = '" & f & "' THEN z.TOTAL_HORAS ELSE '' END ), ',', '' ) AS `" & f & "`, "
        Next

        ' The inner z query sums per subasunto, OT and date. The E part adds only positive hr
        ' values, while the N part adds every value. HAVING drops days whose text is exactly
        ' '0.00+0.00', which relies on the sums being rendered with two decimals.
        Dim sql As String = "SELECT DISTINCT
	a.asunto,
	CONCAT_WS('- ', s.subasunto, s.nombre_subasunto) as subasunto,
    CONCAT_WS('-',o.cod_ot, o.indice) as cod_ot,
	" & nuevas_cols & " z.id_subasunto, z.id_ot
	FROM
	(SELECT DISTINCT d.id_subasunto, d.cod_empleado, d.id_ot, p.fecha, CAST( CONCAT( sum( IF ( d.id_tipo_hora IN ( 1, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 18, 19 ), d.hr, 0 )), '+', sum( IF ( d.id_tipo_hora IN ( 2, 3, 4, 5, 16, 17 ) AND d.hr > 0, d.hr, 0 ))) AS CHAR ) AS TOTAL_HORAS FROM DodoM_partes_horas_datos AS d LEFT JOIN subasuntos AS s ON s.id_subasunto = d.id_subasunto LEFT JOIN DodoM_partes_horas AS p ON p.id_parte = d.id_parte AND p.f_eliminar IS NULL LEFT JOIN DodoM_contrato_cliente AS cc ON cc.id_asunto = s.id_asunto WHERE d.f_eliminar IS NULL and d.cod_empleado = " & cod_empleado & " AND MONTH(p.fecha) = " & mes & " AND YEAR(p.fecha) = " & anyo & " GROUP BY d.id_subasunto, d.id_ot, p.fecha HAVING TOTAL_HORAS <> '0.00+0.00') AS z 
	LEFT JOIN subasuntos AS s ON s.id_subasunto=z.id_subasunto
	LEFT JOIN asuntos AS a ON a.id_asunto=s.id_asunto
	LEFT JOIN DodoM_ots as o on o.id_ot=z.id_ot -- AND o.f_eliminar IS NULL
	GROUP BY z.id_subasunto, z.id_ot ORDER BY a.asunto ASC, z.id_subasunto ASC, z.id_ot ASC"

        Return sql
    End Function

    Public Function consulta_lineas_control_economico(todas_lineas As Integer, lista_ot As Generic.List(Of String)) As Generic.List(Of String)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim arl As New Generic.List(Of String)
        Dim dt_lineas As New DataTable
        dt_lineas = f.Consulta_datatable("")
        For Each dr In dt_lineas.Rows
            ' Each row becomes the text "id_linea descripcion precio", with single spaces between
            ' the fields.
            arl.Add(dr("id_linea") & " " & dr("descripcion") & " " & dr("precio"))
        Next
        Return arl
    End Function

    ''' <summary>
    ''' Builds a per-OT progress script for _asunto. Committed and executed amounts are each the
    ''' quantity multiplied by the unit price. For example, comprometido 10000, ejecutado 2500 and
    ''' precio_hora 40 give avance 0.25, objetivo_hcl 250 and objetivo_hcl_hoy 62.5. MySQL returns
    ''' NULL for a division by zero.
    ''' </summary>
    Public Function consulta_casar_ot(fecha As String, precio_hora As String) As String
        ' The clause keeps OTs whose date range contains @fecha, where an open f_fin counts as
        ' NOW(). Its trailing AND lets it sit in front of the fixed conditions, and an empty
        ' string removes it cleanly.
        Dim where As String = "@fecha BETWEEN f.f_inicio AND IF(ISNULL(f.f_fin),now(),f.f_fin) AND "
        ' This specific date string turns the date window off, so the script covers all of the
        ' matter's OTs.
        If fecha = "2000-01-01" Then
            where = ""
        End If
        ' precio_hora must use a dot as the decimal separator. NumberStyles.Float does not allow
        ' group separators, so "12,5" throws FormatException, and re-formatting with the invariant
        ' culture always writes a dot into the script.
        Dim sql As String = "SET @asunto=" & _asunto & ", 
	@fecha='" & EscaparSql(fecha) & "',
	@precio_hora=" & Decimal.Parse(precio_hora, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture) & ";
WITH rc as (SELECT 
rc.id_ot,
SUM( rc.c_comprometido*p.precio_unitario) as comprometido
FROM DodoM_norravex_ce_comprometido as rc 
LEFT JOIN gstpr_prod_preciario as p on rc.id_preciario=p.id_preciario
LEFT JOIN DodoM_ots as o on o.id_ot=rc.id_ot and o.f_eliminar IS NULL
WHERE rc.f_eliminar IS NULL AND o.id_asunto = @asunto
GROUP BY rc.id_ot),
rj as (SELECT 
rj.id_ot,
SUM( rj.c_ejecutado*p.precio_unitario) as ejecutado
FROM DodoM_norravex_ce_ejecutado as rj 
LEFT JOIN gstpr_prod_preciario as p on rj.id_preciario=p.id_preciario
LEFT JOIN DodoM_ots as o on o.id_ot=rj.id_ot and o.f_eliminar IS NULL
WHERE rj.f_eliminar IS NULL AND o.id_asunto = @asunto
GROUP BY rj.id_ot)

SELECT 
	o.id_ot,
	CONCAT( o.cod_ot,'-',o.indice) as cod_ot,
    f.f_inicio,
    f.f_fin,
	ROUND(j.ejecutado/c.comprometido, 2) as avance,
	ROUND(c.comprometido/@precio_hora, 0) as objetivo_hcl,
	ROUND(c.comprometido/@precio_hora, 0)*ROUND(j.ejecutado/c.comprometido, 2) as objetivo_hcl_hoy,
	sum(IF(d.grabar_cliente = 'S', d.hcl, 0)) as hcl_S,
	sum(IF(not d.grabar_cliente = 'S', d.hcl, 0)) as hcl_N,
	min(p.fecha) as inicio_trab,
    max(p.fecha) as fin_trab
FROM DodoM_ots as o
LEFT JOIN 
	DodoM_ots_fechas as f on f.id_ot=o.id_ot 
LEFT JOIN 
	rc as c on c.id_ot=o.id_ot 
LEFT JOIN 
	rj as j on j.id_ot=o.id_ot 
LEFT JOIN 
	DodoM_partes_horas_datos as d on d.id_ot=o.id_ot 
LEFT JOIN 
	DodoM_partes_horas as p on p.id_parte=d.id_parte 
WHERE 
	" & where & "
	o.f_eliminar IS NULL AND 
	o.id_asunto = @asunto
AND p.f_eliminar IS NULL
and f.f_eliminar IS NULL
AND d.f_eliminar IS NULL
GROUP BY o.id_ot;"

        ' The p, f and d f_eliminar IS NULL tests also pass when no joined row exists, so an OT
        ' with no hour lines or date row still appears, with NULL totals. hcl_S and hcl_N each
        ' skip lines whose grabar_cliente is NULL.
        Return sql
    End Function

    ''' <summary>
    ''' With id_ot = -1, the lines come from the matter's OT whose cod_ot contains "ot", filtered by
    ''' date. The date must match exactly, or must be after the sentinel date when that date is
    ''' passed. Any other id_ot selects that one OT with no date condition.
    ''' </summary>
    Public Function consulta_casar_Horas(fecha As String, id_ot As Integer) As String


        Dim men As String = "="
        If fecha = "2000-01-01" Then
            men = ">"
        End If
        Dim where_ot As String
        If id_ot = -1 Then
            ' In MySQL, a scalar subquery after "=" must return at most one row, so this branch
            ' expects exactly one such OT per matter; with several it fails.
            where_ot = " (SELECT id_ot FROM DodoM_ots WHERE cod_ot LIKE '%ot%' AND id_asunto = @asunto) " & " AND p.fecha " & men & " @fecha"
        Else
            ' The Integer is converted implicitly into the SQL text, and men is not used on this
            ' path.
            where_ot = id_ot
        End If
        ' Grouped by id_parte_datos, so each line appears once; HAVING removes lines with neither
        ' hr nor hcl above zero.
        Dim sql As String = "SET @asunto=" & _asunto & ", 
	@fecha='" & EscaparSql(fecha) & "';
SELECT 
    d.id_parte_datos,
	d.cod_empleado,
	CONCAT(e.apellidos, ', ',e.nombre) as oficial,
	d.hr,
	d.hcl,
    if(not d.grabar_cliente = 'S', 'N', 'S') as grabar_cliente,
    IF(d.taller = 1, 'Taller', '') as Taller,
    IF(d.nocturna = 1, 'Noche', '') as Nocturna,
    IF(d.administracion = 1, 'Admon', '') as Admon,
	th.tipo_hora,
	p.fecha,
    p.responsable as cod_responsable,
	CONCAT(e1.apellidos, ', ',e1.nombre) as responsable,
    IF(d.entregado_cliente = '1', 'subido', '') as subido
FROM 
	DodoM_partes_horas_datos as d
LEFT JOIN 
	DodoM_partes_horas as p on p.id_parte=d.id_parte 
LEFT JOIN 
	empleados as e on e.cod_empleado=d.cod_empleado
LEFT JOIN 
	empleados as e1 on e1.cod_empleado=p.responsable
LEFT JOIN 
	gstpr_prod_tipo_hora as th on th.id_tipo_hora=d.id_tipo_hora
WHERE 
	d.f_eliminar IS NULL AND 
	d.id_ot = " & where_ot & "
    AND p.f_eliminar IS NULL
GROUP BY d.id_parte_datos
HAVING hcl>0 or hr >0
ORDER BY p.fecha, cod_responsable, d.cod_empleado;"

        Return sql
    End Function

    Public Function consulta_casar_Horas_personal_relleno(fecha As String) As String
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        ' The id comes back as text and is spliced unquoted into the SET statement, so it must be
        ' numeric for the script to parse.
        Dim id_proceso_seleccion As String = f.Consulta_string("SELECT id_proceso_seleccion FROM DodoM_contrato_cliente WHERE id_asunto = " & _asunto, "id_proceso_seleccion")
        fecha = "2000-01-01"
        ' hcl_S is the shortfall against 11 client hours, never negative. For example, a summed
        ' hcl of 8 gives 3, while 12 gives 0, and HAVING then removes that employee. Only
        ' employees in the live personal relleno list are considered.
        Dim sql As String = "SET @proceso_seleccion=" & id_proceso_seleccion & ", 
	@asunto=" & _asunto & ", 
	@fecha='" & fecha & "';
SELECT 
	d.cod_empleado,
	CONCAT(e.apellidos, ', ',e.nombre) as oficial,
	if((11-sum(d.hcl))<0,0,11-sum(d.hcl)) as hcl_S,
	th.tipo_hora,
	p.fecha,
    p.responsable as cod_responsable,
	CONCAT(e1.apellidos, ', ',e1.nombre) as responsable
FROM 
	DodoM_partes_horas_datos as d
LEFT JOIN 
	DodoM_partes_horas as p on p.id_parte=d.id_parte AND p.f_eliminar IS NULL
LEFT JOIN 
	empleados as e on e.cod_empleado=d.cod_empleado
LEFT JOIN 
	empleados as e1 on e1.cod_empleado=p.responsable
LEFT JOIN 
	gstpr_prod_tipo_hora as th on th.id_tipo_hora=d.id_tipo_hora
WHERE 
	d.f_eliminar IS NULL AND 
	d.id_ot = (SELECT id_ot FROM DodoM_ots WHERE cod_ot LIKE '%ot%' AND id_asunto = @asunto) AND 
    d.cod_empleado IN (SELECT cod_empleado FROM DodoM_partes_personal_relleno WHERE f_eliminar IS NULL) AND
	p.fecha=@fecha
GROUP BY d.cod_empleado
HAVING hcl_S>0;"

        Return sql
    End Function

    ''' <summary>
    ''' Returns a single row. HCL adds only lines marked 'S' for the OT, and grabar is taken from
    ''' one of the matched lines.
    ''' </summary>
    Public Function horas_cliente_ot(id_ot As Integer) As String
        Dim sql As String = "SELECT 
d.grabar_cliente as grabar,
sum(IF(d.grabar_cliente = 'S', d.hcl, 0)) AS HCL
FROM DodoM_partes_horas_datos as d
LEFT JOIN DodoM_partes_horas as p on p.id_parte=d.id_parte AND p.f_eliminar IS NULL
LEFT JOIN DodoM_ots as o on o.id_ot=d.id_ot AND o.f_eliminar IS NULL
WHERE d.f_eliminar IS NULL AND d.id_ot = " & id_ot & ";"

        Return sql
    End Function

    ''' <summary>
    ''' Lists live hour lines of _asunto whose OT is marked deleted, so hours left on removed OTs
    ''' can be found. Lines with no positive hr or hcl are removed by HAVING.
    ''' </summary>
    Public Function consulta_ot_eliminadas_con_horas() As String
        Dim sql As String = "SET @asunto=" & _asunto & ";
SELECT 
  d.id_parte_datos,
	o.cod_ot,
	d.cod_empleado,
	CONCAT(e.apellidos, ', ',e.nombre) as oficial,
	d.hr,
	d.hcl,
  d.grabar_cliente,
  IF(d.taller = 1, 'Taller', '') as Taller,
  IF(d.nocturna = 1, 'Noche', '') as Nocturna,
	th.tipo_hora,
	p.fecha,
    p.responsable as cod_responsable,
	CONCAT(e1.apellidos, ', ',e1.nombre) as responsable,
    IF(d.entregado_cliente = '1', 'subido', '') as subido
FROM 
	DodoM_partes_horas_datos as d
LEFT JOIN 
	DodoM_ots as o on o.id_ot=d.id_ot 
LEFT JOIN 
	DodoM_partes_horas as p on p.id_parte=d.id_parte AND p.f_eliminar IS NULL
LEFT JOIN 
	empleados as e on e.cod_empleado=d.cod_empleado
LEFT JOIN 
	empleados as e1 on e1.cod_empleado=p.responsable
LEFT JOIN 
	gstpr_prod_tipo_hora as th on th.id_tipo_hora=d.id_tipo_hora
WHERE 
	d.f_eliminar IS NULL AND o.id_asunto = @asunto AND o.f_eliminar IS NOT NULL
GROUP BY d.id_parte_datos
HAVING hcl>0 or hr >0
ORDER BY p.fecha, cod_responsable, d.cod_empleado;"

        Return sql
    End Function

    ''' <summary>
    ''' Runs any query and collects the distinct text values of one named column in first-seen
    ''' order. It uses the same open-read-close pattern as delegacion_empleado_permisos. A NULL
    ''' value in that column makes CStr throw.
    ''' </summary>
    Public Function consulta_lista_string_campo_definido(sql As String, campo As String) As List(Of String)
        Dim arl As New List(Of String)

        Dim Conex As New Conexion(Nothing)
        If Not Conex.IsOpen Then
            Conex.AbrirConexion(True)
        End If
        Dim mdr2 As MySqlConnector.MySqlDataReader = Conex.Consulta(sql)
        Dim strig_que_quiero As String = ""
        While mdr2.Read
            strig_que_quiero = CStr(mdr2(campo))
            If Not arl.Contains(strig_que_quiero) Then
                arl.Add(strig_que_quiero)
            End If
        End While
        mdr2.Close()
        Conex.CerrarConexion()
        Return arl
    End Function

    ''' <summary>
    ''' Returns a script that builds its own SELECT at run time and then executes it with PREPARE.
    ''' There is one row per listed employee and one column per date in the range. origen chooses
    ''' whether hours come from hour lines or from clock records; any other value returns an empty
    ''' string.
    ''' </summary>
    Public Function consulta_control_presencia(f_inicial As String, f_final As String, id_asunto As Integer, horas As String, origen As String) As String
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim sql As String = ""
        Dim id_proceso_seleccion As Integer = -1
        ' The text result is converted implicitly to the Integer variable, so a non-numeric value
        ' throws InvalidCastException here.
        id_proceso_seleccion = f.Consulta_string("SELECT id_proceso_seleccion FROM DodoM_contrato_cliente WHERE id_asunto=" & id_asunto & ";", "id_proceso_seleccion")
        If origen = "DodoM" Then
            ' group_concat_max_len is raised because the column list grows with every date and
            ' would otherwise be cut at the server limit. Inside the dynamic text, quotes are
            ' doubled or backslash-escaped. The horas column name first has its backticks doubled
            ' for the identifier, then passes through EscaparSql because it sits inside the quoted
            ' CONCAT literal. Hours count only for subasuntos of @id_asunto or of asuntos in its
            ' grupo_control_presencia, and only within the listing's inicio–fin window, where a
            ' NULL bound means no limit.
            sql = "SET @sql =NULL;
SET @f_inicio='" & EscaparSql(f_inicial) & "';
SET @f_fin='" & EscaparSql(f_final) & "';
SET @id_proceso_seleccion=" & id_proceso_seleccion & ";
SET @id_asunto=" & id_asunto & ";
SET SESSION group_concat_max_len = @@max_allowed_packet;
-- creamos las columnas
SELECT GROUP_CONCAT(
    DISTINCT CONCAT(
        'SUM(CASE WHEN DATE_FORMAT(b.fecha,''%Y-%m-%d'') = ''',
        DATE_FORMAT(a.fecha,'%Y-%m-%d'),
        ''' THEN b.horas ELSE 0 END) AS `',
        DATE_FORMAT(a.fecha,'%Y-%m-%d'),
        '`'
    )

) INTO @sql 
FROM (
SELECT  
p.fecha
FROM DodoM_partes_horas as p WHERE fecha BETWEEN @f_inicio AND @f_fin AND p.f_eliminar IS NULL 
			) as a;
-- creamos la consulta agregando las columnas		
	SET @sql = CONCAT(
    'SELECT b.cod_empleado, b.nombre, b.categoria, b.inicio, b.fin, ',
    @sql,
    ' FROM (WITH jr AS (WITH d as (SELECT d.id_delegacion, d.delegacion FROM delegaciones as d), 
		cc as (SELECT hc.cod_empleado, ccc.id_delegacion FROM historico_contratos as hc LEFT JOIN centros_cotizacion as cc on cc.id_centro_cotizacion=hc.id_centro_cotizacion 
					LEFT JOIN cuentas_cotizacion as ccc on ccc.id_cuenta_cotizacion=cc.id_cuenta_cotizacion WHERE hc.f_alta = (SELECT MAX(hc2.f_alta) As fecha FROM historico_contratos AS hc2 
					WHERE hc2.cod_empleado = hc.cod_empleado)),
		hc as (SELECT hc.* FROM historico_contratos as hc INNER JOIN centros_cotizacion as cc on cc.id_centro_cotizacion=hc.id_centro_cotizacion and cc.cod_empresa = 100 
					WHERE ((hc.f_baja > ADDDATE(NOW(),-365*3) or hc.f_baja IS NULL)))
SELECT DISTINCT e.cod_empleado, 
IFNULL(d_jr.delegacion, IFNULL(d_dom.delegacion, IFNULL(d_g.delegacion, d_cc.delegacion))) as delegacion, 
IFNULL(pm_jr.puesto, IFNULL(pm_fr.puesto, IFNULL(CONCAT(hc.oficio_gestoria,\' \', hc.categoria_gestoria), e.oficio))) as puesto,
hc.f_alta, 
hc.f_baja
FROM  empleados as e 
LEFT JOIN cptcn_categorias_jr AS jr on jr.cod_empleado=e.cod_empleado AND jr.f_eliminar IS NULL 
LEFT JOIN empleados_dlg_gestion AS g ON g.id_empleado=e.cod_empleado AND g.f_fin IS NULL 
LEFT JOIN cc ON cc.cod_empleado=e.cod_empleado 
LEFT JOIN d as d_jr on d_jr.id_delegacion=jr.id_delegacion 
LEFT JOIN d as d_dom on d_dom.delegacion=e.delegacion_domicilio 
LEFT JOIN d as d_g on d_g.id_delegacion=g.id_delegacion 
LEFT JOIN d as d_cc on d_cc.id_delegacion=cc.id_delegacion 
LEFT JOIN fr_hist_puestos_empleado as fr on fr.id_empleado=e.cod_empleado AND fr.f_fin IS NULL
LEFT JOIN hc on hc.cod_empleado = e.cod_empleado and hc.f_alta = (select max(h.f_alta) FROM historico_contratos as h where h.cod_empleado=e.cod_empleado)
LEFT JOIN excel_puestos_solvirel as pm_jr ON pm_jr.id_puesto=jr.id_puesto
LEFT JOIN excel_puestos_solvirel as pm_fr ON pm_fr.id_puesto=fr.id_puesto
GROUP BY e.cod_empleado 
ORDER BY e.cod_empleado)
SELECT 
jr.puesto  as categoria,
l.cod_empleado,
CONCAT_WS(\',\', apellidos, nombre) as nombre,
IFNULL(l.inicio, jr.f_alta) as inicio,
IFNULL(l.fin, jr.f_baja) as fin,
p.fecha,
sum(d.`" & EscaparSql(horas.Replace("`", "``")) & "`) as horas
FROM cptcn_listados as l
INNER JOIN DodoM_partes_horas_datos as d on d.cod_empleado=l.cod_empleado and d.f_eliminar IS NULL AND d.id_subasunto IN (SELECT 
id_subasunto FROM subasuntos WHERE id_asunto IN (SELECT id_asunto FROM DodoM_contrato_cliente WHERE grupo_control_presencia=(SELECT 
grupo_control_presencia FROM DodoM_contrato_cliente WHERE id_asunto=@id_asunto)) OR id_asunto=@id_asunto)
LEFT JOIN DodoM_partes_horas as p on p.id_parte=d.id_parte and p.f_eliminar IS NULL
LEFT JOIN empleados as e on e.cod_empleado=l.cod_empleado
LEFT JOIN jr on jr.cod_empleado=l.cod_empleado
WHERE NOT l.cod_empleado IS NULL AND l.f_eliminar IS NULL AND l.id_proceso_seleccion = @id_proceso_seleccion AND p.fecha BETWEEN @f_inicio AND @f_fin 
AND p.fecha BETWEEN IFNULL(DATE(l.inicio), p.fecha) AND IFNULL(DATE(l.fin), p.fecha) 
GROUP BY l.cod_empleado, p.fecha ORDER BY l.cod_empleado, p.fecha) as b GROUP BY b.cod_empleado ORDER BY b.inicio, b.cod_empleado');	
-- ejecutamos la consulta
PREPARE stmt FROM @sql;
EXECUTE stmt;
DEALLOCATE PREPARE stmt;"
        ElseIf origen = "Nobita" Then
            ' Same dynamic pivot, but the dates come from historico_picajes and the hours from
            ' desglose_picaje, summed per clock date and employee. Here the jr CTE's contract set
            ' is limited to each employee's latest f_alta, and WHERE hc.f_alta IS NOT NULL keeps
            ' only employees who have such a contract.
            sql = "SET @sql =NULL;
SET @f_inicio='" & EscaparSql(f_inicial) & "';
SET @f_fin='" & EscaparSql(f_final) & "';
SET @id_proceso_seleccion=" & id_proceso_seleccion & ";
SET @id_asunto=" & id_asunto & ";
SET SESSION group_concat_max_len = @@max_allowed_packet;
SELECT GROUP_CONCAT(
										DISTINCT CONCAT(
    'SUM(CASE WHEN DATE_FORMAT(b.fecha,''%Y-%m-%d'') = ''',
    DATE_FORMAT(a.fecha,'%Y-%m-%d'),
    ''' THEN b.horas ELSE 0 END) AS `',
    DATE_FORMAT(a.fecha,'%Y-%m-%d'),
    '`'
)
									) INTO @sql 
FROM (
SELECT  
p.f_picaje AS fecha
FROM historico_picajes as p WHERE p.f_picaje BETWEEN @f_inicio AND @f_fin 
			) as a;
-- creamos la consulta agregando las columnas		
	SET @sql = CONCAT(
    'SELECT b.cod_empleado, b.nombre, b.categoria, b.inicio, b.fin, ',
    @sql,
    ' FROM (WITH jr AS (WITH d as (SELECT d.id_delegacion, d.delegacion FROM delegaciones as d), 
		cc as (SELECT hc.cod_empleado, ccc.id_delegacion FROM historico_contratos as hc LEFT JOIN centros_cotizacion as cc on cc.id_centro_cotizacion=hc.id_centro_cotizacion 
					LEFT JOIN cuentas_cotizacion as ccc on ccc.id_cuenta_cotizacion=cc.id_cuenta_cotizacion WHERE hc.f_alta = (SELECT MAX(hc2.f_alta) As fecha FROM historico_contratos AS hc2 
					WHERE hc2.cod_empleado = hc.cod_empleado)),
		hc as (SELECT hc.* FROM historico_contratos as hc INNER JOIN centros_cotizacion as cc on cc.id_centro_cotizacion=hc.id_centro_cotizacion and cc.cod_empresa = 100 
					WHERE ((hc.f_baja > ADDDATE(NOW(),-365*3) or hc.f_baja IS NULL)) and hc.f_alta = (select max(h.f_alta) FROM historico_contratos as h where h.cod_empleado=hc.cod_empleado))
SELECT DISTINCT e.cod_empleado, 
IFNULL(d_jr.delegacion, IFNULL(d_dom.delegacion, IFNULL(d_g.delegacion, d_cc.delegacion))) as delegacion, 
IFNULL(pm_jr.puesto, IFNULL(pm_fr.puesto, IFNULL(CONCAT(hc.oficio_gestoria,\' \', hc.categoria_gestoria), e.oficio))) as puesto,
hc.f_alta, 
hc.f_baja
FROM  empleados as e 
LEFT JOIN cptcn_categorias_jr AS jr on jr.cod_empleado=e.cod_empleado AND jr.f_eliminar IS NULL 
LEFT JOIN empleados_dlg_gestion AS g ON g.id_empleado=e.cod_empleado AND g.f_fin IS NULL 
LEFT JOIN cc ON cc.cod_empleado=e.cod_empleado 
LEFT JOIN d as d_jr on d_jr.id_delegacion=jr.id_delegacion 
LEFT JOIN d as d_dom on d_dom.delegacion=e.delegacion_domicilio 
LEFT JOIN d as d_g on d_g.id_delegacion=g.id_delegacion 
LEFT JOIN d as d_cc on d_cc.id_delegacion=cc.id_delegacion 
LEFT JOIN fr_hist_puestos_empleado as fr on fr.id_empleado=e.cod_empleado AND fr.f_fin IS NULL
LEFT JOIN hc on hc.cod_empleado = e.cod_empleado and hc.f_alta = (select max(h.f_alta) FROM historico_contratos as h where h.cod_empleado=e.cod_empleado)
LEFT JOIN excel_puestos_solvirel as pm_jr ON pm_jr.id_puesto=jr.id_puesto
LEFT JOIN excel_puestos_solvirel as pm_fr ON pm_fr.id_puesto=fr.id_puesto
WHERE hc.f_alta IS NOT NULL
GROUP BY e.cod_empleado 
ORDER BY e.cod_empleado)
SELECT 
jr.puesto  as categoria,
l.cod_empleado,
CONCAT_WS(\',\', e.apellidos, e.nombre) as nombre,
IFNULL(l.inicio, jr.f_alta) as inicio,
IFNULL(l.fin, jr.f_baja) as fin,
p.f_picaje AS fecha,
sum(p.horas_nobita) as horas
FROM cptcn_listados as l
INNER JOIN (SELECT hp.f_picaje, hc.cod_empleado, sum(dp.horas) as horas_nobita
FROM desglose_picaje as dp
LEFT JOIN historico_picajes as hp on hp.id_hist_picaje=dp.id_historico_picaje
LEFT JOIN historico_contratos as hc on hc.id_historico_contrato=hp.id_historico_contrato
WHERE hp.f_picaje BETWEEN @f_inicio AND @f_fin AND hp.id_subasunto IN (SELECT id_subasunto FROM subasuntos WHERE id_asunto IN (SELECT id_asunto FROM DodoM_contrato_cliente WHERE grupo_control_presencia=(SELECT 
grupo_control_presencia FROM DodoM_contrato_cliente WHERE id_asunto=@id_asunto)) OR id_asunto=@id_asunto) GROUP BY hp.f_picaje, hc.cod_empleado) as p on p.cod_empleado=l.cod_empleado
LEFT JOIN empleados as e on e.cod_empleado=l.cod_empleado 
LEFT JOIN jr on jr.cod_empleado=l.cod_empleado
WHERE l.cod_empleado IS NOT NULL AND l.f_eliminar IS NULL AND l.id_proceso_seleccion = @id_proceso_seleccion AND p.f_picaje BETWEEN @f_inicio AND @f_fin 
AND DATE(p.f_picaje) BETWEEN IFNULL(DATE(l.inicio), DATE(p.f_picaje)) AND IFNULL(DATE(l.fin), DATE(p.f_picaje)) 
GROUP BY l.cod_empleado, p.f_picaje ORDER BY l.cod_empleado, p.f_picaje) as b GROUP BY b.cod_empleado ORDER BY b.inicio, b.cod_empleado');	
-- ejecutamos la consulta
PREPARE stmt FROM @sql;
EXECUTE stmt;
DEALLOCATE PREPARE stmt;"
        End If
        ' Returns an empty string when origen matches neither branch.
        Return sql

    End Function

End Class
