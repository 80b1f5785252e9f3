' Helpers for a partial Funciones class: detaching a KeyUp handler, writing status rows for
' unions, reading one document-upload configuration, and building the SQL text for a project's
' measurement structure. The status writer either creates fresh rows with every status at 1 or
' rewrites one chosen status column on the existing rows, and hands the rows to table-writing
' helpers as Hashtables keyed by column name. The structure builder only assembles text. It joins
' up to three SELECT blocks with UNION, then adds a shared ORDER BY and a leading SET of
' @id_asunto. The caller must run the returned statements together in one session, or @id_asunto
' will not be set for the query.
Imports MySqlConnector
Imports DocumentFormat.OpenXml.Vml
Imports DocumentFormat.OpenXml.Drawing.Diagrams
Imports Renci.SshNet
Imports System.Runtime.InteropServices
Imports DocumentFormat.OpenXml.Office2019.Word.Cid
Imports System.Deployment.Application
Imports System.IO.Pipes
Imports System.Web

Partial Public Class Funciones
	''' <summary>
	''' Detaches the given handler from the control's KeyUp event; removing a delegate that was
	''' never attached leaves the event unchanged.
	''' </summary>
	Public Sub EliminarEvento_KeyUp(ByVal control As Control, ByVal evento As KeyEventHandler)
		RemoveHandler control.KeyUp, evento
	End Sub

	''' <summary>
	''' With accion "insert", writes one new status row per id, with all three statuses at 1 and all
	''' three dates set to fecha; estado and tipo_estado are not used on this path. With accion
	''' "update", finds the live status rows of those unions and writes estado and fecha into the
	''' column pair picked by tipo_estado. Returns what the table helper returns; any other accion
	''' returns 0, the default of nuevo_estado.
	''' </summary>
	Public Function añadir_estado_uniones(ByVal accion As String, ByVal ids As List(Of String), ByVal estado As Integer,
									  ByVal tipo_estado As String, ByVal fecha As String) As Integer
		Dim nuevo_estado As Integer
		' A second Funciones with the same asunto, user and client context; the insert path writes
		' through it, while the update path calls this instance's own helper.
		Dim funcion As New Funciones(Me._asunto, Me._auth_id, Me._id_cliente)
		Dim func_tlp As New Funciones_crear_tlp(Me._asunto, Me._auth_id, Me._id_cliente)

		Dim columna_h As String = ""
		Dim columna_f As String = "and g.f_eliminar IS NULL"
		Dim tabla As String = "gstpr_wm_datos_estados_union"
		' tipo_estado picks the status column and the date column written beside it.
		If tipo_estado = "id_estado_activo" Then
			columna_h = "id_estado_activo"
			columna_f = "f_estado_activo"
		ElseIf tipo_estado = "id_estado_ensayo" Then
			columna_h = "id_estado_ensayo"
			columna_f = "f_estado_ensayo"
		ElseIf tipo_estado = "id_estado_fabricacion" Then
			columna_h = "id_estado_fabricacion"
			columna_f = "f_estado_fabricacion"
		End If

		' Only "insert" and "update" are handled; any other text falls through with nothing
		' written.
		Select Case accion
			Case "insert"

				Dim datos As New List(Of Hashtable)
				' Builds one Hashtable per id, so a duplicated id in the list produces two insert
				' rows. Now is read once per row, so the f_crear values may differ slightly across
				' a large batch.
				For Each id As String In ids
					Dim hash As New Hashtable
					hash.Add("id_union", id)
					hash.Add("id_estado_activo", 1)
					hash.Add("f_estado_activo", fecha)
					hash.Add("id_estado_ensayo", 1)
					hash.Add("f_estado_ensayo", fecha)
					hash.Add("id_estado_fabricacion", 1)
					hash.Add("f_estado_fabricacion", fecha)
					hash.Add("e_crear", Me._auth_id)
					hash.Add("f_crear", Now)
					datos.Add(hash)
				Next

				nuevo_estado = funcion.insert_multiple_tabla(datos, tabla)
			Case "update"

				Dim tabla_estados As New List(Of Hashtable)
				' Ids that do not parse as Long are dropped before joining, so only numeric text
				' reaches the IN list; for example {"12","x","30"} gives "12,30".
				Dim ruta As String = String.Join(",", ids.Where(Function(x) Long.TryParse(x, Nothing)))
				' Sin ids no hay fila de estado que actualizar (IN () sería un SQL inválido).
				If ruta = "" Then Return 0
				Dim ruta_estado As New DataTable
				' Only rows without f_eliminar are read. If a union has several live status rows,
				' each one is found here and updated below.
				ruta_estado = funcion.Consulta_datatable("SELECT id_estado_union, id_union, " & columna_h & " FROM gstpr_wm_datos_estados_union WHERE 
f_eliminar IS NULL AND id_union IN (" & ruta & ");")

				Dim rutas_1 As New List(Of Hashtable)
				' Each row becomes a one-entry Hashtable mapping id_estado_union to id_union. The
				' loop below uses only the key, so the union id is never written back.
				For Each row As DataRow In ruta_estado.Rows
					Dim newhash As New Hashtable
					newhash.Add(row.Item("id_estado_union"), row.Item("id_union"))
					rutas_1.Add(newhash)
				Next

				' Each status row yields one update row holding its id_estado_union, the chosen
				' status column and date column, and the author and timestamp.
				For Each fila_ruta As Hashtable In rutas_1
					For Each id_estados As DictionaryEntry In fila_ruta
						Dim newhash As New Hashtable
						newhash.Add("id_estado_union", id_estados.Key)
						newhash.Add(columna_h, estado)
						newhash.Add(columna_f, fecha)
						newhash.Add("e_crear", Me._auth_id)
						newhash.Add("f_crear", Now)
						tabla_estados.Add(newhash)
					Next
				Next

				' Passes id_estado_union as the helper's key-column argument, together with the
				' update rows.
				nuevo_estado = update_insert_select_multiple_tabla(tabla_estados, tabla, "id_estado_union")
		End Select
		Return nuevo_estado
	End Function

	''' <summary>
	''' Returns the four upload fields for the given file type, or an empty Hashtable when no live
	''' row matches. A second matching row makes Hashtable.Add throw, because the keys are already
	''' present.
	''' </summary>
	Public Function consulta_id_gestordocumental(ByVal id_tipo_fichero As Integer) As Hashtable
		Dim hash_gestor As New Hashtable
		' Opens its own connection, which is closed again before the method returns.
		Dim conn As New Conexion(Nothing)
		If conn.IsOpen() = False Then
			conn.AbrirConexion(True)
		End If
		Dim sql_query As String = "SELECT u.* FROM gestorDocumental_gestion_upload AS u WHERE u.id_tipo_fichero = " & id_tipo_fichero & " AND u.f_eliminar IS NULL;"
		Dim reader As MySqlDataReader = conn.Consulta(sql_query)

		While reader.Read() = True
			hash_gestor.Add("id_gestordocumental", reader("id_gestordocumental"))
			hash_gestor.Add("documento", reader("documento"))
			hash_gestor.Add("tabla_upload", reader("tabla_upload"))
			hash_gestor.Add("id_ruta", reader("id_ruta"))
		End While

		' The reader is closed first and then the connection. An exception during the read loop
		' skips both calls.
		reader.Close()
		conn.CerrarConexion()

		Return hash_gestor
	End Function

	''' <summary>
	''' Builds, but does not run, one SQL text for project id_asunto. Each desgl flag set to 1 adds
	''' a block: union-level rows, equipment with no isometric tasks, and MTO material quantities.
	''' desgl_uniones sets the grouping of the union block, is_welding_book filters it, and
	''' nivel_desglose picks a HAVING filter by area, isometric or circuit. Returns Nothing after
	''' showing a message when no block is chosen.
	''' </summary>
	Public Function consulta_estructura_mediciones_proyecto(ByVal id_asunto As Integer,
										ByVal desgl_uniones As Integer, ByVal desgl_isometricos As Integer,
										ByVal desgl_equipos As Integer, ByVal desgl_mto As Integer, ByVal is_welding_book As Integer,
										 ByVal nivel_desglose As Integer, ByVal area As Integer,
										 ByVal isometrico As Integer, ByVal circuito As Integer) As String
		Dim sqlquery As String
		Dim sql_q As String = ""
		Dim sql_iso As String = ""
		Dim sql_eq As String = ""
		Dim sql_mto As String = ""

		' Counts the chosen blocks, assuming each flag is 0 or 1; for example isometrics 1,
		' equipment 0 and MTO 1 gives 2, which selects the two-block join below.
		Dim total_sums As Integer = desgl_isometricos + desgl_equipos + desgl_mto

		'Añadido agrupador por union
		Dim sql_grupos As String = ""
		' Used only by the union block. Grouping by union as well keeps one row per union instead
		' of one per isometric; any other value leaves the block ungrouped.
		Select Case desgl_uniones
			Case 0
				sql_grupos = " GROUP BY n.id_isometrico "
			Case 1
				sql_grupos = " GROUP BY n.id_isometrico, n.id_union "
		End Select

		Dim sql_case As String = ""
		' The same HAVING text is appended to every chosen block, so each one filters on its own
		' output columns. Level 0 adds no filter.
		Select Case nivel_desglose
			Case 0
				sql_case = ""
			Case 1
				sql_case = " HAVING id_contrato_unidad = " & area & " "
			Case 2
				sql_case = " HAVING id_isometrico = " & isometrico & " "
			Case 3
				Dim lista_uniones = New List(Of String)
				' Collects the live union ids of the circuit. An empty list becomes IN (NULL),
				' which matches no row, so the result is empty rather than a syntax error.
				lista_uniones = consulta_lista_string_campo_definido("SELECT id_union FROM gstpr_wm_uniones WHERE f_eliminar IS NULL AND id_circuito = " & circuito & ";", "id_union")
				sql_case = " HAVING id_union IN (" & If(lista_uniones.Count = 0, "NULL", String.Join(",", lista_uniones)) & ") "
		End Select

		Dim sql_switch_iso As String = ""
		' Applies only to the union block; both the union and its isometric must be flagged for
		' the welding book.
		Select Case is_welding_book
			Case 0
				sql_switch_iso = ""
			Case 1
				sql_switch_iso = " WHERE n.is_wb_union = '1' AND n.is_wb_iso = '1' "
		End Select


		' CTE uniones gives one row per live union, with its measurement combination and the
		' unit-of-measure group whose inicio–fin range holds the union's weight. iso_eq_tar links
		' equipment to tasks typed against isometrics. The final SELECT joins them by isometric.
		' hash_unico is SHA2 over four concatenated SHA2 values (combination, equipment type, unit
		' group, task type), with '0' for any missing part; a union with no equipment hashes '0'
		' for the type and the task.
		If desgl_isometricos = 1 Then
			sql_iso = " WITH uniones as (SELECT d.id_contrato_unidad, r.cod_unidad, i.id_isometrico, i.cod_isometrico, rv.revision, u.id_union, h.id_combinaciones, u.cod_union, g.Preciario as id_preciario, m.id_grupo_unidad_medida, u.is_welding_book as is_wb_union, i.is_welding_book as is_wb_iso
		FROM gstpr_wm_isometricos AS i
		LEFT JOIN gstpr_wm_uniones as u on u.id_isometrico=i.id_isometrico
		LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales as g on g.id_union=u.id_union AND g.f_eliminar IS NULL
        LEFT JOIN gstpr_wm_revision_isometrico as rv on rv.id_isometrico=i.id_isometrico and rv.f_eliminar IS NULL
		LEFT JOIN DodoM_mediciones_combinaciones_hash as h on h.hash_caracteristica=g.hash_caracteristica and h.f_eliminar IS NULL AND h.hash_caracteristica IN (SELECT g.hash_caracteristica
		FROM gstpr_wm_uniones as u
		LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales as g on g.id_union=u.id_union AND g.f_eliminar IS NULL 
		WHERE u.f_eliminar IS NULL AND u.id_isometrico IN (SELECT id_isometrico FROM gstpr_wm_isometricos WHERE f_eliminar IS NULL AND id_asunto =@id_asunto))
		LEFT JOIN DodoM_mediciones_grupo_unidad_medida_datos as m on m.id_unidad_medida=g.unidad_medida AND g.peso BETWEEN m.inicio and m.fin
		LEFT JOIN DodoM_norravex_contrato_unidad AS d ON d.id_contrato_unidad=i.id_contrato_unidad
		LEFT JOIN DodoM_norravex_unidad AS r ON r.id_unidad = d.id_unidad AND r.f_eliminar IS NULL
		WHERE i.f_eliminar IS NULL AND u.f_eliminar IS NULL AND i.id_isometrico IN (SELECT id_isometrico FROM gstpr_wm_isometricos WHERE f_eliminar IS NULL AND id_asunto =@id_asunto) 
		GROUP BY i.id_isometrico, u.id_union),
		
		iso_eq_tar as (SELECT DISTINCT
		equipos.id_contrato_unidad,
		tareas_iso.id_isometrico,
		equipos.id_unidad_equipo,
		equipos.id_tipo_equipo,
		equipos.id_unidad,
		tareas_iso.id_tipificado_tarea,
		tareas_iso.id_tarea_tipo,
		equipos.UNIDAD,
		equipos.cod_tipo_equipo AS TIPO_EQUIPO,
		equipos.cod_equipo AS EQUIPO,
		tareas_iso.descripcion AS TAREA,
		tareas_iso.cod_isometrico AS ISOMETRICO 		
		-- , COUNT(a.id_isometrico) over t_e as isometricos_en_equipo
	FROM ( SELECT u.id_contrato_unidad, u.id_unidad_equipo, e.id_equipo, q.id_tipo_equipo, r.id_unidad, r.cod_unidad as UNIDAD, q.cod_tipo_equipo, e.cod_equipo, d.id_contrato_cliente 
								FROM DodoM_norravex_unidad_equipo AS u
								LEFT JOIN DodoM_norravex_equipos AS e ON e.id_equipo = u.id_equipo AND e.f_eliminar IS NULL 
								LEFT JOIN DodoM_norravex_tipo_equipo AS q ON q.id_tipo_equipo = e.id_tipo_equipo AND q.f_eliminar IS NULL 
								INNER JOIN DodoM_norravex_contrato_unidad AS d ON d.id_contrato_unidad=u.id_contrato_unidad AND d.id_contrato_cliente IN ( SELECT id_contrato_cliente FROM DodoM_contrato_cliente WHERE id_asunto = @id_asunto ) AND u.f_eliminar IS NULL
		LEFT JOIN DodoM_norravex_unidad AS r ON r.id_unidad = d.id_unidad AND r.f_eliminar IS NULL
								WHERE	u.f_eliminar IS NULL AND u.id_contrato_unidad IN (	SELECT id_contrato_unidad 
			FROM
				DodoM_norravex_contrato_unidad 
			WHERE
			id_contrato_cliente IN ( SELECT id_contrato_cliente FROM DodoM_contrato_cliente WHERE id_asunto = @id_asunto )) ORDER BY id_unidad_equipo) AS equipos 
			
		LEFT JOIN (SELECT t.id_tarea_tipo, t.id_tipificado_tarea, t.id_unidad_equipo, i.id_isometrico, tp.descripcion, i.cod_isometrico FROM DodoM_norravex_unidad_equipo AS e LEFT JOIN DodoM_tipificado_tareas AS t ON t.id_unidad_equipo = e.id_unidad_equipo AND t.f_eliminar IS NULL LEFT JOIN DodoM_tipificado_tareas_iso AS ti ON ti.id_tipificado_tarea = t.id_tipificado_tarea AND ti.f_eliminar IS NULL LEFT JOIN gstpr_wm_isometricos AS i ON i.id_isometrico = ti.id_isometrico LEFT JOIN DodoM_tipificado_tareas_tipo as tp on tp.id_tarea_tipo=t.id_tarea_tipo and tp.f_eliminar IS NULL WHERE e.f_eliminar IS NULL AND e.id_contrato_unidad IN ( SELECT id_contrato_unidad FROM DodoM_norravex_contrato_unidad WHERE id_contrato_cliente IN ( SELECT id_contrato_cliente FROM DodoM_contrato_cliente WHERE id_asunto = @id_asunto )) HAVING id_isometrico IS NOT NULL) as tareas_iso ON tareas_iso.id_unidad_equipo = equipos.id_unidad_equipo 
	WHERE
		equipos.id_contrato_cliente IN ( SELECT id_contrato_cliente FROM DodoM_contrato_cliente WHERE id_asunto = @id_asunto ) 
	
	-- window t_e as (PARTITION BY id_unidad_equipo ORDER BY a.id_tipificado_tarea)
	ORDER BY
		id_contrato_unidad ASC,
		id_tipo_equipo ASC,
		id_unidad_equipo DESC, 
		id_isometrico ASC )
		
		SELECT DISTINCT
		n.id_isometrico,
		n.id_union,
		IFNULL(n.id_contrato_unidad,zz.id_contrato_unidad) as id_contrato_unidad,
		zz.id_unidad_equipo,
		zz.id_tipo_equipo,
		zz.id_tarea_tipo,
		zz.id_tipificado_tarea,
		IFNULL(n.cod_unidad, zz.UNIDAD) as UNIDAD,
		zz.TIPO_EQUIPO,
		zz.EQUIPO,
		zz.TAREA,
		n.cod_isometrico AS ISOMETRICO,
        n.revision,
		SHA2(CONCAT(SHA2(IFNULL(n.id_combinaciones, '0'),256), SHA2(IFNULL(zz.id_tipo_equipo, '0'),256), SHA2(IFNULL(n.id_grupo_unidad_medida, '0'),256), SHA2(IFNULL(zz.id_tarea_tipo, '0'),256)),256) as hash_unico,
		n.cod_union, 
		n.id_preciario 
		, NULL as tipo_pieza
, NULL as id_material
, NULL as descripcion
, NULL as cantidad
, NULL as diametro
	FROM
	 uniones as n 
	LEFT JOIN iso_eq_tar as zz on zz.id_isometrico=n.id_isometrico 
	" & sql_switch_iso & sql_grupos & sql_case
		End If

		' Lists equipment under the project's client contracts whose join to isometric tasks found
		' nothing (a.id_isometrico is null). Its hash uses '0' for both the combination and the
		' unit group.
		If desgl_equipos = 1 Then
			sql_eq = " SELECT DISTINCT
		a.id_isometrico,
		NULL as id_union,
		b.id_contrato_unidad,		
		b.id_unidad_equipo,
		b.id_tipo_equipo,
		a.id_tarea_tipo,
		a.id_tipificado_tarea,
		b.UNIDAD,
		b.cod_tipo_equipo AS TIPO_EQUIPO,
		b.cod_equipo AS EQUIPO,
		a.descripcion AS TAREA,
		a.cod_isometrico AS ISOMETRICO, 
        a.revision,
		SHA2(CONCAT(SHA2('0',256), SHA2(IFNULL(b.id_tipo_equipo, '0'),256), SHA2('0',256), SHA2(IFNULL(a.id_tarea_tipo, '0'),256)),256) as hash_unico,
		NULL as cod_union, 
		NULL as id_preciario 
, NULL as tipo_pieza
, NULL as id_material
, NULL as descripcion
, NULL as cantidad
, NULL as diametro
		-- , COUNT(a.id_isometrico) over t_e as isometricos_en_equipo
	FROM ( SELECT u.id_contrato_unidad, u.id_unidad_equipo, e.id_equipo, q.id_tipo_equipo, r.cod_unidad as UNIDAD, q.cod_tipo_equipo, e.cod_equipo, d.id_contrato_cliente 
								FROM DodoM_norravex_unidad_equipo AS u
								LEFT JOIN DodoM_norravex_equipos AS e ON e.id_equipo = u.id_equipo AND e.f_eliminar IS NULL 
								LEFT JOIN DodoM_norravex_tipo_equipo AS q ON q.id_tipo_equipo = e.id_tipo_equipo AND q.f_eliminar IS NULL 
								LEFT JOIN DodoM_norravex_contrato_unidad AS d ON d.id_contrato_unidad=u.id_contrato_unidad
		LEFT JOIN DodoM_norravex_unidad AS r ON r.id_unidad = d.id_unidad AND r.f_eliminar IS NULL
								WHERE	u.f_eliminar IS NULL AND u.id_contrato_unidad IN (	SELECT id_contrato_unidad 
			FROM
				DodoM_norravex_contrato_unidad 
			WHERE
			id_contrato_cliente IN ( SELECT id_contrato_cliente FROM DodoM_contrato_cliente WHERE id_asunto = @id_asunto )) ORDER BY id_unidad_equipo) AS b 
			
		LEFT JOIN (SELECT t.id_tarea_tipo, t.id_tipificado_tarea, t.id_unidad_equipo, i.id_isometrico, tp.descripcion, i.cod_isometrico, rv.revision FROM DodoM_norravex_unidad_equipo AS e 
        LEFT JOIN DodoM_tipificado_tareas AS t ON t.id_unidad_equipo = e.id_unidad_equipo AND t.f_eliminar IS NULL LEFT JOIN DodoM_tipificado_tareas_iso AS ti ON ti.id_tipificado_tarea = t.id_tipificado_tarea AND ti.f_eliminar IS NULL 
        LEFT JOIN gstpr_wm_isometricos AS i ON i.id_isometrico = ti.id_isometrico LEFT JOIN gstpr_wm_revision_isometrico as rv on rv.id_isometrico=i.id_isometrico and rv.f_eliminar IS NULL LEFT JOIN DodoM_tipificado_tareas_tipo as tp on tp.id_tarea_tipo=t.id_tarea_tipo and tp.f_eliminar IS NULL 
        WHERE e.f_eliminar IS NULL AND e.id_contrato_unidad IN ( SELECT id_contrato_unidad FROM DodoM_norravex_contrato_unidad WHERE id_contrato_cliente IN ( SELECT id_contrato_cliente FROM DodoM_contrato_cliente WHERE id_asunto = @id_asunto )) HAVING id_isometrico IS NOT NULL) as a ON a.id_unidad_equipo = b.id_unidad_equipo 
	WHERE
		b.id_contrato_cliente IN ( SELECT id_contrato_cliente FROM DodoM_contrato_cliente WHERE id_asunto = @id_asunto ) and a.id_isometrico is null " & sql_case
		End If

		' Sums MTO quantities per isometric, diameter and piece type, only for Tuberia, Accesorio
		' and Chapa. When avance is present the quantity is scaled by it: avance 0.5 on cantidad
		' 10 counts 5, and a null avance counts the full 10. The hash uses the material's
		' combination, equipment type, '0' for the unit group, and task type.
		If desgl_mto = 1 Then
			sql_mto = " SELECT 
		m.id_isometrico,
    NULL as id_union,
		b.id_contrato_unidad,		
		b.id_unidad_equipo,
		b.id_tipo_equipo,
		a.id_tarea_tipo,
		a.id_tipificado_tarea,
		b.UNIDAD,
		b.cod_tipo_equipo AS TIPO_EQUIPO,
		b.cod_equipo AS EQUIPO,
		a.descripcion AS TAREA,
		a.cod_isometrico AS ISOMETRICO,
        a.revision
, SHA2(CONCAT(SHA2(IFNULL(hs.id_combinaciones, '0'),256), SHA2(IFNULL(b.id_tipo_equipo, '0'),256), SHA2('0',256), SHA2(IFNULL(a.id_tarea_tipo, '0'),256)),256)  as hash_unico
, NULL as cod_union
, NULL as id_preciario 
, c.tipo_pieza
, m.id_material
, c.descripcion
, sum(if(not isnull(c.avance), c.avance * m.cantidad, m.cantidad)) as cantidad
, d.diametro_centesimal as diametro 

FROM DodoM_control_materiales_MTO_gestion as m
LEFT JOIN gstpr_prod_list_material_cliente as c on c.id_material=m.id_material
LEFT JOIN DodoM_mediciones_combinaciones_hash as hs on hs.hash_caracteristica=c.hash_caracteristica AND hs.hash_caracteristica IN (SELECT m.hash_caracteristica
		FROM gstpr_prod_list_material_cliente as m
		WHERE m.f_eliminar IS NULL )
LEFT JOIN gstpr_iso_diametros as d on d.id_diametro=c.id_diametro
LEFT JOIN (SELECT t.id_tarea_tipo, t.id_tipificado_tarea, t.id_unidad_equipo, i.id_isometrico, tp.descripcion, i.cod_isometrico, rv.revision FROM DodoM_norravex_unidad_equipo AS e 
LEFT JOIN DodoM_tipificado_tareas AS t ON t.id_unidad_equipo = e.id_unidad_equipo AND t.f_eliminar IS NULL LEFT JOIN DodoM_tipificado_tareas_iso AS ti ON ti.id_tipificado_tarea = t.id_tipificado_tarea AND ti.f_eliminar IS NULL 
LEFT JOIN gstpr_wm_isometricos AS i ON i.id_isometrico = ti.id_isometrico LEFT JOIN gstpr_wm_revision_isometrico as rv on rv.id_isometrico=i.id_isometrico and rv.f_eliminar IS NULL 
LEFT JOIN DodoM_tipificado_tareas_tipo as tp on tp.id_tarea_tipo=t.id_tarea_tipo and tp.f_eliminar IS NULL WHERE e.f_eliminar IS NULL AND e.id_contrato_unidad IN ( SELECT id_contrato_unidad FROM DodoM_norravex_contrato_unidad WHERE id_contrato_cliente IN ( SELECT id_contrato_cliente FROM DodoM_contrato_cliente WHERE id_asunto = @id_asunto )) HAVING id_isometrico IS NOT NULL) as a ON a.id_isometrico = m.id_isometrico 
LEFT JOIN ( SELECT u.id_contrato_unidad, u.id_unidad_equipo, e.id_equipo, q.id_tipo_equipo, r.cod_unidad as UNIDAD, q.cod_tipo_equipo, e.cod_equipo, d.id_contrato_cliente 
								FROM DodoM_norravex_unidad_equipo AS u
								LEFT JOIN DodoM_norravex_equipos AS e ON e.id_equipo = u.id_equipo AND e.f_eliminar IS NULL 
								LEFT JOIN DodoM_norravex_tipo_equipo AS q ON q.id_tipo_equipo = e.id_tipo_equipo AND q.f_eliminar IS NULL 
								LEFT JOIN DodoM_norravex_contrato_unidad AS d ON d.id_contrato_unidad=u.id_contrato_unidad
		LEFT JOIN DodoM_norravex_unidad AS r ON r.id_unidad = d.id_unidad AND r.f_eliminar IS NULL
								WHERE	u.f_eliminar IS NULL AND u.id_contrato_unidad IN (	SELECT id_contrato_unidad 
			FROM
				DodoM_norravex_contrato_unidad 
			WHERE
			id_contrato_cliente IN ( SELECT id_contrato_cliente FROM DodoM_contrato_cliente WHERE id_asunto = @id_asunto )) ORDER BY id_unidad_equipo) AS b on b.id_unidad_equipo = a.id_unidad_equipo 
	
WHERE m.id_isometrico IN (SELECT id_isometrico FROM gstpr_wm_isometricos WHERE f_eliminar IS NULL AND id_asunto=@id_asunto) AND c.tipo_pieza IN ('Tuberia', 'Accesorio', 'Chapa')
GROUP BY m.id_isometrico,  c.id_diametro, c.tipo_pieza " & sql_case
		End If
		' Every block returns the same columns in the same order, which UNION requires. With one
		' block chosen the other strings are empty, so plain concatenation is enough. UNION also
		' drops rows that are identical across blocks.
		Select Case total_sums
			Case 0
				MsgBox("Not hay datos para procesar. Proceso cancelado")
				Return Nothing
			Case 1
				sql_q = sql_iso & sql_eq & sql_mto
			Case 2
				' Exactly one of the three flags is 0 here, and the matching branch joins the
				' other two blocks.
				If desgl_isometricos = 0 Then
					sql_q = sql_eq & " UNION " & sql_mto
				End If
				If desgl_equipos = 0 Then
					sql_q = sql_iso & " UNION " & sql_mto
				End If
				If desgl_mto = 0 Then
					sql_q = sql_iso & " UNION " & sql_eq
				End If
			Case 3
				sql_q = sql_iso & " UNION " & sql_eq & " UNION " & sql_mto
		End Select


		' Sorts the whole combined result by output column name; it follows the last block, after
		' any HAVING text.
		Dim sql_orderby As String = " ORDER BY
    		id_contrato_unidad ASC,
    		id_tipo_equipo ASC,
    		id_unidad_equipo DESC, 
    		id_isometrico ASC"
		' Puts the project id into a session variable that every @id_asunto in the blocks reads.
		' For example, id_asunto 7 gives "SET @id_asunto:=7;" followed by the query.
		sqlquery = "SET @id_asunto:=" & id_asunto & ";" & sql_q & sql_orderby
		Return sqlquery
	End Function

End Class
