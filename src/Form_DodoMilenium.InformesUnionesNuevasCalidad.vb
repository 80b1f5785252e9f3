' Builds two Excel reports for the current _asunto from MySQL: unions marked as new in the
' cut-union data, and union characteristic changes made by a quality or production group. Each
' button handler passes a query function and a path function to ExportarInformeExcel. That
' function awaits the query, only then builds the path, writes the DataTable to sheet "Hoja1"
' through Formatos_Excel and shows a message with the outcome. Each query opens its own connection
' per call and loads every row before the connection closes. The form fields _asunto, _auth_id and
' _id_cliente are shared state read by all of them.
Imports MySqlConnector
Imports JalnoVio.Ficheros_Ordenes_Trabajo
Imports JalnoVio.Transaccionales

Partial Public Class Form_DodoMilenium


    ''' <summary>
    ''' Click handler. The path lambda is only called after the query returns, so the date in the
    ''' file name is the date the query finished, giving a name like Uniones_nuevas_ followed by
    ''' yyyy-MM-dd.xlsx.
    ''' </summary>
    Private Async Sub consulta_informe_uniones_nuevas(sender As Object, e As EventArgs)
        Await ExportarInformeExcel(AddressOf EjecutarConsulta_uniones_nuevas,
            Function() "C:\Solvirel_dodom\Proyecto_completo\Uniones_nuevas_" & Now.ToString("yyyy-MM-dd") & ".xlsx", "uniones nuevas")
    End Sub

    ''' <summary>
    ''' The flow the report buttons share: shows the progress bar, gets the table, exports it to the
    ''' workbook at the path built after the query, and reports the outcome or the error. The bar is
    ''' hidden on every exit path.
    ''' </summary>
    Private Async Function ExportarInformeExcel(obtenerDatos As Func(Of Task(Of DataTable)), rutaDestino As Func(Of String), informe As String) As Task
        ProgressBar1.Style = ProgressBarStyle.Marquee
        ProgressBar1.MarqueeAnimationSpeed = 30
        ProgressBar1.Visible = True
        Try
            ' The query runs before the path is built. The cambios handler depends on this order,
            ' because its path lambda reads departamento, which is only set inside its query
            ' lambda.
            Dim dt As DataTable = Await obtenerDatos()
            Dim ruta As String = rutaDestino()

            Dim AccesoExcel As New Formatos_Excel(_asunto, _auth_id, _id_cliente)
            ' A False result from the export takes the Else branch below. Exceptions thrown by the
            ' query or by the export go to the Catch instead.
            Dim result As Boolean = AccesoExcel.ExportarDataTableAExcel(dt, ruta, "Hoja1", "Resumen_proyecto")
            ProgressBar1.Visible = False
            ' Hiding the bar and pumping messages first lets it repaint out of view before the
            ' modal MsgBox blocks the UI thread.
            Application.DoEvents()
            Call UiWait.PrepareForDialog()
            If result = True Then
                MsgBox("Proceso terminado")
            Else
                MsgBox("Se ha producido un error.proceso cancelado")
            End If
        Catch ex As Exception
            ProgressBar1.Visible = False
            UiWait.PrepareForDialog()
            MsgBox("Error ejecutando informe de " & informe & ": " & ex.Message)
        Finally
            ProgressBar1.Visible = False
        End Try
    End Function
    ''' <summary>
    ''' Returns one row per cut-data record flagged is_nueva. A union with two such records appears
    ''' twice, with the rows ordered by area, isometric, union code and creation time.
    ''' </summary>
    Private Async Function EjecutarConsulta_uniones_nuevas() As Task(Of DataTable)
        Dim fgf As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim dt_resumen_carpetas As New DataTable

        Dim connstring1 As String = New Conexion().ConnectionStringCompleta
        Using conn As New MySqlConnection(connstring1)

            Await conn.OpenAsync()
            ' The WHERE conditions on i.id_asunto and c.is_nueva drop rows where those LEFT JOINs
            ' found nothing, so the isometric and cut data are in effect required. Area, diameter
            ' and generic reason can still come back NULL.
            Dim query As String = "SELECT u.id_union, r.cod_unidad as area, i.cod_isometrico, u.cod_union, t.diametro_pulgadas, t.diametro_centesimal, c.motivo, m.descripcion as motivo_generico, c.f_crear
FROM gstpr_wm_uniones as u
LEFT JOIN gstpr_wm_isometricos as i on i.id_isometrico=u.id_isometrico AND i.f_eliminar IS NULL
LEFT JOIN gstpr_wm_datos_uniones_cortadas as c on c.id_union=u.id_union AND c.f_eliminar IS NULL
LEFT JOIN DodoM_norravex_contrato_unidad AS d ON d.id_contrato_unidad=i.id_contrato_unidad
LEFT JOIN DodoM_norravex_unidad AS r ON r.id_unidad = d.id_unidad AND r.f_eliminar IS NULL
LEFT JOIN DodoM_motivos_genericos_nueva_union AS m ON m.id_motivo_nueva_union=c.id_motivo_nueva_union
LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales as gu on gu.id_union=u.id_union AND gu.f_eliminar IS NULL
LEFT JOIN gstpr_iso_diametros as t on t.id_diametro=gu.diametro
WHERE i.id_asunto=@id_asunto AND u.f_eliminar IS NULL AND c.is_nueva='1' 
ORDER BY area, cod_isometrico, cod_union, f_crear"


            ' _asunto is passed as a parameter. CommandTimeout is in seconds, so 1500 lets the
            ' query run for up to 25 minutes.
            Dim cmd As MySqlCommand = New MySqlCommand(query, conn)
            cmd.CommandTimeout = 1500
            cmd.Parameters.AddWithValue("@id_asunto", _asunto)
            Using dr As MySqlDataReader = Await cmd.ExecuteReaderAsync()
                ' Load reads the reader to the end, so the DataTable is complete before the
                ' connection is disposed.
                dt_resumen_carpetas.Load(dr)
            End Using
        End Using

        Return dt_resumen_carpetas

    End Function
    ''' <summary>
    ''' The department is chosen from the clicked button's name. Any other button leaves it empty,
    ''' and the query then only matches rows whose rv.departamento is the empty string.
    ''' </summary>
    Private Async Sub consulta_informe_cambios_calidad_produccion(sender As Object, e As EventArgs)
        Dim departamento As String = ""
        Await ExportarInformeExcel(
            Function()
                Dim btn As New Button
                btn = sender
                If btn.Name = "bt_cambios_calidad" Then
                    departamento = "calidad"
                ElseIf btn.Name = "bt_cambios_produccion" Then
                    departamento = "produccion"

                End If
                Return EjecutarConsulta_cambios_calidad_produccion(departamento)
            End Function,
            Function() "C:\Solvirel_dodom\Datos_uniones_cambiados_" & departamento & "_" & Now.ToString("yyyy-MM-dd") & ".xlsx", "cambios")
    End Sub
    Private Async Function EjecutarConsulta_cambios_calidad_produccion(departamento As String) As Task(Of DataTable)
        Dim fgf As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim dt_resumen_carpetas As New DataTable

        Dim connstring1 As String = New Conexion().ConnectionStringCompleta
        Using conn As New MySqlConnection(connstring1)

            Await conn.OpenAsync()
            ' The cutoff is parsed from these two strings and reformatted as yyyy-MM-dd HH:mm:ss,
            ' so MySQL compares it with n.f_crear as a datetime string.
            Dim fecha As String = "2025-01-01"
            Dim hora As String = "00:00:01"
            ' Each revertir_ column is 1 when n differs from both m and v, 0 otherwise, and NULL
            ' if any of the three is NULL. For example, diameters m=3, v=4, n=5 give 1, while m=3,
            ' v=5, n=5 give 0. The WHERE keeps changes made by employees of the chosen department
            ' within the asunto. It excludes unions whose first version was created by a member of
            ' that same department. The GROUP BY leaves one row per n when the view or rv match
            ' several rows.
            Dim query As String = "SET @fecha='" & DateTime.Parse(fecha & " " & hora).ToString("yyyy-MM-dd HH:mm:ss") & "';

SET @id_asunto=" & _asunto & ";

SELECT
		n.id_datos_caracteristicas_union, v.f_crear, rv.departamento, d.id_asunto, n.id_union, d.UNIDAD, d.TIPO_EQUIPO, d.EQUIPO, d.TAREA, d.ISOMETRICO, d.cod_union,

    /* ========= ESTADO ACTUAL ========= */
    md.diametro_pulgadas AS diametro_actual,
    nd.diametro_pulgadas AS diametro_conformado,

    mi.tipo_union AS tipo_union_actual,
    ni.tipo_union AS tipo_union_conformado,

    mu.cod_ubicacion AS zona_actual,
    nu.cod_ubicacion AS zona_conformado,

    ms.schedule AS schedule_actual,
    ns.schedule AS schedule_conformado,

    mr.rating AS rating_actual,
    nr.rating AS rating_conformado,

    mt.material AS material_actual,
    nt.material AS material_conformado,

    mc.union_critica AS union_critica_actual,
    nc.union_critica AS union_critica_conformado,

    mx.tipo_conexion_union AS tipo_conexion_actual,
    nx.tipo_conexion_union AS tipo_conexion_conformado,

    m.tie_in AS tie_in_actual,
    n.tie_in AS tie_in_conformado,

    m.num_pernos AS num_pernos_actual,
    n.num_pernos AS num_pernos_conformado,

    m.peso AS peso_actual,
    n.peso AS peso_conformado,

    ma.unidad_medida AS unidad_actual,
    na.unidad_medida AS unidad_conformado,

    mp.descripcion AS preciario_actual,
    np.descripcion AS preciario_conformado,

    me.cod_especificacion AS cod_especificacion_actual,
    ne.cod_especificacion AS cod_especificacion_conformado,

    /* ========= CAMPOS A REVERTIR ========= */

    (m.diametro <> n.diametro AND n.diametro <> v.diametro) AS revertir_diametro,
    (m.tipo_union <> n.tipo_union AND n.tipo_union <> v.tipo_union) AS revertir_tipo_union,
    (m.zona_trabajo <> n.zona_trabajo AND n.zona_trabajo <> v.zona_trabajo) AS revertir_zona,
    (m.schedule <> n.schedule AND n.schedule <> v.schedule) AS revertir_schedule,
    (m.rating <> n.rating AND n.rating <> v.rating) AS revertir_rating,
    (m.material <> n.material AND n.material <> v.material) AS revertir_material,
    (m.union_critica <> n.union_critica AND n.union_critica <> v.union_critica) AS revertir_union_critica,
    (m.tipo_conexion <> n.tipo_conexion AND n.tipo_conexion <> v.tipo_conexion) AS revertir_tipo_conexion,
    (m.tie_in <> n.tie_in AND n.tie_in <> v.tie_in) AS revertir_tie_in,
    (m.num_pernos <> n.num_pernos AND n.num_pernos <> v.num_pernos) AS revertir_num_pernos,
    (m.peso <> n.peso AND n.peso <> v.peso) AS revertir_peso,
    (m.unidad_medida <> n.unidad_medida AND n.unidad_medida <> v.unidad_medida) AS revertir_unidad,
    (m.Preciario <> n.Preciario AND n.Preciario <> v.Preciario) AS revertir_preciario,
    (m.cod_especificacion <> n.cod_especificacion AND n.cod_especificacion <> v.cod_especificacion) AS revertir_cod_especificacion
		
FROM gstpr_wm_datos_caracteristicas_union_generales n

JOIN gstpr_wm_datos_caracteristicas_union_generales v
  ON v.id_union = n.id_union
 AND v.f_eliminar = n.f_crear

JOIN (
    SELECT id_union, MIN(id_datos_caracteristicas_union) AS id_maestro, e_crear
    FROM gstpr_wm_datos_caracteristicas_union_generales  
		-- WHERE f_eliminar IS NULL, no es necesario puesto que los datos aqui no se eliminan definitivamente, se elimina la union.
		GROUP BY id_union
) mm ON mm.id_union = n.id_union

JOIN gstpr_wm_datos_caracteristicas_union_generales m
  ON m.id_datos_caracteristicas_union = mm.id_maestro 

LEFT JOIN vw_gstpr_wm_desglose d on d.id_union=n.id_union
LEFT JOIN gstpr_iso_union_critica nc ON nc.id_union_critica=n.union_critica
LEFT JOIN gstpr_iso_tipo_conexion_union nx ON nx.id_tipo_conexion_union=n.tipo_conexion
LEFT JOIN gstpr_wm_unidades_medida na ON na.id_unidad_media=n.unidad_medida
LEFT JOIN gstpr_prod_preciario np ON np.id_preciario=n.Preciario
LEFT JOIN gstpr_wm_uniones_especificacion ne ON ne.id_especificacion=n.cod_especificacion
LEFT JOIN gstpr_iso_diametros nd ON nd.id_diametro=n.diametro
LEFT JOIN gstpr_iso_tipo_union ni ON ni.id_tipo_union=n.tipo_union
LEFT JOIN gstpr_wm_ubicacion nu ON nu.id_ubicacion=n.zona_trabajo
LEFT JOIN gstpr_iso_schedule ns ON ns.id_schedule=n.schedule
LEFT JOIN gstpr_iso_material nt ON nt.id_material=n.material
LEFT JOIN gstpr_iso_rating nr ON nr.id_rating=n.rating
LEFT JOIN gstpr_iso_union_critica mc ON mc.id_union_critica=m.union_critica
LEFT JOIN gstpr_iso_tipo_conexion_union mx ON mx.id_tipo_conexion_union=m.tipo_conexion
LEFT JOIN gstpr_wm_unidades_medida ma ON ma.id_unidad_media=m.unidad_medida
LEFT JOIN gstpr_prod_preciario mp ON mp.id_preciario=m.Preciario
LEFT JOIN gstpr_wm_uniones_especificacion me ON me.id_especificacion=m.cod_especificacion
LEFT JOIN gstpr_iso_diametros md ON md.id_diametro=m.diametro
LEFT JOIN gstpr_iso_tipo_union mi ON mi.id_tipo_union=m.tipo_union
LEFT JOIN gstpr_wm_ubicacion mu ON mu.id_ubicacion=m.zona_trabajo
LEFT JOIN gstpr_iso_schedule ms ON ms.id_schedule=m.schedule
LEFT JOIN gstpr_iso_material mt ON mt.id_material=m.material
LEFT JOIN gstpr_iso_rating mr ON mr.id_rating=m.rating
LEFT JOIN DodoM_reversiones_grupo_calidad_produccion as rv on rv.cod_empleado=n.e_crear and rv.f_eliminar IS NULL

WHERE rv.departamento = '" & departamento & "' AND n.f_crear > @fecha AND d.id_asunto = @id_asunto AND m.e_crear NOT IN (SELECT cod_empleado FROM DodoM_reversiones_grupo_calidad_produccion WHERE departamento = '" & departamento & "')

GROUP BY n.id_datos_caracteristicas_union 
ORDER BY n.id_union
"
            ' No parameters are added. @fecha and @id_asunto are user variables set by the SET
            ' statements at the start of the same batch, and departamento is written straight into
            ' the text.
            Dim cmd As MySqlCommand = New MySqlCommand(query, conn)
            cmd.CommandTimeout = 1500
            ' The SET statements return no result set, so Load fills the DataTable from the SELECT
            ' and reads it fully before the connection closes.
            Using dr As MySqlDataReader = Await cmd.ExecuteReaderAsync()
                dt_resumen_carpetas.Load(dr)
            End Using
        End Using

        Return dt_resumen_carpetas

    End Function


End Class
