' Builds search widgets and SQL for matching client certificates with work orders (OTs). The two
' panel builders pair a text box with a hidden list box and attach an Empleado helper's events to
' them, filled from a query. The revision helpers build a dynamic MySQL pivot with one column per
' revision, then compare its last two columns. Most consulta_ methods only return SQL text, often
' several statements sharing the session variable @id_proceso_seleccion, for the caller to run.
' consulta_actualizar_ots_datos_cliente joins on the downloaded certificates' id_ot, so it finds
' matches only after a linking update has filled that column.
Imports DocumentFormat.OpenXml.Math
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Microsoft.VisualBasic.ApplicationServices
Imports MySqlConnector
Imports NPOI.OpenXmlFormats.Dml

Partial Public Class Funciones

    ''' <summary>
    ''' The first row is a fixed 30-pixel strip for the text box, and the list box fills the rest.
    ''' The list box starts hidden and, like the text box, is driven only by the handlers attached
    ''' below.
    ''' </summary>
    Public Function cargar_tlp_buscador_lista(consultaSql As String, nombreTb As String, ByRef autoHelper As Empleado) As TableLayoutPanel
        Dim tlp_buscador_lista As TableLayoutPanel = New TableLayoutPanel With {
            .Name = "tlp_buscador_lista",
            .ColumnCount = 1,
            .RowCount = 2,
            .Dock = DockStyle.Fill,
            .AutoSize = False
        }
        tlp_buscador_lista.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
        tlp_buscador_lista.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim tb_lista As TextBox = crear_cuadro_herramienta(2, nombreTb, "", "", 1)
        tb_lista.Tag = 1

        ' The results of crear_cuadro_herramienta are used directly as a TextBox and a ListBox, so
        ' they must be those control types or the assignment fails at run time.
        Dim lbx_buscador_lista As ListBox = crear_cuadro_herramienta(9, "lbx_" & nombreTb, "", "", 1)
        lbx_buscador_lista.Visible = 0
        lbx_buscador_lista.Dock = DockStyle.Fill


        ' The query's results become the helper's candidate list. It is loaded once here, so rows
        ' added later are not offered until the panel is built again.
        Dim lista_str As List(Of String) = consulta_lista_string(consultaSql)
        Dim eventos_empleados_auto As Empleado = New Empleado(_auth_id, lista_str, Now())

        ' Through ByRef the caller gets the same helper that owns the event handlers, so it can
        ' keep or inspect it after the panel is returned.
        autoHelper = eventos_empleados_auto

        AddHandler tb_lista.TextChanged, AddressOf eventos_empleados_auto.tb_TextChanged
        AddHandler tb_lista.Click, AddressOf eventos_empleados_auto.input_Click
        AddHandler lbx_buscador_lista.KeyUp, AddressOf eventos_empleados_auto.lista_autocomplete_KeyUp

        tlp_buscador_lista.Controls.Add(tb_lista, 0, 0)
        tlp_buscador_lista.Controls.Add(lbx_buscador_lista, 0, 1)

        Return tlp_buscador_lista
    End Function

    ''' <summary>
    ''' Same text box and list box search layout as cargar_tlp_buscador_lista, but the query is
    ''' fixed to equipment units of the current asunto's client contracts. The Empleado helper is
    ''' not returned, so only the handlers attached here refer to it.
    ''' </summary>
    Public Function cargar_tlp_equipos() As TableLayoutPanel
        Dim funciones As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas_parcial As Consultas = New Consultas(_asunto, _auth_id, _id_cliente)

        Dim tlp_filtro_equipos As TableLayoutPanel = New TableLayoutPanel With {
            .Location = New Point(1, 1),
            .Name = "tlp_filtro_equipo",
            .ColumnCount = 1,
            .RowCount = 2,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink
        }

        ' Row 0 gets an absolute 30 pixels. Each later row gets Percent 1 / RowCount, which is 1 /
        ' 2 = 0.5 here. Percent sizes are shared out relative to each other, so the single percent
        ' row takes all the remaining height.
        For i = 0 To tlp_filtro_equipos.RowCount - 1
            If i = 0 Then
                tlp_filtro_equipos.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
            Else
                tlp_filtro_equipos.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_filtro_equipos.RowCount))
            End If
        Next

        ' With one column the percent is 1 / 1 = 1, so that column takes the full width.
        For i = 0 To tlp_filtro_equipos.ColumnCount - 1
            tlp_filtro_equipos.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_filtro_equipos.ColumnCount))
        Next

        tlp_filtro_equipos.Dock = DockStyle.Fill

        Dim tb_equipo_actualizar As TextBox = New TextBox()
        Dim lbx_equipo_actualizar As ListBox = New ListBox()

        tb_equipo_actualizar = funciones.crear_cuadro_herramienta(2, "tb_equipo", "", "", 1)
        lbx_equipo_actualizar = funciones.crear_cuadro_herramienta(9, "lbx_equipo", "", "", 1)

        lbx_equipo_actualizar.Visible = 0

        ' Rows whose contract does not belong to _asunto drop out in the WHERE clause, so the LEFT
        ' JOINs act like inner joins for the contract table.
        Dim consulta_empleados_str As String = "SELECT ue.id_unidad_equipo as id, e.cod_equipo as cod 
        FROM DodoM_norravex_unidad_equipo as ue
 LEFT JOIN DodoM_norravex_equipos as e on e.id_equipo = ue.id_equipo
 LEFT JOIN DodoM_norravex_tipo_equipo as te on te.id_tipo_equipo = e.id_tipo_equipo
 LEFT JOIN DodoM_norravex_contrato_unidad as cu on cu.id_contrato_unidad=ue.id_contrato_unidad
 LEFT JOIN DodoM_norravex_unidad as u on u.id_unidad=cu.id_unidad
 LEFT JOIN DodoM_contrato_cliente as l on l.id_contrato_cliente=cu.id_contrato_cliente
WHERE ue.f_eliminar IS NULL AND l.id_asunto = " & _asunto & ";"
        Dim lista_empleados As List(Of String) = funciones.consulta_lista_string(consulta_empleados_str)
        Dim eventos_empleados_auto As Empleado = New Empleado(_auth_id, lista_empleados, Now())

        AddHandler tb_equipo_actualizar.TextChanged, AddressOf eventos_empleados_auto.tb_TextChanged
        AddHandler tb_equipo_actualizar.Click, AddressOf eventos_empleados_auto.input_Click
        AddHandler lbx_equipo_actualizar.KeyUp, AddressOf eventos_empleados_auto.lista_autocomplete_KeyUp

        tlp_filtro_equipos.Controls.Add(tb_equipo_actualizar, 0, 0)
        tlp_filtro_equipos.Controls.Add(lbx_equipo_actualizar, 0, 1)

        Return tlp_filtro_equipos
    End Function


    ''' <summary>
    ''' Tables match when they have the same count and every key of the first is in the second with
    ''' a value of equal ToString text. For example, a value of 5 and a value of "5" count as equal.
    ''' A Nothing value makes ToString throw.
    ''' </summary>
    Function CompareHashtables(ByVal HashTable1 As Hashtable, ByVal HashTable2 As Hashtable) As Boolean

        CompareHashtables = True

        ' With equal counts, finding each key of the first table in the second is enough to prove
        ' that both hold the same keys.
        If HashTable1.Count <> HashTable2.Count Then
            CompareHashtables = False
        Else

            Dim HashTable1_keys, HashTable2_keys As IEnumerator

            HashTable1_keys = HashTable1.Keys.GetEnumerator
            HashTable2_keys = HashTable2.Keys.GetEnumerator

            HashTable1_keys.Reset()
            HashTable2_keys.Reset()

            ' The loop runs Count times, so each MoveNext on the first enumerator lands on a real
            ' key. Only key1 is used in the lookups.
            For n As Integer = 1 To HashTable1.Count

                HashTable1_keys.MoveNext()
                HashTable2_keys.MoveNext()

                Dim key1 As Object = HashTable1_keys.Current
                Dim key2 As Object = HashTable2_keys.Current

                If Not HashTable2.ContainsKey(key1) Then CompareHashtables = False : Exit For

                'compare the values instead.

                If HashTable1.Item(key1).ToString <> HashTable2.Item(key1).ToString Then
                    CompareHashtables = False : Exit For
                End If

            Next

        End If

    End Function

    ''' <summary>
    ''' Returns True only when the stored editable text is exactly "0". Any other value, including
    ''' empty text, gives False.
    ''' </summary>
    Function certificacion_editable(id_cert_revision As String) As Boolean
        certificacion_editable = False
        Dim editable_str As String = Consulta_string("SELECT editable FROM DodoM_certificacion_revisiones WHERE f_eliminar IS NULL AND id_cert_revision = " & id_cert_revision, "editable")
        If editable_str = "0" Then
            certificacion_editable = True
        End If
    End Function

    ''' <summary>
    ''' The COUNT query returns one row, so the loop assigns once. If no rows come back, the
    ''' function keeps its default of 0.
    ''' </summary>
    Function tabla_comparar_dos_certificaciones(id_certificacion As String) As Integer
        Dim tabla_comparar As DataTable = Consulta_datatable("SELECT 
COUNT(l.id_cert_linea) as cuenta
FROM DodoM_certificacion_lineas as l
LEFT JOIN DodoM_certificacion_revisiones as r on r.id_cert_revision=l.id_cert_revision and r.f_eliminar IS NULL
LEFT JOIN DodoM_certificacion_a_origen as c on c.id_certificacion=r.id_certificacion AND c.f_eliminar IS NULL
WHERE l.f_eliminar IS NULL AND c.id_certificacion=" & id_certificacion & " ;")

        For Each Fila In tabla_comparar.Rows
            tabla_comparar_dos_certificaciones = Integer.Parse(Fila("cuenta"))
        Next
    End Function

    ''' <summary>
    ''' The first SELECT builds one SUM(CASE...) column for each revision, named like "(14) C-3 Rev.
    ''' 2" from the revision id, certification number and revision number. The second SET wraps
    ''' those columns in a query grouped by OT and price item. The result is then run as a prepared
    ''' statement. The fixed columns are partida, cod_ot, linea, descripcion and precio_unitario.
    ''' The pivot columns follow them.
    ''' </summary>
    Function tabla_comparar_dos_revisiones_de_certificacion(lista_revisiones As List(Of String)) As DataTable
        Dim refIds As String = String.Join(",", lista_revisiones)
        ' Inside the VB string "" becomes one double quote, which MySQL uses here to quote the
        ' generated column names. refIds goes straight into both IN lists, so the list must hold
        ' numeric ids.
        Dim tabla_comparar As DataTable = Consulta_datatable("SET @sql =NULL;
SELECT GROUP_CONCAT(DISTINCT CONCAT('SUM(CASE WHEN b.cert = ""', a.cert, '"" THEN b.cantidad ELSE NULL END) AS ""',  a.cert, '""' )) INTO @sql 
FROM (SELECT CONCAT('(',id_cert_revision, ') ', 'C-', c.numero, ' Rev. ', r.numero) as cert FROM DodoM_certificacion_revisiones as r LEFT JOIN 
DodoM_certificacion_a_origen as c on c.id_certificacion=r.id_certificacion WHERE r.id_cert_revision IN (" & refIds & ")) as a;
	SET @sql = CONCAT(
    'SELECT b.partida, b.cod_ot, b.linea, b.descripcion, b.precio_unitario, ',
    @sql,
    ' FROM (SELECT l.id_cert_linea, l.id_ot, l.id_preciario, CONCAT(\'(\',r.id_cert_revision,\') \', \'C-\', c.numero, \' Rev. \', r.numero) as cert 
, p.partida, o.cod_ot, p.linea, p.descripcion, p.precio_unitario, l.cantidad FROM DodoM_certificacion_lineas as l
LEFT JOIN DodoM_certificacion_revisiones as r on r.id_cert_revision=l.id_cert_revision 
LEFT JOIN DodoM_certificacion_a_origen as c on c.id_certificacion=r.id_certificacion 
LEFT JOIN gstpr_prod_preciario as p on p.id_preciario=l.id_preciario 
LEFT JOIN DodoM_ots as o on o.id_ot=l.id_ot AND o.f_eliminar IS NULL
WHERE l.f_eliminar IS NULL AND l.id_cert_revision IN (" & refIds & ")) as b GROUP BY b.id_ot, b.id_preciario');
PREPARE stmt FROM @sql;
EXECUTE stmt;
DEALLOCATE PREPARE stmt;")

        Return tabla_comparar
    End Function

    ''' <summary>
    ''' Works on the pivot from tabla_comparar_dos_revisiones_de_certificacion and compares the last
    ''' two revision columns row by row.
    ''' </summary>
    Function comparar_dos_revision_certificacion(dt As DataTable) As Boolean
        Dim real_income As Boolean = True
        Dim li As Integer = dt.Columns.Count - 1
        Dim col As Integer = dt.Columns.Count - 2
        ' Five fixed columns plus one pivot column means only one revision came back, so there is
        ' nothing to compare and the result is False.
        If dt.Columns.Count = 6 Then
            real_income = False
            Return real_income
        End If

        For Each row In dt.Rows
            ' Object.Equals makes two DBNull cells equal, while a number against DBNull counts as
            ' a difference. The loop stops at the first differing row.
            If Not Object.Equals(row(li), row(col)) Then
                real_income = False
                Exit For
            End If
        Next
        Return real_income
    End Function

    ''' <summary>
    ''' casada = 1 keeps only downloaded certificates not yet linked to an OT. certif_ot = 1 makes
    ''' the search match the NOT column instead of the certification number.
    ''' </summary>
    Function consulta_certificaciones_para_casar_con_ot(filtro_contrato As String, having_buscar As String, casada As Integer, certif_ot As Integer) As String
        Dim var_translate_casada As String = ""
        If casada = 1 Then
            var_translate_casada = " AND d.id_ot IS NULL "
        End If

        Dim var_certif_ot As String = " d.`Certificación` "
        If certif_ot = 1 Then
            var_certif_ot = " d.`NOT` "
        End If

        Dim where_buscar As String = ""
        If Not String.IsNullOrWhiteSpace(having_buscar) Then
            ' HAVING is used because no GROUP BY follows, so it filters rows like WHERE while
            ' still reading the selected columns. The search text is escaped before it goes inside
            ' the LIKE pattern.
            where_buscar = " HAVING " & var_certif_ot & " LIKE '%" & MySqlHelper.EscapeString(having_buscar) & "%'"
        End If

        ' filtro_contrato is inserted directly after "WHERE d.f_eliminar IS NULL", so it must be
        ' empty or start with AND.
        Dim certif_without_ot_sql = "SELECT d.id_fichero_certificaciones, IF(ISNULL(d.id_ot), 'PTE casar', 'CASADA') as casada, CONCAT_WS('-', o.cod_ot, o.indice) as ot_solvirel, d.`Certificación`, d.`Descrip. Trabajo`, d.`Revisión`, d.`Fecha certificación`
, d.`Contrato`, d.`Estado`, d.`Importe`,d.`Coordinador`, d.`NOT`, d.`COMENTARIOS SUPERVISOR`
FROM DodoM_norravex_descarga_certificaciones as d 
LEFT JOIN DodoM_ots as o on o.id_ot=d.id_ot and o.f_eliminar IS NULL 
WHERE d.f_eliminar IS NULL " & filtro_contrato & var_translate_casada & where_buscar & ";"
        Return certif_without_ot_sql
    End Function

    ''' <summary>
    ''' casada = 1 keeps OTs with no certification number in their client data. certif_ot = 1
    ''' searches the certification number instead of the OT code.
    ''' </summary>
    Function consulta_ot_para_vincular_con_certif(id_proceso_seleccion As String, having_buscar As String, casada As Integer, certif_ot As Integer) As String
        Dim var_translate_casada As String = ""
        If casada = 1 Then
            var_translate_casada = " AND c.certificacion IS NULL "
        End If

        Dim var_certif_ot As String = " cod_ot "
        If certif_ot = 1 Then
            var_certif_ot = " certificacion "
        End If

        Dim where_buscar As String = ""
        If Not String.IsNullOrWhiteSpace(having_buscar) Then
            ' Here the filter joins the WHERE clause with AND, so it compares table columns rather
            ' than the computed cod_ot alias.
            where_buscar = " AND " & var_certif_ot & " LIKE '%" & MySqlHelper.EscapeString(having_buscar) & "%'"
        End If

        ' The inner CTE rc adds up c_comprometido × precio_unitario for each OT. Price rows count
        ' only when their asunto equals the OT's certifying contract. For example, 10 units at
        ' 12.5 and 4 at 50 give 325. OT codes containing "ot" are left out.
        Dim certif_without_ot_sql = "SET @id_proceso_seleccion = " & id_proceso_seleccion & ";
WITH rc as (WITH a as (SELECT DISTINCT d.id_ot, d.contrato_certificacion as id_asunto FROM DodoM_ots_datos_cliente as d LEFT JOIN DodoM_ots as o on o.id_ot=d.id_ot AND o.f_eliminar IS NULL LEFT JOIN DodoM_contrato_cliente as c on c.cod_contrato=d.contrato_certificacion WHERE d.f_eliminar IS NULL AND o.id_asunto IN (SELECT id_asunto FROM DodoM_contrato_cliente WHERE id_proceso_seleccion=@id_proceso_seleccion) ORDER BY o.id_ot) 
SELECT 
o.id_asunto,
o.id_ot,
SUM( rc.c_comprometido*p.precio_unitario) as `comprometido ot`
FROM DodoM_norravex_ce_comprometido as rc 
LEFT JOIN DodoM_ots as o on o.id_ot=rc.id_ot 
LEFT JOIN a on a.id_ot=o.id_ot AND a.id_asunto=o.id_asunto
LEFT JOIN gstpr_prod_preciario as p on p.id_preciario=rc.id_preciario and p.id_asunto=a.id_asunto
WHERE rc.f_eliminar IS NULL AND o.f_eliminar IS NULL AND o.id_asunto IN (SELECT id_asunto FROM DodoM_contrato_cliente WHERE id_proceso_seleccion = @id_proceso_seleccion)
GROUP BY rc.id_ot)
SELECT 
o.id_ot
, c.id_ot_datos_cliente
, concat(o.cod_ot, '-', o.indice) as cod_ot
, a.asunto
, IF(ISNULL(c.certificacion), 'PTE casar', 'CASADA') as casada 
, rc.`comprometido ot`
, o.id_asunto
, c.descripcion
, c.certificacion
, f.f_inicio
, f.f_fin
FROM DodoM_ots as o
LEFT JOIN DodoM_ots_datos_cliente as c on c.id_ot=o.id_ot and c.f_eliminar IS NULL
LEFT JOIN DodoM_ots_fechas as f on f.id_ot=o.id_ot and f.f_eliminar IS NULL
LEFT JOIN rc on rc.id_ot=o.id_ot
LEFT JOIN asuntos as a on a.id_asunto=o.id_asunto
LEFT JOIN DodoM_norravex_descarga_certificaciones as d on d.`Certificación`=c.certificacion
WHERE o.f_eliminar IS NULL AND o.cod_ot NOT LIKE '%ot%' " & var_translate_casada & where_buscar & " AND o.id_asunto IN (SELECT id_asunto FROM DodoM_contrato_cliente WHERE id_proceso_seleccion=@id_proceso_seleccion)
GROUP BY o.id_ot;"
        Return certif_without_ot_sql
    End Function

    ''' <summary>
    ''' Copies acta, state, imputation and authorisation from each downloaded certificate into the
    ''' OT client data with the same certification number. unica_ot = 1 limits this to the OT id_ot.
    ''' </summary>
    Function actualizar_datos_cliente_desde_descarga_certificaciones(id_proceso_seleccion As String, unica_ot As Integer, id_ot As String) As Integer
        Dim var_translate_unica_ot As String = ""
        If unica_ot = 1 Then
            var_translate_unica_ot = " AND c.id_ot = " & id_ot
        End If
        ' UPDATE IGNORE turns row errors into warnings, so one failing row does not stop the
        ' others.
        Dim actualizar_ot_str = "UPDATE IGNORE DodoM_ots_datos_cliente AS c
		INNER JOIN DodoM_norravex_descarga_certificaciones AS d ON d.`Certificación`= c.certificacion
		SET c.acta=d.`Acta 1`, c.estado_certificacion=d.Estado, c.imputacion=d.`Imputación 1`, c.autorizacion=d.`Autorización`
		WHERE c.f_eliminar IS NULL" & var_translate_unica_ot & ";"

        ' The text returned by ejecutar_update is converted to the function's Integer result, so
        ' it must be numeric.
        Dim insertados_ots As String = ejecutar_update(actualizar_ot_str)

        Return (insertados_ots)
    End Function

    ''' <summary>
    ''' The Boolean result is turned into the Integer return value. By VB conversion True gives -1
    ''' and False gives 0, so -1 means the downloaded certificate has non-empty id_ot text.
    ''' </summary>
    Function existe_id_ot_en_certificacion_descargada(id_fichero_certificaciones As String) As Integer
        Dim result As Boolean = False
        Dim id_ot_str As String = Consulta_string("SELECT id_ot FROM DodoM_norravex_descarga_certificaciones WHERE id_fichero_certificaciones = " & id_fichero_certificaciones, "id_ot")
        If id_ot_str.Length > 0 Then
            result = True
        End If
        Return result
    End Function

    ''' <summary>
    ''' Links a downloaded certificate to an OT when its NOT text equals an OT code that occurs
    ''' exactly once among the process's live OTs. For example, a code found in two asuntos gets
    ''' cuenta 2 and is skipped. Rows are updated only when their id_ot is empty or not already used
    ''' by a live row.
    ''' </summary>
    Function consulta_actualizar_descarga_cliente_con_ot_unica(id_proceso_seleccion As String) As String
        ' The id_ot list is wrapped in the derived table x because MySQL does not allow a subquery
        ' to read the table being updated unless it goes through a derived table.
        Dim actualizar_ot_str = "SET @id_proceso_seleccion = " & id_proceso_seleccion & ";
        UPDATE IGNORE DodoM_norravex_descarga_certificaciones AS d
		INNER JOIN (SELECT o.id_ot, o.cod_ot, count(o.cod_ot) as cuenta 
        FROM DodoM_ots as o WHERE  o.f_eliminar IS NULL AND o.id_asunto IN (SELECT id_asunto FROM DodoM_contrato_cliente WHERE id_proceso_seleccion=@id_proceso_seleccion) 
        GROUP BY o.cod_ot HAVING cuenta=1 ) AS o ON o.cod_ot=d.`NOT`
		SET d.`id_ot`=o.id_ot WHERE (d.`id_ot` IS NULL OR d.`id_ot` NOT IN (SELECT x.`id_ot` FROM (SELECT DISTINCT d2.`id_ot` FROM DodoM_norravex_descarga_certificaciones as d2 WHERE d2.`id_ot` IS NOT NULL AND d2.f_eliminar IS NULL) AS x));"
        Return actualizar_ot_str
    End Function
    ''' <summary>
    ''' Links a certificate to an OT by matching the certificate number with the certification
    ''' stored in the OT's client data. Unlike the link by unique code, this overwrites any id_ot
    ''' already set.
    ''' </summary>
    Function consulta_actualizar_descarga_cliente_con_ot_por_numero_certificacion(id_proceso_seleccion As String) As String
        Dim actualizar_ot_str = "SET @id_proceso_seleccion = " & id_proceso_seleccion & ";
        UPDATE IGNORE DodoM_norravex_descarga_certificaciones AS d
		INNER JOIN (SELECT o.id_ot, o.cod_ot, d.certificacion FROM DodoM_ots as o LEFT JOIN DodoM_ots_datos_cliente as d on d.id_ot=o.id_ot AND d.f_eliminar IS NULL 
        WHERE o.f_eliminar IS NULL AND o.id_asunto IN (SELECT id_asunto FROM DodoM_contrato_cliente WHERE id_proceso_seleccion=@id_proceso_seleccion) 
        GROUP BY o.id_ot ORDER BY o.id_ot) AS o ON o.certificacion=d.`Certificación`
		SET d.`id_ot`=o.id_ot;"
        Return actualizar_ot_str
    End Function

    ''' <summary>
    ''' Copies certificate data back to OT client data by id_ot, for all OTs at once. It relies on
    ''' the linking updates having set id_ot.
    ''' </summary>
    Function consulta_actualizar_ots_datos_cliente() As String
        Dim actualizar_ots_datos_cliente_str = "UPDATE IGNORE DodoM_ots_datos_cliente AS c
		INNER JOIN (SELECT d.`id_ot`, d.`Acta 1`, d.Estado, d.`Imputación 1`, d.`Autorización` FROM DodoM_norravex_descarga_certificaciones as d WHERE d.f_eliminar IS NULL) AS d ON d.`id_ot`=c.id_ot
		SET c.acta=d.`Acta 1`, c.estado_certificacion=d.Estado, c.imputacion=d.`Imputación 1`, c.autorizacion=d.`Autorización`
		WHERE c.f_eliminar IS NULL;"
        Return actualizar_ots_datos_cliente_str
    End Function

    ''' <summary>
    ''' Builds a pivot of amounts by state for each asunto and contract. The state columns are every
    ''' downloaded state except Cancelado, plus PTE. SUBIR and ACTA.
    ''' </summary>
    Function consulta_resumen_asunto_contrato_estado(id_proceso_seleccion As String) As String
        ' esta funcion resume por asunto/contrato sumando importe s/estado, el estado ACTA Y PTE. SUBIR hay que mirar que se ha actualizado la base DodoM_norravex_descarga_certificaciones que estado son los estado de las certificaciones NO se puede listar de otra manera porque norravex CAMBIA los estados
        Dim consulta_str As String = "SET @sql =NULL;
SET @id_proceso_seleccion =" & id_proceso_seleccion & ";
SELECT GROUP_CONCAT(DISTINCT CONCAT('SUM(CASE WHEN b.estado = ""', a.estado, '"" THEN b.importe ELSE NULL END) AS ""', a.estado, '""' )) INTO @sql 
FROM (SELECT DISTINCT d.estado FROM DodoM_norravex_descarga_certificaciones as d WHERE d.estado != 'Cancelado' UNION SELECT 'PTE. SUBIR' as estado UNION SELECT 'ACTA' as estado) as a;
	SET @sql = CONCAT( 'SELECT b.asunto, b.cod_contrato, b.TOTAL, ',@sql, ' FROM (WITH o as (SELECT DISTINCT o.id_ot, o.id_asunto, d.contrato_certificacion as id_asunto_certif FROM DodoM_ots as o LEFT JOIN DodoM_ots_datos_cliente as d on d.id_ot=o.id_ot AND d.f_eliminar IS NULL WHERE o.f_eliminar IS NULL AND o.id_asunto IN (SELECT id_asunto FROM DodoM_contrato_cliente WHERE id_proceso_seleccion=@id_proceso_seleccion) ORDER BY o.id_ot)  SELECT DISTINCT 
o.id_ot,
o.id_asunto,
o.id_asunto_certif, 
c.cod_contrato, 
a.asunto, 
ifnull(d.importe, SUM( rc.c_comprometido*p.precio_unitario)) as importe,
IF(ISNULL(d.`Acta 1`), IFNULL(d.estado, \'PTE. SUBIR\'), \'ACTA\') as estado,
sum(IFNULL(d.importe, SUM( rc.c_comprometido*p.precio_unitario))) over w as TOTAL
FROM o
LEFT JOIN DodoM_contrato_cliente as c on c.id_asunto=o.id_asunto_certif
LEFT JOIN DodoM_norravex_descarga_certificaciones as d on d.id_ot=o.id_ot AND d.f_eliminar IS NULL AND d.Contrato=c.cod_contrato
LEFT JOIN DodoM_norravex_ce_comprometido as rc on rc.id_ot=o.id_ot AND rc.f_eliminar IS NULL 
LEFT JOIN gstpr_prod_preciario as p on p.id_preciario=rc.id_preciario 
LEFT JOIN asuntos as a on a.id_asunto=o.id_asunto
WHERE p.id_asunto=o.id_asunto_certif and o.id_asunto_certif IN (SELECT id_asunto FROM DodoM_contrato_cliente WHERE id_proceso_seleccion = @id_proceso_seleccion) GROUP BY o.id_ot
window w as(PARTITION BY a.asunto, c.cod_contrato)) as b 
GROUP BY b.asunto, b.cod_contrato ORDER BY b.asunto ASC, b.estado ASC');	
-- ejecutamos la consulta
PREPARE stmt FROM @sql;
EXECUTE stmt;
DEALLOCATE PREPARE stmt;"

        Return consulta_str

    End Function
    ''' <summary>
    ''' Lists OTs with their committed amount, certified amount and difference. For example, 1500
    ''' committed against 1200 certified gives 300. An OT with no certificate gets a NULL importe
    ''' and so a NULL difference.
    ''' </summary>
    Function consulta_listado_ot_con_certificacion(id_proceso_seleccion As String) As String
        ' Inside the rc CTE the WHERE condition on p.id_asunto removes OTs with no matching price
        ' rows. Only OTs with committed work priced under the certifying contract are listed.
        Dim consulta_str As String = "SET @id_proceso_seleccion =" & id_proceso_seleccion & ";
WITH rc as (WITH a as (SELECT DISTINCT o.id_ot, d.contrato_certificacion as id_asunto FROM DodoM_ots as o LEFT JOIN DodoM_ots_datos_cliente as d on d.id_ot=o.id_ot WHERE o.f_eliminar IS NULL AND d.f_eliminar IS NULL AND d.contrato_certificacion IN (SELECT id_asunto FROM DodoM_contrato_cliente WHERE id_proceso_seleccion=@id_proceso_seleccion) ORDER BY o.id_ot)  SELECT DISTINCT
o.id_asunto,
a.id_asunto as asunto_cert,
o.id_ot,
SUM( rc.c_comprometido*p.precio_unitario) as `comprometido ot`
FROM DodoM_ots as o 
LEFT JOIN a on a.id_ot=o.id_ot 
LEFT JOIN DodoM_norravex_ce_comprometido as rc on rc.id_ot=o.id_ot 
LEFT JOIN gstpr_prod_preciario as p on p.id_preciario=rc.id_preciario 
LEFT JOIN DodoM_ots_tnps as t on t.id_ot=o.id_ot and t.f_eliminar IS NULL and t.id_ot_tnp_t_estado IN (2,3)
WHERE  o.f_eliminar IS NULL AND rc.f_eliminar IS NULL and p.id_asunto=a.id_asunto  and a.id_asunto IN (SELECT id_asunto FROM DodoM_contrato_cliente WHERE id_proceso_seleccion = @id_proceso_seleccion) GROUP BY o.id_ot)
SELECT
o.id_ot
, concat(o.cod_ot, '-', o.indice) as cod_ot
, o.ot_tnp
, d.`Certificación`
-- , cc.cod_contrato
, d.Contrato as cod_contrato
, IF(ISNULL(d.`Acta 1`), IFNULL(d.estado, 'PTE. SUBIR'), 'ACTA') as estado
, c.acta
, rc.`comprometido ot`
, d.importe as importe_certificado
, rc.`comprometido ot` - d.importe as diferencia
, a.asunto
FROM rc
LEFT JOIN DodoM_ots as o on o.id_ot=rc.id_ot
LEFT JOIN DodoM_ots_datos_cliente as c on c.id_ot=o.id_ot
LEFT JOIN DodoM_contrato_cliente as cc on cc.id_asunto=rc.asunto_cert
LEFT JOIN DodoM_norravex_descarga_certificaciones as d on d.id_ot=o.id_ot AND d.f_eliminar IS NULL AND d.Contrato=cc.cod_contrato 
LEFT JOIN asuntos as a on a.id_asunto=o.id_asunto 
WHERE o.f_eliminar IS NULL AND c.f_eliminar IS NULL AND o.cod_ot NOT LIKE '%ot%' AND d.f_eliminar IS NULL AND o.id_asunto IN (SELECT id_asunto FROM DodoM_contrato_cliente WHERE id_proceso_seleccion = @id_proceso_seleccion)
ORDER BY estado, o.id_asunto, cc.cod_contrato, cod_ot;"
        Return consulta_str
    End Function

End Class
