' Holds bulk update and copy helpers that build their SQL by string concatenation, along with a
' change filter, two date-pivot queries and builders for small search panels. The update helpers
' gather ids from hashtables, copy the current rows with INSERT ... SELECT and then update them.
' tiene_cambios_update compares incoming records against the stored rows through valores_after.
' The two dt_ methods send a multi-statement script that first builds one column per date and then
' runs it as a prepared statement. The cargar_tlp_ methods build a two-row TableLayoutPanel with a
' text box and a hidden list box wired to a new Empleado, and copiar_ot_en_textbox writes a value
' into "tb_ot" boxes on other open forms.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Net.Mail

Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports iTextSharp.text.pdf
Imports iTextSharp.text
Imports iTextSharp.text.html
Imports System.Windows.Forms
Partial Public Class Funciones

    ''' <summary>
    ''' Sets campo_update to valor on every row whose campo_valor is in lista_hsh. The list items
    ''' are joined as given, so text keys must arrive already quoted. The return value is the
    ''' table's next auto-increment from information_schema minus one (120 gives 119), not a count
    ''' of updated rows. It is 0 when an error is caught.
    ''' </summary>
    Public Function update_multiple_campo_definido(lista_hsh As List(Of String), tabla As String, campo_update As String, campo_valor As String, valor As String) As Integer
        Dim id_last_insert As Integer
        Dim sql_update As String = ""
        Try
            sql_update = "UPDATE " & tabla & " SET " & campo_update & " = '" & escapar_literal(valor) & "' WHERE " & campo_valor & " IN (" & String.Join(",", lista_hsh) & ");"
            ejecutar_update(sql_update)
            id_last_insert = Consulta_string("select auto_increment from information_schema.tables where TABLE_SCHEMA='intranet' and TABLE_NAME='" & tabla & "'", "auto_increment") - 1
        Catch ex As Exception
            MsgBox("Excepcion: " & ex.Message)
            ejecutar_insert("INSERT INTO cptcn_log (descripcion, ex, e_crear, f_crear) VALUES ('" & sql_update.Replace("'", """") & "', '" & ex.Message.Replace("'", """") & "', " & _auth_id & ", Now())")
        End Try
        Return id_last_insert
    End Function

    ''' <summary>
    ''' Backslashes are doubled and each single quote becomes two, so it's\x turns into it''s\\x,
    ''' ready to sit inside a '...' literal. Nothing gives an empty string.
    ''' </summary>
    Private Shared Function escapar_literal(texto As String) As String
        If texto Is Nothing Then Return ""
        Return texto.Replace("\", "\\").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Copies the rows named by the records' campo_id values, reads them back and returns whatever
    ''' update_multiple_tabla returns. It returns 0 when no record has an id or when any step fails.
    ''' </summary>
    Public Function update_insert_select_multiple_tabla(lista_hsh As List(Of Hashtable), tabla As String, campo_id As String) As Integer
        Dim epicId As String = ""
        For i = 0 To lista_hsh.Count - 1
            Dim hsh_temp As New Hashtable
            For Each item As DictionaryEntry In lista_hsh.Item(i)
                If item.Key = campo_id Then
                    ' Ids are prepended, so records 1, 2, 3 give "3,2,1," and the Substring below
                    ' drops the trailing comma. Unlike in update_manteniendo_historico, these ids
                    ' are neither quoted nor escaped.
                    epicId = item.Value & "," & epicId
                End If
            Next
        Next
        If epicId.Length = 0 Then Return 0
        epicId = epicId.Substring(0, epicId.Length - 1)
        Dim l_campos As String
        Dim sql_duplicado As String = ""
        Try
            l_campos = string_campos_schema(tabla, campo_id)
            Dim fecha As String = "'" & Strings.Format(Now, "yyyy-MM-dd HH:mm:ss") & "'"
            ' Same stamped copy as in update_manteniendo_historico, but without RETURNING, so the
            ' ids of the copies are not collected.
            sql_duplicado = "INSERT INTO " & tabla & " (" & l_campos & ") SELECT " & l_campos.Replace("`e_eliminar`", _auth_id).Replace("`f_eliminar`", fecha) & " FROM " & tabla & " WHERE " & campo_id & " IN (" & epicId & ");"
            ejecutar_insert_para_multiples(sql_duplicado)
            Dim dt_hijas_duplicadas_id_old As New DataTable
            ' The rows are read after the copy and passed as the fourth argument of
            ' update_multiple_tabla.
            dt_hijas_duplicadas_id_old = Consulta_datatable("SELECT " & campo_id & ", " & l_campos & " FROM " & tabla & " WHERE " & campo_id & " IN (" & epicId & ");")

            Return update_multiple_tabla(lista_hsh, tabla, campo_id, dt_hijas_duplicadas_id_old)

        Catch ex As Exception
            MsgBox("Excepcion: " & ex.Message)
            ejecutar_insert("INSERT INTO cptcn_log (descripcion, ex, e_crear, f_crear) VALUES ('" & sql_duplicado.Replace("'", """") & "', '" & ex.Message.Replace("'", """") & "', " & _auth_id & ", Now())")
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns the records in lista_hsh whose values differ from the stored rows, keeping the
    ''' original Hashtable references. The list is empty when no record carries an id.
    ''' </summary>
    Public Function tiene_cambios_update(lista_hsh As List(Of Hashtable), tabla As String, campo_id As String) As List(Of Hashtable)
        Dim lista_hsh_tiene_cambios As New List(Of Hashtable)
        Dim hsh_item_temp As New Hashtable
        Dim hsh_db_old As New Hashtable
        Dim hsh_final_temp As New Hashtable
        Dim lista_hsh_body_mail_temp As New List(Of Hashtable)

        hsh_db_old = data_type_schema(tabla)

        Dim cod_ids_originales As String = ""

        For i = 0 To lista_hsh.Count - 1
            Dim hsh_temp As New Hashtable
            For Each item As DictionaryEntry In lista_hsh.Item(i)
                If item.Key = campo_id Then
                    cod_ids_originales = item.Value & "," & cod_ids_originales
                End If
            Next
        Next
        If cod_ids_originales.Length = 0 Then Return lista_hsh_tiene_cambios
        cod_ids_originales = cod_ids_originales.Substring(0, cod_ids_originales.Length - 1)

        Dim l_campos As String = string_campos_schema(tabla, campo_id)
        Dim dt_hijas_id_old As New DataTable
        ' A single query loads every stored row for the ids, so the loop below matches records in
        ' memory instead of querying once per record.
        dt_hijas_id_old = Consulta_datatable("SELECT " & campo_id & ", " & l_campos & " FROM " & tabla & " WHERE " & campo_id & " IN (" & cod_ids_originales & ");")

        For i = 0 To lista_hsh.Count - 1
            Dim cambio As Boolean = False
            hsh_item_temp = lista_hsh.Item(i)

            ' Ids are compared as strings, so an Integer id matches a String id with the same
            ' digits. If no row matches, hsh_final_temp stays empty and valores_after gets no
            ' stored values for that record.
            For Each row In dt_hijas_id_old.Rows
                hsh_final_temp.Clear()
                If Convert.ToString(hsh_item_temp(campo_id)) = Convert.ToString(row(campo_id)) Then
                    For i3 = 0 To dt_hijas_id_old.Columns.Count - 1
                        hsh_final_temp.Add(dt_hijas_id_old.Columns.Item(i3).ColumnName, row(i3))
                    Next
                    Exit For
                End If
            Next

            ' Called with the column types, the stored values and the incoming values; it returns
            ' one hashtable per column.
            lista_hsh_body_mail_temp = valores_after(hsh_db_old, hsh_final_temp, hsh_item_temp, "update")

            ' A record counts as changed if any column entry has "cambio" equal to "True". Exit
            ' For only leaves the scan of that single entry, not the loop over columns.
            For x5 = 0 To lista_hsh_body_mail_temp.Count - 1
                Dim hsh_cambios As New Hashtable
                For Each item2 As DictionaryEntry In lista_hsh_body_mail_temp.Item(x5)
                    If item2.Key = "cambio" Then
                        If item2.Value = "True" Then cambio = True
                        Exit For
                    End If
                Next
            Next

            If cambio = True Then
                lista_hsh_tiene_cambios.Add(hsh_item_temp)
            End If
        Next

        Return lista_hsh_tiene_cambios
    End Function

    ''' <summary>
    ''' Inserts one new row per record, with each tuple built by
    ''' string_valores_para_duplicar_multiple from the given id. It returns what
    ''' ejecutar_insert_para_multiples returns, or 0 on error.
    ''' </summary>
    Public Function insert_select_multiple_tabla(lista_hsh As List(Of Hashtable), tabla As String, campo_id As String, id As Integer) As Integer
        Dim sql_duplicado As String = ""
        Try
            Dim l_campos As String = string_campos_schema(tabla, campo_id)
            Dim values As String = ""

            For i = 0 To lista_hsh.Count - 1
                Dim hsh_temp As New Hashtable
                hsh_temp = lista_hsh.Item(i)
                ' Tuples are prepended with a trailing ", ", so records a, b, c give "(c), (b),
                ' (a), " before the last two characters are cut off.
                values = "(" & string_valores_para_duplicar_multiple(hsh_temp, tabla, campo_id, id) & "), " & values
            Next

            ' With an empty list, values is empty and Substring throws; the Catch then logs an
            ' empty statement and returns 0.
            values = values.Substring(0, values.Length - 2)

            sql_duplicado = "INSERT INTO " & tabla & " (" & l_campos & ") VALUES " & values

            Return ejecutar_insert_para_multiples(sql_duplicado)

        Catch ex As Exception
            MsgBox("Excepcion: " & ex.Message)
            ejecutar_insert("INSERT INTO cptcn_log (descripcion, ex, e_crear, f_crear) VALUES ('" & sql_duplicado.Replace("'", """") & "', '" & ex.Message.Replace("'", """") & "', " & _auth_id & ", Now())")
            Return 0
        End Try
    End Function


    ''' <summary>
    ''' Returns one row per employee: cod_empleado, nombre and categoria, followed by one column of
    ''' summed hours for each date in the range, limited to the given id_ot.
    ''' </summary>
    Public Function dt_empleados_en_ot(id_ot As Integer, f_inicio As String, f_fin As String) As DataTable
        Dim funciones As New Funciones(_asunto, _auth_id,_id_cliente)
        Dim dt_datos As New DataTable
        '' Este  tutorial es muy bueno si no me sale bien tengo que ir mirandolo como unos piños'

        '' https://www.8kdata.com/blog/mysql-pivot-tables/

        Dim sql As String = "SET @sql =NULL;
SET @inicio ='" & escapar_literal(f_inicio) & "';
SET @fin ='" & escapar_literal(f_fin) & "';
SET @id_ot = " & id_ot & ";
SET SESSION group_concat_max_len = @@max_allowed_packet;
SELECT GROUP_CONCAT(DISTINCT CONCAT('sum(CASE WHEN b.fecha = ""', a.fecha, '"" THEN b.horas ELSE 0 END) AS ""', a.fecha, '""')) INTO @sql 
FROM (SELECT DISTINCT CONCAT(LPAD(EXTRACT(YEAR FROM p.fecha), 4, 0), '-', LPAD(EXTRACT(MONTH FROM p.fecha), 2, 0), '-', LPAD(EXTRACT(DAY FROM p.fecha), 2, 0)) AS fecha
FROM DodoM_partes_horas as p WHERE fecha BETWEEN @inicio AND @fin ORDER BY LPAD(EXTRACT(YEAR FROM p.fecha), 4, 0) ASC, LPAD(EXTRACT(MONTH FROM p.fecha), 2, 0) ASC, LPAD(EXTRACT(DAY FROM p.fecha), 2, 0) ASC) as a;
	SET @sql = CONCAT(
    'SELECT b.cod_empleado, b.nombre, b.categoria, ',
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
d.cod_empleado,
CONCAT_WS(\',\', apellidos, nombre) as nombre,
CONCAT(LPAD(EXTRACT(YEAR FROM p.fecha), 4, 0), \'-\', LPAD(EXTRACT(MONTH FROM p.fecha), 2, 0), \'-\', LPAD(EXTRACT(DAY FROM p.fecha), 2, 0)) AS fecha,
sum(d.hr) as horas
FROM DodoM_partes_horas_datos as d 
LEFT JOIN DodoM_partes_horas as p on p.id_parte=d.id_parte and p.f_eliminar IS NULL
LEFT JOIN empleados as e on e.cod_empleado=d.cod_empleado
LEFT JOIN jr on jr.cod_empleado=d.cod_empleado
WHERE d.f_eliminar IS NULL AND p.fecha BETWEEN @inicio AND @fin AND d.id_ot = @id_ot
GROUP BY d.cod_empleado, p.fecha ORDER BY LPAD(EXTRACT(YEAR FROM p.fecha), 4, 0), LPAD(EXTRACT(MONTH FROM p.fecha), 2, 0), LPAD(EXTRACT(DAY FROM p.fecha), 2, 0), d.cod_empleado) as b GROUP BY b.cod_empleado ORDER BY b.cod_empleado ');	
PREPARE stmt FROM @sql;
EXECUTE stmt;
DEALLOCATE PREPARE stmt;"

        ' The script raises group_concat_max_len so the generated column list is not cut short. It
        ' then builds one sum(CASE ...) column per distinct yyyy-MM-dd date in DodoM_partes_horas
        ' within the range, taking dates from every part regardless of id_ot, so a day without
        ' hours for this id_ot shows 0. If no part falls in the range, @sql stays NULL, CONCAT
        ' returns NULL and there is nothing to prepare.
        Return funciones.Consulta_datatable(sql)
    End Function

    ''' <summary>
    ''' Same pivot, applied to executed quantities: one row per linea with linea and descripcion,
    ''' then the summed c_ejecutado for each f_ejecutar date.
    ''' </summary>
    Public Function dt_lineas_ejecutadas_en_ot(id_ot As Integer, f_inicio As String, f_fin As String) As DataTable
        Dim funciones As New Funciones(_asunto, _auth_id,_id_cliente)
        Dim dt_datos As New DataTable
        '' Este  tutorial es muy bueno si no me sale bien tengo que ir mirandolo como unos piños'

        '' https://www.8kdata.com/blog/mysql-pivot-tables/

        Dim sql As String = "SET @sql =NULL;
SET @inicio ='" & escapar_literal(f_inicio) & "';
SET @fin ='" & escapar_literal(f_fin) & "';
SET @id_ot = " & id_ot & ";
SET SESSION group_concat_max_len = @@max_allowed_packet;
SELECT GROUP_CONCAT(DISTINCT CONCAT('sum(CASE WHEN b.fecha = ""', a.fecha, '"" THEN b.c_ejecutado ELSE 0 END) AS ""', a.fecha, '""')) INTO @sql 
FROM (SELECT DISTINCT CONCAT(LPAD(EXTRACT(YEAR FROM p.f_ejecutar), 4, 0), '-', LPAD(EXTRACT(MONTH FROM p.f_ejecutar), 2, 0), '-', LPAD(EXTRACT(DAY FROM p.f_ejecutar), 2, 0)) AS fecha
FROM DodoM_norravex_ce_ejecutado as p WHERE p.f_ejecutar BETWEEN @inicio AND @fin ORDER BY LPAD(EXTRACT(YEAR FROM p.f_ejecutar), 4, 0) ASC, LPAD(EXTRACT(MONTH FROM p.f_ejecutar), 2, 0) ASC, LPAD(EXTRACT(DAY FROM p.f_ejecutar), 2, 0) ASC) as a;
	SET @sql = CONCAT(
    'SELECT b.linea, b.descripcion, ',
    @sql,
    ' FROM (SELECT p.linea, p.descripcion, p.precio_unitario, sum(e.c_ejecutado) as c_ejecutado, CONCAT(LPAD(EXTRACT(YEAR FROM e.f_ejecutar), 4, 0), \'-\', LPAD(EXTRACT(MONTH FROM e.f_ejecutar), 2, 0), \'-\', LPAD(EXTRACT(DAY FROM e.f_ejecutar), 2, 0)) AS fecha
FROM DodoM_norravex_ce_ejecutado as e LEFT JOIN gstpr_prod_preciario as p on p.id_preciario=e.id_preciario WHERE e.f_eliminar IS NULL AND e.id_ot = @id_ot GROUP BY p.linea, e.f_ejecutar) as b GROUP BY b.linea ORDER BY b.linea');	
PREPARE stmt FROM @sql;
EXECUTE stmt;
DEALLOCATE PREPARE stmt;"

        ' Column dates come from every DodoM_norravex_ce_ejecutado row in the range, with no id_ot
        ' or f_eliminar filter. The inner query filters by id_ot and f_eliminar but not by date,
        ' so only quantities on a listed date reach a column.
        Return funciones.Consulta_datatable(sql)
    End Function

    ''' <summary>
    ''' Writes txt into every TextBox named "tb_ot" on open forms whose Name differs from fx.Name,
    ''' and returns True if at least one box was found. Other open forms that share fx's Name are
    ''' skipped as well.
    ''' </summary>
    Public Function copiar_ot_en_textbox(fx As Form, txt As String) As Boolean
        Dim resultado As Boolean = False
        Dim forms_abiertos As Integer = Application.OpenForms.Count
        Dim cont_forms_con_ot As Integer = 0
        Dim cont_forms As Integer = 0

        For Each f As Form In Application.OpenForms()
            If f.Name <> fx.Name Then
                Dim txtbx As New TextBox
                For Each ctr_txtbox As TextBox In ObtenerControles(Of TextBox)(f)
                    If ctr_txtbox.Name = "tb_ot" Then
                        With ctr_txtbox
                            ' Clearing first means that assigning a non-empty txt always changes
                            ' the text, so TextChanged handlers run even when the box already held
                            ' txt.
                            .ResetText()
                            .Text = txt
                            cont_forms_con_ot = cont_forms_con_ot + 1
                        End With
                    End If
                Next
            End If
            cont_forms = cont_forms + 1
        Next

        If cont_forms_con_ot > 0 Then resultado = True

        Return resultado
    End Function

    ''' <summary>
    ''' Builds a text box over a hidden list box. The list holds id and cod from DodoM_ots for the
    ''' current asunto, excluding rows that have f_eliminar set. A new Empleado, built from the
    ''' user, that list and the current time, handles the text, click and key events.
    ''' </summary>
    Public Function cargar_tlp_ot() As TableLayoutPanel
        Dim funciones As New Funciones(_asunto, _auth_id,_id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id,_id_cliente)

        Dim tabla As New TableLayoutPanel
        tabla.Location = New Point(1, 1)
        tabla.Name = "tlp_filtro_ot"
        tabla.ColumnCount = 1
        tabla.RowCount = 2
        tabla.AutoSize = True
        tabla.AutoSizeMode = AutoSizeMode.GrowAndShrink

        ' Row 0 is fixed at 30 pixels for the text box. Row 1 gets Percent 1/RowCount = 0.5, and
        ' as the only percent row it takes the space left after row 0.
        For j = 0 To tabla.RowCount - 1
            If j = 0 Then
                tabla.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
            Else
                tabla.RowStyles.Add(New RowStyle(SizeType.Percent, CType(1 / tabla.RowCount, Single)))
            End If
        Next

        For j = 0 To tabla.ColumnCount - 1
            ' With ColumnCount 1 this adds a single column at 100 percent.
            tabla.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, CType(1 / tabla.ColumnCount, Single)))
        Next

        tabla.Dock = DockStyle.Fill

        Dim txtbx_ot As New TextBox
        Dim lbx_ot As New ListBox

        txtbx_ot = funciones.crear_cuadro_herramienta(2, "tb_ot", "", "", 1)
        lbx_ot = funciones.crear_cuadro_herramienta(9, "lbx_ot", "", "", 1)
        lbx_ot.Visible = False

        Dim almacen As String = "SELECT id_ot as id, CONCAT(cod_ot, '-', indice) as cod FROM DodoM_ots WHERE f_eliminar IS NULL AND id_asunto = " & _asunto & ";"
        Dim list As List(Of String) = funciones.consulta_lista_string(almacen)
        ' Each call makes its own Empleado, so each panel's handlers work only on that panel's
        ' list.
        Dim emp As New Empleado(_auth_id, list, Now)

        ' The handlers keep a reference to emp, so it lives as long as the controls do.
        AddHandler txtbx_ot.TextChanged, AddressOf emp.tb_TextChanged
        AddHandler txtbx_ot.Click, AddressOf emp.input_Click

        AddHandler lbx_ot.KeyUp, AddressOf emp.lista_autocomplete_KeyUp

        tabla.Controls.Add(txtbx_ot, 0, 0)
        tabla.Controls.Add(lbx_ot, 0, 1)

        Return tabla
    End Function

    ''' <summary>
    ''' Same panel as cargar_tlp_ot, but it lists preciario lines as "linea - descripcion" for the
    ''' asunto, with no f_eliminar filter.
    ''' </summary>
    Public Function cargar_tlp_lineas_contrato() As TableLayoutPanel
        Dim funciones As New Funciones(_asunto, _auth_id,_id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id,_id_cliente)

        Dim tabla As New TableLayoutPanel
        tabla.Location = New Point(1, 1)
        tabla.Name = "tlp_filtro_preciario"
        tabla.ColumnCount = 1
        tabla.RowCount = 2
        tabla.AutoSize = True
        tabla.AutoSizeMode = AutoSizeMode.GrowAndShrink

        For j = 0 To tabla.RowCount - 1
            If j = 0 Then
                tabla.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
            Else
                tabla.RowStyles.Add(New RowStyle(SizeType.Percent, CType(1 / tabla.RowCount, Single)))
            End If
        Next

        For j = 0 To tabla.ColumnCount - 1
            tabla.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, CType(1 / tabla.ColumnCount, Single)))
        Next

        tabla.Dock = DockStyle.Fill

        Dim txtbx_ot As New TextBox
        Dim lbx_ot As New ListBox

        ' The text box keeps the name "tb_ot", so copiar_ot_en_textbox also writes into it
        ' whenever its form is open.
        txtbx_ot = funciones.crear_cuadro_herramienta(2, "tb_ot", "", "", 1)
        lbx_ot = funciones.crear_cuadro_herramienta(9, "lbx_ot", "", "", 1)
        lbx_ot.Visible = False

        Dim almacen As String = "SELECT id_preciario as id, CONCAT(linea, ' - ', descripcion) as cod FROM gstpr_prod_preciario WHERE id_asunto = " & _asunto & ";"
        Dim list As List(Of String) = funciones.consulta_lista_string(almacen)
        Dim emp As New Empleado(_auth_id, list, Now)

        AddHandler txtbx_ot.TextChanged, AddressOf emp.tb_TextChanged
        AddHandler txtbx_ot.Click, AddressOf emp.input_Click

        AddHandler lbx_ot.KeyUp, AddressOf emp.lista_autocomplete_KeyUp

        tabla.Controls.Add(txtbx_ot, 0, 0)
        tabla.Controls.Add(lbx_ot, 0, 1)

        Return tabla
    End Function

    ''' <summary>
    ''' Same panel for isometric codes. Its controls are named tb_iso and lbx_iso, so
    ''' copiar_ot_en_textbox does not touch them.
    ''' </summary>
    Public Function cargar_tlp_iso() As TableLayoutPanel
        Dim funciones As New Funciones(_asunto, _auth_id,_id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id,_id_cliente)

        Dim tabla As New TableLayoutPanel
        tabla.Location = New Point(1, 1)
        tabla.Name = "tlp_filtro_iso"
        tabla.ColumnCount = 1
        tabla.RowCount = 2
        tabla.AutoSize = True
        tabla.AutoSizeMode = AutoSizeMode.GrowAndShrink

        For j = 0 To tabla.RowCount - 1
            If j = 0 Then
                tabla.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
            Else
                tabla.RowStyles.Add(New RowStyle(SizeType.Percent, CType(1 / tabla.RowCount, Single)))
            End If
        Next

        For j = 0 To tabla.ColumnCount - 1
            tabla.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, CType(1 / tabla.ColumnCount, Single)))
        Next

        tabla.Dock = DockStyle.Fill

        Dim txtbx_ot As New TextBox
        Dim lbx_ot As New ListBox

        txtbx_ot = funciones.crear_cuadro_herramienta(2, "tb_iso", "", "", 1)
        lbx_ot = funciones.crear_cuadro_herramienta(9, "lbx_iso", "", "", 1)
        lbx_ot.Visible = False

        Dim almacen As String = "SELECT id_isometrico as id, cod_isometrico as cod FROM gstpr_wm_isometricos WHERE f_eliminar IS NULL AND id_asunto = " & _asunto & ";"
        Dim list As List(Of String) = funciones.consulta_lista_string(almacen)
        Dim emp As New Empleado(_auth_id, list, Now)

        AddHandler txtbx_ot.TextChanged, AddressOf emp.tb_TextChanged
        AddHandler txtbx_ot.Click, AddressOf emp.input_Click

        AddHandler lbx_ot.KeyUp, AddressOf emp.lista_autocomplete_KeyUp

        tabla.Controls.Add(txtbx_ot, 0, 0)
        tabla.Controls.Add(lbx_ot, 0, 1)

        Return tabla
    End Function

    ''' <summary>
    ''' Forwards to the three-argument overload, passing Nothing as the third argument.
    ''' </summary>
    Public Function cargar_tlp_buscador_lista(consultaSql As String, nombreTb As String) As TableLayoutPanel
        Return cargar_tlp_buscador_lista(consultaSql, nombreTb, Nothing)
    End Function

End Class
