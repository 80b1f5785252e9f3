' Builds the SQL text behind welding-book listings for one project (asunto) and links union
' characteristic hashes to measurement combinations. The three consulta functions only return
' query strings with the numeric id spliced in, and the caller runs them. The linking method reads
' each combination's grouped criteria and turns them into a filter on the union characteristics
' table. It gathers the distinct hash_caracteristica values that match, drops pairs already stored
' in DodoM_mediciones_combinaciones_hash by comparing them with HashtableEquals, and bulk-inserts
' the rest through a new Funciones instance built from the same _asunto, _auth_id and _id_cliente.
Imports System.Data.SqlClient
Imports System.IO.Compression

Imports System.Runtime.InteropServices
Imports DocumentFormat.OpenXml
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.html
Imports DataGridViewAutoFilter
Imports DocumentFormat.OpenXml.Drawing.Diagrams
Imports System.Security.Claims
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports Renci.SshNet
Imports Renci.SshNet.Sftp
Imports DocumentFormat.OpenXml.Office2010.Excel
Imports OpenPop.Pop3

Partial Public Class Funciones


    ''' <summary>
    ''' Returns one of two MySQL-dialect queries, each yielding one row per union and required test
    ''' (GROUP BY u.id_union, r.id_end_requerido). For id_end 3, 4 or 14, placas is 1 when
    ''' tipo_union is 7 and otherwise the diameter's plate count. placas_A caps SUM(s.resultado) at
    ''' that value: with d.placas = 4, a sum of 6 gives 4 and a sum of 2 gives 2. sectores lists the
    ''' distinct RX sector codes whose result is 0 and which belong to a linked report.
    ''' </summary>
    Function consulta_weldingbook(ByVal id_asunto As Int32, ByVal solvirel As Boolean) As String
        Dim consulta_1 As String = ""

        ' With solvirel False, INFORME and fecha come only from the report, so both stay NULL when
        ' no report is linked. Isometrics are matched by id_asunto alone, without the f_eliminar
        ' filter.
        If solvirel = False Then
            consulta_1 = "SELECT 
u.id_union
, r.id_end_requerido
, r.id_end
, e.cod_soldador as SOLDADOR1
, IFNULL(pu.tubero1, IFNULL(pu.soldador1, pu.montador1)) as TUBERO
, replace(pu.fecha_soldado, '/','-') as F_SOLDADO
, replace(IFNULL(pu.fecha_armado, IFNULL(pu.fecha_embridado, NULL)), '/','-') as _FABRICACION
, GROUP_CONCAT(DISTINCT IF(s.resultado=0 and not ri.id_end_informe is null, sx.cod_sector_rx, Null)) as sectores
, IF(r.id_end IN (3,4,14), IF(g.tipo_union=7, 1, d.placas), NULL) as placas
, IF(r.id_end IN (3,4,14), IF(SUM(s.resultado)>IF(r.id_end IN (3,4,14), IF(g.tipo_union=7, 1, d.placas), NULL), IF(g.tipo_union=7, 1, d.placas), SUM( s.resultado)), NULL) as placas_A
, 'X' as REQ
, c.valor as fecha
, i.cod_end_informe as INFORME
, ri.id_end_informe
FROM gstpr_wm_uniones as u 
LEFT JOIN gstpr_wm_end_requeridos as r on r.id_union=u.id_union AND r.f_eliminar IS NULL
LEFT JOIN gstpr_wm_end_requeridos_r_i as ri on ri.id_end_requerido=r.id_end_requerido AND ri.f_eliminar IS NULL
LEFT JOIN gstpr_wm_end_sectores as s on s.id_end_requerido=r.id_end_requerido AND s.f_eliminar IS NULL AND s.id_end_requerido_r_i=ri.id_end_requerido_r_i
LEFT JOIN gstpr_wm_sectores_rx as sx on sx.id_sector_rx=s.id_sector_rx 
LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales as g on g.id_union=u.id_union and g.f_eliminar IS NULL
LEFT JOIN gstpr_iso_diametros as d on d.id_diametro=g.diametro
LEFT JOIN gstpr_wm_end_informes as i on i.id_end_informe=ri.id_end_informe and i.f_eliminar IS NULL
LEFT JOIN gstpr_wm_datos_caracteristicas_end_informe as c on c.id_end_informe=i.id_end_informe AND c.id_caracteristica=91 and c.f_eliminar IS NULL
LEFT JOIN gstpr_wm_datos_produccion_union as pu on pu.id_union=u.id_union and pu.f_eliminar IS NULL
LEFT JOIN empleados as e on e.cod_empleado=pu.soldador1
WHERE u.id_union IN (SELECT id_union FROM gstpr_wm_uniones WHERE id_isometrico IN (SELECT id_isometrico FROM gstpr_wm_isometricos WHERE id_asunto = " & id_asunto & ") ORDER BY id_union ASC) 
GROUP BY u.id_union, r.id_end_requerido;"

        Else
            ' With solvirel True, three things change: INFORME falls back to the remittance code
            ' (cod_end_remesa) when no report exists, fecha becomes an empty string instead of
            ' NULL, and isometrics marked deleted (f_eliminar set) are left out.
            consulta_1 = "SELECT 
            u.id_union
            , r.id_end_requerido
            , r.id_end
            , e.cod_soldador as SOLDADOR1
            , IFNULL(pu.tubero1, IFNULL(pu.soldador1, pu.montador1)) as TUBERO
            , replace(pu.fecha_soldado, '/','-') as F_SOLDADO
            , replace(IFNULL(pu.fecha_armado, IFNULL(pu.fecha_embridado, NULL)), '/','-') as _FABRICACION
            , GROUP_CONCAT(DISTINCT IF(s.resultado=0 and not ri.id_end_informe is null, sx.cod_sector_rx, Null)) as sectores
            , IF(r.id_end IN (3,4,14), IF(g.tipo_union=7, 1, d.placas), NULL) as placas
            , IF(r.id_end IN (3,4,14), IF(SUM( s.resultado)>IF(r.id_end IN (3,4,14), IF(g.tipo_union=7, 1, d.placas), NULL), IF(g.tipo_union=7, 1, d.placas), SUM( s.resultado)), NULL) as placas_A, 'X' as REQ
            , IFNULL(c.valor, '') as fecha
            , IFNULL(i.cod_end_informe, m.cod_end_remesa) as INFORME
            , ri.id_end_informe
            FROM gstpr_wm_uniones as u 
            LEFT JOIN gstpr_wm_end_requeridos as r on r.id_union=u.id_union AND r.f_eliminar IS NULL
            LEFT JOIN gstpr_wm_end_requeridos_r_i as ri on ri.id_end_requerido=r.id_end_requerido AND ri.f_eliminar IS NULL
            LEFT JOIN gstpr_wm_end_sectores as s on s.id_end_requerido=r.id_end_requerido AND s.f_eliminar IS NULL AND s.id_end_requerido_r_i=ri.id_end_requerido_r_i
            LEFT JOIN gstpr_wm_sectores_rx as sx on sx.id_sector_rx=s.id_sector_rx 
            LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales as g on g.id_union=u.id_union and g.f_eliminar IS NULL
            LEFT JOIN gstpr_iso_diametros as d on d.id_diametro=g.diametro
            LEFT JOIN gstpr_wm_end_informes as i on i.id_end_informe=ri.id_end_informe and i.f_eliminar IS NULL
            LEFT JOIN gstpr_wm_datos_caracteristicas_end_informe as c on c.id_end_informe=i.id_end_informe AND c.id_caracteristica=91 and c.f_eliminar IS NULL
            LEFT JOIN gstpr_wm_end_remesas as m on m.id_end_remesa=ri.id_end_remesa and m.f_eliminar IS NULL
            LEFT JOIN gstpr_wm_datos_caracteristicas_end_remesa as cm on cm.id_end_remesa=m.id_end_remesa AND cm.id_caracteristica=85 and cm.f_eliminar IS NULL
            LEFT JOIN gstpr_wm_datos_produccion_union as pu on pu.id_union=u.id_union and pu.f_eliminar IS NULL
            LEFT JOIN empleados as e on e.cod_empleado=pu.soldador1
            WHERE u.id_union IN (SELECT id_union FROM gstpr_wm_uniones WHERE id_isometrico IN (SELECT id_isometrico FROM gstpr_wm_isometricos WHERE f_eliminar IS NULL AND id_asunto = " & id_asunto & ") ORDER BY id_union ASC) 
            GROUP BY u.id_union, r.id_end_requerido;"

        End If

        ' Nothing is executed here. Because id_asunto is an Int32, the concatenated text is always
        ' a plain integer literal.
        Return consulta_1

    End Function


    ''' <summary>
    ''' Returns a query giving one row per non-deleted union of the project's live isometrics.
    ''' schedule falls back to rating when the union has none. The WPS is found through the
    ''' combination of specification and union type. HOJA is the last '-' segment of the isometric
    ''' code when that segment starts with 'H', so "A-12-H3" gives "H3" and "A-12-3" gives an empty
    ''' string. SERVICIO comes from a derived table that maps line numbers to fluid codes.
    ''' </summary>
    Function consulta_datos_union_welding_book(ByVal id_asunto As Int32) As String

        Dim query As String = "SELECT DISTINCT
        u.id_union
        , u.cod_union
        , t.tipo_union
        , d.diametro_pulgadas as diametro
        , IFNULL(s.`schedule`, r.rating) as `schedule`
        , b.cod_ubicacion as Ubicacion
        , g.tie_in
        , m.material
        , r.rating
        , e.cod_especificacion as ESPECIFICACION
        , l.linea AS LINEA
        , c.cod_circuito AS CIRCUITO
        , p.presion_prueba as PRESION_PRUEBA
        , cc.categoria as CATEGORIA
        , cw.procedimiento as WPS
        , IF(ISNULL(cw.metal_aportacion_electrodo), b1.material_base, CONCAT_WS('/', b1.material_base, b2.material_base)) as DESCR_MATERIALAPORTE
        , IF(ISNULL(cw.metal_aportacion_electrodo), mc1.colada, CONCAT_WS('/', mc1.colada, mc2.colada)) as COLADAAPORTE
        , nl.cod_n_linea  as N_LINEA
        , lc.cod_circ_fluido as SERVICIO
        , IF(NOT LEFT(SUBSTRING_INDEX(i.cod_isometrico, '-', -1), 1) = 'H', '', SUBSTRING_INDEX(i.cod_isometrico, '-', -1)) as HOJA
        , g.autorizacion_cambio as ORDEN_TRABAJO
        FROM gstpr_wm_uniones as u
        JOIN gstpr_wm_isometricos as i on i.id_isometrico=u.id_isometrico and i.f_eliminar IS NULL AND i.id_asunto = " & id_asunto & "
        LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales as g on g.id_union=u.id_union and g.f_eliminar IS NULL
        LEFT JOIN gstpr_iso_tipo_union as t on t.id_tipo_union=g.tipo_union
        LEFT JOIN gstpr_iso_diametros as d on d.id_diametro=g.diametro
        LEFT JOIN gstpr_iso_schedule as s on s.id_schedule=g.schedule
        LEFT JOIN gstpr_wm_ubicacion as b on b.id_ubicacion =g.zona_trabajo
        LEFT JOIN gstpr_iso_material as m on m.id_material=g.material
        LEFT JOIN gstpr_iso_rating as r on r.id_rating=g.rating
        LEFT JOIN gstpr_wm_circuitos as c on c.id_circuito=u.id_circuito AND c.f_eliminar IS NULL
        LEFT JOIN gstpr_wm_datos_caracteristicas_isometrico_generales as gi on gi.id_isometrico=u.id_isometrico and gi.f_eliminar IS NULL
        LEFT JOIN gstpr_iso_linea l ON l.id_linea = gi.linea AND l.f_eliminar IS NULL AND l.id_asunto = " & id_asunto & " 
        LEFT JOIN DodoM_lineaswm_numero_linea nl ON nl.id_n_linea = l.id_n_linea AND nl.f_eliminar IS NULL
        LEFT JOIN gstpr_wm_uniones_especificacion as e on e.id_especificacion=g.cod_especificacion
        LEFT JOIN DodoM_circuitos_datos_pruebas as p on p.id_circuito=c.id_circuito and p.f_eliminar IS NULL
        LEFT JOIN DodoM_circuitos_categoria as cc on cc.id_circ_categoria=p.id_circ_categoria
        LEFT JOIN DodoM_combinaciones_wps_hash as w on w.id_especificacion=g.cod_especificacion AND w.id_tipo_union = g.tipo_union AND w.f_eliminar IS NULL
        LEFT JOIN gstpr_calidad_wps as cw on cw.id_wps=w.id_wps
        LEFT JOIN gstpr_calidad_material_base as b1 on b1.id_material_base=cw.metal_aportacion_varilla
        LEFT JOIN gstpr_calidad_material_base as b2 on b2.id_material_base=cw.metal_aportacion_electrodo
        LEFT JOIN gstpr_calidad_material_base_coladas_tipo_asunto as mc1 on mc1.id_material_base=cw.metal_aportacion_varilla AND mc1.id_asunto = " & id_asunto & "
        LEFT JOIN gstpr_calidad_material_base_coladas_tipo_asunto as mc2 on mc2.id_material_base=cw.metal_aportacion_electrodo AND mc2.id_asunto = " & id_asunto & "	
        LEFT JOIN (SELECT lc.id_n_linea, f.cod_circ_fluido FROM gstpr_iso_linea_copy1 as lc
		LEFT JOIN DodoM_lineaswm_fluidos as f on f.id_circ_fluido=lc.id_circ_fluido AND lc.f_eliminar IS NULL) as lc on lc.id_n_linea=l.id_n_linea
        WHERE u.f_eliminar IS NULL 
        GROUP BY u.id_union"
        ' Filler material and heat columns show only the rod value when the WPS has no electrode,
        ' and "rod/electrode" otherwise. CONCAT_WS skips a NULL side, so a missing electrode heat
        ' leaves just the rod heat.
        Return query
    End Function

    ''' <summary>
    ''' Returns a reduced form of the union query without heats, line number, service, sheet or work
    ''' order. The diameter is prefixed with an apostrophe character, so it comes back as text.
    ''' Isometrics are chosen by a subquery that excludes deleted ones, and the characteristic joins
    ''' g and gi carry no f_eliminar condition.
    ''' </summary>
    Function consulta_datos_lineas_weldingbook(ByVal id_asunto As Int32) As String

        Dim query As String = "SELECT DISTINCT
        u.id_union
        , u.cod_union
        , t.tipo_union
        , CONCAT('\'', d.diametro_pulgadas) as diametro
        , IFNULL(s.`schedule`, r.rating) as `schedule`
        , b.cod_ubicacion as Ubicacion
        , g.tie_in
        , m.material
        , r.rating
        , e.cod_especificacion as ESPECIFICACION
        , l.linea AS LINEA
        , c.cod_circuito AS CIRCUITO
        , p.presion_prueba as PRESION_PRUEBA
        , cc.categoria as CATEGORIA
        , cw.procedimiento as WPS
        , IF(ISNULL(cw.metal_aportacion_electrodo), b1.material_base, CONCAT_WS('/', b1.material_base, b2.material_base)) as DESCR_MATERIALAPORTE
        FROM gstpr_wm_uniones as u
        LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales as g on g.id_union=u.id_union
        LEFT JOIN gstpr_iso_tipo_union as t on t.id_tipo_union=g.tipo_union
        LEFT JOIN gstpr_iso_diametros as d on d.id_diametro=g.diametro
        LEFT JOIN gstpr_iso_schedule as s on s.id_schedule=g.schedule
        LEFT JOIN gstpr_wm_ubicacion as b on b.id_ubicacion =g.zona_trabajo
        LEFT JOIN gstpr_iso_material as m on m.id_material=g.material
        LEFT JOIN gstpr_iso_rating as r on r.id_rating=g.rating
        LEFT JOIN gstpr_wm_circuitos as c on c.id_circuito=u.id_circuito AND c.f_eliminar IS NULL
        LEFT JOIN gstpr_wm_datos_caracteristicas_isometrico_generales as gi on gi.id_isometrico=u.id_isometrico
        LEFT JOIN gstpr_iso_linea l ON l.id_linea = gi.linea AND l.f_eliminar IS NULL AND l.id_asunto = " & id_asunto & " 
        LEFT JOIN gstpr_wm_uniones_especificacion as e on e.id_especificacion=g.cod_especificacion
        LEFT JOIN DodoM_circuitos_datos_pruebas as p on p.id_circuito=c.id_circuito and p.f_eliminar IS NULL
        LEFT JOIN DodoM_circuitos_categoria as cc on cc.id_circ_categoria=p.id_circ_categoria
        LEFT JOIN DodoM_combinaciones_wps_hash as w on w.id_especificacion=g.cod_especificacion AND w.id_tipo_union = g.tipo_union AND w.f_eliminar IS NULL
        LEFT JOIN gstpr_calidad_wps as cw on cw.id_wps=w.id_wps
        LEFT JOIN gstpr_calidad_material_base as b1 on b1.id_material_base=cw.metal_aportacion_varilla
        LEFT JOIN gstpr_calidad_material_base as b2 on b2.id_material_base=cw.metal_aportacion_electrodo
        WHERE u.f_eliminar IS NULL AND u.id_isometrico IN (SELECT id_isometrico FROM gstpr_wm_isometricos WHERE f_eliminar IS NULL AND id_asunto = " & id_asunto & ") 
        GROUP BY u.id_union"
        Return query
    End Function


    Function vincular_hash_caracteristicas_union_con_criterios_de_clasificacion(ByVal id_asunto As Int32, ByVal id_combinaciones_indiv As Int32) As Int32
        Dim returnvalue As Int32
        Dim lfunca As New Funciones(_asunto, _auth_id, _id_cliente)

        ' Passing -1 for id_combinaciones_indiv processes every combination of the project. Any
        ' other value restricts the work to that single combination.
        Dim changeNombre As String = "c.id_asunto = @id_asunto"
        If id_combinaciones_indiv <> -1 Then
            changeNombre = "c.id_combinaciones = @id_combinaciones"
        End If
        Dim data_combinaciones As New DataTable
        ' Each criterion column returns a comma-separated list of the ids in its group, or -1 when
        ' the group has no live rows. For example, a diameter group holding ids 3 and 5 yields
        ' "3,5". Both SET statements and the SELECT are sent as one batch, so the WHERE clause can
        ' use the variables.
        data_combinaciones = lfunca.Consulta_datatable("SET @id_asunto=" & _asunto & "; SET @id_combinaciones=" & id_combinaciones_indiv & ";
SELECT DISTINCT 
c.id_combinaciones
, IFNULL(GROUP_CONCAT(DISTINCT dd.id_diametro), -1) as id_diametro
, IFNULL(GROUP_CONCAT(DISTINCT dt.id_tipo_union), -1) as id_tipo_union
, IFNULL(GROUP_CONCAT(DISTINCT du.id_ubicacion), -1) as id_ubicacion
, IFNULL(GROUP_CONCAT(DISTINCT ds.id_schedule), -1) as id_schedule
, IFNULL(GROUP_CONCAT(DISTINCT dr.id_rating), -1) as id_rating
, IFNULL(GROUP_CONCAT(DISTINCT dm.id_material), -1) as id_material
, IFNULL(GROUP_CONCAT(DISTINCT de.id_tipo_equipo), -1) as id_tipo_equipo
FROM DodoM_mediciones_combinaciones as c
LEFT JOIN DodoM_mediciones_grupo_diametro_datos as dd on dd.id_grupo_diametro=c.id_grupo_diametro and dd.f_eliminar IS NULL
LEFT JOIN DodoM_mediciones_grupo_tipo_union_datos as dt on dt.id_grupo_tipo_union=c.id_grupo_tipo_union and dt.f_eliminar IS NULL
LEFT JOIN gstpr_wm_ubicacion as du on du.id_ubicacion=c.id_ubicacion 
LEFT JOIN DodoM_mediciones_grupo_schedule_datos as ds on ds.id_grupo_schedule=c.id_grupo_schedule and ds.f_eliminar IS NULL
LEFT JOIN DodoM_mediciones_grupo_rating_datos as dr on dr.id_grupo_rating=c.id_grupo_rating and dr.f_eliminar IS NULL
LEFT JOIN DodoM_mediciones_grupo_materiales_datos as dm on dm.id_grupo_materiales=c.id_grupo_materiales and dm.f_eliminar IS NULL
LEFT JOIN DodoM_mediciones_grupo_tipo_equipo_datos as de on de.id_grupo_tipo_equipo=c.id_grupo_tipo_equipo and de.f_eliminar IS NULL
LEFT JOIN DodoM_mediciones_grupo_unidad_medida_datos as dg on dg.id_grupo_unidad_medida=c.id_grupo_unidad_medida and dg.f_eliminar IS NULL
LEFT JOIN DodoM_mediciones_combinaciones_preciario as dp on dp.id_combinaciones=c.id_combinaciones and dp.f_eliminar IS NULL
WHERE " & changeNombre & " GROUP BY c.id_combinaciones;")


        ' Each entry maps a column name of gstpr_wm_datos_caracteristicas_union_generales to its
        ' id list, plus the combination id under "id_combinaciones".
        Dim ListTablecombinaciones As New List(Of Hashtable)


        For Each _combi In data_combinaciones.Rows

            ' A row with a NULL id means no combination matched, and the method leaves before
            ' any query or insert.
            If IsDBNull(_combi("id_combinaciones")) Then
                Return returnvalue
            End If

            Dim ht_temp As New Hashtable

            ht_temp.Add("id_combinaciones", _combi("id_combinaciones"))
            ' The keys must match column names of table g exactly, because the loop below writes
            ' them straight into the SQL as g.<key>. The tipo_equipo list is read but never added,
            ' so it never filters.
            ht_temp.Add("diametro", _combi("id_diametro"))
            ht_temp.Add("schedule", _combi("id_schedule"))
            ht_temp.Add("rating", _combi("id_rating"))
            ht_temp.Add("material", _combi("id_material"))
            ht_temp.Add("tipo_union", _combi("id_tipo_union"))
            ' The combination's location maps to the zona_trabajo column of the union
            ' characteristics.
            ht_temp.Add("zona_trabajo", _combi("id_ubicacion"))


            ListTablecombinaciones.Add(ht_temp)


        Next

        ' An empty result set also returns 0 before any further query runs.
        If ListTablecombinaciones.Count = 0 Then
            Return returnvalue
        End If

        Dim strGR As String = ""
        Dim listGR As New List(Of Hashtable)
        Dim list_data As New List(Of Hashtable)

        Dim list_id_combinaciones As New List(Of String)

        ' For each combination, a WHERE suffix is built from every criterion that has a group. The
        ' loop also pulls out that combination's id.
        For Each _comibin In ListTablecombinaciones
            Dim id_combin As Int32 = -1
            strGR = ""
            For Each _dato As DictionaryEntry In _comibin

                ' A value of -1 means the criterion is unrestricted and adds no condition. A value
                ' of "3,5" under diametro adds " AND g.diametro IN (3,5)". Hashtable order is
                ' unspecified, which is harmless because the conditions are all joined with AND.
                If Not _dato.Value = -1 And Not _dato.Key = "id_combinaciones" Then
                    strGR = strGR & " AND g." & _dato.Key & " IN (" & _dato.Value & ")"
                End If

                If _dato.Key = "id_combinaciones" Then
                    id_combin = CInt(_dato.Value)
                End If
            Next

            ' When every criterion is -1, strGR stays empty, and every live hash counts as a match
            ' for the combination.
            Dim queqry_grg As String = "SELECT DISTINCT g.hash_caracteristica FROM gstpr_wm_datos_caracteristicas_union_generales as g WHERE g.f_eliminar IS NULL " & strGR

            Dim table_hashs As New DataTable

            table_hashs = lfunca.Consulta_datatable(queqry_grg)

            For Each _datahash In table_hashs.Rows
                Dim ht_temp As New Hashtable
                ' Each entry holds a single pair, with the combination id as key and one matching
                ' hash as value.
                ht_temp.Add(id_combin, _datahash("hash_caracteristica"))

                If Not listGR.Contains(ht_temp) Then
                    listGR.Add(ht_temp)
                End If

                ' Only combinations with at least one matching hash are recorded here. This list
                ' later bounds the lookup of existing pairs.
                If Not list_id_combinaciones.Contains(id_combin) Then
                    list_id_combinaciones.Add(id_combin)
                End If

            Next

        Next

        Dim queqry_2 As String = "SELECT DISTINCT g.id_combinaciones, g.hash_caracteristica FROM DodoM_mediciones_combinaciones_hash as g WHERE g.f_eliminar IS NULL AND g.id_combinaciones IN (" & String.Join(",", list_id_combinaciones) & ");"

        Dim table_2 As New DataTable

        ' The lookup runs only when the list is non-empty, since an empty IN () would not be valid
        ' SQL. Otherwise table_2 stays empty and no pair is treated as existing.
        If list_id_combinaciones.Count > 0 Then
            table_2 = lfunca.Consulta_datatable(queqry_2)
        End If

        For Each _datahash In table_2.Rows
            Dim ht_temp As New Hashtable
            ' The id is parsed to Int32 so the key has the same type as id_combin in listGR.
            ' HashtableEquals compares keys with Equals, and a boxed Int64 would never equal a
            ' boxed Int32.
            ht_temp.Add(Int32.Parse(_datahash("id_combinaciones")), _datahash("hash_caracteristica"))
            list_data.Add(ht_temp)
        Next

        Dim ListInsert As New List(Of Hashtable)
        ' Each single-pair entry is turned into a row for insertion with named columns.
        For Each _gr In listGR
            Dim ht_temp As New Hashtable
            Dim returnPipe As Boolean = False
            For Each _item As DictionaryEntry In _gr
                ht_temp.Add("id_combinaciones", _item.Key)
                ht_temp.Add("hash_caracteristica", _item.Value)

            Next

            ' The creating user and the current time are stored with every inserted row.
            ht_temp.Add("e_crear", _auth_id)
            ht_temp.Add("f_crear", Now)

            ' Any pair already present in DodoM_mediciones_combinaciones_hash is skipped, so
            ' running the method again does not duplicate stored pairs.
            For Each _hash In list_data
                If HashtableEquals(_gr, _hash) Then
                    returnPipe = True
                    Exit For
                End If
            Next

            If returnPipe = False Then
                ListInsert.Add(ht_temp)
            End If

        Next
        Dim nrows As Int32 = -1
        ' When nothing is new, nrows keeps -1, no insert happens and no message box appears.
        If ListInsert.Count > 0 Then
            nrows = lfunca.insert_multiple_tabla(ListInsert, "DodoM_mediciones_combinaciones_hash")
            MsgBox("proceso concluido correctamente")
        End If

        returnvalue = nrows

        Return returnvalue
    End Function

    ''' <summary>
    ''' Two tables are equal when they have the same number of entries and each key of ht1 is
    ''' present in ht2 with a value that Equals it. For example, {7:"abc"} equals {7:"abc"}, but not
    ''' {8:"abc"} or {7:"abd"}.
    ''' </summary>
    Function HashtableEquals(ht1 As Hashtable, ht2 As Hashtable) As Boolean
        Dim returnvalue As Boolean = False

        ' Checking the counts first makes the one-way key loop enough. With equal counts and every
        ' ht1 key found in ht2, the two key sets must be the same.
        If ht1.Count <> ht2.Count Then
            returnvalue = False
            Return returnvalue
        End If

        For Each key In ht1.Keys
            If Not ht2.ContainsKey(key) OrElse Not ht1(key).Equals(ht2(key)) Then
                returnvalue = False
                Return returnvalue
            End If

        Next

        returnvalue = True

        Return returnvalue
    End Function

End Class
